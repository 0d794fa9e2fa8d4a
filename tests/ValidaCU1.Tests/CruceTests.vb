Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' The cross check as the default run makes it: "Validar FIN" and "Validar FXCC" ticked, a FIN 98
''' file, a folder of FXCC and the work folder chosen, and Validar pressed (cmdValidar_Click: the FIN,
''' then the FXCC, then realizarCruceFXCU1FINN and its two realizaCruce passes, then the summary);
''' and the result windows: "Ver Informe" of FrmVentanaMensajes showing a log in FormFichero, its
''' level boxes and its Imprimir.
''' Datos/CRUCE/Coinciden holds a FIN and an FXCC of parcel 9872023VH5797S that agree;
''' Datos/CRUCE/Difieren those of 9872024VH5797S, whose FIN gives 250 m2 of plot (FXCC 200), 230 m2
''' built (FXCC 200, also its one premise) and street 00124 (FXCC 00123); Datos/CRUCE/valcu1.log a
''' log with one line of each level.
''' </summary>
Public Class CruceTests

    Private Shared ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "CRUCE")
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>
    ''' Answers No to every modal window opened while it lives (closing those that only inform) and
    ''' keeps their texts, so that no test waits for a click. It also sets what the program expects
    ''' of its host: Spanish dates (the FIN reader turns its dates with CDate) and its temporary
    ''' folder (G_DirectorioTemporal), a new one, given back with the rest at the end.
    ''' </summary>
    Private Class GuardaCruce
        Inherits Guarda
        Public ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "cruce" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Private ReadOnly cultura As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Private ReadOnly tempAntes As String = G_DirectorioTemporal
        Public Sub New()
            MyBase.New(DialogResult.No)
            Directory.CreateDirectory(Temp)
            G_DirectorioTemporal = Temp
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        End Sub
        Public Overrides Sub Dispose()
            MyBase.Dispose()
            Threading.Thread.CurrentThread.CurrentCulture = cultura
            G_DirectorioTemporal = tempAntes
        End Sub
    End Class

    Private Shared Function Texto(ruta As String) As String
        Return Regex.Replace(File.ReadAllText(ruta, Ansi), "(<[^>]*>|&nbsp;|\s)+", " ")
    End Function

    ''' <summary>The cross check's row of Validaciones.htm: avisos, leves, graves, fatales.</summary>
    Private Shared Function FilaCruce(trabajo As String) As String
        Return Regex.Match(Texto(Path.Combine(trabajo, "Validaciones.htm")), "Cruce\s+(\d+)\s+(\d+)\s+(\d+)\s+(\d+)").Value
    End Function

    ''' <summary>Presses Validar on the shown frmVALCU1 with the pair in Datos/CRUCE/carpeta.</summary>
    Private Shared Sub Cruza(f As frmVALCU1, carpeta As String, trabajo As String)
        Ctl(Of TextBox)(f, "txtFicheroFINN").Text = Path.Combine(Datos, carpeta, "FIN98.txt")
        Ctl(Of TextBox)(f, "txtDirectorio").Text = Path.Combine(Datos, carpeta, "FXCC")
        Ctl(Of TextBox)(f, "txtDirTrabajo").Text = trabajo
        Ctl(Of Button)(f, "cmdValidar").PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The agreeing pair gives no cross error and its premises cross; the differing pair, run in the
    ''' same work folder, first saves the earlier summary and CRUCE (the answer is No), then reports
    ''' each difference in CRUCE and counts them in the summary. The main form stays open.
    ''' </summary>
    <Fact>
    Public Sub CruceFinFxccEscribeCruceYResumen()
        Using g As New GuardaCruce, f As New frmVALCU1
            Dim trabajo = g.Temp
            f.Show()
            Cruza(f, "Coinciden", trabajo)
            Assert.Equal("Cruce 0 0 0 0", FilaCruce(trabajo))
            For Each fichero In {"CruceLocalesCU1vsFIN.xml", "CruceLocalesFINvsCU1.xml", "CruceLocalesRefundido.xml", "CruceLocalesRefundido.txt", "CRUCE/VistaParcelas.htm"}
                Assert.True(File.Exists(Path.Combine(trabajo, fichero)), fichero)
            Next
            Assert.Matches("9872023VH5797S\t\s*\t00\t\s*\tV\s*\t200\tOK", File.ReadAllText(Path.Combine(trabajo, "CruceLocalesCU1vsFIN.txt"), Ansi))
            Assert.Matches("9872023VH5797S\t\s*\t00\t\s*\tV\s*\t200\tOK", File.ReadAllText(Path.Combine(trabajo, "CruceLocalesFINvsCU1.txt"), Ansi))

            Cruza(f, "Difieren", trabajo)
            Assert.Contains(g.Vistos, Function(v) v.Contains("Ya existe una validación anterior"))
            ' No other box: the summary goes to xdg-open.
            Assert.All(g.Vistos, Sub(v) Assert.Contains("Ya existe una validación anterior", v))
            Dim copia = Directory.GetDirectories(trabajo, "valFXCCyFIN *").Single()
            Assert.Equal("Cruce 0 0 0 0", FilaCruce(copia))
            Assert.Contains("9872023VH5797S", Texto(Path.Combine(copia, "CRUCE", "VistaParcelas.htm")))
            Dim cruce = Texto(Path.Combine(trabajo, "CRUCE", "VistaParcelas.htm"))
            Assert.Contains("Las superficies de parcela del FIN y el FXCC son diferentes en 50 m2", cruce)
            Assert.Contains("Las superficies construidas del FIN y el FXCC son diferentes en 30 m2", cruce)
            Assert.Contains("Código de Vía distinto que su FXCU1. Valor = 00123", cruce)
            Assert.Contains("Hay locales del CU1 que no cruzan con los FIN", cruce)
            Assert.Matches("9872024VH5797S\t\s*\t00\t\s*\tV\s*\t200\tFALLO", File.ReadAllText(Path.Combine(trabajo, "CruceLocalesCU1vsFIN.txt"), Ansi))
            Assert.Equal("Cruce 0 2 3 0", FilaCruce(trabajo))
            Assert.False(f.IsDisposed)
        End Using
    End Sub

    ''' <summary>A copy of Datos/CRUCE/Coinciden in g.Temp\nombre (Cruza takes its full path).</summary>
    Private Shared Function CopiaCoinciden(g As GuardaCruce, nombre As String) As String
        Dim origen = Path.Combine(Datos, "Coinciden"), copia = Path.Combine(g.Temp, nombre)
        For Each fichero In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(Path.GetDirectoryName(copia & fichero.Substring(origen.Length)))
            File.Copy(fichero, copia & fichero.Substring(origen.Length))
        Next
        Return copia
    End Function

    ''' <summary>
    ''' A copy of the agreeing pair whose FXCC holds its one premise (V, 200 m2 on floor 00) twice: the
    ''' FIN's one premise crosses one of the two in CruceLocalesCU1vsFIN; the other fails.
    ''' </summary>
    <Fact>
    Public Sub UnLocalDelFinNoCruzaDosDelFxcc()
        Using g As New GuardaCruce, f As New frmVALCU1
            Dim copia = CopiaCoinciden(g, "Repetido"), trabajo = Path.Combine(g.Temp, "Trabajo")
            Directory.CreateDirectory(trabajo)
            Dim asc = Path.Combine(copia, "FXCC", "9872023VH5797S", "9872023VH5797S.ASC"), lineas = File.ReadAllLines(asc, Ansi).ToList()
            lineas(29) = "02"
            lineas.InsertRange(32, {"V", "0000200"})
            File.WriteAllLines(asc, lineas, Ansi)
            f.Show()
            Cruza(f, copia, trabajo)
            Dim cruce = File.ReadAllText(Path.Combine(trabajo, "CruceLocalesCU1vsFIN.txt"), Ansi)
            Assert.Matches("\tV\s*\t200\tOK", cruce)
            Assert.Matches("\tV\s*\t200\tFALLO", cruce)
        End Using
    End Sub

    ''' <summary>
    ''' A copy of the agreeing pair with the differing parcel added (its FIN records, lines of 720
    ''' characters and CRLF, before the trailer; its FXCC), where 9872023's FIN premise has a surface
    ''' that is not a number and its ASC an undated revision: the pass from the FIN skips 9872023
    ''' and still crosses 9872024's premises.
    ''' </summary>
    <Fact>
    Public Sub CruceDesdeFinSigueTrasUnaFincaIlegible()
        Using g As New GuardaCruce, f As New frmVALCU1
            Dim copia = CopiaCoinciden(g, "DosFincas"), trabajo = Path.Combine(g.Temp, "Trabajo"), otra = Path.Combine(Datos, "Difieren", "FXCC", "9872024VH5797S")
            Directory.CreateDirectory(trabajo)
            Dim fin = Path.Combine(copia, "FIN98.txt")
            File.WriteAllText(fin, File.ReadAllText(fin, Ansi).Replace("N0000200", "N00002X0").Insert(3610, File.ReadAllText(Path.Combine(Datos, "Difieren", "FIN98.txt"), Ansi).Substring(722, 2888)), Ansi)
            Directory.CreateDirectory(Path.Combine(copia, "FXCC", "9872024VH5797S"))
            For Each fichero In Directory.GetFiles(otra)
                File.Copy(fichero, Path.Combine(copia, "FXCC", "9872024VH5797S", Path.GetFileName(fichero)))
            Next
            Dim asc = Path.Combine(copia, "FXCC", "9872023VH5797S", "9872023VH5797S.ASC")
            File.WriteAllText(asc, File.ReadAllText(asc, Ansi).Replace("15/03/24", "150324"), Ansi)
            f.Show()
            Cruza(f, copia, trabajo)
            Assert.Contains("9872024VH5797S", File.ReadAllText(Path.Combine(trabajo, "CruceLocalesFINvsCU1.txt"), Ansi))
        End Using
    End Sub

    ''' <summary>
    ''' A copy of the agreeing pair whose DXF labels its one piece "I+", an empty height block, and
    ''' puts a second label "V" in it: the notice that the DXF cannot be read for the subparcel cross
    ''' gives both reasons, the later not replacing the earlier.
    ''' </summary>
    <Fact>
    Public Sub CruceAvisaDeCadaMotivoDelDxf()
        Using g As New GuardaCruce, f As New frmVALCU1
            Dim copia = CopiaCoinciden(g, "Etiquetas"), trabajo = Path.Combine(g.Temp, "Trabajo")
            Directory.CreateDirectory(trabajo)
            Dim dxf = Path.Combine(copia, "FXCC", "9872023VH5797S", "9872023VH5797S.DXF")
            File.WriteAllText(dxf, File.ReadAllText(dxf, Ansi).Replace(String.Join(ControlChars.Lf, {"", "1", "I", ""}), String.Join(ControlChars.Lf, {"", "1", "I+", "0", "TEXT", "8", "PG-AA", "10", "725000.50", "20", "4372000.50", "1", "V", ""})), Ansi)
            f.Show()
            Cruza(f, copia, trabajo)
            Dim cruce = Texto(Path.Combine(trabajo, "CRUCE", "VistaParcelas.htm"))
            Assert.Contains("Código de construcción no conforme a norma: I+", cruce)
            Assert.Contains("Hay centroides sin recinto: V", cruce)
        End Using
    End Sub

    ''' <summary>"Ver Informe" of the result window: the log in FormFichero, shown as FormFichero is.</summary>
    Private Shared Function VerInforme(log As String) As Form
        Dim v As New FrmVentanaMensajes With {.G_Ficherolog = log}
        v.Show()
        Ctl(Of Button)(v, "cmdVerInforme").Visible = True
        Ctl(Of Button)(v, "cmdVerInforme").PerformClick()
        Application.DoEvents()
        Return Application.OpenForms.Cast(Of Form).Single(Function(x) TypeOf x Is FormFichero)
    End Function

    Private Shared Function Lineas(f As Form) As String()
        Return Ctl(Of RichTextBox)(f, "RichTextBox1").Text.Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' FormFichero shows the log lines whose leading level digit has its box ticked (at first leve,
    ''' grave and fatal), without the digit, and shows them again as the boxes change.
    ''' </summary>
    <Fact>
    Public Sub VerInformeFiltraElLogPorNivel()
        Using g As New GuardaCruce
            Dim f = VerInforme(Path.Combine(Datos, "valcu1.log"))
            Try
                Assert.Equal({"Leve en 9872023VH5797S", "Grave en 9872024VH5797S", "Fatal en 9872024VH5797S"}, Lineas(f))
                Ctl(Of CheckBox)(f, "chkNivelInform").Checked = True
                Ctl(Of CheckBox)(f, "chkNivelErrorFatal").Checked = False
                Assert.Equal({"    VALIDACION DE PRUEBA", "Leve en 9872023VH5797S", "Grave en 9872024VH5797S", "    FIN DEL INFORME"}, Lineas(f))
            Finally
                f.Dispose()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Imprimir writes listado.pdf in the temporary folder with the lines shown, one a line, whole
    ''' and with their accents (the log given, with an accented line and a long one added).
    ''' </summary>
    <Fact>
    Public Sub ImprimirEscribeLasLineasMostradasEnElPdf()
        Using g As New GuardaCruce
            Dim acentos = "Leve en 9872023VH5797S: superposición con la OFICINA TÉCNICA"
            Dim larga = "Grave en 9872024VH5797S: " & String.Join(", ", Enumerable.Repeat("la línea perimetral no está cerrada", 5))
            Dim log = Path.Combine(g.Temp, "valcu1.log")
            File.WriteAllLines(log, File.ReadAllLines(Path.Combine(Datos, "valcu1.log"), Ansi).Concat({"2" & acentos, "3" & larga}), Ansi)
            Dim f = VerInforme(log)
            Try
                Ctl(Of CheckBox)(f, "chkNivelErrorFatal").Checked = False
                Ctl(Of Button)(f, "cmdImprimir").PerformClick()
            Finally
                f.Dispose()
            End Try
            Assert.Contains(g.Vistos, Function(v) v.Contains("¿Desea ver el fichero PDF resultante?"))
            Dim pdf As New iTextSharp.text.pdf.PdfReader(Path.Combine(g.Temp, "listado.pdf"))
            Dim contenido = Ansi.GetString(pdf.GetPageContent(1))
            pdf.Close()
            Dim escritas = Regex.Matches(contenido, "\((.*)\)\s*Tj").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
            Assert.Equal({"Leve en 9872023VH5797S", "Grave en 9872024VH5797S", acentos, larga}, escritas)
        End Using
    End Sub
End Class
