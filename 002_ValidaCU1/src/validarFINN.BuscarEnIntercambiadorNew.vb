' Lets the user pick parcels recorded in the INTERCAMBIO_CATASTRO table and defines the in-memory
' tables and error records the validator works with. The user is chosen first in a single-select
' dialog, then that user's rows are shown in a multi-select dialog, and each chosen row becomes
' one 14-character reference built from PCATASTRAL1 and PCATASTRAL2. During XML schema validation,
' each schema error is logged as fatal against the file path and the shared ValidaXML flag is set
' to False. The constructor creates every table with string columns that have a maximum length and
' default to "", so later code can add empty rows and fill them field by field.
Imports System.IO
Imports System.Data
Imports CatFinn = BasesFINN.FINN
Imports CatString = Utilidades.CadenasConstantes
Imports System.Xml
Imports System.Xml.Schema


Partial Public Class validarFINN


    ''' <summary>
    ''' One log entry, pairing a message text with its error level.
    ''' </summary>
    Private Structure ArchivoLog
        Dim Descripcion As String
        Dim Nivel As General.LEVEL_ERROR
    End Structure
    ''' <summary>
    ''' VB arrays are declared by upper bound, so this holds 186 entries, indices 0 to 185.
    ''' </summary>
    Dim listaErrores(185) As ArchivoLog

    ''' <summary>
    ''' Same size as listaErrores: 186 entries, indices 0 to 185.
    ''' </summary>
    Dim ListaErroresTotales(185) As ArchivoLog


    ''' <summary>
    ''' Returns a one-column table of parcel references, or Nothing if the user cancels the first
    ''' dialog, the chosen user has no rows, or an error occurs before the result table is created.
    ''' An error after that returns the rows added so far.
    ''' </summary>
    Private Function BuscarEnIntercambiador() As DataTable
        Dim odtResultado As DataTable
        Try
            Dim sSQL As String
            Dim sNombreTabla As String
            Dim dtResultados As DataTable
            Dim fBuscadorRC As frmSeleccionarUno
            Dim sCodigoPath As String
            ' The table gets the SIT. schema prefix only for these three data source names,
            ' compared in upper case. For any other source the table name is used unqualified.
            If UCase(G_Paquete.ODBCAlfaConnector.datasource) = "BDN_TIZONA" Or UCase(G_Paquete.ODBCAlfaConnector.datasource) = "BDN_RAC_TIZONA" Or UCase(G_Paquete.ODBCAlfaConnector.datasource) = "BDN_COLADA" Then
                sNombreTabla = "SIT."
            Else
                sNombreTabla = ""
            End If
            ' Only users with a change in the last ten days are offered. AddDays(-10) keeps
            ' the current time of day, so the cutoff is exactly 10×24 hours back. The date is
            ' written as yyyymmddhhmiss and read with an explicit to_date format, so the literal
            ' does not depend on regional or session settings.
            sSQL = "Select DISTINCT USUARIO from " & sNombreTabla & "INTERCAMBIO_CATASTRO where MODIFICACION > to_date('" & Date.Now.AddDays(-10).ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) & "','YYYYMMDDHH24MISS')"
            dtResultados = New DataTable
            ' The first query gives one row per distinct user. That table is the only list the
            ' first dialog offers.
            dtResultados = modRutinasOracle.ejecutaQuery(sSQL, G_Paquete.ODBCAlfaConnector, 0, False)
            fBuscadorRC = New frmSeleccionarUno()
            fBuscadorRC.Text = "Usuarios con parcelas en el PortaParcelas"
            fBuscadorRC.setRecordSet(dtResultados)
            fBuscadorRC.CampoBusqueda = "USUARIO"
            fBuscadorRC.MultiSelect = False
            ' The dialog is modal, so the code below runs only after the user closes it. DoEvents
            ' then handles pending window messages, such as repainting, before the next query.
            fBuscadorRC.ShowDialog()
            System.Windows.Forms.Application.DoEvents()
            ' Cancelling the first dialog leaves RegistroSeleccionado as Nothing. Exit Try then
            ' jumps past End Try, and the function returns Nothing because odtResultado was never
            ' assigned.
            If fBuscadorRC.RegistroSeleccionado IsNot Nothing Then
                ' MultiSelect is False, so the first row of the selection is the chosen user.
                sCodigoPath = fBuscadorRC.RegistroSeleccionado.Rows(0).Item("usuario")
            Else
                Exit Try
            End If
            ' Doubling each single quote keeps the name a valid SQL literal. For example, O'NEIL
            ' becomes O''NEIL inside the quotes.
            sCodigoPath = sCodigoPath.Replace("'", "''")
            ' A user's rows may be stored under the plain name or with the OPS$ prefix. For ABC,
            ' rows with USUARIO ABC or OPS$ABC both match.
            sSQL = "Select * from " & sNombreTabla & "INTERCAMBIO_CATASTRO where (USUARIO = '" & sCodigoPath & "' or usuario ='OPS$" & sCodigoPath & "')"
            dtResultados = New DataTable
            dtResultados = modRutinasOracle.ejecutaQuery(sSQL, G_Paquete.ODBCAlfaConnector, 0, False)
            ' No matching rows shows a notice and returns Nothing, because the result table is
            ' only created further down.
            If dtResultados.Rows.Count = 0 Then
                MessageBox.Show("No hay parcelas en el PortaParcelas", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Try
            End If
            ' A fresh dialog instance is used for the parcel list, so no state from the user
            ' dialog carries over.
            fBuscadorRC = New frmSeleccionarUno()
            fBuscadorRC.Text = "Parcelas en el PortaParcelas"
            fBuscadorRC.setRecordSet(dtResultados)
            fBuscadorRC.CampoBusqueda = "Modificacion"
            fBuscadorRC.MultiSelect = True
            ' The grid is bound before the dialog opens, and the loop below reads the rows the
            ' user selected after the dialog closes.
            fBuscadorRC.dgvGrid.DataSource = fBuscadorRC.RegistroSeleccionado
            odtResultado = New DataTable
            ' 14 is the length of PCATASTRAL1 plus PCATASTRAL2 (7 + 7 in this class's tables). A
            ' longer value makes the assignment throw, which the Catch below handles.
            odtResultado.Columns.Add("REFCATASTRAL", Type.GetType("System.String")).MaxLength = 14
            fBuscadorRC.ShowDialog()
            System.Windows.Forms.Application.DoEvents()
            ' Cancelling this dialog returns the empty result table rather than Nothing.
            If fBuscadorRC.RegistroSeleccionado IsNot Nothing Then
                Dim sUnaRC, sOtraRC As String
                Dim iLineaActual As Integer
                ' The loop reads only the rows the user selected, which Aceptar copies into
                ' RegistroSeleccionado with the columns of the grid's table.
                For Each drParcela As DataRow In fBuscadorRC.RegistroSeleccionado.Rows
                    ' A DBNull in either column fails the conversion to String, which ends the
                    ' loop through the Catch.
                    sUnaRC = drParcela("PCATASTRAL1")
                    sOtraRC = drParcela("PCATASTRAL2")

                    odtResultado.Rows.Add()
                    iLineaActual = odtResultado.Rows.Count - 1
                    ' The column was added as REFCATASTRAL. DataTable column lookup by name falls
                    ' back to a case-insensitive match, so this finds it. Example: 1234567 and
                    ' AB1234C give 1234567AB1234C.
                    odtResultado.Rows(iLineaActual).Item("RefCatastral") = sUnaRC & sOtraRC

                Next
            End If
            ' Reached only on the normal path. Both early exits and the Catch skip this line.
            fBuscadorRC.Dispose()
        Catch ex As Exception
            ' The error is reported through ShowError, and the function still returns whatever
            ' odtResultado holds at that point.
            ShowError("BuscarEnIntercambiador", ex, False)
        End Try
        ' The caller must handle three results: Nothing, an empty table, or a table with one row
        ' per selected parcel.
        Return odtResultado

    End Function

    ''' <summary>
    ''' Callback for XML schema validation. Only errors are recorded, and warnings pass without
    ''' effect.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        Select Case e.Severity
            Case XmlSeverityType.Error
                erroreshtml.insertaLinea(General.LEVEL_ERROR.LEVEL_FATAL, "Document Parse Error:" & vbCrLf & e.Message, sender.BaseURI.replace("file:///", "").replace("/", "\"))
                ' The class-level ValidaXML flag is only ever set to False here. Once an error is
                ' seen, it stays False for the rest of the validation.
                ValidaXML = False
            ' Warnings are matched but deliberately produce no log line and leave ValidaXML
            ' unchanged.
            Case XmlSeverityType.Warning
        End Select
    End Sub

    ''' <summary>
    ''' Builds the empty schema of every working table. Columns are added by name in a fixed order,
    ''' which also fixes their index positions.
    ''' </summary>
    Public Sub New()
        ' Every table below uses String columns only, including dates, areas and counts, and each
        ' has an explicit MaxLength. Setting a longer value throws an ArgumentException.
        mvarExpedientes = New DataTable
        With mvarExpedientes
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("TIPOEXP", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("NUMURBANA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("NUMRUSTICA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("NUMESPECIALES", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("TIPOINTER", Type.GetType("System.String")).MaxLength = 1
            ' A default of "" gives rows created with Rows.Add() empty strings instead of DBNull.
            ' Code can then read and concatenate any field without null checks.
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With


        ' Parcel tables share the key columns DELEGACION, MUNICIPIO, PCATASTRAL1, PCATASTRAL2, and
        ' most also share NUMORDEN and EXPCATASTRAL. This lets rows from different tables be
        ' matched on the same values.
        mvarBienesInmuebles = New DataTable
        With mvarBienesInmuebles
            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            ' PCATASTRAL1 and PCATASTRAL2 are 7 characters each, matching the 14-character
            ' reference that BuscarEnIntercambiador builds.
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("PARTICIPACION", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("NUMEROFIJO", Type.GetType("System.String")).MaxLength = 8
            .Columns.Add("MUNFISCAL", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("NOMBREMUN", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("NOMBREVIA", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("CODVIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("VALORACIONPM", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("ANNOPM", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next

        End With

        ' Unlike the parcel tables, municipality rows are keyed by DELEMEH and MUNICIPIO and also
        ' carry the source file name.
        mvarMunicipios = New DataTable
        With mvarMunicipios
            .Columns.Add("DELEMEH", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("GERENCIA", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PROVINCIAINE", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIOINE", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("HORA", Type.GetType("System.String")).MaxLength = 8
            .Columns.Add("ENTIDADGEN", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("SOURCEFILE", Type.GetType("System.String")).MaxLength = 30
            ' The length of DESC comes from the constant NUM_MAX_ERRORES rather than a literal.
            .Columns.Add("DESC", Type.GetType("System.String")).MaxLength = NUM_MAX_ERRORES
            .Columns.Add("NOMBREFILE", Type.GetType("System.String")).MaxLength = 21
            .Columns.Add("CODENTIDAD", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next

        End With
        ' The widest table, holding address, surface, alteration, payment and holder fields. Only
        ' DESCALTERACION allows up to 200 characters.
        mvarFincas = New DataTable
        With mvarFincas
            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("DISTCENSAL", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("CODENTIDADMENOR", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("CODVIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("TIPOVIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("NOMVIA", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("PRNUMEVIA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("PRLETRA", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("SENUMVIA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("SELETRA", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("KM", Type.GetType("System.String")).MaxLength = 6
            .Columns.Add("BLOQUE", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("TEXTODIRECCION", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("CP", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("SUPSOLAR", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("SUPCONSTRUTOTAL", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUPSOBRERA", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUPBAJORA", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUPCUEBIERTA", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("ANOPONENCIA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("CODIGOFORMA", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MODREPARTO", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("HAYFXCU1", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("DESCALTERACION", Type.GetType("System.String")).MaxLength = 200
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("ANOEXP", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("HAYALTERACION", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("MOTIVOMOD", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("FECHAMOV", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("FECHAALTERACION", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("NUMAUTOLIQ", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("IMPORTE", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("FECHAINGRESO", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("BANCOENTIDAD", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("BANCOSUCURSAL", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("NIFTITULAR", Type.GetType("System.String")).MaxLength = 8
            .Columns.Add("CARACCONTROL", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("APELLNOMBRE", Type.GetType("System.String")).MaxLength = 60
            .Columns.Add("NUMUNIDADES", Type.GetType("System.String")).MaxLength = 6
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next

        End With

        ' Land rows add frontage, surface and correction-coefficient fields to the common parcel
        ' key.
        mvarSuelo = New DataTable

        With mvarSuelo
            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("LONGFACHADA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("TIPOFACHADA", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("SUPSUELO", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("FONDOMETROS", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("CODVIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("CODTRAMOPONENCIA", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("TIPOVALOR", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("NUMFACHADAS", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("COEFCORRECTOR", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("VALORCOEFCORR", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next

        End With

        ' Unit rows carry the parcel key plus MODALIDADREPARTO and COEF_CONSERVACION.
        mvarUniConstru = New DataTable
        With mvarUniConstru

            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("MODALIDADREPARTO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("COEF_CONSERVACION", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With


        ' NUMORDENBIEN sits beside NUMORDEN here, so a construction row carries both order
        ' numbers.
        mvarConstru = New DataTable
        With mvarConstru

            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("NUMORDENBIEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            ' FECHA allows 20 characters in this table, while the other tables limit it to 10.
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 20
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("ESCALERA", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("PLANTA", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PUERTA", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("DESTINO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("TIPOLOGIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("USO", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("CATEGORIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("SUPTOTAL", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUPPORCHES", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUPCONSTRU", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("MODALIDADREPARTO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("VALOR", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("TIPOREFORMA", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("ANOREFORMA", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With

        ' Charge rows use exactly the same column names, lengths and order as mvarBienesInmuebles.
        mvarCargos = New DataTable
        With mvarCargos

            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("PARTICIPACION", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("NUMEROFIJO", Type.GetType("System.String")).MaxLength = 8
            .Columns.Add("MUNFISCAL", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("NOMBREMUN", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("NOMBREVIA", Type.GetType("System.String")).MaxLength = 25
            .Columns.Add("CODVIA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("VALORACIONPM", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("ANNOPM", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With

        ' Here CODENTIORIGEN comes before NUMORDENCONSTRU. mvarLocales has the same columns in the
        ' opposite order, so access by index differs between the two tables.
        mvarReparto = New DataTable
        With mvarReparto

            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("NUMORDENCONSTRU", Type.GetType("System.String")).MaxLength = 4
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With

        mvarLocales = New DataTable
        With mvarLocales

            .Columns.Add("DELEGACION", Type.GetType("System.String")).MaxLength = 2
            .Columns.Add("MUNICIPIO", Type.GetType("System.String")).MaxLength = 3
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("NUMORDEN", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("EXPCATASTRAL", Type.GetType("System.String")).MaxLength = 13
            .Columns.Add("FECHA", Type.GetType("System.String")).MaxLength = 10
            .Columns.Add("TIPOMOV", Type.GetType("System.String")).MaxLength = 1
            ' NUMORDENCONSTRU precedes CODENTIORIGEN here, the reverse of mvarReparto.
            .Columns.Add("NUMORDENCONSTRU", Type.GetType("System.String")).MaxLength = 4
            .Columns.Add("CODENTIORIGEN", Type.GetType("System.String")).MaxLength = 3
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With

        ' Subparcel rows have no DELEGACION or MUNICIPIO. They are tied to a parcel only by
        ' PCATASTRAL1 and PCATASTRAL2.
        mvarSubparcela = New DataTable
        With mvarSubparcela
            .Columns.Add("PCATASTRAL1", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("PCATASTRAL2", Type.GetType("System.String")).MaxLength = 7
            .Columns.Add("SUBPARCELA", Type.GetType("System.String")).MaxLength = 5
            .Columns.Add("SUPERFICIE", Type.GetType("System.String")).MaxLength = 10
            For Each columna As DataColumn In .Columns
                columna.DefaultValue = ""
            Next
        End With


    End Sub

End Class
