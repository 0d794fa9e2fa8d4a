' Stand-in for ODP.NET's Oracle.DataAccess.Types: the UDT mapping contracts CatObjects'
' TypeFactories.vb implements (SDO_GEOMETRY), and OracleString.
' Values of these types only come from an Oracle server, and none can be reached here.
Imports Oracle.DataAccess.Client

Namespace Oracle.DataAccess.Types

    Public Interface INullable
        ReadOnly Property IsNull As Boolean
    End Interface

    Public Interface IOracleCustomType
        Sub FromCustomObject(con As OracleConnection, pUdt As IntPtr)
        Sub ToCustomObject(con As OracleConnection, pUdt As IntPtr)
    End Interface

    Public Interface IOracleCustomTypeFactory
        Function CreateObject() As IOracleCustomType
    End Interface

    Public Interface IOracleArrayTypeFactory
        Function CreateArray(numElems As Integer) As Array
        Function CreateStatusArray(numElems As Integer) As Array
    End Interface

    ''' <summary>Names the Oracle type a factory class makes objects for.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class OracleCustomTypeMappingAttribute
        Inherits Attribute

        Public Sub New(udtTypeName As String)
            Me.UdtTypeName = udtTypeName
        End Sub

        Public ReadOnly Property UdtTypeName As String
    End Class

    ''' <summary>Ties a field to the attribute at this position in the Oracle object type.</summary>
    <AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)>
    Public NotInheritable Class OracleObjectMappingAttribute
        Inherits Attribute

        Public Sub New(attrIndex As Integer)
            AttributeIndex = attrIndex
        End Sub

        Public ReadOnly Property AttributeIndex As Integer
    End Class

    ''' <summary>
    ''' Reads and writes attributes of an Oracle object held by the driver (pUdt). Only a server
    ''' hands such objects out, so every call fails plainly.
    ''' </summary>
    Public NotInheritable Class OracleUdt

        Private Sub New()
        End Sub

        Public Shared Function IsDBNull(con As OracleConnection, pUdt As IntPtr, attrIndex As Integer) As Boolean
            Throw New InvalidOperationException(NoServer.Message)
        End Function

        Public Shared Function GetValue(con As OracleConnection, pUdt As IntPtr, attrIndex As Integer) As Object
            Throw New InvalidOperationException(NoServer.Message)
        End Function

        Public Shared Sub SetValue(con As OracleConnection, pUdt As IntPtr, attrIndex As Integer, value As Object)
            Throw New InvalidOperationException(NoServer.Message)
        End Sub
    End Class

    ''' <summary>A nullable Oracle text value. Null is the value whose IsNull is True.</summary>
    Public Structure OracleString
        Implements INullable

        Private ReadOnly mValue As String

        Public Shared ReadOnly Null As OracleString

        Public ReadOnly Property IsNull As Boolean Implements INullable.IsNull
            Get
                Return mValue Is Nothing
            End Get
        End Property

        Public Shared Operator =(a As OracleString, b As OracleString) As Boolean
            Return String.Equals(a.mValue, b.mValue)
        End Operator

        Public Shared Operator <>(a As OracleString, b As OracleString) As Boolean
            Return Not a = b
        End Operator
    End Structure

End Namespace
