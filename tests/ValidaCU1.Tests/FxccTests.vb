Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' The FXCC jobs as a user runs them from frmVALCU1: "Validar FXCC" ticked and "Validar FIN"
''' unticked, a folder (or a ZIP) and the work folder chosen, the advanced options set, and Validar
''' pressed; cmdValidar_Click then calls validarFXCU1.ValidaDirectorioFXCU1 or validaFXCU1ZIP.
''' Datos/FXCC/Carpeta holds a clean parcel (9872023VH5797S) and one with faults (9872024VH5797S:
''' ASC line 23 not a number, built surface not lines 24 + 25, PG-LP outline left open).
''' </summary>
Public Class FxccTests
    Inherits ConCarpetas

    Private Shared ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Datos", "FXCC")
    Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

    ''' <summary>
    ''' What a run from the form left: the form enabled again, the texts of the windows it showed,
    ''' whether the result window (FrmVentanaMensajes) opened, and the program's temporary folder
    ''' (G_DirectorioTemporal, a new one each run).
    ''' </summary>
    Private Class Resultado
        Public Habilitado, Ventana As Boolean
        Public Dialogos As List(Of String)
        Public Temp As String
    End Class

    Private Function Valida(origen As String, zip As Boolean, trabajo As String, Optional opciones As Action(Of Form) = Nothing, Optional ventana As Action(Of Form) = Nothing) As Resultado
        Dim r As New Resultado With {.Temp = NuevaCarpeta()}
        Dim antes = G_DirectorioTemporal
        G_DirectorioTemporal = r.Temp
        Using g As New Guarda, f As New frmVALCU1
            Try
                f.Show()
                Ctl(Of CheckBox)(f, "chkValidarFXCU1").Checked = True
                Ctl(Of CheckBox)(f, "chkValidaFINN").Checked = False
                Ctl(Of RadioButton)(f, If(zip, "OptZIP", "optDirectorio")).Checked = True
                Ctl(Of TextBox)(f, "txtDirectorio").Text = origen
                Ctl(Of TextBox)(f, "txtDirTrabajo").Text = trabajo
                Ctl(Of TextBox)(f, "txtTolerancia").Text = "10"
                If opciones IsNot Nothing Then opciones(f)
                Ctl(Of Button)(f, "cmdValidar").PerformClick()
                Application.DoEvents()
                If ventana IsNot Nothing Then ventana(Application.OpenForms.OfType(Of FrmVentanaMensajes).Single())
                r.Habilitado = f.Enabled
                r.Dialogos = g.Vistos.ToList()
                r.Ventana = Application.OpenForms.OfType(Of FrmVentanaMensajes).Any(Function(v) v.Visible)
                Return r
            Finally
                G_DirectorioTemporal = antes
                For Each v In Application.OpenForms.OfType(Of FrmVentanaMensajes).ToList()
                    v.Dispose()
                Next
            End Try
        End Using
    End Function

    ''' <summary>The error lines (level 1 to 4) of a valcu1.log.</summary>
    Private Shared Function LineasDeError(log As String) As String()
        Return File.ReadAllLines(log, Ansi).Where(Function(l) l.Length > 0 AndAlso "1234".Contains(l(0))).ToArray()
    End Function

    <Fact>
    Public Sub CarpetaDeFXCC()
        Dim trabajo = NuevaCarpeta()
        ' "Informe Validación" of the result window is pressed with a stand-in xdg-open first on
        ' PATH, which writes down the file it is handed.
        Dim bin = NuevaCarpeta(), abierto = Path.Combine(bin, "abierto")
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & ControlChars.Lf & "echo ""$1"" > " & abierto & ".t && mv " & abierto & ".t " & abierto & ControlChars.Lf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
        Dim camino = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & ":" & camino)
        Dim r As Resultado
        Try
            r = Valida(Path.Combine(Datos, "Carpeta"), False, trabajo, ventana:=Sub(v) Ctl(Of Button)(v, "cmdInformesHTML").PerformClick())
        Finally
            Environment.SetEnvironmentVariable("PATH", camino)
        End Try
        Assert.Empty(r.Dialogos)
        Assert.True(Threading.SpinWait.SpinUntil(Function() File.Exists(abierto), 10000), "xdg-open")
        Dim pagina = File.ReadAllText(abierto).Trim()
        Assert.EndsWith("/VistaParcelas.htm", pagina)
        Assert.True(File.Exists(pagina), pagina)
        Assert.True(r.Habilitado)
        Assert.True(r.Ventana, "FrmVentanaMensajes")

        Dim errores = LineasDeError(Path.Combine(trabajo, "valcu1.log"))
        Assert.DoesNotContain(errores, Function(l) l.Contains("9872023VH5797S"))
        For Each falta In {"La superficie de parcela no es numérico", "La superficie total construida no es igual a sobre rasante + bajo rasante", "La línea perimetral  en la Planta General no está cerrada"}
            Assert.Contains(errores, Function(l) l.Contains("9872024VH5797S") AndAlso l.Contains(falta))
        Next
        ' The summary: one line a file, then the error codes of ListaDeErrores with their levels.
        Dim res = File.ReadAllText(Path.Combine(trabajo, "valcu1.res"), Ansi)
        Assert.Matches("9872023VH5797S\\9872023VH5797S\.dxf +Sin error", res)
        Assert.Matches("9872024VH5797S\\9872024VH5797S\.dxf +Grave", res)
        Assert.Matches(" 11 +Leve", res)
        Assert.Matches(" 29 +Grave", res)
        Assert.Matches(" 33 +Grave", res)

        Dim informe = Path.Combine(trabajo, "validaFXCU1")
        Dim parcelas = File.ReadAllText(Path.Combine(informe, "VistaParcelas.htm"), Ansi)
        Assert.Contains("La línea perimetral  en la Planta General no está cerrada", parcelas)
        Assert.Contains("La superficie total construida no es igual a sobre rasante + bajo rasante", parcelas)
        For Each f In {"VistaResumen.htm", "VistaErroresTipo.htm", "HTML/9872023VH5797S.htm", "HTML/9872024VH5797S.htm"}
            Assert.True(File.Exists(Path.Combine(informe, f)), f)
        Next
        ' The detail page of a parcel whose folder holds its .JPG.
        Assert.Matches("FOTO:(<[^>]*>)+TRUE<", File.ReadAllText(Path.Combine(informe, "HTML", "9872023VH5797S.htm"), Ansi))
    End Sub

    <Fact>
    Public Sub ZipDeFXCC()
        Dim r = Valida(Path.Combine(Datos, "Entrega.zip"), True, NuevaCarpeta())
        Assert.Empty(r.Dialogos)
        Assert.True(r.Habilitado)
        ' Unzipped to <temp>ValidacionesFXCU1\Entrega and validated there (the parcel sits in a
        ' lower-case folder, obra), reports in the temp folder.
        Assert.True(File.Exists(Path.Combine(r.Temp, "ValidacionesFXCU1", "Entrega", "obra", "9872023VH5797S", "9872023VH5797S.DXF")))
        Dim log = Path.Combine(r.Temp, "valcu1.log")
        Assert.Contains(File.ReadAllLines(log, Ansi), Function(l) l.Contains("Comenzamos a procesar los ficheros 9872023VH5797S.DXF"))
        Assert.Empty(LineasDeError(log))
        Assert.True(File.Exists(Path.Combine(r.Temp, "validaFXCU1", "HTML", "9872023VH5797S.htm")))
    End Sub

    ''' <summary>
    ''' The same ZIP validated again after one of its files got shorter: the file an earlier run
    ''' unzipped there is written over whole, with none of its old tail left.
    ''' </summary>
    <Fact>
    Public Sub ZipValidadoOtraVez()
        Dim asc As String = Nothing
        Valida(Path.Combine(Datos, "Entrega.zip"), True, NuevaCarpeta(), Sub(f)
            asc = Path.Combine(G_DirectorioTemporal, "ValidacionesFXCU1", "Entrega", "obra", "9872023VH5797S", "9872023VH5797S.ASC")
            Directory.CreateDirectory(Path.GetDirectoryName(asc))
            File.WriteAllText(asc, New String("#"c, 1000))
        End Sub)
        Assert.DoesNotContain("#", File.ReadAllText(asc))
    End Sub

    ''' <summary>
    ''' Two parcels whose outlines overlap (Datos/FXCC/Superpuesta/9872025VH5797S is the clean one
    ''' moved 10 m east): validaSuperposicion logs ER_Superposicion once for each file.
    ''' </summary>
    <Fact>
    Public Sub SuperposicionDeDosFXCC()
        Dim origen = NuevaCarpeta()
        For Each d In {Path.Combine(Datos, "Carpeta", "9872023VH5797S"), Path.Combine(Datos, "Superpuesta", "9872025VH5797S")}
            Directory.CreateDirectory(Path.Combine(origen, Path.GetFileName(d)))
            For Each f In Directory.GetFiles(d)
                File.Copy(f, Path.Combine(origen, Path.GetFileName(d), Path.GetFileName(f)))
            Next
        Next
        Dim trabajo = NuevaCarpeta()
        Assert.Empty(Valida(origen, False, trabajo).Dialogos)
        Dim superpuestas = LineasDeError(Path.Combine(trabajo, "valcu1.log")).Where(Function(l) l.Contains("Se superponen")).ToArray()
        Assert.Equal(2, superpuestas.Length)
        Assert.All(superpuestas, Sub(l) Assert.True(l.Contains("9872023VH5797S.DXF") AndAlso l.Contains("9872025VH5797S.DXF"), l))
        Assert.Matches(" 36 +Grave", File.ReadAllText(Path.Combine(trabajo, "valcu1.res"), Ansi))
    End Sub

    ''' <summary>
    ''' The clean parcel with its PG surface text moved out of reach and its PS01 one mistyped: both are
    ''' reported, and the file is validated to its end.
    ''' </summary>
    <Fact>
    Public Sub SuperficiesErroneas()
        Dim origen = NuevaCarpeta(), d = Path.Combine(origen, "9872023VH5797S")
        Directory.CreateDirectory(d)
        For Each f In Directory.GetFiles(Path.Combine(Datos, "Carpeta", "9872023VH5797S"))
            File.Copy(f, Path.Combine(d, Path.GetFileName(f)))
        Next
        Dim dxf = Path.Combine(d, "9872023VH5797S.DXF"), t = File.ReadAllText(dxf)
        Dim i = t.IndexOf("4372005.50"), j = t.LastIndexOf(ControlChars.Lf & "200" & ControlChars.Cr) + 1
        File.WriteAllText(dxf, t.Substring(0, i) & "4372009.00" & t.Substring(i + 10, j - i - 10) & "abc" & t.Substring(j + 3))
        Dim trabajo = NuevaCarpeta()
        Assert.Empty(Valida(origen, False, trabajo).Dialogos)
        Dim log = File.ReadAllLines(Path.Combine(trabajo, "valcu1.log"), Ansi)
        Assert.DoesNotContain(log, Function(l) l.Contains("Error de programa"))
        Assert.Contains(log, Function(l) l.Contains("Falta texto de superficie para uso= I"))
        Assert.Contains(log, Function(l) l.Contains("La superficie no es un valor numérico, vale: 'abc'"))
    End Sub

    ''' <summary>chkKML writes <temp>\KML\<name>.KML, the drawing in geographic coordinates.</summary>
    <Fact>
    Public Sub OpcionKML()
        Dim r = Valida(Path.Combine(Datos, "Carpeta"), False, NuevaCarpeta(), Sub(f) Ctl(Of CheckBox)(f, "chkKML").Checked = True)
        Assert.Empty(r.Dialogos)
        Dim kml = File.ReadAllText(Path.Combine(r.Temp, "KML", "9872023VH5797S.KML"), Ansi)
        ' X 725000, Y 4372000 (UTM 30) lies at about 0.384 W, 39.468 N (Valencia).
        Assert.Matches("<coordinates>\s*-0\.38\d*,39\.46\d*,", kml)
        ' Placemarks name their style by its id after a hash.
        Assert.Contains("<styleUrl>#vivienda</styleUrl>", kml)
    End Sub

    ''' <summary>
    ''' chkPG: an FXCC of the general plan alone (Datos/FXCC/SoloPG, 0 significant floors) is
    ''' compared with the one the download service gives for its reference, which has floors. The
    ''' service is the stand-in stubs/CatastroFXCC/servidor.py serving Datos/FXCC/Carpeta, started
    ''' here on a free port of 127.0.0.1, and the setting DireccionSede points at it.
    ''' </summary>
    <Fact>
    Public Sub OpcionPGConElServicioDeDescarga()
        Dim raiz = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(raiz.FullName, "stubs", "CatastroFXCC"))
            raiz = raiz.Parent
        Loop
        Dim servidor = Path.Combine(raiz.FullName, "stubs", "CatastroFXCC", "servidor.py")
        Using p = Process.Start(New ProcessStartInfo("python3", """" & servidor & """ """ & Path.Combine(Datos, "Carpeta") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                Dim linea = p.StandardOutput.ReadLineAsync()
                Assert.True(linea.Wait(20000), "el servidor no arranca")
                CatObjects.General.SaveSetting("Sigca", "Settings", "DireccionSede", "http://127.0.0.1:" & linea.Result.Split(" "c)(1) & "/")
                Dim trabajo = NuevaCarpeta()
                Dim r = Valida(Path.Combine(Datos, "SoloPG"), False, trabajo, Sub(f) Ctl(Of CheckBox)(f, "chkPG").Checked = True)
                Assert.Empty(r.Dialogos)
                Assert.Contains(LineasDeError(Path.Combine(trabajo, "valcu1.log")), Function(l) l.Contains("9872023VH5797S") AndAlso l.Contains("El FXCC que viene es de SOLO PG, y el que hay en BD contiene plantas significativas"))
            Finally
                Interaction.DeleteSetting("Sigca", "Settings", "DireccionSede")
                p.Kill()
                p.WaitForExit(5000)
            End Try
        End Using
    End Sub

    ''' <summary>The clean parcel copied to a new folder, its DXF text changed by cambio, without its ASC if sinAsc.</summary>
    Private Function ParcelaCambiada(cambio As Func(Of String, String), Optional sinAsc As Boolean = False) As String
        Dim origen = NuevaCarpeta(), d = Path.Combine(origen, "9872023VH5797S")
        Directory.CreateDirectory(d)
        For Each f In Directory.GetFiles(Path.Combine(Datos, "Carpeta", "9872023VH5797S"))
            If Not (sinAsc AndAlso f.EndsWith(".ASC")) Then File.Copy(f, Path.Combine(d, Path.GetFileName(f)))
        Next
        Dim dxf = Path.Combine(d, "9872023VH5797S.DXF")
        File.WriteAllText(dxf, cambio(File.ReadAllText(dxf)))
        Return origen
    End Function

    ''' <summary>chkKML with a three-letter commercial use (CAL): described as Comercio, as coloured.</summary>
    <Fact>
    Public Sub OpcionKMLUsoDeTresLetras()
        Dim origen = ParcelaCambiada(Function(t) t.Replace(ControlChars.Lf & "1" & ControlChars.CrLf & "V" & ControlChars.Cr, ControlChars.Lf & "1" & ControlChars.CrLf & "CAL" & ControlChars.Cr))
        Dim r = Valida(origen, False, NuevaCarpeta(), Sub(f) Ctl(Of CheckBox)(f, "chkKML").Checked = True)
        Dim kml = File.ReadAllText(Path.Combine(r.Temp, "KML", "9872023VH5797S.KML"), Ansi)
        Assert.Contains("<styleUrl>#comercio</styleUrl>", kml)
        Assert.Contains("<description>Comercio - Sup:", kml)
    End Sub

    ''' <summary>
    ''' chkGenerarASC on a DXF without ASC whose floor 1 has the TP text "PLANTAS 1 A 3": the ASC
    ''' written gives that floor 3 equal floors.
    ''' </summary>
    <Fact>
    Public Sub AscGeneradoConTextoDePlantas()
        Dim n = ControlChars.CrLf
        Dim origen = ParcelaCambiada(Function(t) t.Replace("0" & n & "ENDSEC", String.Join(n, {"0", "TEXT", "8", "PS01-TP", "10", "725030.00", "20", "4372005.00", "1", "PLANTAS 1 A 3", "0", "ENDSEC"})), True)
        Valida(origen, False, NuevaCarpeta(), Sub(f)
            Ctl(Of CheckBox)(f, "chkGenerarASC").Checked = True
            Ctl(Of TextBox)(f, "txtDel").Text = "46" : Ctl(Of TextBox)(f, "txtMun").Text = "250" : Ctl(Of TextBox)(f, "txtNombreMun").Text = "VALENCIA"
        End Sub)
        Dim asc = File.ReadAllLines(Path.Combine(origen, "9872023VH5797S", "9872023VH5797S.ASC"), Ansi).ToList()
        Assert.Equal("03", asc(asc.IndexOf("PLANTAS 1 A 3") - 1))
    End Sub

    Private Shared Function Rectangulo(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As Polygon
        Return New Polygon(1, 5, {0}, {x0, x0, x1, x1, x0}, {y0, y1, y1, y0, y0})
    End Function

    ''' <summary>
    ''' EliminaRecintosMinusculos with no parcel shape: a 0.2 m strip beside a 10 m square is merged
    ''' into it.
    ''' </summary>
    <Fact>
    Public Sub RecintoMinusculoUnidoAlVecino()
        Dim recintos As New CatObjects.Collection
        recintos.Add(New Parcelario With {.shape = Rectangulo(0, 0, 10, 10)})
        recintos.Add(New Parcelario With {.shape = Rectangulo(10, 0, 10.2, 10)})
        Dim r = EliminaRecintosMinusculos(recintos, 1, 0.01)
        Assert.Equal(1, r.Count)
        Assert.Equal(102, Math.Abs(r.Item(1).shape.Area), 3)
    End Sub

    ''' <summary>
    ''' SuperficieSUNAU on a sheet (shapefiles LIMITES and ELEMPUN) of three squares, the first with
    ''' a centroid: the two without one share a border, and both are written to SUNAU1.
    ''' </summary>
    <Fact>
    Public Sub SuperficieSUNAUConDosRecintosSinCentroide()
        Dim d = NuevaCarpeta(), temp = NuevaCarpeta()
        For Each capa In {"LIMITES", "ELEMPUN"}
            Dim shp As New ficheroShapes With {.NombreFicheroShapes = Path.Combine(d, capa & ".SHP"), .NombreFicheroIndex = Path.Combine(d, capa & ".SHX")}
            Dim dbf As New FicheroDBASE With {.NombreFichero = Path.Combine(d, capa & ".DBF")}
            For Each c In {"MAPA", "FECHABAJA", "TTGGSS", "ATRIBUTO"}
                dbf.Fields.Add(New dBASEField With {.FieldName = c, .FieldType = If(c = "MAPA" OrElse c = "FECHABAJA", "N", "C"), .Fieldlen = 8}, c)
            Next
            Dim formas As Shape() = {New Point With {.X = 5, .Y = 5}}
            If capa = "LIMITES" Then formas = {New Line(1, 5, {0}, {0.0, 0, 10, 10, 0}, {0.0, 10, 10, 0, 0}), New Line(1, 5, {0}, {20.0, 20, 40, 40, 20}, {0.0, 10, 10, 0, 0}), New Line(1, 2, {0}, {30.0, 30}, {0.0, 10})}
            shp.TipoShape = formas(0).ShapeType
            shp.AbrirFicheroEscritura() : dbf.AbrirFicheroEscritura()
            For Each f In formas
                dbf.Fields("MAPA").Value = 1 : dbf.Fields("FECHABAJA").Value = 99999999 : dbf.Fields("ATRIBUTO").Value = "A"
                dbf.Fields("TTGGSS").Value = If(capa = "LIMITES", "111101", "115101")
                shp.WriteShape(f) : dbf.WriteRecord()
            Next
            shp.CerrarFichero() : dbf.CerrarFichero()
        Next
        Dim antes = G_DirectorioTemporal
        G_DirectorioTemporal = temp
        Try
            Dim n As Integer, superficie As Double, motivo As String = Nothing
            Assert.True(SuperficieSUNAU("", New DataConnection With {.Database = d}, 1, n, superficie, motivo), motivo)
            Assert.Equal(3, n)
            ' The index: a 100-byte header and 8 bytes a polygon.
            Assert.Equal(100L + 3 * 8, New FileInfo(Path.Combine(temp, "SUNAU1.SHX")).Length)
        Finally
            G_DirectorioTemporal = antes
        End Try
    End Sub

    ''' <summary>GetCSVAsDatatable: the last field of a row holds its text alone.</summary>
    <Fact>
    Public Sub CsvUltimoCampo()
        Dim csv = Path.Combine(NuevaCarpeta(), "datos.csv")
        File.WriteAllText(csv, "A;B" & ControlChars.CrLf & "1;2" & ControlChars.CrLf)
        Dim t = GetCSVAsDatatable(csv)
        Assert.Equal({"A", "B"}, t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal("2", t.Rows(0)("B"))
    End Sub
End Class
