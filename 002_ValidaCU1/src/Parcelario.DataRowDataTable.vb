' Loads one cadastral object (block, plot, sub-plot or building) from a DataRow by matching column
' captions, and builds an empty DataTable whose columns depend on that object's type. LeeDeDataRow
' sets mvarTipo from the table name, and GetDataTable and Rotulo both branch on it, so the row
' must be read before either is used. After reading, the reference values are copied into the
' *Original fields. Option Strict Off permits the implicit conversions and the late-bound .X/.Y
' calls used below.
Option Strict Off
Option Explicit On

Imports CatObjects
Imports CatObjects.declaresSDE
Imports System.Data.OleDb


Partial Public Class Parcelario

    'Referencia Catastral

    Public Sub LeeDeDataRow(ByVal nTabla As String, ByRef DataRow As DataRow)

        ' Any exception while reading goes to ShowError. Fields set before the failing column keep
        ' their new values, and the *Original snapshot is not taken.
        Try

            ' Only these five are cleared, so a row without SHAPE or NUMSYMBOL doesn't inherit
            ' them. Every other field keeps its previous value when its column is absent.
            mvarNumSymbol = 0
            mvarShape = Nothing
            mvarlShape = Nothing
            mvarCoorX = 0
            mvarCoorY = 0

            ' For example, " parcela " becomes "PARCELA", which gives TiposObjetos.Parcela. A name
            ' outside the four cases leaves mvarTipo unchanged.
            mvarTabla = UCase(Trim(nTabla))
            Select Case mvarTabla
                Case "MASA"
                    mvarTipo = TiposObjetos.Masa
                Case "PARCELA"
                    mvarTipo = TiposObjetos.Parcela
                Case "SUBPARCE"
                    mvarTipo = TiposObjetos.Subparcela
                Case "CONSTRU"
                    mvarTipo = TiposObjetos.Construccion
            End Select

            Dim DataColumn As DataColumn
            Dim Encontrado As Boolean
            Encontrado = False
            ' Columns are matched by caption in upper case, and column order decides some outcomes
            ' (FeatureID, coordinates).
            For Each DataColumn In DataRow.Table.Columns
                Select Case UCase(DataColumn.Caption)
                    ' FEATUREID wins over NINTERNO. If NINTERNO comes first it is read and later
                    ' overwritten. Once FEATUREID has been seen, any later NINTERNO is skipped.
                    Case "NINTERNO", "FEATUREID"
                        If UCase(DataColumn.Caption) = "FEATUREID" Then
                            Encontrado = True
                        End If
                        If UCase(DataColumn.Caption) = "FEATUREID" Or Not Encontrado Then mvarFeatureID = DataRow(DataColumn.Caption)
                    Case "MAPA" : mvarMapa = DataRow(DataColumn)
                    Case "VPD" : mvarVpd = DataRow(DataColumn)
                    Case "DELEGACIO" : mvarDelegacion = nvl(DataRow(DataColumn), 0)
                    Case "MUNICIPIO"
                        Dim Municipio As String
                        Municipio = nvl(DataRow(DataColumn), "")
                        ' An empty municipality string becomes 0.
                        mvarMunicipio = IIf(Municipio = "", 0, Municipio)
                    Case "SHAPE"
                        ' A polygon is stored as the shape. A point only supplies coordinates and
                        ' leaves mvarShape as Nothing. Any other geometry sets neither.
                        If TypeOf DataRow(DataColumn.Caption) Is _
                            Polygon Then
                            mvarShape = DataRow(DataColumn.Caption)
                        ElseIf TypeOf DataRow(DataColumn.Caption) Is _
                            Point Then
                            mvarCoorX = DataRow(DataColumn).X
                            mvarCoorY = DataRow(DataColumn).Y
                        End If
                    Case "TIPO" : mvarTipoParcela = nvl(DataRow(DataColumn), "")
                    Case "HOJA"
                        ' DBNull becomes a single space, which is kept untrimmed. Other values are
                        ' trimmed, so " 12345 " becomes "12345".
                        mvarHoja = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), " ", DataRow(DataColumn))
                        If mvarHoja <> " " Then mvarHoja = Trim(mvarHoja)
                    Case "MASA"
                        mvarMasa = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), " ", DataRow(DataColumn))
                        If mvarMasa <> " " Then mvarMasa = Trim(mvarMasa)
                    Case "VIA"
                        ' VIA and NUMERO fall back to 0 on DBNull, which is safe with IIf because
                        ' both branches are plain reads.
                        mvarVia = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), 0, DataRow(DataColumn))
                    Case "NUMERO"
                        mvarNumero = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), 0, DataRow(DataColumn))
                    Case "NUMERODUP"
                        ' NUMERODUP falls back to one space and, unlike HOJA or MASA, is never
                        ' trimmed.
                        mvarNumeroDup = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), " ", DataRow(DataColumn))
                    Case "NUM_EXP"
                        mvarNumero_exp = nvl(DataRow(DataColumn), 0)
                    Case "CONTROL"
                        mvarControl_exp = nvl(DataRow(DataColumn), 0)
                    Case "EJERCICIO"
                        mvarEjercicio_exp = nvl(DataRow(DataColumn), 0)
                    Case "PARCELA"
                        mvarParcela = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), " ", DataRow(DataColumn))
                        If mvarParcela <> " " Then mvarParcela = Trim(mvarParcela)
                    Case "SUBPARCE", "SUBPARCELA"
                        ' Both caption spellings are accepted. DBNull gives the untrimmed default
                        ' of three spaces followed by 0.
                        mvarSubparcela = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), "   0", DataRow(DataColumn))
                    Case "CONSTRU"
                        ' A missing building code is marked with "?".
                        mvarConstru = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), "?", DataRow(DataColumn))
                    ' These assignments and the SHAPE point case write the same fields, so
                    ' whichever column comes later in the row wins.
                    Case "COORX" : mvarCoorX = DataRow(DataColumn)
                    Case "COORY" : mvarCoorY = DataRow(DataColumn)
                    Case "NUMSYMBOL" : mvarNumSymbol = DataRow(DataColumn)
                    Case "FECHAALTA" : mvarFechaAlta = DataRow(DataColumn)
                    Case "FECHABAJA" : mvarFechaBaja = DataRow(DataColumn)
                    ' Area is assigned through CampoArea rather than a field.
                    Case "AREA" : CampoArea = DataRow(DataColumn)
                    Case "ALTITUD"
                        mvarAltitud = IIf(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), 0, DataRow(DataColumn))
                    Case "PENDIENTE"
                        ' If rather than IIf, because IIf would evaluate Math.Round on a DBNull
                        ' value and throw. Math.Round keeps two decimals and rounds halves to
                        ' even.
                        mvarPendiente = If(System.DBNull.Value.Equals( _
                            DataRow(DataColumn)), 0, Math.Round(DataRow(DataColumn), 2))
                    ' The thematic value is kept in Tag.
                    Case "TEMATICO" : Tag = DataRow(DataColumn)
                End Select
            Next

            'Inicializar Referencia Catastral
            mvarRefCatOriginal = ""
            ' Delegacion and Municipio are read through their properties; the local Municipio
            ' inside the loop is out of scope here. mvarRefCatOriginal is reset to empty.
            mvarDelOriginal = Delegacion
            mvarMunOriginal = Municipio
            mvarHojaOriginal = mvarHoja
            mvarMasaOriginal = mvarMasa
            mvarParcelaOriginal = mvarParcela
            mvarSubParcelaOriginal = mvarSubparcela
            mvarConstruOriginal = mvarConstru
            mvarViaOriginal = mvarVia
            mvarNumeroOriginal = mvarNumero
            mvarNumeroDupOriginal = mvarNumeroDup

        Catch ex As Exception
            ' Errors are reported under this method's name instead of being rethrown.
            ShowError("LeeDeDataRow", ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty table whose columns match the captions LeeDeDataRow reads, plus HECTAREA,
    ''' OBJETO, PCAT1, PCAT2, LONMASA and LONPARCELA, which it ignores. The optional list recognises
    ''' only TEMATICO (any case), which becomes the first column; other entries are ignored.
    ''' </summary>
    Function GetDataTable(Optional ByVal ListaNuevosCampos As Collection = Nothing) As DataTable


        Dim DataTable As DataTable
        Dim Campo As Object
        DataTable = New DataTable
        If Not ListaNuevosCampos Is Nothing Then
            For Each Campo In ListaNuevosCampos
                Select Case UCase(Campo)
                    Case "TEMATICO"
                        DataTable.Columns.Add("TEMATICO", Type.GetType("System.String"))
                End Select
            Next
        End If
        DataTable.Columns.Add("DELEGACIO", Type.GetType("System.Int32"))
        DataTable.Columns.Add("MUNICIPIO", Type.GetType("System.Int32"))
        DataTable.Columns.Add("MAPA", Type.GetType("System.Int32"))
        DataTable.Columns.Add("VPD", Type.GetType("System.Int32"))
        DataTable.Columns.Add("TIPO", Type.GetType("System.String"))
        ' The DataTable enforces MaxLength, so storing a longer string in TIPO, HOJA, PARCELA,
        ' NUMERODUP, SUBPARCE or CONSTRU throws.
        DataTable.Columns("TIPO").MaxLength = 1

        DataTable.Columns.Add("HOJA", Type.GetType("System.String"))
        DataTable.Columns("HOJA").MaxLength = 7
        DataTable.Columns.Add("MASA", Type.GetType("System.String"))
        ' A block (Masa) table has no PARCELA or LONPARCELA. Any other type, including one left
        ' unset, gets both.
        If mvarTipo <> TiposObjetos.Masa Then
            DataTable.Columns.Add("PARCELA", Type.GetType("System.String"))
            DataTable.Columns("PARCELA").MaxLength = 5
        End If
        ' Only plots carry the street address columns VIA, NUMERO and NUMERODUP.
        If mvarTipo = TiposObjetos.Parcela Then
            DataTable.Columns.Add("VIA", Type.GetType("System.Int32"))
            DataTable.Columns.Add("NUMERO", Type.GetType("System.Int32"))
            DataTable.Columns.Add("NUMERODUP", Type.GetType("System.String"))
            DataTable.Columns("NUMERODUP").MaxLength = 1
        End If
        If mvarTipo = TiposObjetos.Subparcela Then
            DataTable.Columns.Add("SUBPARCE", Type.GetType("System.String"))
            ' SUBPARCE and CONSTRU share the same length limit, G_LongitudConstru.
            DataTable.Columns("SUBPARCE").MaxLength = G_LongitudConstru
        End If
        If mvarTipo = TiposObjetos.Construccion Then
            DataTable.Columns.Add("CONSTRU", Type.GetType("System.String"))
            DataTable.Columns("CONSTRU").MaxLength = G_LongitudConstru
        End If
        DataTable.Columns.Add("COORX", Type.GetType("System.Double"))
        DataTable.Columns.Add("COORY", Type.GetType("System.Double"))
        DataTable.Columns.Add("AREA", Type.GetType("System.Double"))
        DataTable.Columns.Add("HECTAREA", Type.GetType("System.Double"))
        ' ALTITUD and PENDIENTE exist only for sub-plots, matching the values LeeDeDataRow reads.
        If mvarTipo = TiposObjetos.Subparcela Then
            DataTable.Columns.Add("ALTITUD", Type.GetType("System.Int32"))
            DataTable.Columns.Add("PENDIENTE", Type.GetType("System.Double"))
        End If
        DataTable.Columns.Add("FECHAALTA", Type.GetType("System.Int32"))
        DataTable.Columns.Add("FECHABAJA", Type.GetType("System.Int32"))
        DataTable.Columns.Add("NUM_EXP", Type.GetType("System.Int32"))
        DataTable.Columns.Add("CONTROL", Type.GetType("System.Int32"))
        DataTable.Columns.Add("EJERCICIO", Type.GetType("System.Int32"))

        ' OBJETO is typed Object so it can hold any value.
        DataTable.Columns.Add("OBJETO", Type.GetType("System.Object"))
        DataTable.Columns.Add("NINTERNO", Type.GetType("System.Int32"))
        DataTable.Columns.Add("PCAT1", Type.GetType("System.String"))
        DataTable.Columns.Add("PCAT2", Type.GetType("System.String"))
        DataTable.Columns.Add("LONMASA", Type.GetType("System.Int32"))
        If mvarTipo <> TiposObjetos.Masa Then DataTable.Columns.Add("LONPARCELA", Type.GetType("System.Int32"))

        GetDataTable = DataTable

    End Function

    Public Property FeatureID() As Integer
        Get
            ' The getter returns 0 through nvl when no feature id has been read.
            FeatureID = nvl(mvarFeatureID, 0)
        End Get
        Set(ByVal Value As Integer)
            mvarFeatureID = Value

        End Set
    End Property

    ''' <summary>
    ''' Returns the code for the object's own level: MASA for a block, PARCELA for a plot, and so
    ''' on. For an unmatched type, ret stays Nothing.
    ''' </summary>
    Public ReadOnly Property Rotulo() As String
        Get
            Dim ret As String

            Select Case mvarTipo
                Case TiposObjetos.Masa
                    ret = mvarMasa
                Case TiposObjetos.Parcela
                    ret = mvarParcela
                Case TiposObjetos.Subparcela
                    ret = mvarSubparcela
                Case TiposObjetos.Construccion
                    ret = mvarConstru
            End Select

            Rotulo = ret

        End Get
    End Property

    ''' <summary>
    ''' Plain storage with no checks; LeeDeDataRow resets it to Nothing before reading a row.
    ''' </summary>
    Public Property lShape() As Object
        Get

            lShape = mvarlShape

        End Get
        Set(ByVal Value As Object)
            mvarlShape = Value

        End Set
    End Property

End Class
