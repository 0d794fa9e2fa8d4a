' Holds one shape record for a map: table, map number, feature id, label and the shape object
' itself, with Tipo read through from that object. Option Strict Off is what allows the untyped
' lShape field and the late-bound ShapeType call in Tipo.
Option Strict Off

Public Class pShape
    Private mvarTabla As String
    Private mvarMapa As Integer
    Private mvarFeatureID As Long
    Private mvarRotulo As String
    Private mvarlShape

    Public Property Tabla() As String
        Get
            Tabla = mvarTabla
        End Get
        Set(ByVal Value As String)
            mvarTabla = Value
        End Set
    End Property

    Public Property mapa() As Integer
        Get
            mapa = mvarMapa
        End Get
        Set(ByVal Value As Integer)
            mvarMapa = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored in a Long but exposed as Integer; Option Strict Off permits the implicit narrowing on
    ''' read.
    ''' </summary>
    Public Property FeatureID() As Integer
        Get
            FeatureID = mvarFeatureID
        End Get
        Set(ByVal Value As Integer)
            mvarFeatureID = Value
        End Set
    End Property

    Public Property lShape()
        Get
            lShape = mvarlShape
        End Get
        Set(ByVal Value)
            mvarlShape = Value
        End Set
    End Property

    Public Property Rotulo() As String
        Get
            Rotulo = mvarRotulo
        End Get
        Set(ByVal Value As String)
            mvarRotulo = Value
        End Set
    End Property

    Public Property Tipo() As ShapeTypeConstants
        Get
            Tipo = mvarlShape.ShapeType
        End Get
        Set(ByVal Value As ShapeTypeConstants)

        End Set
    End Property
End Class
