' Loads a municipality's parcel rows from a FINCA-family table and its FXCC document list from a
' stored procedure. It then keeps only the documents whose two cadastral reference parts match a
' loaded parcel. The table kind picks a suffix that modSigeca.EvaluaTipoTablas turns into
' procedure, delegation and schema values, and the procedure value chooses the source table and
' its optimizer index hint. Failures are logged through GenLog with codes from the ListaDeErrores
' enum, and the Boolean result tells the caller whether both ByRef tables hold usable data.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Imports System.Data.Common
Imports CatObjects
Imports CatMath
Imports ADSISearch.directorySearch
Imports LibCatastro
Partial Public Class validarFXCU1

    ''' <summary>
    ''' Returns True only after dtFincas holds the parcel query result and dtFXCC has been replaced
    ''' by the filtered copy; unsupported table kinds set both tables to Nothing and return False
    ''' without querying.
    ''' </summary>
    Public Function ObtieneFincasFXCC(ByRef dtFincas As DataTable, ByRef dtFXCC As DataTable, ByVal Municipio As String, ByVal Tabla As TipoTablas, Optional ByRef sw As StreamWriter = Nothing) As Boolean
        Try
            Dim strTabla As String
            Dim strTablaOrigen As String
            Dim Sql As String
            Dim dr As DataRow
            Dim txtDelegacion As String
            Dim txtProcedimiento As String
            Dim txtServicio As String
            Dim txtJerarquia As String
            Dim txtTablaOrigen As String
            Dim strPrefijoTabla As String
            Dim strSQL As String
            Dim strsufijo As String
            Dim strPrefijoEsquema As String
            Dim lineasControl As Integer
            strsufijo = ""
            ' Only the external-cadastre and SAUCE kinds are accepted; they map to the suffixes
            ' "E" and "X" passed to EvaluaTipoTablas.
            Select Case Tabla
                Case TipoTablas.ttTablaCatastroExterno
                    strsufijo = "E"
                Case TipoTablas.ttTablaSAUCE
                    strsufijo = "X"
                Case Else
                    dtFincas = Nothing
                    dtFXCC = Nothing
                    ObtieneFincasFXCC = False
                    Exit Function
            End Select
            ' Fills the procedure, delegation, service, hierarchy and schema-prefix strings by
            ' reference; only the procedure and delegation values are used below.
            Call modSigeca.EvaluaTipoTablas(0, strsufijo, txtProcedimiento, txtDelegacion, txtServicio, txtJerarquia, strPrefijoEsquema)
            ' The procedure value selects the table: for example "XYZ" yields the connector prefix
            ' & "XYZ_FINCA" with hint INDEX(XYZ_FINCA PK_XYZ_FINCA), while "DEF" reads plain FINCA
            ' with its primary-key index.
            If txtProcedimiento = "DEF" Then
                strTablaOrigen = G_Paquete.PrefijoODBCAlfaConnector & "FINCA"
                strPrefijoTabla = "/*+ INDEX(FINCA PK_FINCA) */"
            ElseIf txtProcedimiento = "AUXCAT" Then
                strPrefijoTabla = "/*+ INDEX(AUXCAT_FINCA_1) */"
                strTablaOrigen = G_Paquete.PrefijoODBCAlfaConnector & txtProcedimiento & "_FINCA"
            Else
                strPrefijoTabla = "/*+ INDEX(" & txtProcedimiento & "_FINCA  PK_" & txtProcedimiento & "_FINCA) */"
                strTablaOrigen = G_Paquete.PrefijoODBCAlfaConnector & txtProcedimiento & "_FINCA"
            End If
            ' Municipio and the delegation are concatenated unquoted, so both must be numeric
            ' text; rows whose movement type is 'B' are left out.
            strSQL = " WHERE Municipio = " & Municipio & " AND Delegacion = " & txtDelegacion & " and TIPO_MOVTO<>" & "'" & "B" & "'"
            ' nvl swaps nulls for 0 or a blank, so later code reads these defaults instead of
            ' DBNull in those columns.
            Sql = " SELECT " & strPrefijoTabla & " nvl(NUMERO_EXP,0) as numero_exp, Pcatastral1, Pcatastral2, nvl(Via, 0) Via, nvl(Numero, 0) Numero, " &
                  " nvl(resto_dir,' ') as resto_dir, nvl(Sup_solar, 0) Sup_solar, nvl(Sup_construida, 0) Sup_construida, " &
                  " nvl(Sup_sobre_rasante, 0) Sup_sobre_rasante, nvl(Sup_cubierta, 0) Sup_cubierta, " &
                  " nvl(aaponencia,0) aaponencia, nvl(calculo,0) as calculo, nvl(vuelo,' ') as vuelo," &
                  " tipo_movto, modificacion, desde, " &
                  " delegacion, municipio FROM " & strTablaOrigen & strSQL
            dtFincas = ejecutaQuery(Sql, G_Paquete.ODBCAlfaConnector, 0, False)
            If dtFincas Is Nothing Then
                If sw IsNot Nothing Then Call GenLog(sw, ListaDeErrores.ER_NoDatosOracle, "No existen datos en Oracle de la fincas del municipio: " & Municipio, "")
                ObtieneFincasFXCC = False : Exit Function
            End If
            ' Runs on the cartography connection with the package's delegation rather than the one
            ' from EvaluaTipoTablas, and the result set lands in dtFXCC.
            If EjecutaProcedimientoOracleNetDT(G_Paquete.ODBCCartoConnector, "SIGCA2_FXCC.LISTADOCUMENTOSMUNI", 2, 1, dtFXCC, G_Paquete.Delegacion, Municipio) Then
                If dtFXCC IsNot Nothing Then
                    ' Adds an empty Object column named BYTES; the Clone below carries it into the
                    ' result schema.
                    dtFXCC.Columns.Add("BYTES", Type.GetType("System.Object"))
                Else
                    If sw IsNot Nothing Then Call GenLog(sw, ListaDeErrores.ER_NoDatosOracle, "No existen datos en Oracle de los FXCC del municipio: " & Municipio, "")
                    ObtieneFincasFXCC = False : Exit Function
                End If
            End If
            Dim ResultFinca As DataTable = New DataTable
            ' Clone copies only the schema, so ResultFinca starts empty with the same columns as
            ' dtFXCC.
            ResultFinca = dtFXCC.Clone
            For Each fila As DataRow In dtFincas.Rows
                ' Filters on both reference parts quoted as text; a parcel with no document gives
                ' an empty array and adds nothing.
                Dim ODTF() As DataRow = dtFXCC.Select("PCATASTRAL1='" & fila("PCATASTRAL1") & "' AND PCATASTRAL2='" & fila("PCATASTRAL2") & "'")
                If ODTF.Length <> 0 Then
                    For i As Integer = 0 To ODTF.Length - 1
                        ' Each candidate is compared field by field with late-bound equality
                        ' before ImportRow copies it, so a document matching several parcel rows
                        ' is imported once for each of them.
                        If fila("PCATASTRAL1") = ODTF(i)("PCATASTRAL1") And fila("PCATASTRAL2") = ODTF(i)("PCATASTRAL2") Then
                            ResultFinca.ImportRow(ODTF(i))
                        End If
                    Next
                End If
            Next
            ' dtFXCC now holds only documents for parcels present in dtFincas, while dtFincas
            ' keeps every parcel, including those without documents.
            dtFXCC = ResultFinca
            ObtieneFincasFXCC = True
        Catch ex As Exception
            ' Any exception returns False and is logged when a writer is supplied, and the ByRef
            ' tables may be left partly assigned.
            If sw IsNot Nothing Then Call GenLog(sw, ListaDeErrores.ER_DePrograma, "Error obteniendo fincas y FXCC del municipio: " & Municipio & ". " & ex.Message, "")
            ObtieneFincasFXCC = False
        End Try
    End Function

    ''' <summary>
    ''' Groups a description, an error level from General and a counter into one log entry value.
    ''' </summary>
    Private Structure ArchivoLog
        Public Descripcion As String
        Public Nivel As General.LEVEL_ERROR
        Public contador As Integer
    End Structure

    ''' <summary>
    ''' These are the codes handed to GenLog: this method uses ER_NoDatosOracle for empty results
    ''' and ER_DePrograma for exceptions. Each value is explicit, so a code keeps its number even if
    ''' entries are reordered.
    ''' </summary>
    Public Enum ListaDeErrores As Integer
        ER_Informacion = 0
        ER_Sintaxis = 1
        ER_DePrograma = 2
        ER_UsuarioCancelo = 3
        ER_ExisteSde = 4
        ER_LecEscSde = 5
        ER_NoAreat = 6
        ER_NoExisteMapa = 7
        ER_GEOrreferencia = 8
        ER_Coordenadas = 9
        ER_RefCatEnFicheroAsc = 10
        ER_NumericoEnFicheroAsc = 11
        ER_AlfaNumEnFicheroAsc = 12
        ER_NoExpediente = 13
        ER_AlturasCU1 = 14
        ER_AperturaFichero = 15
        ER_CentroideSuperficie = 16
        ER_CentroideUso = 17
        ER_CentroideNoExiste = 18
        ER_LpNoExiste = 19
        ER_PrimitivaNoReconocida = 20
        ER_CapaNOexiste = 21
        ER_TextoLibreNoExiste = 22
        ER_CodigoLocalesNoNumerico = 23
        ER_NumUsosNoConcuerda = 24
        ER_UsoIncorrecto = 25
        ER_SuperficieRecinto = 26
        ER_FlechaViviendaNoExiste = 27
        ER_NumPlantasError = 28
        ER_SuperConstruNOconcuerda = 29
        ER_CentroideSinRecinto = 30
        ER_RecintoSinCentroide = 31
        ER_MalaEstructuraDirectorio = 32
        ER_Topologia = 33
        ER_FaltaFichero = 34
        ER_FinFichero = 35
        ER_Superposicion = 36
        ER_FileDemasiadoGrande = 37
        ER_FaltaFoto = 38
        ER_CreacionASC = 39
        ER_MarcarFXCCEnSIGECA = 40
        ER_SuperficieLocales = 41
        ER_IDPuerta = 42
        ER_NumeroEXPErroneo = 43
        ER_LEVE = 44
        ER_Pasillo = 45
        ER_noASC = 46
        ER_VariosRecintos = 47
        ER_CodigoLinea = 48
        ER_SubpaFueraParcela = 49
        ER_DirVacio = 50
        ER_FotoNoConformeANorma = 51
        ER_NoDatosOracle = 52
        ER_DescargaFXCCSede = 53
        ER_SuperficieASCYDXF = 54
        ER_FotoSinExif = 55
    End Enum

End Class
