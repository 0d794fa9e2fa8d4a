' Writes records out as a shape-file set: .SHP geometry, .SHX index and .DBF attributes, plus a
' .prj in one overload. The same module also finds child windows by title and pins forms on
' screen, and it attaches files to SINOI incidents and sends mail through database packages. Each
' SalvarComoShapeFile overload first builds the DBF field list in FicheroDBASE.Fields and deletes
' old output files. It then opens both writers and writes one geometry and one attribute row per
' record. The mail functions resolve user names to addresses through DireccionCorreoUsuario, which
' keeps a one-entry cache in two module fields.
Imports System.IO
Imports CatObjects
Imports ValidaCU1.modFileSystem
Imports System.Data
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modRutinasOracle
Imports ValidaCU1.modTrazas
Imports ValidaCU1.modConversiones
Imports ValidaCU1.modCatObjects
Imports ValidaCU1.modContabilidad
Imports ValidaCU1.LibCatastro
Partial Public Module Accesorios

    Private contadorAuxiliar As Integer

    ''' <summary>
    ''' Exports a CatObjects recordset. It returns True only after both files are closed, and False
    ''' on cancel, on a repeated FEATUREID, on a failed structure copy or on any exception.
    ''' </summary>
    Public Function SalvarComoShapeFile(NombreTabla As String, Recset As CatObjects.RecordSet, NombreFichero As String, Optional conFeautureID As Boolean = False,
                                        Optional lTipoShape As Integer = 0) As Boolean
        Dim FicheroSHP As New ficheroShapes
        Dim FicheroDBASE As New FicheroDBASE
        Try
            Dim NombreSinExtensionFichero As String = NoExten(NombreFichero)

            Dim ColCampos As Collection = FicheroDBASE.Fields

            Dim CampoCat As Field
            Dim NinternoAnterior As Integer

            ' With a table name, the DBF fields are copied from that table's structure. Without
            ' one, they are derived column by column from the recordset's own TableDesc.
            If NombreTabla <> "" Then
                If Not CopiaEstructura(NombreTabla, ColCampos, conFeautureID) Then
                    SalvarComoShapeFile = False
                    Exit Function
                End If
            Else
                Dim TableDesc1 As TableDesc = Recset.TableDesc
                Dim lCampos As Integer
                Dim CampoSHP As dBASEField

                For lCampos = 0 To TableDesc1.FieldCount - 1
                    CampoSHP = New dBASEField

                    CampoSHP.FieldName = TableDesc1.FieldName(lCampos)
                    ' Byte and long columns become numeric "N", booleans "L" and dates "D".
                    ' Strings and every other type become character "C".
                    Select Case TableDesc1.FieldType(lCampos)
                        Case FieldTypeConstants.GEN_BYTE : CampoSHP.FieldType = "N"
                        Case FieldTypeConstants.GEN_LONG : CampoSHP.FieldType = "N"
                        Case FieldTypeConstants.GEN_STR : CampoSHP.FieldType = "C"
                        Case FieldTypeConstants.GEN_BOOL : CampoSHP.FieldType = "L"
                        Case FieldTypeConstants.GEN_DATE : CampoSHP.FieldType = "D"
                        Case Else : CampoSHP.FieldType = "C"
                    End Select

                    CampoSHP.Fieldlen = TableDesc1.FieldLength(lCampos)
                    'de los 3 siguientes el segundo y el tercero estan por si hubiera cambios 
                    'en el proyecto de INSPIRE
                    If TableDesc1.FieldType(lCampos) = FieldTypeConstants.GEN_LONG Then
                        ' Decimals apply only to long columns. For example, a long column named "
                        ' coorx " trims and uppercases to COORX and gets 2 decimals. A long column
                        ' named PESO takes its FieldScale, and any non-long column gets 0.
                        Select Case UCase(Trim(CampoSHP.FieldName))
                            Case "COORX", "COORY", "AREA"
                                CampoSHP.FieldDec = 2
                            Case Else
                                CampoSHP.FieldDec = TableDesc1.FieldScale(lCampos)
                        End Select
                    Else
                        CampoSHP.FieldDec = 0
                    End If
                    ' The field is keyed by its column name, which is how the record loop below
                    ' finds the DBF field for each recordset field.
                    ColCampos.Add(CampoSHP, TableDesc1.FieldName(lCampos), "")
                Next

            End If
            ' An extra character field TEMATICO is added only when the PARCELARIO layer has a
            ' thematic renderer whose drawing table matches NombreTabla, ignoring case. In the
            ' loop below, it is written only by a recordset column with that same name.
            If Not G_Paquete Is Nothing Then
                Dim RendTem As RendTematico
                If TypeOf G_Paquete.Capas("PARCELARIO").Renderer Is RendTematico Then
                    RendTem = G_Paquete.Capas("PARCELARIO").Renderer
                    If UCase(NombreTabla) = UCase(RendTem.TablaDibujo) Then
                        Dim CampoTem As New dBASEField
                        CampoTem.FieldName = "TEMATICO"
                        CampoTem.FieldType = "C"
                        ' Numeric and date thematic values get a fixed width of 10. Other types
                        ' use the renderer's own value length.
                        If RendTem.CampoValorTipo = "N" Or RendTem.CampoValorTipo = "D" Then
                            CampoTem.Fieldlen = 10
                        Else
                            CampoTem.Fieldlen = RendTem.CampoValorLongitud
                        End If
                        CampoTem.FieldDec = 0
                        CampoTem.Value = Space(10)
                        ColCampos.Add(CampoTem, "TEMATICO", "")
                        CampoTem = Nothing
                    End If
                    RendTem = Nothing
                End If
            End If
            ' Old files are removed before writing, including the .SBN/.SBX pair, so that no
            ' spatial index from an earlier export is left beside the new files. A failed delete
            ' is reported, and the export continues.
            Try
                BorraFichero(NombreSinExtensionFichero & ".DBF", "")
                BorraFichero(NombreSinExtensionFichero & ".SBN", "")
                BorraFichero(NombreSinExtensionFichero & ".SBX", "")
                BorraFichero(NombreSinExtensionFichero & ".SHP", "")
                BorraFichero(NombreSinExtensionFichero & ".SHX", "")
            Catch ex As Exception
                ShowError("SalvarDtComoShapeFile_BorraFichero", ex, True)
            End Try
            ' Both writers take the path without its extension plus their own extension. The DBF
            ' is opened only after the field list above is complete.
            FicheroSHP.NombreFicheroShapes = NombreSinExtensionFichero & ".SHP"
            FicheroSHP.NombreFicheroIndex = NombreSinExtensionFichero & ".SHX"
            FicheroSHP.TipoShape = lTipoShape
            FicheroSHP.AbrirFicheroEscritura()
            FicheroDBASE.NombreFichero = NombreSinExtensionFichero & ".DBF"
            FicheroDBASE.AbrirFicheroEscritura()

            ' NinternoAnterior holds the previous FEATUREID. If two records in a row carry the same
            ' FEATUREID, the export stops and returns False. Because it starts at 0, a first
            ' FEATUREID of 0 stops it as well.
            NinternoAnterior = 0
            While Not Recset.EOF
                ' Cancelling closes the files and leaves the function with its default result,
                ' False.
                If frmPaciencia.G_Cancelar Then
                    CerrarSinError(FicheroSHP, FicheroDBASE)
                    Exit Function
                End If
                Dim VarshapeAttach As Object, NInterno As Integer
                VarshapeAttach = Nothing
                ' Fields are routed by name, ignoring case. SHAPE supplies the geometry, FEATUREID
                ' goes to the NINTERNO field only when conFeautureID is set, and every other field
                ' is copied into the DBF field of the same name.
                For Each CampoCat In Recset.fields
                    If UCase(CampoCat.Name) <> "SHAPE" Then
                        If UCase(CampoCat.Name) <> "FEATUREID" Then
                            Dim CampoAttac = ColCampos.Item(CampoCat.Name)
                            If Not (CampoAttac Is Nothing) Then
                                CampoAttac.Value = CampoCat.Value
                            End If

                        Else
                            If conFeautureID Then
                                Dim CampoAttac = ColCampos.Item("NINTERNO")
                                If Not (CampoAttac Is Nothing) Then
                                    NInterno = CampoCat.Value
                                    If NinternoAnterior = NInterno Then
                                        'salgo del while no debe pasar
                                        CerrarSinError(FicheroSHP, FicheroDBASE)
                                        Exit Function
                                    End If
                                    CampoAttac.Value = NInterno
                                    NinternoAnterior = NInterno
                                End If
                            End If
                        End If
                    Else
                        VarshapeAttach = CampoCat.Value
                        ' A multipatch geometry is replaced by its first element before it is
                        ' written.
                        If VarshapeAttach.ShapeType = ShapeTypeConstants.EsriShapeTypeMultiPatch Then
                            VarshapeAttach = VarshapeAttach.Item(0)
                        End If
                    End If
                Next
                ' Exactly one shape and one DBF record are written per source record, so row N of
                ' the .SHP matches row N of the .DBF. An empty recordset gives files with no
                ' records and still returns True.
                FicheroSHP.WriteShape(VarshapeAttach)
                FicheroDBASE.WriteRecord()
                Recset.MoveNext()
            End While
            FicheroSHP.CerrarFichero()
            FicheroDBASE.CerrarFichero()

            ' The projection file is produced only when a package is loaded, using its nProye
            ' value.
            If Not G_Paquete Is Nothing Then
                LibCatastro.generaPRJ(G_Paquete.nProye, NombreSinExtensionFichero & ".prj", Nothing)
            End If
            Return True
        Catch ex As Exception
            CerrarSinError(FicheroSHP, FicheroDBASE)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Exports a DataTable. Unlike the RecordSet overload, it always needs NombreTabla for the
    ''' structure, adds no TEMATICO field and writes no .prj. It also uses On Error, so every error
    ''' jumps to fallo.
    ''' </summary>
    Public Function SalvarComoShapeFile(NombreTabla As String, Recset As DataTable, NombreFichero As String, Optional conFeautureID As Boolean = False,
                                        Optional lTipoShape As Integer = 0) As Boolean
        On Error GoTo fallo
        Dim NombreSinExtensionFichero As String = NoExten(NombreFichero)

        Dim FicheroSHP As New ficheroShapes
        Dim FicheroDBASE As New FicheroDBASE
        Dim ColCampos As Collection = FicheroDBASE.Fields


        Dim CampoCat As DataColumn
        Dim NinternoAnterior As Integer

        ' The structure is copied with False for the FEATUREID option, whatever conFeautureID
        ' says. So NINTERNO is written only if CopiaEstructura provides that field anyway.
        If Not CopiaEstructura(NombreTabla, ColCampos, False) Then
            SalvarComoShapeFile = False
            Exit Function
        End If
        ' While the old files are deleted, On Error Resume Next is in force and a failing
        ' delete is skipped.
        On Error Resume Next
        If File.Exists(NombreSinExtensionFichero & ".DBF") Then _
            My.Computer.FileSystem.DeleteFile(NombreSinExtensionFichero & ".DBF")
        If File.Exists(NombreSinExtensionFichero & ".SBN") Then _
          My.Computer.FileSystem.DeleteFile(NombreSinExtensionFichero & ".SBN")
        If File.Exists(NombreSinExtensionFichero & ".SBX") Then _
          My.Computer.FileSystem.DeleteFile(NombreSinExtensionFichero & ".SBX")
        If File.Exists(NombreSinExtensionFichero & ".SHP") Then _
            My.Computer.FileSystem.DeleteFile(NombreSinExtensionFichero & ".SHP")
        If File.Exists(NombreSinExtensionFichero & ".SHX") Then _
          My.Computer.FileSystem.DeleteFile(NombreSinExtensionFichero & ".SHX")
        On Error GoTo fallo

        FicheroSHP.NombreFicheroShapes = NombreSinExtensionFichero & ".SHP"
        FicheroSHP.NombreFicheroIndex = NombreSinExtensionFichero & ".SHX"
        FicheroSHP.TipoShape = lTipoShape
        FicheroSHP.AbrirFicheroEscritura()
        FicheroDBASE.NombreFichero = NombreSinExtensionFichero & ".DBF"
        FicheroDBASE.AbrirFicheroEscritura()

        NinternoAnterior = 0
        ' With no rows, the files are created empty and the result is True.
        If Recset.Rows.Count > 0 Then
            For i As Integer = 0 To Recset.Rows.Count - 1
                ' Cancelling goes through fallo, so the files are closed and the result is False.
                If frmPaciencia.G_Cancelar Then GoTo fallo
                Dim VarshapeAttach As Object, NInterno As Integer
                For Each CampoCat In Recset.Columns
                    If UCase(CampoCat.ColumnName) <> "SHAPE" Then
                        If UCase(CampoCat.ColumnName) <> "FEATUREID" Then
                            Dim CampoAttac = ColCampos.Item(CampoCat.ColumnName)
                            If CampoAttac IsNot Nothing Then CampoAttac.Value = Recset.Rows(i).Item(CampoCat.ColumnName)
                        Else
                            If conFeautureID Then
                                Dim CampoAttac = ColCampos.Item("NINTERNO")
                                ' The value is converted and checked for repeats before the
                                ' NINTERNO field is looked at. A DBNull FEATUREID fails in CInt
                                ' and ends at fallo.
                                NInterno = CInt(Recset.Rows(i).Item(CampoCat.ColumnName))
                                If NinternoAnterior = NInterno Then
                                    'salgo del while no debe pasar
                                    GoTo fallo
                                End If
                                If CampoAttac IsNot Nothing Then CampoAttac.Value = NInterno
                                NinternoAnterior = NInterno
                            End If
                        End If
                    Else
                        ' The geometry is read from the current row by column name. As in the
                        ' first overload, a multipatch is cut down to its first element.
                        VarshapeAttach = Recset.Rows(i).Item(CampoCat.ColumnName)
                        If VarshapeAttach.ShapeType = ShapeTypeConstants.EsriShapeTypeMultiPatch Then
                            VarshapeAttach = VarshapeAttach.Item(0)
                        End If
                    End If
                Next
                FicheroSHP.WriteShape(VarshapeAttach)
                FicheroDBASE.WriteRecord()
            Next

        End If
        FicheroSHP.CerrarFichero()
        FicheroDBASE.CerrarFichero()
        SalvarComoShapeFile = True
        Exit Function
' Shared exit for errors, cancellation and repeated FEATUREID values: the files are closed quietly
' and False is returned.
fallo:
        CerrarSinError(FicheroSHP, FicheroDBASE)
        SalvarComoShapeFile = False
    End Function

    ''' <summary>
    ''' Returns the handle of a child window of hWnd whose title matches NombreVentana, or 0 if none
    ''' does. Three passes run in enumeration order: exact title, then prefix, then substring, all
    ''' ignoring case. For example, "Mapa" against the titles "Vista Mapa" and "Mapa general" fails
    ''' the exact pass and then matches "Mapa general" in the prefix pass.
    ''' </summary>
    Public Function GetSubVentanaWindows(ByVal hWnd As Integer, ByVal NombreVentana As String) As Integer
        Dim i As Integer
        Dim Respuesta As Integer

        ColVentanasWindows = New Collection
        ColNombresWindows = New Collection
        GetSubVentanaWindows = 0

        ' EnumChildWindows calls ListaNuevaVentanaWindows once per child window, which fills the
        ' two module collections in parallel. Index i in one collection matches index i in the
        ' other.
        Respuesta = EnumChildWindows(hWnd, AddressOf ListaNuevaVentanaWindows, 0)

        For i = 1 To ColNombresWindows.Count
            If UCase(Trim(NombreVentana)) = UCase(Trim(ColNombresWindows.Item(i))) Then
                GetSubVentanaWindows = ColVentanasWindows.Item(i)
                Exit Function
            End If
        Next
        For i = 1 To ColNombresWindows.Count
            ' The prefix length comes from the untrimmed NombreVentana, so trailing spaces in the
            ' search text lengthen the compared prefix.
            If UCase(Trim(NombreVentana)) = Mid(UCase(Trim(ColNombresWindows.Item(i))), 1, Len(NombreVentana)) Then
                GetSubVentanaWindows = ColVentanasWindows.Item(i)
                Exit Function
            End If
        Next
        For i = 1 To ColNombresWindows.Count
            ' Both sides are uppercased, so the binary comparison still ignores case. The search
            ' text is not trimmed in this pass.
            If InStr(1, UCase(Trim(ColNombresWindows.Item(i))), UCase(NombreVentana), CompareMethod.Binary) Then
                GetSubVentanaWindows = ColVentanasWindows.Item(i)
                Exit Function
            End If
        Next
    End Function


    ''' <summary>
    ''' Enumeration callback that records each child window that has a non-empty title. Returning
    ''' True lets EnumChildWindows go on to the next window.
    ''' </summary>
    Private Function ListaNuevaVentanaWindows(ByVal hWnd As Integer, ByVal lParam As Integer) As Boolean

        Dim iLen As Integer
        Dim sVentana As String
        ListaNuevaVentanaWindows = False

        Dim sBuff As New StringBuilder
        'Buscamos el título de la ventana
        sVentana = Space(100)
        sBuff.Append(sVentana)
        ' The builder starts with 100 spaces, and at most 99 characters are asked for, so longer
        ' titles come back cut short.
        iLen = GetWindowText(hWnd, sBuff, Len(sVentana) - 1)
        If iLen < 0 Then
            sVentana = Space(1000)
            iLen = GetWindowText(hWnd, sBuff, Len(sVentana) - 1)
        End If
        If iLen < 0 Then Exit Function
        sVentana = Mid(sBuff.ToString(), 1, iLen)
        ' Windows with empty titles are left out, so they can never be matched by
        ' GetSubVentanaWindows.
        If iLen > 0 Then
            ColVentanasWindows.Add(hWnd, "", "")
            ColNombresWindows.Add(sVentana, "", "")

        End If

        ListaNuevaVentanaWindows = True
    End Function
    ''' <summary>
    ''' Without a parent, the form is made topmost through SetWindowPos with the module's flag set.
    ''' With a parent, the form becomes a child window of that parent instead.
    ''' </summary>
    Public Sub SiempreVisible(ByVal Formulario As Form, Optional ByVal FormularioPadre As Form = Nothing)
        Dim hWnd As Integer
        Dim Posicion As Integer

        hWnd = Formulario.Handle.ToInt32()

        If FormularioPadre Is Nothing Then
            Posicion = HWND_TOPMOST
            Dim RetVal = SetWindowPos(hWnd, Posicion, 0, 0, 0, 0, SWP_FLAGS)
        Else
            Posicion = FormularioPadre.Handle.ToInt32()
            Dim RetVal = SetParent(hWnd, Posicion)
        End If
    End Sub
    ''' <summary>
    ''' Sends the whole file to the database function PKG_SINOI.set_documento_incidencia for the
    ''' incidence identified by the two keys, tagged "SIGCA" and titled Titulo. Returns True only
    ''' when the function does not report 1.
    ''' </summary>
    Public Function AdjuntarFileASINOI(claveIncidencia1 As String, claveIncidencia2 As String, Titulo As String, ficheroAttach As String, ByRef msgError As String) As Boolean
        Try
            Dim retorno As Integer

            ' A missing file sets msgError and returns False without calling the database.
            If Not File.Exists(ficheroAttach) Then
                msgError = "No existe el fichero " & ficheroAttach
                Exit Function
            End If
            ShowDebug("Se adjunta el fichero al SINOI")
            Dim fi As New IO.FileStream(ficheroAttach, FileMode.Open, FileAccess.Read, FileShare.Read)

            fi.Position = 0

            ' The buffer is sized from the stream length, and the whole file is read into it in
            ' one call.
            Dim attach As Byte() = New Byte(fi.Length - 1) {}
            fi.Read(attach, 0, fi.Length)

            fi.Close()
            fi.Dispose()

            Dim Parametros1(0) As Object

            retorno = EjecutaFuncionOracleNet(G_Paquete.ODBCAlfaConnector, "PKG_SINOI.set_documento_incidencia", 5, 1,
                    Parametros1, claveIncidencia1, claveIncidencia2, "SIGCA", Titulo, attach, msgError)
            ' A return of 1 means failure, and the message is taken from the output slot
            ' Parametros1(0).
            If retorno = 1 Then
                msgError = Parametros1(0)
                Exit Function
            End If

            Return True
        Catch ex As Exception
            ' Exceptions are shown to the user and the function returns False, leaving msgError
            ' unchanged.
            ShowError("AdjuntarFileASINOI", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' adjunta un fichero al correo
    ''' </summary>
    Public Function EnviarMensajeCorreoAttach(lSender As String, lRecipient As String, Asunto As String, Mensaje As String, ficheroAttach As String) As Boolean
        ' Each of sender and recipient is used as-is when it contains "@". Otherwise it is taken
        ' as a user name and resolved through DireccionCorreoUsuario.
        Try
            Dim Sender As String
            Dim Recipient As String
            Dim password As String = ""

            If lRecipient.Contains("@") Then
                Recipient = lRecipient
            Else
                Recipient = DireccionCorreoUsuario(lRecipient)
            End If

            If Recipient = "" Then Exit Function
            ' An empty recipient, or one without "@", ends the call with False and sends nothing.
            If InStr(Recipient, "@", CompareMethod.Binary) = 0 Then Exit Function

            If lSender.Contains("@") Then
                Sender = lSender
            Else
                Sender = DireccionCorreoUsuario(lSender)

            End If

            If Sender = "" Then Exit Function
            ' A sender that resolves to text without "@" is replaced by whatever the user types in
            ' the input box. The typed value is not checked again.
            If InStr(Sender, "@", CompareMethod.Binary) = 0 Then
                Sender = InputBox("Introduzca su dirección de correo electrónico", "Dirección electrónica remitente correo", "SIGCA@ORGANISMO.EXAMPLE")
            End If


            ' A missing attachment is reported in a warning box, and nothing is sent.
            If Not File.Exists(ficheroAttach) Then
                MessageBox.Show("No existe el fichero " & ficheroAttach, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Function
            End If
            Dim fi As New IO.FileStream(ficheroAttach, FileMode.Open, FileAccess.Read, FileShare.Read)

            fi.Position = 0

            Dim attach As Byte() = New Byte(fi.Length - 1) {}
            fi.Read(attach, 0, fi.Length)

            fi.Close()
            fi.Dispose()

            ' The body is prefixed with a line naming the sender, followed by a blank line.
            Dim MsgEspecifica As String = "Correo automático enviado por " & Sender & " desde SIGCA:" & Environment.NewLine + Environment.NewLine + Mensaje

            Dim Parametros3(0) As Object
            ' The mail procedure receives sender, recipient, subject, body, file bytes, bare file
            ' name and an empty password. The result is True only if the procedure call succeeds.
            If Not EjecutaProcedimientoOracleNet(G_Paquete.ODBCAlfaConnector, "PKG_MAIL.MAIL_ATTACH", 7, 0, Parametros3, Sender, Recipient, Asunto, MsgEspecifica, attach,
                                                 FileName(ficheroAttach), password) Then
                Exit Function
            End If

            Return True
        Catch ex As Exception
            ShowError("EnviarMensajeCorreoAttach", ex, True)
        End Try

    End Function
    ''' <summary>
    ''' Sends mail to the user's own address. Both recipient and sender come from the same user
    ''' lookup, so the recipient rules and the "@" prompt match EnviarMensajeCorreoAttach.
    ''' </summary>
    Public Function EnviarMensajeCorreo(usuario As String, Asunto As String, Mensaje As String) As Boolean
        Try

            Dim Recipient, Sender As String
            Recipient = DireccionCorreoUsuario(usuario)

            If Recipient = "" Then Exit Function
            If InStr(Recipient, "@", CompareMethod.Binary) = 0 Then Exit Function

            Sender = DireccionCorreoUsuario(usuario)

            If Sender = "" Then Exit Function
            If InStr(Sender, "@", CompareMethod.Binary) = 0 Then
                Sender = InputBox("Introduzca su dirección de correo electrónico", "Dirección electrónica remitente correo", "SIGCA@ORGANISMO.EXAMPLE")
            End If

            Dim MsgEspecifica As String = "Correo automático enviado por " & Sender & " desde SIGCA:" & Environment.NewLine + Environment.NewLine + Mensaje

            Dim Parametros3(0) As Object
            If Not EjecutaProcedimientoOracleNet(G_Paquete.ODBCAlfaConnector, "PKG_MAIL.MAIL", 4, 0, Parametros3, Sender, Recipient, Asunto, MsgEspecifica) Then
                Exit Function
            End If

            Return True
        Catch ex As Exception
            ShowError("EnviarMensajeCorreo", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' One-entry cache for DireccionCorreoUsuario: the last user name that resolved and its
    ''' address. Failed lookups are never stored.
    ''' </summary>
    Private usuarioCorreo As String
    Private correoUsuario As String

    ''' <summary>
    ''' Returns the mail address for a user name in the current delegation, or "" when it is not
    ''' found or on error.
    ''' </summary>
    Public Function DireccionCorreoUsuario(usuario As String) As String
        Dim Recordset As DataTable
        Dim SQL As String

        DireccionCorreoUsuario = ""
        Try
            ' The cache compares the exact string, so "usr01" and "USR01" are separate keys. Only
            ' the most recent successful lookup is kept.
            If usuario = usuarioCorreo Then
                DireccionCorreoUsuario = correoUsuario
                Exit Function
            End If
            If usuario = "" Then
                Exit Function
            End If


            Recordset = New DataTable

            If G_Paquete.ODBCAlfaConnector Is Nothing Then
                Exit Function
            End If

            ' Single quotes in the user name and the delegation are doubled before being placed
            ' inside the SQL literals.
            SQL = "select CUCA.PKG_USU_SIGCA.GetEmailFromUsuDel@g007 ('" & usuario.Replace("'", "''") & "','" & CStr(G_Paquete.Delegacion & "").Replace("'", "''") & "') from dual"

            Recordset = ejecutaQuery(SQL, G_Paquete.ODBCAlfaConnector, 0, False)

            If Not Recordset Is Nothing Then
                ' A null first result is retried once with the user name uppercased. If that is
                ' null too, "" is returned.
                If DBNull.Value.Equals(Recordset.Rows(0).Item(0)) Then
                    SQL = "select CUCA.PKG_USU_SIGCA.GetEmailFromUsuDel@g007 ('" & UCase(usuario).Replace("'", "''") & "','" & CStr(G_Paquete.Delegacion & "").Replace("'", "''") & "') from dual"
                    Recordset = ejecutaQuery(SQL, G_Paquete.ODBCAlfaConnector, 0, False)
                    If DBNull.Value.Equals(Recordset.Rows(0).Item(0)) Then
                        Exit Function
                    End If
                End If
                ' A non-null address is returned and cached under the name as given, not the
                ' uppercased retry name.
                DireccionCorreoUsuario = Recordset.Rows(0).Item(0)
                usuarioCorreo = usuario
                correoUsuario = DireccionCorreoUsuario
            End If


        Catch ex As Exception
            ' Errors, including a result with no rows, are shown to the user, and the function
            ' returns "".
            ShowError("DireccionMensajeCorreo", ex, True)
        End Try


    End Function
End Module
