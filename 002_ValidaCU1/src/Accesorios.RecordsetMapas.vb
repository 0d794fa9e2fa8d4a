Imports System.Net.Sockets
Imports CatObjects
Imports ValidaCU1.MODELO_DE_DATOS.ModeloDeDatos

Partial Public Module Accesorios

    ''' <summary>
    ''' Obtiene un filtrado del RecordSet de mapas, teniendo en cuenta el tipo de mapa y la ventana actual
    ''' </summary>
    ''' <param name="UsarVentanaActual">Indica si en la consulta hay que tener en cuenta los mapas que se ven en la ventana del mapa actual o no</param>
    ''' <param name="PerfilUsuario">Indica el perfil del usuario para filtrar los mapas. La cadena vendrá de G_Perfil de Main.vb, o sino estará vacia para obtener todos los mapas</param>
    Public Function RecordsetMapas(ByVal UsarVentanaActual As Boolean, Optional ByVal PerfilUsuario As String = "") As System.Data.DataTable

        Try

            Dim tmp As System.Data.DataTable
            Dim Rows() As System.Data.DataRow
            Dim ValidarHuso As Boolean

            ' Packages of type "PAQUETE SEDE" (matched in any letter case) yield no map list, and
            ' callers get Nothing.
            If G_Paquete.TipoObjeto.ToUpper = "PAQUETE SEDE" Then
                RecordsetMapas = Nothing
                Exit Function
            End If

            tmp = G_Paquete.Mapas.getDataTableMapas
            Select Case PerfilUsuario
                Case "U"
                    Rows = tmp.Select("TIPO='U'")
                Case "R"
                    Rows = tmp.Select("TIPO='R'")
                Case Else
                    ' An empty filter returns every row, so any profile other than "U" or "R"
                    ' gives all maps.
                    Rows = tmp.Select("")
            End Select

            If Not G_LlamadoDesdeSauce Then 'Cuando se llama desde Sauce los husos que se pueden usar son tan sólo los del paquete
                ' Outside Sauce, zones are checked only when running as "Sigca 3" or "Sigca
                ' 3.vshost"; from Sauce they are always checked.
                ValidarHuso = (Process.GetCurrentProcess.ProcessName = "Sigca 3.vshost") Or (Process.GetCurrentProcess.ProcessName = "Sigca 3") 'Para que sólo se devuelvan los husos de la tabla Huso en ValidaCU1
            Else
                ValidarHuso = True
            End If

            'R_CipSauce-21030: Propiedad que devuelva los husos posibles para el objeto paquete
            If ValidarHuso Then
                ' The zone list and the projection menu are built only once, on the first call;
                ' later calls reuse G_HusosPosibles and leave the menu as it is.
                If G_HusosPosibles Is Nothing Then
                    G_HusosPosibles = New Strings()
                    Dim HusosBBDD As New DataTable()
                    ' This refers to the same table as tmp, so the zones come from every map in
                    ' the package, whatever the profile filter.
                    HusosBBDD = tmp

                    If HusosBBDD.Rows.Count <> 0 Then
                        For Each row As DataRow In HusosBBDD.Rows
                            ' Each map's PROYE is added, plus its counterpart code. For example,
                            ' 30 or 25830 also adds 23030, and -30 or 23030 also adds 25830. Zone
                            ' 28 adds nothing extra, and duplicates are removed below.
                            G_HusosPosibles.Add(row("PROYE"))
                            Select Case row("PROYE")
                                Case 28, 25828
                                Case 29, 25829
                                    G_HusosPosibles.Add(23029)
                                Case 30, 25830
                                    G_HusosPosibles.Add(23030)
                                Case 31, 25831
                                    G_HusosPosibles.Add(23031)
                                Case -29, 23029
                                    G_HusosPosibles.Add(25829)
                                Case -30, 23030
                                    G_HusosPosibles.Add(25830)
                                Case -31, 23031
                                    G_HusosPosibles.Add(25831)
                            End Select
                        Next
                    End If

                    If G_HusosPosibles IsNot Nothing Then
                        frmPrincipal.stBarComboHusos.DropDownItems.Clear()
                        Dim HusosTable As New DataTable
                        HusosTable.Columns.Add("TEXTO")
                        HusosTable.Columns.Add("ID")
                        HusosTable.Rows.Clear()
                        For i As Integer = 0 To G_HusosPosibles.Count - 1
                            ' Entries are de-duplicated by display text. When two codes give the
                            ' same text, only the first one keeps its ID as the menu Tag.
                            Dim textoProyeccion As String = frmMapa.DameTextoProyeccion(G_HusosPosibles.Item(i))
                            If i = 0 Then
                                HusosTable.Rows.Add(textoProyeccion, G_HusosPosibles.Item(i))
                            Else
                                Dim encontrado As Boolean = False
                                For Each row As DataRow In HusosTable.Rows
                                    If row("TEXTO") = textoProyeccion Then
                                        encontrado = True
                                    End If
                                Next
                                If Not encontrado Then
                                    HusosTable.Rows.Add(textoProyeccion, G_HusosPosibles.Item(i))
                                End If
                            End If
                        Next
                        For Each row As DataRow In HusosTable.Rows
                            frmPrincipal.stBarComboHusos.DropDownItems.Add(row("TEXTO")).Tag = row("ID")
                        Next
                    End If

                    'Añadiendo los husos de Web mercator y lambert
                    frmPrincipal.stBarComboHusos.DropDownItems.Add("Web Mercator").Tag = 3785
                    frmPrincipal.stBarComboHusos.DropDownItems.Add("Lambert equiareal").Tag = 3035
                    frmPrincipal.stBarComboHusos.DropDownItems.Add("Personalizado...")
                End If
            End If

            If UsarVentanaActual = False Then
                RecordsetMapas = tmp
            Else

                RecordsetMapas = New DataTable

                RecordsetMapas.Columns.Add("MAPA", Type.GetType("System.Int32"))
                RecordsetMapas.Columns.Add("TIPO", Type.GetType("System.String"))
                RecordsetMapas.Columns("TIPO").MaxLength = 1
                RecordsetMapas.Columns.Add("PROYE", Type.GetType("System.Int32"))
                RecordsetMapas.Columns.Add("DESCRIP", Type.GetType("System.String"))
                RecordsetMapas.Columns.Add("DELEGACIO", Type.GetType("System.Int32"))
                RecordsetMapas.Columns.Add("MUNICIPIO", Type.GetType("System.Int32"))
                RecordsetMapas.Columns.Add("VPD", Type.GetType("System.Int32"))

                If Not tmp Is Nothing Then
                    For J As Integer = 0 To Rows.Length - 1
                        Dim Mapa As Integer = Rows(J).Item("Mapa")
                        Dim A_Mapa As pMapa = G_Paquete.Mapas.Item(Mapa)
                        If Not A_Mapa Is Nothing Then
                            ' Only maps of the chosen profile whose screen extent intersects the
                            ' current map view are copied.
                            If frmMapa.Map.Extent.Intersects(A_Mapa.ExtentPantalla) Then
                                RecordsetMapas.Rows.Add()
                                Dim fRow As Integer = RecordsetMapas.Rows.Count - 1
                                RecordsetMapas.Rows(fRow)("Mapa") = Mapa
                                RecordsetMapas.Rows(fRow)("Tipo") = Rows(J).Item("Tipo")
                                RecordsetMapas.Rows(fRow)("Proye") = Rows(J).Item("Proye")
                                RecordsetMapas.Rows(fRow)("Descrip") = Trim(Rows(J).Item("Descrip"))
                                RecordsetMapas.Rows(fRow)("Delegacio") = Rows(J).Item("Delegacio")
                                RecordsetMapas.Rows(fRow)("Municipio") = Rows(J).Item("Municipio")
                                ' Sources without a VPD column get 0.
                                If tmp.Columns("VPD") Is Nothing Then
                                    RecordsetMapas.Rows(fRow)("VPD") = "0"
                                Else
                                    RecordsetMapas.Rows(fRow)("VPD") = Rows(J).Item("VPD")
                                End If

                            End If
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Any failure returns Nothing, so callers must handle a missing table.
            RecordsetMapas = Nothing
            ShowError("'RecordsetMapas'. Error en la obtención del registro de mapas", ex, False)
        End Try

    End Function


#Region "Impresiones en papel"

    ''' <summary>
    ''' Imprime un texto delimitado por unos márgenes que puede ser de más de una página
    ''' </summary>
    ''' <param name="PosicionX">Posición X para comenzar a imprimir. El cambio de página comienza en la primera posición</param>
    ''' <param name="PosicionY">Posición Y para comenzar a imprimir</param>
    ''' <param name="prn">Objeto de impresión (Impresora mediante un wrapper de PDFlib)</param>
    ''' <param name="TextoCompleto">Texto a imprimir (var)</param>
    ''' <param name="SizeX">Tamaño horizontal de página</param>
    ''' <param name="SizeY">Tamaño vertical de página</param>
    Function ImprimeListado(ByRef PosicionX As Double, ByRef PosicionY As Double, ByVal prn As NOUSAR_PDFLibPrinter, ByVal TextoCompleto As String, Optional ByVal SizeX As Double = 1960, Optional ByVal SizeY As Double = 2700) As Boolean

        Try

            Dim NuevaLinea As String

            ' PosicionX and PosicionY are ByRef, so the caller receives the position after the
            ' last printed line.
            prn.SetBkMode(True)
            prn.SetTextColor(0)
            prn.SetTextAlign("L")

            prn.SetFont("courier", 0, 25, 0, False, False, False, 49)

            ' The loop ends only when TextoCompleto is empty, so each pass must consume the line
            ' it prints.
            Do While TextoCompleto <> ""
                ' With the default SizeY of 2700, a new page starts once Y passes 2600. Lines sit
                ' at 50, 90, ... 2570, which gives 64 lines per page.
                If PosicionY > SizeY - 100 Then
                    prn.NewPage(SizeX, SizeY)
                    ' The background mode and font are set again on each new page, so every page
                    ' prints like the first.
                    prn.SetBkMode(True)
                    PosicionY = 50

                    prn.SetFont("courier", 0, 25, 0, False, False, False, 49)
                End If
                NuevaLinea = GetFirstWord(TextoCompleto, Convert.ToChar(10), True)
                ' Lines are split at LF, which ends them both where vbCrLf is CR LF and where it is
                ' the LF of Environment.NewLine (CatObjects' vbCrLf under Mono); the CR of a CR LF
                ' pair is left at the end of the line and is dropped here.
                If Right(NuevaLinea, 1) = Convert.ToChar(13) Then NuevaLinea = Left(NuevaLinea, Len(NuevaLinea) - 1)
                prn.DrawTexto(PosicionX, PosicionY, NuevaLinea)
                PosicionY = PosicionY + 40
            Loop

        Catch ex As Exception
            ShowError("ImprimeListado", ex, True)
        End Try

    End Function

#End Region

    Public Sub LimpiaColeccion(ByVal tmpCol As CatObjects.Collection)

        Dim i As Integer

        If tmpCol Is Nothing Then
            Exit Sub
        End If

        ' Items are removed from last to first using 1-based indexes, so the indexes still to
        ' visit stay valid. A Nothing collection is ignored.
        For i = tmpCol.Count To 1 Step -1
            tmpCol.Remove(i)
        Next

    End Sub

End Module
