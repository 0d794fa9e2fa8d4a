' Finds the map extent and projection zone of a file on disk, and also holds a few small window
' and grid helpers. GetExtentFichero picks a loader from the last three letters of the file name
' and returns its rectangle, passing the zone back through huso. For project files it calls itself
' once per file layer and merges the rectangles into one. MiStr formats numbers with a dot as the
' decimal point. The window routines wrap Win32 calls, and PulsarBotonRaton opens the main form's
' popup menu from a grid.
Option Strict Off
Option Explicit On

Imports CatObjects
Imports DefFuncionesActiveX.Conexiones
Imports DefFuncionesActiveX.DefinicionesFunciones
Imports DefFuncionesActiveX.Objetos
Imports DefFuncionesActiveX.Proyecciones
Imports System.IO
Imports System.Text
Imports ValidaCU1.ventanas
Imports ValidaCU1.modCadenas
Imports ValidaCU1.modFileSystem
Imports ValidaCU1.modTrazas
Imports ValidaCU1.xml
Imports ValidaCU1.shapes

Partial Public Module Accesorios

    ''' <summary>
    ''' DirectorioInicio must end with a backslash, because it is joined directly to the name. The
    ''' result is Nothing for an unknown extension, an invalid or unreadable layer, or a rejected
    ''' extent. huso is reset to 0 before any branch runs.
    ''' </summary>
    Public Function GetExtentFichero(ByVal DirectorioInicio As String, ByVal NombreFichero As String,
                                     ByRef huso As Integer, Optional ByVal fLog As Integer = 0,
                                     Optional ByVal conTimeOut As Boolean = False, Optional ByVal mostrarMensajes As Boolean = True) As Rectangle
        '-------------------------------------------------------------------
        'Función que obtiene el extent del fichero pasado como parámetro
        'Devuelve null en caso de error o si el fichero no existe
        '-------------------------------------------------------------------
        Try

            Dim oCapa As New ImageLayer
            Dim oSM As MapLayer
            Dim oExtent As Rectangle = Nothing
            If fLog <> 0 Then

            End If
            ' Only the last three characters are compared, uppercased; "a.tif" gives "TIF", while
            ' "a.jpeg" gives "PEG", matches no branch and returns Nothing.
            Dim ext As String = UCase(Right(NombreFichero, 3))
            huso = 0

            If ext = "TIF" Or ext = "JPG" Or ext = "JP2" Or ext = "BMP" Or ext = "SID" Then
                oCapa.forzarGDAL = True
                oCapa.File = DirectorioInicio & NombreFichero
                If oCapa.Valid Then
                    ' A raster extent is kept only if its Bottom is over 1000000; the shapefile
                    ' and CAD branches test Top instead. If the test fails, the result is Nothing
                    ' and huso stays 0.
                    If oCapa.Extent.Bottom > 1000000 Then
                        oExtent = oCapa.Extent
                        If oCapa.Proyeccion IsNot Nothing Then huso = oCapa.Proyeccion.identif
                    End If
                End If
            ElseIf ext = "SHP" And UCase(Left(NombreFichero, 5)) <> "ORTOS" Then
                ' Shapefiles whose names start with "ORTOS", in any case, never reach this branch,
                ' so they return Nothing.
                oSM = ConectaShapefile(DirectorioInicio & NombreFichero, mostrarMensajes)
                If oSM IsNot Nothing Then
                    If oSM.Extent.Top > 1000000 Then
                        oExtent = oSM.Extent
                        If oSM.Proyeccion IsNot Nothing Then
                            If oSM.Proyeccion.identif <> 0 Then huso = oSM.Proyeccion.identif
                        End If
                    End If
                End If
            ElseIf ext = "DXF" Or ext = "DGN" Then
                Dim oCADLyrAux, oCADLyrAuxPt, oCADLyr, oCADLyrPnt As MapLayer
                oCADLyrAux = Nothing
                oCADLyrAuxPt = Nothing
                oCADLyr = Nothing
                oCADLyrPnt = Nothing
                If ext = "DXF" Then


                    ' All four layers are filled by reference, but only the point layer is used
                    ' for the extent; for DGN, ConectaCAD's layer goes into the same variable so
                    ' one check serves both.
                    conectaLayersDXF(DirectorioInicio & NombreFichero, oCADLyrAux, oCADLyrAuxPt, oCADLyr, oCADLyrPnt, True)

                Else

                    oCADLyrPnt = ConectaCAD(DirectorioInicio & NombreFichero, TiposCAD.CADLine, True)

                End If
                If oCADLyrPnt IsNot Nothing Then
                    If oCADLyrPnt.Extent.Top > 1000000 Then
                        oExtent = oCADLyrPnt.Extent
                        If oCADLyrPnt.Proyeccion IsNot Nothing Then
                            If oCADLyrPnt.Proyeccion.identif <> 0 Then huso = oCADLyrPnt.Proyeccion.identif
                        End If
                    End If
                End If
                oCADLyrPnt = Nothing
            ElseIf ext = "ECW" Then
                Dim oRaster As ImageLayer
                ' ECW has no coordinate threshold; any layer returned gives its extent.
                oRaster = ConectaImageFile(DirectorioInicio & NombreFichero, False)
                If oRaster IsNot Nothing Then
                    oExtent = oRaster.Extent
                    If oRaster.Proyeccion IsNot Nothing Then huso = oRaster.Proyeccion.identif
                    ' This overwrites the zone read from the projection, so the Huso property
                    ' decides the result.
                    huso = oRaster.Huso
                End If
            ElseIf ext = "AEP" Then
                oExtent = Nothing
                Dim oConfigFile As New ConfigFile
                oConfigFile.NombreFichero = DirectorioInicio & NombreFichero
                Dim dir As String
                dir = Left(DirectorioInicio, Len(DirectorioInicio) - 1) 'Quitamos la última contrabarra al directorio
                Dim NumCapas As Integer
                ' If LAYERCOUNT is missing, Val gives 0, the loop never runs, and Nothing is
                ' returned.
                NumCapas = Val(oConfigFile.GetString("MAP", "LAYERCOUNT"))
                Dim fich As String
                ' Layers are walked from the highest index down to 0.
                For i As Integer = NumCapas - 1 To 0 Step -1
                    Dim Seccion As String : Seccion = "MAPLAYER" & Trim(i)
                    Dim Work As String = oConfigFile.GetString(Seccion, "WORKSPACE")
                    Dim cad As String = oConfigFile.GetString(Seccion, "BASE")
                    Dim str As String = GetFirstWord(cad, "^", True)
                    If str = "0" Or str = "3" Then 'Es capa fichero
                        fich = GetFirstWord(cad, "^", True)
                        Work = Trim(Work)
                        ' A workspace of "." means the project's own folder. A bracketed workspace
                        ' such as "[A]" becomes "[A]C:\p" when dir is "C:\p".
                        If Work = "." Then Work = dir
                        If Right(Work, 1) = "]" Then
                            If Left(Work, 1) = "[" Then Work = Work & dir
                        End If
                        If Work <> "" Then
                            If Right(Work, 1) <> "\" Then Work = Work & "\"
                            fich = Work & fich
                        End If
                        ' A bare file name with no folder is resolved against the project folder.
                        If dirName(fich) = "" Then fich = dir & "\" & fich
                        If System.IO.File.Exists(dirName(fich) & "\" & FileName(fich)) Then
                            Dim oExtentAux As Rectangle
                            ' Each recursive call resets huso first, so the final zone is the one
                            ' from the last layer processed, even if that is 0.
                            oExtentAux = GetExtentFichero(dirName(fich) & "\", FileName(fich), huso)
                            If oExtentAux IsNot Nothing Then
                                If oExtent Is Nothing Then
                                    oExtent = oExtentAux
                                Else
                                    ' Merges the two boxes into one that covers both; X 0–10 and X
                                    ' 5–20 give X 0–20, and the same holds for Y.
                                    If oExtentAux.Left < oExtent.Left Then oExtent.Left = oExtentAux.Left
                                    If oExtentAux.Right > oExtent.Right Then oExtent.Right = oExtentAux.Right
                                    If oExtentAux.Bottom < oExtent.Bottom Then oExtent.Bottom = oExtentAux.Bottom
                                    If oExtentAux.Top > oExtent.Top Then oExtent.Top = oExtentAux.Top
                                End If
                            End If
                        End If
                    End If
                Next
            End If


            GetExtentFichero = oExtent

        Catch ex As Exception
            GetExtentFichero = Nothing
            ' Errors are reported to the user only when fLog is 0; the caller still gets Nothing
            ' either way.
            If fLog = 0 Then ShowError(" Error obteniendo extensión del fichero: " & DirectorioInicio & NombreFichero, ex, False)
        End Try


    End Function

    Public Function MiStr(Numero As System.Double) As String
        ' ToString uses the current culture, so under a comma-decimal culture 3.5 prints "3,5" and
        ' is returned as "3.5".
        Return Replace(Numero.ToString(""), ",", ".", 0, 0, 0)
    End Function

    Sub MuestraVentanaWindows(ByVal hwnd As Integer, Optional ByVal ModoVentana As Integer = SW_RESTORE)
        Dim r As Integer
        ' Return values of both calls are ignored; the window is shown in the given mode, by
        ' default restored, and then brought to the front.
        r = ShowWindow(hwnd, ModoVentana)
        r = SetForegroundWindow(hwnd)
    End Sub

    Sub FormOnTop(ByVal hwnd As Integer, ByVal Top As Boolean)

        If (Top) Then
            ' Flags 3 mean SWP_NOSIZE plus SWP_NOMOVE, so only the z-order changes; -2 is
            ' HWND_NOTOPMOST.
            Dim r = SetWindowPos(hwnd, HWND_TOPMOST, 0, 0, 0, 0, 3)
        Else
            Dim r = SetWindowPos(hwnd, -2, 0, 0, 0, 0, 3)
        End If
    End Sub

    Sub PulsarBotonRaton(ByVal dg As DataGridView, ByVal e As MouseEventArgs, ByVal TipoInfo As String, ByVal MostrarPopUp As Boolean)
        ' Any runtime error jumps to L0 and leaves without a message, including a DataSource that
        ' is not a DataTable.
        On Error GoTo L0
        If MostrarPopUp Then
            ' The information type is only checked when a popup is wanted.
            If UCase(TipoInfo) <> "ALFA" And UCase(TipoInfo) <> "CARTO" And UCase(TipoInfo) <> "PARCELARIO" And UCase(TipoInfo) <> "NOTREGH" Then
                MessageBox.Show("Tipo de información " & TipoInfo & " desconocido. Se cancela la operación", "Sigca 3", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        End If

        Dim TablaFichas As Boolean = False
        Dim dt As DataTable = dg.DataSource
        ' A two-column table with CAMPO/VALOR captions is treated as a record sheet: its own
        ' selection is cleared, it is fully selected for the menu, and it is cleared again
        ' afterwards.
        If dt.Columns.Count = 2 And UCase(dt.Columns(0).Caption) = "CAMPO" And UCase(dt.Columns(1).Caption) = "VALOR" Then
            TablaFichas = True
            dg.ClearSelection()
        End If

        If e.Button = Windows.Forms.MouseButtons.Right Then ' Muestra el menú
            If TablaFichas Then
                dg.SelectAll()
            End If
            ' The menu opens only on a right click, and only when rows are selected or the grid is
            ' a record sheet.
            If dg.SelectedRows.Count > 0 Or TablaFichas Then
                modValCU1.frmPrincipal.MostrarPopUp(TipoInfo, dg, e)
                If TablaFichas Then
                    dg.ClearSelection()
                    ' Deselects the remaining rows one by one until none are left selected.
                    While dg.SelectedRows.Count > 0
                        dg.SelectedRows(0).Selected = False
                    End While
                End If
            End If
        End If
        Exit Sub
L0:

    End Sub

End Module
