Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

''' <summary>
''' The FIN jobs as a user runs them. From frmVALCU1: "Validar FIN" ticked, the file chosen, Validar
''' pressed (cmdValidar_Click: validarFINN.validaFINN, leeFicheroFINN or leeFicheroFINN06, then
''' validaRestoErrores and generarInforme); with "Validar FXCC" and "FXCC dentro del FIN" ticked too,
''' descargarFXCCDentroFIN first. From frmIncluirFXCC: the FIN and the FXCC folder chosen, Aceptar
''' pressed (iniciarProceso).
''' Datos/FIN: FIN98.txt (header 01, finca 11 of parcel 9872023VH5797S with its 12, of fachada type
''' "ZZ", and 15, of personalidad "X", trailer 90), FIN98_SinExpediente.txt (the same with fachada
''' "FA", personalidad "F" and blank expediente positions 540-552 of the finca),
''' FIN06.xml (two uden: parcels 4521801YJ2742S and 4521802YJ2742S, each with a dwelling of
''' tipología 01121, residential, and 02111, industrial), FXCC/4521801YJ2742S (ASC, DXF
''' and JPG of the first) and FIN06_FXCC.xml (FIN06.xml with that FXCC and image inside).
''' </summary>
Public Class FinTests
    Inherits ConCarpetas

    Private Shared ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "FIN")
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private Const Catastro As String = "http://www.catastro.meh.es/"
    Private Shared ReadOnly SinErrores As String = String.Join(ChrW(10), {"Errores LEVES:  0", "Errores GRAVES: 0", "Errores FATALES: 0"})

    ''' <summary>
    ''' Text of the result window (FrmVentanaMensajes, lines ended by LF) if it opened, "" otherwise;
    ''' closes it.
    ''' </summary>
    Private Shared Function Ventana() As String
        Dim texto = ""
        For Each v In Application.OpenForms.OfType(Of FrmVentanaMensajes).ToList()
            If v.Visible Then texto = Ctl(Of Label)(v, "LblMensajes").Text.Replace(ChrW(13), "")
            v.Dispose()
        Next
        Return texto
    End Function

    ''' <summary>
    ''' Presses Validar on frmVALCU1 with "Validar FIN" ticked and the given FIN; with fxcc,
    ''' "Validar FXCC" and "FXCC dentro del FIN" too. Gives the texts of the windows it showed.
    ''' </summary>
    Private Function Valida(fin As String, trabajo As String, Optional fxcc As Boolean = False) As List(Of String)
        Dim antes = G_DirectorioTemporal
        G_DirectorioTemporal = NuevaCarpeta()
        Using g As New Guarda, f As New frmVALCU1
            Try
                f.Show()
                Ctl(Of CheckBox)(f, "chkValidarFXCU1").Checked = fxcc
                Ctl(Of CheckBox)(f, "chkValidaFINN").Checked = True
                If fxcc Then Ctl(Of RadioButton)(f, "optFXCCEnFIN").Checked = True
                Ctl(Of TextBox)(f, "txtFicheroFINN").Text = fin
                Ctl(Of TextBox)(f, "txtDirTrabajo").Text = trabajo
                Ctl(Of TextBox)(f, "txtTolerancia").Text = "10"
                Ctl(Of Button)(f, "cmdValidar").PerformClick()
                Application.DoEvents()
                Return g.Vistos.ToList()
            Finally
                G_DirectorioTemporal = antes
            End Try
        End Using
    End Function

    ''' <summary>The text of a report page, without its HTML.</summary>
    Private Shared Function Pagina(fichero As String) As String
        Return RegularExpressions.Regex.Replace(File.ReadAllText(fichero, Ansi).Replace("&nbsp;", " "), "<[^>]+>", " ")
    End Function

    <Fact>
    Public Sub Fin98()
        Dim trabajo = NuevaCarpeta()
        Assert.Empty(Valida(Path.Combine(Datos, "FIN98.txt"), trabajo))
        Assert.Equal(String.Join(ChrW(10), {"Errores LEVES:  2", "Errores GRAVES: 1", "Errores FATALES: 0"}), Ventana())
        Assert.True(File.Exists(Path.Combine(trabajo, "ValFinn.log")))
        Dim informe = Pagina(Path.Combine(trabajo, "ValidaFIN", "VistaParcelas.htm"))
        ' The faulty fields of the 12 and the 15 come out with their own messages and levels.
        Assert.Matches("2024000012345-9872023VH5797S\s+Ver datos del fichero\s+Leve\s+Reg. de suelo: El campo: 'Tipo de fachada' contiene un valor distinto de los permitidos\s+Leve\s+Reg. Cargos: El campo: 'Personalidad \(F/J/E\)' contiene un valor no válido. Valor: X\s+Grave\s+No hay al menos un elemento de suelo de fachada \(FA\) para esta finca\s+Fin del Informe", informe)
        Assert.DoesNotContain("FATAL", informe)

        trabajo = NuevaCarpeta()
        Assert.Empty(Valida(Path.Combine(Datos, "FIN98_SinExpediente.txt"), trabajo))
        Assert.Contains("Errores GRAVES: 4", Ventana())
        informe = Pagina(Path.Combine(trabajo, "ValidaFIN", "VistaParcelas.htm"))
        Assert.Contains("El expediente de la finca 9872023 VH5797S viene vacio", informe)
        Assert.Contains("La superficie del solar es diferente a la suma de superficie de los regs. de suelo. Valor = 0", informe)
        Assert.Contains("No se ha encontrado ningún registro de cargo para esta finca", informe)
        Assert.DoesNotContain("Validación OK", informe)
    End Sub

    <Fact>
    Public Sub Fin98ConRepartoEntreCargos()
        ' FIN98.txt with a 16 after its 15: the finca's element 0001 goes to its cargo 0001, with
        ' no percentage; the other 44 slots are blank. It reads through, as FIN98.txt does.
        Dim lineas = File.ReadAllLines(Path.Combine(Datos, "FIN98.txt"), Ansi).ToList()
        lineas.Insert(4, "169872023VH5797S00010001" & New String(" "c, 34) & "0001" & New String(" "c, 472) & "M20242024000012345001" & "20240115" & New String(" "c, 157))
        Dim fin = Path.Combine(NuevaCarpeta(), "FIN98.txt")
        File.WriteAllLines(fin, lineas, Ansi)
        Assert.Empty(Valida(fin, NuevaCarpeta()))
        Assert.Equal(String.Join(ChrW(10), {"Errores LEVES:  2", "Errores GRAVES: 1", "Errores FATALES: 0"}), Ventana())
    End Sub

    <Fact>
    Public Sub Fin98AltaDeDiseminadoConSuDescripcion()
        ' FIN98.txt as the alta (A) of a parcel whose two reference halves start with 00: the
        ' error view describes that error.
        Dim lineas = File.ReadAllLines(Path.Combine(Datos, "FIN98.txt"), Ansi).Select(Function(l) l.Replace("9872023VH5797S", "0072023005797S")).ToArray()
        Mid(lineas(1), 535, 1) = "A"
        Dim fin = Path.Combine(NuevaCarpeta(), "FIN98.txt"), trabajo = NuevaCarpeta()
        File.WriteAllLines(fin, lineas, Ansi)
        Valida(fin, trabajo)
        Ventana()
        Assert.Contains("La finca viene con tipo de movimiento ALTA y tiene referencia tipo Diseminado.", Pagina(Path.Combine(trabajo, "ValidaFIN", "VistaErroresTipo.htm")))
    End Sub

    <Fact>
    Public Sub InformeExcelDaCadaErrorUnaVez()
        Dim gestor As New gestorErrores With {.getRutaInforme = NuevaCarpeta()}
        gestor.setElemListaErrores(5, "5 - Error de prueba", LEVEL_ERROR.LEVEL_GRAVE)
        gestor.insertaLinea(5, "Falta la fachada", "12345-9872023VH5797S")
        Assert.True(gestor.generarInforme("", "Validación FIN"))
        Assert.Single(RegularExpressions.Regex.Matches(File.ReadAllText(Path.Combine(gestor.getRutaInforme, "InformeExcel.xml"), Ansi), "Falta la fachada"))
    End Sub

    <Fact>
    Public Sub InsertaErrorGuardaElElementoComoNombre()
        Dim gestor As New gestorErrores
        Assert.True(gestor.insertaError(LEVEL_ERROR.LEVEL_GRAVE, "Falta la fachada", "12345-9872023VH5797S"))
        Assert.Equal("12345-9872023VH5797S", gestor.getErrores().Rows(0)("NOMBRE"))
    End Sub

    <Fact>
    Public Sub Fin2006SinDeclaracionXml()
        Dim fin = Path.Combine(NuevaCarpeta(), "FIN06.xml")
        File.WriteAllText(fin, File.ReadAllText(Path.Combine(Datos, "FIN06.xml")).Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", ""))
        Assert.Empty(Valida(fin, NuevaCarpeta()))
        Assert.Equal(SinErrores.Replace("LEVES:  0", "LEVES:  1"), Ventana())
    End Sub

    <Fact>
    Public Sub Fin2006()
        Dim trabajo = NuevaCarpeta()
        Assert.Empty(Valida(Path.Combine(Datos, "FIN06.xml"), trabajo))
        Assert.Equal(SinErrores.Replace("LEVES:  0", "LEVES:  1"), Ventana())
        Dim informe = Pagina(Path.Combine(trabajo, "ValidaFIN", "VistaParcelas.htm"))
        ' validaRestoErrores ran over what was read: the first finca is marked valid.
        Assert.Matches("12345-4521801YJ2742S\s+Ver datos del fichero\s+Informacion\s+Validación OK", informe)
        Assert.Matches("Información EXP: 12346\s+Ver datos del fichero\s+Informacion\s+Tipo Expediente\s+: ALTU", informe)
        ' Each construction's use, destination and tipología are looked up in TablasSigeca: the
        ' industrial tipología of the second finca's dwelling is not admitted, under that finca.
        Assert.Single(RegularExpressions.Regex.Matches(informe, "no está admitida"))
        Assert.Matches("12346-4521802YJ2742S\s+Ver datos del fichero\s+Leve\s+La combinación de Tipología \(02111\), Uso \(V\) y Destino \(V\) no está admitida", informe)
    End Sub

    <Fact>
    Public Sub Fin2006FueraDelEsquemaEnlazaSuPagina()
        ' The schema's error is listed under the file, FIN06.xml; its link leads to its page.
        Dim fin = Path.Combine(NuevaCarpeta(), "FIN06.xml"), trabajo = NuevaCarpeta()
        File.WriteAllText(fin, File.ReadAllText(Path.Combine(Datos, "FIN06.xml")).Replace("</exp>", "</exp><nada/>"))
        Valida(fin, trabajo)
        Ventana()
        Dim enlace = RegularExpressions.Regex.Match(File.ReadAllText(Path.Combine(trabajo, "ValidaFIN", "VistaParcelas.htm"), Ansi), "href='HTML\\(FIN06[^']*)'").Groups(1).Value
        Assert.True(File.Exists(Path.Combine(trabajo, "ValidaFIN", "HTML", enlace)), enlace)
    End Sub

    <Fact>
    Public Sub FxccDentroDeFin2006()
        Dim trabajo = NuevaCarpeta()
        Dim vistos = Valida(Path.Combine(Datos, "FIN06_FXCC.xml"), trabajo, True)
        Ventana()
        Assert.DoesNotContain(vistos, Function(v) v.Contains("descargarFXCCDentroFIN") OrElse v.Contains("No se han encontrado ficheros FXCC"))
        Dim origen = Path.Combine(Datos, "FXCC", "4521801YJ2742S", "4521801YJ2742S.")
        Dim extraido = Path.Combine(trabajo, "FXCCs", "4521801YJ2742S", "4521801YJ2742S.")
        Assert.Equal(File.ReadAllLines(origen & "ASC"), File.ReadAllLines(extraido & "ASC", Ansi))
        Assert.Equal(File.ReadAllLines(origen & "DXF"), File.ReadAllLines(extraido & "DXF", Ansi))
        Assert.Equal(File.ReadAllBytes(origen & "JPG"), File.ReadAllBytes(extraido & "JPG"))
        ' The folder they were written to is then validated as a folder of FXCC.
        Dim log = File.ReadAllText(Path.Combine(trabajo, "valcu1.log"), Ansi)
        Assert.Contains("Comenzamos a procesar los ficheros 4521801YJ2742S.DXF y 4521801YJ2742S.ASC", log)
    End Sub

    ''' <summary>
    ''' The program's main form (the default instance that Sub Main runs), whose work folder
    ''' frmIncluirFXCC reads.
    ''' </summary>
    Private Shared Function Principal() As frmVALCU1
        Dim formas = GetType(frmVALCU1).Assembly.GetType("ValidaCU1.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return DirectCast(formas.GetType().GetProperty("frmVALCU1").GetValue(formas), frmVALCU1)
    End Function

    ''' <summary>
    ''' Presses Aceptar on frmIncluirFXCC, shown modal over the main form as its menu shows it, with
    ''' the FIN and the FXCC folder given, the main form's work folder set to trabajo. Gives the text
    ''' of the result window.
    ''' </summary>
    Private Shared Function Genera(fin As String, carpetaFxcc As String, trabajo As String) As String
        Dim principal = FinTests.Principal()
        Try
            principal.Show()
            Ctl(Of TextBox)(principal, "txtDirTrabajo").Text = trabajo
            Using f As New frmIncluirFXCC, g As New Guarda
                Ctl(Of TextBox)(f, "txtFicheroFINN").Text = fin
                Ctl(Of TextBox)(f, "txtDirFXCC").Text = carpetaFxcc
                AddHandler f.Shown, Sub() f.BeginInvoke(New Action(AddressOf Ctl(Of Button)(f, "cmdValidar").PerformClick))
                f.ShowDialog(principal)
                Application.DoEvents()
                ' Once the dialog has ended, the main form takes input again.
                Assert.True(principal.Enabled)
                Return Ventana()
            End Using
        Finally
            principal.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub GeneraFin2006ConFxcc()
        Dim trabajo = NuevaCarpeta()
        Assert.Equal(SinErrores, Genera(Path.Combine(Datos, "FIN06.xml"), Path.Combine(Datos, "FXCC"), trabajo))
        Dim informe = Pagina(Path.Combine(trabajo, "GenerarFIN", "VistaParcelas.htm"))
        Assert.Matches("12345 - 4521801YJ2742S\s+Ver datos del fichero\s+Informacion\s+Encontrada asociación entre el FXCC y el FIN\s+Informacion\s+Insertados ficheros ASC y DXF\s+Informacion\s+Insertada lista de imágenes 'LIMG'\s+Informacion\s+Insertado fichero 4521801YJ2742S.JPG\s+Fin del Informe", informe)

        ' The result is a FIN 2006 that the schema takes, with the FXCC inside the first uden only.
        Dim ajustes As New XmlReaderSettings With {.ValidationType = ValidationType.Schema}
        ajustes.Schemas.Add(Catastro, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "finentrada.xsd"))
        Dim doc As New XmlDocument
        Using lector = XmlReader.Create(Path.Combine(trabajo, "resultadoFIN06.xml"), ajustes)
            doc.Load(lector)
        End Using
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("c", Catastro)
        Assert.Equal(1, doc.SelectNodes("//c:fxcc", ns).Count)
        Dim elem = doc.SelectSingleNode("//c:uden[c:exp/c:rexpec='12345']/c:lelem/c:elemv", ns)
        Dim origen = Path.Combine(Datos, "FXCC", "4521801YJ2742S", "4521801YJ2742S.")
        Assert.Equal(File.ReadAllLines(origen & "ASC"), elem.SelectSingleNode("c:fxcc/c:asc", ns).InnerText.TrimEnd(ChrW(10)).Split(ChrW(10)))
        Assert.Equal(File.ReadAllLines(origen & "DXF"), elem.SelectSingleNode("c:fxcc/c:dxf", ns).InnerText.TrimEnd(ChrW(10)).Split(ChrW(10)))
        Assert.Equal("4521801YJ2742S.JPG", elem.SelectSingleNode("c:limg/c:img/c:nom", ns).InnerText)
        Assert.Equal(File.ReadAllBytes(origen & "JPG"), Convert.FromBase64String(elem.SelectSingleNode("c:limg/c:img/c:foto", ns).InnerText))
    End Sub

    <Fact>
    Public Sub GeneraFin2006SinFinValidoCuentaElError()
        Dim trabajo = NuevaCarpeta()
        Assert.Contains("Errores GRAVES: 1", Genera("", Path.Combine(Datos, "FXCC"), trabajo))
        Assert.Matches("Errores\s+Ver datos del fichero\s+Grave\s+No se ha indicado un fichero FIN", Pagina(Path.Combine(trabajo, "GenerarFIN", "VistaParcelas.htm")))
        Assert.Contains("Errores GRAVES: 1", Genera(Path.Combine(Datos, "NoExiste.xml"), Path.Combine(Datos, "FXCC"), NuevaCarpeta()))
    End Sub
End Class
