' Parcelario holds one cadastral object (a mass, parcel, subparcel or construction) with its
' identifying fields, polygon, centroid and the fields it had before modification, and derives
' references and map symbols from them. The setters normalize each field to a fixed width, and
' setting Tipo also sets the table name that NumSymbol reads, so Tipo must be set before NumSymbol
' is first read. tipoParcela picks one of two reference layouts: U, D and S join Masa, Parcela and
' Hoja, while R and X use a six-character Hoja, or the sector name from
' ConsultaAlfa.NombreRuSector, as a prefix. ReferenciaCatastral, RefCat and
' pCatastral1/pCatastral2 all build the same reference in different shapes. Lee2dxf reads DXF
' group-code and value line pairs from a stream.
Imports System.IO
Imports Proj4Net
Imports GeoAPI
Partial Public Class Parcelario
    Public Atributo
    Public Estado As Integer
    ''' <summary>
    ''' States of Estado besides 0, not modified: a parcel deleted, or one already segregated, is
    ''' left out of the area sums and checks.
    ''' </summary>
    Public Enum e_estado
        Borrada = 1
        Segregada = 2
    End Enum

    ''' <summary>
    ''' Table name used as the key in NumSymbol: the Tipo setter writes "MASA", "PARCELA",
    ''' "SUBPARCE", "CONSTRU" or "BASURA", but Tabla can also set it directly, so the two can
    ''' disagree.
    ''' </summary>
    Private mvarTabla As String

    Private mvarMapa As Integer

    Private mvarVpd As Integer

    ''' <summary>
    ''' Object kind; it selects the area clamping range, the RefCat suffix, whether HOJA is editable
    ''' and which reference form RefCatOriginal uses.
    ''' </summary>
    Private mvarTipo As CatObjects.declaresSDE.TiposObjetos
    ''' <summary>
    ''' One uppercase letter. U, D and S give the urban layout and R and X the rustic one. When it
    ''' is empty, ReferenciaCatastral infers it from the Hoja length, and the RefCat setter sets it
    ''' to U.
    ''' </summary>
    Private mvarTipoParcela As String

    Private mvarDelegacion As Integer
    Private mvarMunicipio As Integer
    ''' <summary>
    ''' At most 7 characters. For R and X parcels, a six-character value is used directly as the
    ''' reference prefix instead of a sector lookup.
    ''' </summary>
    Private mvarHoja As String

    Private mvarMasa As String
    Private mvarParcela As String
    Private mvarSubparcela As String
    Private mvarConstru As String
    Private mvarVia As Integer
    Private mvarNumero As Integer
    Private mvarNumeroDup As String
    Private mvarNumero_exp As Integer
    Private mvarControl_exp As Integer
    Private mvarEjercicio_exp As Integer

    Private mvarCoorX As Double
    Private mvarCoorY As Double

    Private mvarNumSymbol As Integer

    Private mvarFechaAlta As Integer
    Private mvarFechaBaja As Integer
    Private mvarAltitud As Integer
    Private mvarPendiente As Double

    Public CampoArea As Integer

    ''' <summary>
    ''' The Long number is narrowed into an Integer field, so a value outside the Integer range
    ''' raises an OverflowException here. The three properties below widen the stored values back to
    ''' Long.
    ''' </summary>
    Friend Sub SetExpediente(ByVal Numero_exp As Long, ByVal Control_exp As Integer, ByVal ejercicio_exp As Integer)
        mvarNumero_exp = Numero_exp
        mvarControl_exp = Control_exp
        mvarEjercicio_exp = ejercicio_exp
    End Sub
    ReadOnly Property Numero_exp() As Long
        Get
            Numero_exp = mvarNumero_exp
        End Get
    End Property
    ReadOnly Property Control_exp() As Long
        Get
            Control_exp = mvarControl_exp
        End Get
    End Property
    ReadOnly Property Ejercicio_exp() As Long
        Get
            Ejercicio_exp = mvarEjercicio_exp
        End Get
    End Property

    Private mvarShape As CatObjects.Polygon
    Private mvarHijos As New CatObjects.Collection

    ''' <summary>
    ''' When this is set, RefCatOriginal returns this object's reference and ignores the stored
    ''' string and the original component fields.
    ''' </summary>
    Public ParcelaOriginal As Parcelario
    ''' <summary>
    ''' Appends a reference to the semicolon-separated list unless it already occurs as a substring
    ''' (InStr returns 0 only when absent). For example, "AAA" plus "BBB" gives "AAA;BBB", and
    ''' adding "AA" afterwards changes nothing. Reading Me.RefCatOriginal first may rebuild the
    ''' stored value from the original fields.
    ''' </summary>
    Friend Sub AddParcelaOriginal(ByVal NuevaRefCat)
        If InStr(Me.RefCatOriginal, NuevaRefCat) = 0 Then
            mvarRefCatOriginal = Me.RefCatOriginal & ";" & NuevaRefCat
        End If
    End Sub
    ''' <summary>
    ''' Reference and components as they were before modification; RefCatOriginal rebuilds the
    ''' original reference from the component fields when the string is empty.
    ''' </summary>
    Private mvarRefCatOriginal As String
    Private mvarDelOriginal As Integer
    Private mvarMunOriginal As Integer
    Private mvarHojaOriginal As String
    Private mvarMasaOriginal As String
    Private mvarParcelaOriginal As String
    Private mvarSubParcelaOriginal As String
    Private mvarConstruOriginal As String
    Private mvarViaOriginal As Integer
    Private mvarNumeroOriginal As Integer
    Private mvarNumeroDupOriginal As String

    ''' <summary>
    ''' First three characters of Hoja read as a number; Val stops at the first non-digit and gives
    ''' 0 when there is none. For example, Hoja "0120305" gives 12, and zona below gives Mid(…, 4,
    ''' 2) = "03", so 3.
    ''' </summary>
    Public Property agregado() As Integer
        Get
            agregado = Val(Left(CStr(Me.Hoja), 3))
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
    Public Property Pendiente() As Double
        Get
            Pendiente = mvarPendiente
        End Get
        Set(ByVal value As Double)
            mvarPendiente = value
        End Set
    End Property
    Public Property Altitud() As Integer
        Get
            Altitud = mvarAltitud
        End Get
        Set(ByVal value As Integer)
            mvarAltitud = value
        End Set
    End Property
    ''' <summary>
    ''' The listed field names match after trimming and uppercasing. HOJA is compared against the
    ''' raw argument and is allowed only for PARCELA objects.
    ''' </summary>
    Public Function CampoEditable(ByVal nombreCampo As String) As Boolean
        Select Case UCase(Trim(nombreCampo))
            Case "VIA", "NUMERO", "NUMERODUP", "CONSTRU", "SUBPARCE", "PARCELA"
                Return True
        End Select
        If nombreCampo = "HOJA" And mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Property zona() As Integer
        Get
            zona = Val(Mid(CStr(Me.Hoja), 4, 2))
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Untyped, so any value is converted with CStr. Trimming happens only when the text is longer
    ''' than 7 characters, and then it is cut to 7; shorter values keep their spaces.
    ''' </summary>
    Public Property Hoja()
        Get
            Hoja = mvarHoja
        End Get
        Set(ByVal Value)
            mvarHoja = CStr(Value)
            If Len(mvarHoja) > 7 Then mvarHoja = Trim(mvarHoja)
            If Len(mvarHoja) > 7 Then mvarHoja = Left(mvarHoja, 7)
        End Set
    End Property
    Public Property Subparcela() As String
        Get
            Subparcela = mvarSubparcela
        End Get
        Set(ByVal Value As String)
            ' Lowercases, trims, cuts to 4 characters and left-pads with spaces to a width of 4.
            ' For example, "A" becomes "   a". The all-zero value "0000" is turned into "   0".
            mvarSubparcela = LCase(Trim(Value))
            If Len(mvarSubparcela) > 4 Then mvarSubparcela = Trim(mvarSubparcela)
            If Len(mvarSubparcela) > 4 Then mvarSubparcela = Left(mvarSubparcela, 4)
            If Len(mvarSubparcela) < 4 Then mvarSubparcela = Space(4 - Len(mvarSubparcela)) & mvarSubparcela
            If mvarSubparcela = "0000" Then mvarSubparcela = "   0"
        End Set
    End Property
    Public Property Constru() As String
        Get
            Constru = mvarConstru
        End Get
        Set(ByVal Value As String)
            mvarConstru = Trim(Value)
            ' Keeps what follows the prefix, so "SOLAR2" becomes "SUELO2". The length limit comes
            ' from G_LongitudConstru.
            If Left(mvarConstru, 5) = "SOLAR" Then mvarConstru = "SUELO" & Right(mvarConstru, Len(mvarConstru) - 5)
            If Len(mvarConstru) > G_LongitudConstru Then mvarConstru = Trim(mvarConstru)
            If Len(mvarConstru) > G_LongitudConstru Then mvarConstru = Left(mvarConstru, G_LongitudConstru)
        End Set
    End Property
    Public Property Masa() As String
        Get
            Masa = mvarMasa
        End Get
        Set(ByVal Value As String)
            mvarMasa = Value
            ' Only values longer than 5 characters are trimmed and cut. Shorter ones are kept as
            ' given, not padded, so the length of a built reference follows the input.
            If Len(mvarMasa) > 5 Then mvarMasa = Trim(mvarMasa)
            If Len(mvarMasa) > 5 Then mvarMasa = Left(mvarMasa, 5)
        End Set
    End Property

    Public Property Parcela() As String
        Get
            Parcela = mvarParcela
        End Get
        Set(ByVal Value As String)
            mvarParcela = Value
            If Len(mvarParcela) > 5 Then mvarParcela = Trim(mvarParcela)
            If Len(mvarParcela) > 5 Then mvarParcela = Left(mvarParcela, 5)
        End Set
    End Property

    Public Property Via() As Integer
        Get
            Via = mvarVia
        End Get
        Set(ByVal Value As Integer)
            mvarVia = Value
        End Set
    End Property

    Public Property Numero() As Integer
        Get
            Numero = mvarNumero
        End Get
        Set(ByVal Value As Integer)
            mvarNumero = Value
        End Set
    End Property

    Public Property Numerodup() As String
        Get
            Numerodup = mvarNumeroDup
        End Get
        Set(ByVal Value As String)
            ' Uppercased and kept to its first character.
            mvarNumeroDup = UCase(Trim(Value))
            If Len(mvarNumeroDup) > 1 Then mvarNumeroDup = Left(mvarNumeroDup, 1)
        End Set
    End Property

    Public Property CoorX() As Double
        Get
            CoorX = mvarCoorX
        End Get
        Set(ByVal Value As Double)
            mvarCoorX = Value
        End Set
    End Property
    Public Property CoorY() As Double
        Get
            CoorY = mvarCoorY
        End Get
        Set(ByVal Value As Double)
            mvarCoorY = Value
        End Set
    End Property

    ''' <summary>
    ''' First half of the reference. Urban objects use Masa and Parcela, or for a MASA object Masa
    ''' padded with spaces to 7 characters ("12345" becomes "12345  "). Rustic objects use the
    ''' sector name and the first character of Masa. An empty tipoParcela is not inferred here and
    ''' gives the error text.
    ''' </summary>
    ReadOnly Property pCatastral1() As String
        Get
            Select Case mvarTipoParcela
                Case "U", "D", "S"
                    If mvarTipo = CatObjects.declaresSDE.TiposObjetos.MASA Then
                        pCatastral1 = Left(mvarMasa & "     ", 7)
                    Else
                        pCatastral1 = mvarMasa & mvarParcela
                    End If
                Case "R", "X"
                    pCatastral1 = ConsultaAlfa.NombreRuSector(mvarDelegacion, mvarMunicipio, mvarHoja, "?") & Left(Me.Masa, 1)
                Case Else
                    pCatastral1 = "ERROR de programa"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Second half: Hoja for urban objects, or for rustic ones the last two characters of Masa plus
    ''' Parcela, with five spaces in place of Parcela for a MASA object.
    ''' </summary>
    ReadOnly Property pCatastral2() As String
        Get
            Select Case mvarTipoParcela
                Case "U", "D", "S"
                    pCatastral2 = mvarHoja
                Case "R", "X"
                    If mvarTipo = CatObjects.declaresSDE.TiposObjetos.MASA Then
                        pCatastral2 = Right(Me.Masa, 2) & "     "
                    Else
                        pCatastral2 = Right(Me.Masa, 2) & Me.Parcela
                    End If
                Case Else
                    pCatastral2 = "ERROR de programa"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Area of the polygon, clamped to a range that depends on Tipo. For example, a construction of
    ''' 123456789.5 is reported as 99999999.99. Other types are not clamped, and with no polygon the
    ''' area is 0.
    ''' </summary>
    Public Property area() As Double
        Get
            If Not mvarShape Is Nothing Then
                area = mvarShape.Area
                Select Case Me.Tipo
                    Case CatObjects.declaresSDE.TiposObjetos.MASA
                        If area > 9999999999.0# Then area = 9999999999.0#
                        If area < -999999999.0# Then area = -999999999.0#
                    Case CatObjects.declaresSDE.TiposObjetos.PARCELA
                        If area > 9999999999.0# Then area = 9999999999.0#
                        If area < -999999999.0# Then area = -999999999.0#
                    Case CatObjects.declaresSDE.TiposObjetos.SUBPARCELA
                        If area > 999999999.0# Then area = 999999999.0#
                        If area < -99999999.0# Then area = -99999999.0#
                    Case CatObjects.declaresSDE.TiposObjetos.CONSTRU
                        If area > 99999999.99# Then area = 99999999.99#
                        If area < -9999999.99# Then area = -9999999.99#
                End Select
            Else
                area = 0.0#
            End If
        End Get
        Set(ByVal Value As Double)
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

    ReadOnly Property Vpd() As Integer
        Get
            Vpd = mvarVpd
        End Get
    End Property

    Public Property Delegacion() As Integer
        Get
            Delegacion = mvarDelegacion
        End Get
        Set(ByVal Value As Integer)
            mvarDelegacion = Value
        End Set
    End Property

    Public Property Municipio() As Integer
        Get
            Municipio = mvarMunicipio
        End Get
        Set(ByVal Value As Integer)
            mvarMunicipio = Value
        End Set
    End Property

    Public Property tipoParcela() As String
        Get
            tipoParcela = mvarTipoParcela
        End Get
        Set(ByVal Value As String)
            mvarTipoParcela = UCase(Value)
            If Len(mvarTipoParcela) > 1 Then mvarTipoParcela = Left(mvarTipoParcela, 1)
        End Set
    End Property

    ''' <summary>
    ''' Computed on first read from Tabla and tipoParcela, then cached. Later changes to either do
    ''' not refresh it unless 0 is assigned. A result of 0 (no case matched, such as a MASA with
    ''' tipoParcela "X") is not cached, so it is recomputed on every read.
    ''' </summary>
    Public Property NumSymbol() As Integer
        Get
            Dim auxValor As Integer
            If mvarNumSymbol = 0 Then
                Select Case mvarTabla
                    Case "MASA"
                        If mvarTipoParcela = "R" Then
                            auxValor = 1
                        ElseIf mvarTipoParcela = "U" Then
                            auxValor = 2
                        End If
                    Case "PARCELA"
                        If mvarTipoParcela = "R" Then
                            auxValor = 3
                        ElseIf mvarTipoParcela = "X" Then
                            auxValor = 4
                        ElseIf mvarTipoParcela = "D" Then
                            auxValor = 5
                        ElseIf mvarTipoParcela = "U" Then
                            auxValor = 6
                        ElseIf mvarTipoParcela = "S" Then
                            auxValor = 7
                        End If
                    Case "SUBPARCE"
                        If mvarTipoParcela = "X" Then
                            auxValor = 9
                        Else
                            auxValor = 8
                        End If
                    Case "CONSTRU"
                        auxValor = NumSymbolConstruccion(Me.Constru)
                End Select
                mvarNumSymbol = auxValor
                Return auxValor
            Else
                Return mvarNumSymbol
            End If
        End Get
        Set(ByVal value As Integer)
            mvarNumSymbol = value
        End Set
    End Property
    Public Property RefCatOriginal() As String
        Get
            If ParcelaOriginal Is Nothing Then
                If mvarRefCatOriginal = "" Then
                    ' A temporary object is filled through the normal setters so the original
                    ' components get the same width normalization and reference formatting as the
                    ' current ones. The result is cached in mvarRefCatOriginal, so later reads do
                    ' not see changes to the original fields. An empty result is rebuilt on each
                    ' read.
                    Dim p As New Parcelario

                    p.Tipo = mvarTipo
                    p.tipoParcela = mvarTipoParcela
                    p.Delegacion = mvarDelOriginal
                    p.Municipio = mvarMunOriginal
                    p.Hoja = mvarHojaOriginal

                    p.Masa = mvarMasaOriginal
                    p.Parcela = mvarParcelaOriginal

                    p.Subparcela = mvarSubParcelaOriginal
                    p.Constru = mvarConstruOriginal

                    p.Via = mvarViaOriginal

                    p.Numero = mvarNumeroOriginal
                    ' Assigned to the private field directly, so this value skips the uppercasing
                    ' and one-character cut of Numerodup.
                    p.mvarNumeroDup = mvarNumeroDupOriginal
                    ' Parcels keep the undashed reference; subparcels and constructions need the
                    ' dashed RefCat form, which carries their suffix.
                    If mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA Then
                        mvarRefCatOriginal = p.ReferenciaCatastral
                    Else
                        mvarRefCatOriginal = p.RefCat
                    End If
                End If
                Return mvarRefCatOriginal
            Else
                If mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA Then
                    Return ParcelaOriginal.ReferenciaCatastral
                Else
                    Return ParcelaOriginal.RefCat
                End If
            End If
        End Get
        Set(ByVal value As String)
            mvarRefCatOriginal = value
        End Set
    End Property
    ReadOnly Property ViaOriginal() As Integer
        Get
            Return mvarViaOriginal
        End Get
    End Property
    ReadOnly Property NumeroOriginal() As Integer
        Get
            Return mvarNumeroOriginal
        End Get
    End Property
    ReadOnly Property NumeroDupOriginal() As String
        Get
            Return mvarNumeroDupOriginal
        End Get
    End Property
    ''' <summary>
    ''' Keeps the table name in step with the kind; any kind not listed maps to "BASURA".
    ''' </summary>
    Public Property Tipo() As CatObjects.declaresSDE.TiposObjetos
        Get
            Tipo = mvarTipo
        End Get
        Set(ByVal Value As CatObjects.declaresSDE.TiposObjetos)
            mvarTipo = Value
            If mvarTipo = CatObjects.declaresSDE.TiposObjetos.MASA Then
                mvarTabla = "MASA"
            ElseIf mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA Then
                mvarTabla = "PARCELA"
            ElseIf mvarTipo = CatObjects.declaresSDE.TiposObjetos.SUBPARCELA Then
                mvarTabla = "SUBPARCE"
            ElseIf mvarTipo = CatObjects.declaresSDE.TiposObjetos.CONSTRU Then
                mvarTabla = "CONSTRU"
            Else
                mvarTabla = "BASURA"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Classifies a construction label by prefix and content, starting from 11. The empty branches
    ''' leave the current value unchanged, so the first matching test decides. For example, a first
    ''' character of I, V, X, L or C keeps 11; "-I" gives 12; "PISCINA" falls to 13 and then 14
    ''' through its "PI" prefix; "PATIO" reaches 15; and an unmatched label ends at 16. The
    ''' parameter hides the Atributo field.
    ''' </summary>
    Private Function NumSymbolConstruccion(Atributo As String) As Integer
        Dim auxSymbol As Integer
        Dim auxLeft As String
        auxLeft = Left(Atributo, 1)

        auxSymbol = 11
        If auxLeft = "I" Or auxLeft = "V" Or auxLeft = "X" Or auxLeft = "L" Or auxLeft = "C" Then
        ElseIf Right(Atributo, 3) = "+PI" Then
            auxSymbol = 14
        ElseIf InStr(Atributo, "+I") Or InStr(Atributo, "+V") Or InStr(Atributo, "+X") Or
               InStr(Atributo, "+L") Or InStr(Atributo, "+C") Or InStr(Atributo, "+POR") Or InStr(Atributo, "+SOP") Or
               InStr(Atributo, "+PJE") Then
        Else

            Dim auxLeft3, auxLeft2 As String
            auxLeft3 = Left(Atributo, 3)
            auxLeft2 = Left(Atributo, 2)
            If auxLeft3 = "TZA" Or (auxLeft3 = "TER" And Atributo <> "TERRENY") Or auxLeft3 = "SOP" Or auxLeft3 = "POR" Or
               auxLeft3 = "PJE" Then
            ElseIf auxLeft = "T" And Atributo <> "TERRENY" Or auxLeft = "B" Or auxLeft3 = "ESC" Then
            ElseIf auxLeft3 = "EPT" Or auxLeft3 = "TRF" Then
            ElseIf auxLeft2 = "CO" Then
            ElseIf auxLeft = "-" Or auxLeft2 = "SS" Or Atributo = "ZPAV" Or Atributo = "PTLAN" Then
                auxSymbol = 12
            Else
                auxSymbol = 13
                If auxLeft2 = "JD" Or auxLeft3 = "YJD" Or auxLeft3 = "PRG" Or auxLeft3 = "GON" Then
                ElseIf auxLeft2 = "ZD" Or auxLeft3 = "FUT" Or auxLeft3 = "TEN" Then
                ElseIf Atributo = "GOLF" Or Atributo = "CAMPING" Then
                ElseIf auxLeft2 = "PI" Or auxLeft3 = "ETQ" Or auxLeft3 = "DEP" Or auxLeft3 = "ZBE" Or Atributo = "DARSENA" Then
                    auxSymbol = 14
                Else
                    auxSymbol = 15
                    Atributo = Trim(Atributo)
                    If Atributo = "P" Or Atributo = "PATIO" Then
                    ElseIf Atributo = "MAR" Or Atributo = "RUINA" Then
                    ElseIf Atributo = "SOLAR" Then
                    ElseIf Atributo = "SUELO" Then
                        'aun queda: EDIFCIO e IGLESIA
                    ElseIf Atributo = "TERRENY" Or Atributo = "PAV" Then
                        'PAV se usa aun en algunos sitios de Vizcaya
                    Else
                        auxSymbol = 16
                    End If
                End If
            End If
        End If

        Return auxSymbol
    End Function

    Friend Property ReferenciaCatastral() As String
        'Devuelve la referencia catastral de nueve caracteres (Masa/parcela/hoja0Zona/)
        Get
            On Error GoTo error_handler
            Dim numHoja As Integer
            ' Inferring tipoParcela stores it in the field, so later calls to RefCat and
            ' pCatastral see R (Hoja of length 1 or 6) or U.
            If mvarTipoParcela = "" Then
                numHoja = Len(Me.Hoja)
                Select Case numHoja
                    Case 1, 6
                        mvarTipoParcela = "R"
                    Case Else
                        mvarTipoParcela = "U"
                End Select
            End If
            Select Case mvarTipoParcela
                Case "U", "D", "S"
                    ReferenciaCatastral = mvarMasa & mvarParcela & mvarHoja
                Case "R", "X"
                    If Len(mvarHoja) = 6 Then
                        ReferenciaCatastral = mvarHoja & Me.Masa & Me.Parcela
                    Else
                        ' Any error, such as one raised by the sector lookup, jumps to
                        ' error_handler before a value is assigned, so the property returns
                        ' Nothing.
                        ReferenciaCatastral = ConsultaAlfa.NombreRuSector(mvarDelegacion, mvarMunicipio, mvarHoja, "?") & Me.Masa & Me.Parcela
                    End If
                Case Else
                    ReferenciaCatastral = "ERROR de programa"
            End Select
            Exit Property
error_handler:
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Dashed form with a two-digit delegation and a three-digit municipality. For example,
    ''' Delegacion 8, Municipio 19, Masa "12345", Parcela "67" and Hoja "AB1234" (urban) give
    ''' "08-019-1234567-AB1234". A rustic object with Hoja "123456" and Masa "789" gives
    ''' "…-1234567-89" followed by Parcela. Only parcels, subparcels and constructions get a
    ''' reference; other kinds get "".
    ''' </summary>
    Public Property RefCat() As String
        Get
        On Error GoTo error_handler
        Dim auxRef As String
        If mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA Or
           mvarTipo = CatObjects.declaresSDE.TiposObjetos.SUBPARCELA Or
           mvarTipo = CatObjects.declaresSDE.TiposObjetos.CONSTRU Then
            Select Case mvarTipoParcela
                Case "U", "D", "S"
                    auxRef = mvarDelegacion.ToString("00") & "-" &
                          mvarMunicipio.ToString("000") & "-" &
                          mvarMasa & mvarParcela & "-" &
                          mvarHoja
                Case "R", "X"
                    If Len(mvarHoja) = 6 Then
                        auxRef = mvarDelegacion.ToString("00") & "-" &
                        mvarMunicipio.ToString("000") & "-" &
                        mvarHoja & Left(mvarMasa, 1) & "-" &
                        Right(mvarMasa, 2) & mvarParcela
                    Else
                        auxRef = mvarDelegacion.ToString("00") & "-" &
                        mvarMunicipio.ToString("000") & "-" &
                        ConsultaAlfa.NombreRuSector(mvarDelegacion, mvarMunicipio, mvarHoja, "?") & Left(mvarMasa, 1) & "-" &
                        Right(mvarMasa, 2) & mvarParcela
                    End If
                Case Else
                    auxRef = "ERROR de programa"
            End Select
            If mvarTipo = CatObjects.declaresSDE.TiposObjetos.SUBPARCELA Then
                auxRef = auxRef & "-" & mvarSubparcela
            End If
            If mvarTipo = CatObjects.declaresSDE.TiposObjetos.CONSTRU Then
                auxRef = auxRef & "-" & mvarConstru
            End If
        Else
            auxRef = ""
        End If
' Reached both normally and on error, so an error returns whatever auxRef held at that point.
error_handler:
        Return auxRef
        End Get
        Set(ByVal Value As String)
            ' Parses a packed reference by position: Masa is characters 1–5, Parcela 6–7 and Hoja
            ' 8–14. The fields are written directly, bypassing the normalizing setters.
            If mvarTipo = CatObjects.declaresSDE.TiposObjetos.BASURA Then mvarTipo = CatObjects.declaresSDE.TiposObjetos.PARCELA
            If mvarTipoParcela = "" Then mvarTipoParcela = "U"
            mvarHoja = Mid(Value, 8, 7)
            mvarMasa = Left(Value, 5)
            mvarParcela = Mid(Value, 6, 2)
        End Set
    End Property

    ''' <summary>
    ''' Reads one DXF group: a code line into Tag, then a value line into Valor, adding 2 to the
    ''' line counter nReg. It returns False if the stream ends before either line; when it ends
    ''' after the code, Tag has already been overwritten. On an exception it reports through
    ''' ShowError and returns False. The return type is undeclared, so the result is an Object.
    ''' </summary>
    Friend Shared Function Lee2dxf(ByVal srDXF As StreamReader, ByRef nReg As Integer, ByRef Tag As String, ByRef Valor As String)

        On Error GoTo error_handler

        Lee2dxf = False

        If srDXF.EndOfStream Then Exit Function
        Tag = srDXF.ReadLine()

        If srDXF.EndOfStream Then Exit Function
        Valor = srDXF.ReadLine()

        nReg = nReg + 2

        Lee2dxf = True

        Exit Function

error_handler:
        ShowError("Lee2dxf", Nothing, False)
    End Function

    ''' <summary>
    ''' Same pair read as above, without counting lines, and typed as Boolean.
    ''' </summary>
    Friend Shared Function Lee2dxf(sr As StreamReader, ByRef Tag As String, ByRef Valor As String) As Boolean

        On Error GoTo error_handler

        Lee2dxf = False

        If sr.EndOfStream Then Exit Function
        Tag = sr.ReadLine()

        If sr.EndOfStream Then Exit Function
        Valor = sr.ReadLine()

        Lee2dxf = True

        Exit Function

error_handler:
        ShowError("Lee2dxf", Nothing, False)
    End Function

    ''' <summary>
    ''' Copies through the public setters, so the width normalization is applied again. Tabla is
    ''' assigned after Tipo so that a table name set directly carries over. Expedient data, Altitud,
    ''' Pendiente, Hijos, the cached NumSymbol and the original component fields are not copied;
    ''' RefCatOriginal is copied as its resolved string.
    ''' </summary>
    Public Function Clonar() As Parcelario
        Clonar = New Parcelario
        With Clonar
            .Tipo = mvarTipo
            .Tabla = mvarTabla
            .tipoParcela = mvarTipoParcela
            .mapa = mvarMapa
            .Delegacion = mvarDelegacion
            .Municipio = mvarMunicipio
            .shape = mvarShape
            .Masa = mvarMasa
            .Parcela = mvarParcela
            .Hoja = mvarHoja
            .Subparcela = mvarSubparcela
            .Constru = mvarConstru
            .Via = mvarVia
            .Numero = mvarNumero
            .Numerodup = mvarNumeroDup
            .CoorX = mvarCoorX
            .CoorY = mvarCoorY
            .Estado = Me.Estado
            .ParcelaOriginal = Me.ParcelaOriginal
            .RefCatOriginal = Me.RefCatOriginal
            .area = mvarShape.Area
        End With
    End Function

    Public Property shape() As CatObjects.Polygon
        Get
            shape = mvarShape
        End Get
        Set(ByVal Value As CatObjects.Polygon)
            mvarShape = Value
        End Set
    End Property

    ''' <summary>
    ''' Recreated empty on read if Nothing was assigned, so callers never receive Nothing.
    ''' </summary>
    Public Property Hijos() As CatObjects.Collection
        Get
            If mvarHijos Is Nothing Then
                mvarHijos = New CatObjects.Collection
            End If
            Hijos = mvarHijos
        End Get
        Set(ByVal Value As CatObjects.Collection)
            mvarHijos = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new point from CoorX and CoorY on each read, so changing the returned point does
    ''' not move the object.
    ''' </summary>
    Public ReadOnly Property Centroide() As CatObjects.Point
        Get
            Centroide = New CatObjects.Point() With {
                    .X = mvarCoorX,
                    .Y = mvarCoorY
                }
        End Get
    End Property

    ''' <summary>
    ''' Writing this does not change Tipo, and NumSymbol uses this value when it computes.
    ''' </summary>
    Public Property Tabla() As String
        Get
            Tabla = mvarTabla
        End Get
        Set(ByVal Value As String)
            mvarTabla = Value
        End Set
    End Property

End Class
