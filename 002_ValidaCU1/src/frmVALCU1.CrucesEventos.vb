' Cross-checks two tables of unit rows floor by floor and records every outcome in a result table
' and, optionally, a tab-separated text writer; the remaining members handle form events.
' cruceRefundido takes each floor from getPlantas of the first table, uses escaleraIgual and
' puertaIgual on both tables to choose whether stair and door must match, then calls cruzaLocal
' once in each direction so unmatched rows on either side are reported, tagged FXCC or FIN.
' cruzaLocal appends rows to dtFileXLS, which must already have the PCAT1 to FECHA columns it
' writes. The closing handler packs the error-type tables into saved settings.
Imports System.IO
Imports System.Collections.Generic
Imports CatObjects
Imports CatObjects.General
Imports CatObjects.General.Excel
Imports CatObjects.Objetos


Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

#Region "Variables Globales Privadas"

#End Region

#Region "Declaraciones"


#End Region

#Region "Propiedades"


#End Region


#Region "Metodos Privados"

#Region "Cruces"

    ''' <summary>
    ''' Returns False if any non-common seed row on the floor finds no target row or an exception is
    ''' caught, and True otherwise; every non-common seed row on the floor gets exactly one result
    ''' row, OK or FALLO.
    ''' </summary>
    Private Function cruzaLocal(ByRef rsLocalesSemilla As DataTable, ByRef rsLocalesDestino As DataTable, ByRef escIguales As Boolean, ByRef puertIguales As Boolean, ByRef Planta As String, ByRef finca As String, ByVal dtFileXLS As DataTable, ByRef Pcat1 As String, ByRef Pcat2 As String, Optional ByRef Tipo As String = "", Optional ByRef swTXT As System.IO.StreamWriter = Nothing) As Boolean
        Try
            cruzaLocal = True
            ' Whatever OrdenaDataTable returns replaces the caller's reference, because the
            ' parameter is ByRef.
            rsLocalesSemilla = OrdenaDataTable(rsLocalesSemilla, "PLANTA")

            Dim rsLocales() As DataRow
            Dim Pos As Integer, i As Integer
            Dim trobat As Boolean, EscCruce As Boolean
            Dim escOrig As Boolean = escIguales
            Dim usados As New List(Of DataRow)

            ' Only seed rows on the given floor are checked; if there are none, both loops do
            ' nothing and the result stays True.
            rsLocales = rsLocalesSemilla.Select("PLANTA='" & Planta & "'")
            For i = 0 To rsLocales.Length - 1

                ' Lets the form repaint and handle other events during long comparisons, so UI
                ' events can run in the middle of this loop.
                Application.DoEvents()

                ' Common rows are not compared here; the second loop below writes them as OK.
                If Not esComun(rsLocales(i)) Then
                    ' escIguales is restored for each seed row, so a seed row that is AAL on
                    ' stair T, or AAP on stair G or A, ignores stairs for that row only.
                    escIguales = escOrig
                    If rsLocales(i).Item("Destino") = "AAL" And (Trim(rsLocales(i).Item("escalera")) = "T") And escIguales Then
                        escIguales = False
                    End If
                    If rsLocales(i).Item("Destino") = "AAP" And (Trim(rsLocales(i).Item("escalera")) = "G" Or Trim(rsLocales(i).Item("escalera")) = "A") And escIguales Then
                        escIguales = False
                    End If

                    ' EscCruce starts equal to escIguales and is reset after each target row, so a
                    ' target row's AAL/T or AAP/G/A exemption affects only its own comparison.
                    trobat = False
                    EscCruce = escIguales

                    ' The target table is not filtered by floor, so the Planta test in each branch
                    ' does that. Matched target rows are kept in usados, so two equal seed rows
                    ' cannot match the same target row.
                    For Each rw As DataRow In rsLocalesDestino.Rows
                        If Not trobat AndAlso Not usados.Contains(rw) Then
                            If rw.Item("Destino") = "AAL" And Trim(rw.Item("escalera")) = "T" And escIguales Then
                                EscCruce = False
                            End If
                            If rw.Item("Destino") = "AAP" And (Trim(rw.Item("escalera")) = "G" Or Trim(rw.Item("escalera")) = "A") And escIguales Then
                                EscCruce = False
                            End If
                            ' The branch decides which fields must match; floor, Destino and
                            ' Superficie always must. Example: escIguales True, puertIguales True,
                            ' seed AAL on stair T: escIguales becomes False, so the second branch
                            ' runs and the door must match but the stair need not. With escIguales
                            ' True and puertIguales False no branch applies and nothing matches;
                            ' cruceRefundido never passes that pair.
                            If (escIguales And EscCruce And puertIguales) Then
                                If Trim(rw.Item("escalera")) = Trim(rsLocales(i).Item("escalera")) And Trim(rw.Item("puerta")) = Trim(rsLocales(i).Item("puerta")) And Trim(rw.Item("Planta")) = Trim(Planta) And Trim(rw.Item("Destino")) = Trim(rsLocales(i).Item("Destino")) And Trim(rsLocales(i).Item("Superficie")) = Trim(rw.Item("Superficie")) Then
                                    trobat = True
                                End If
                            ElseIf (Not (escIguales And EscCruce) And puertIguales) Then
                                If Trim(rw.Item("puerta")) = Trim(rsLocales(i).Item("puerta")) And Trim(rw.Item("Planta")) = Trim(Planta) And Trim(rw.Item("Destino")) = Trim(rsLocales(i).Item("Destino")) And Trim(rsLocales(i).Item("Superficie")) = Trim(rw.Item("Superficie")) Then
                                    trobat = True
                                End If
                            ElseIf (Not (escIguales And EscCruce) And Not puertIguales) Then
                                If Trim(rw.Item("Planta")) = Trim(Planta) And Trim(rw.Item("Destino")) = Trim(rsLocales(i).Item("Destino")) And Trim(rsLocales(i).Item("Superficie")) = Trim(rw.Item("Superficie")) Then
                                    trobat = True
                                End If
                            End If
                            ' Only the matching row is added; once trobat is True, the guard at
                            ' the top skips the remaining target rows.
                            If trobat Then usados.Add(rw)
                            EscCruce = escIguales
                        End If
                    Next

                    ' An unmatched row is written as FALLO and makes the function return False; a
                    ' matched row is written the same way with OK.
                    If Not trobat Then
                        cruzaLocal = False

                        dtFileXLS.Rows.Add()
                        Pos = dtFileXLS.Rows.Count - 1
                        dtFileXLS.Rows(Pos).Item("PCAT1") = Pcat1
                        dtFileXLS.Rows(Pos).Item("PCAT2") = Pcat2
                        dtFileXLS.Rows(Pos).Item("ESC") = rsLocales(i).Item("Escalera")
                        dtFileXLS.Rows(Pos).Item("PLANTA") = Planta
                        dtFileXLS.Rows(Pos).Item("PUERTA") = rsLocales(i).Item("puerta")
                        dtFileXLS.Rows(Pos).Item("DESTINO") = rsLocales(i).Item("Destino")
                        dtFileXLS.Rows(Pos).Item("SUPERFICIE") = rsLocales(i).Item("Superficie")
                        dtFileXLS.Rows(Pos).Item("CRUCE") = "FALLO"
                        dtFileXLS.Rows(Pos).Item("TIPO") = Tipo
                        dtFileXLS.Rows(Pos).Item("FECHA") = rsLocales(i).Item("Fecha")
                        If swTXT IsNot Nothing Then
                            ' The text line joins Pcat1 and Pcat2 with no separator, then
                            ' tab-separates stair, floor, door, Destino, Superficie, result, Tipo
                            ' and Fecha.
                            swTXT.WriteLine(Pcat1 & Pcat2 & vbTab & rsLocales(i).Item("escalera") & vbTab & Planta & vbTab & rsLocales(i).Item("puerta") & vbTab & rsLocales(i).Item("Destino") & vbTab & rsLocales(i).Item("Superficie") & vbTab & "FALLO" & vbTab & Tipo & vbTab & rsLocales(i).Item("Fecha"))
                        End If
                    Else

                        dtFileXLS.Rows.Add()
                        Pos = dtFileXLS.Rows.Count - 1
                        dtFileXLS.Rows(Pos).Item("PCAT1") = Pcat1
                        dtFileXLS.Rows(Pos).Item("PCAT2") = Pcat2
                        dtFileXLS.Rows(Pos).Item("ESC") = rsLocales(i).Item("Escalera")
                        dtFileXLS.Rows(Pos).Item("PLANTA") = Planta
                        dtFileXLS.Rows(Pos).Item("PUERTA") = rsLocales(i).Item("puerta")
                        dtFileXLS.Rows(Pos).Item("DESTINO") = rsLocales(i).Item("Destino")
                        dtFileXLS.Rows(Pos).Item("SUPERFICIE") = rsLocales(i).Item("Superficie")
                        dtFileXLS.Rows(Pos).Item("CRUCE") = "OK"
                        dtFileXLS.Rows(Pos).Item("TIPO") = Tipo
                        dtFileXLS.Rows(Pos).Item("FECHA") = rsLocales(i).Item("Fecha")
                        If swTXT IsNot Nothing Then
                            swTXT.WriteLine(Pcat1 & Pcat2 & vbTab & rsLocales(i).Item("escalera") & vbTab & Planta & vbTab & rsLocales(i).Item("puerta") & vbTab & rsLocales(i).Item("Destino") & vbTab & rsLocales(i).Item("Superficie") & vbTab & "OK" & vbTab & Tipo & vbTab & rsLocales(i).Item("Fecha"))
                        End If
                    End If
                End If
            Next


            ' Common rows on the floor are recorded as OK without comparison and are never written
            ' to swTXT; the count test is on the whole seed table, but an empty rsLocales leaves
            ' the loop empty anyway.
            If rsLocalesSemilla.Rows.Count > 0 Then
                For Each rw As DataRow In rsLocales
                    If esComun(rw) Then
                        dtFileXLS.Rows.Add()
                        Pos = dtFileXLS.Rows.Count - 1
                        dtFileXLS.Rows(Pos).Item("PCAT1") = Pcat1
                        dtFileXLS.Rows(Pos).Item("PCAT2") = Pcat2
                        dtFileXLS.Rows(Pos).Item("ESC") = rw.Item("Escalera")
                        dtFileXLS.Rows(Pos).Item("PLANTA") = Planta
                        dtFileXLS.Rows(Pos).Item("PUERTA") = rw.Item("puerta")
                        dtFileXLS.Rows(Pos).Item("DESTINO") = rw.Item("Destino")
                        dtFileXLS.Rows(Pos).Item("SUPERFICIE") = rw.Item("Superficie")
                        dtFileXLS.Rows(Pos).Item("CRUCE") = "OK"
                        dtFileXLS.Rows(Pos).Item("TIPO") = Tipo
                        dtFileXLS.Rows(Pos).Item("FECHA") = rw.Item("Fecha")

                    End If
                Next


            End If


        Catch ex As Exception
            ' Rows already appended to dtFileXLS before the error stay there.
            ShowError("cruzaLocal", ex, False)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns True when either table is Nothing or empty, doing nothing; the result does not
    ''' reflect mismatches, because the return values of cruzaLocal are discarded, so False means
    ''' only that an exception was caught.
    ''' </summary>
    Private Function cruceRefundido(ByRef rsLocalesCU1 As DataTable, ByRef rsLocalesFIN As DataTable, ByRef dtFileXLS As DataTable, ByRef pCatastral1 As String, ByRef pCatastral2 As String, ByRef swTXT As StreamWriter) As Boolean
        Try

            If Not rsLocalesCU1 Is Nothing Then
                If Not rsLocalesFIN Is Nothing Then
                    If rsLocalesCU1.Rows.Count <> 0 And rsLocalesFIN.Rows.Count <> 0 Then
                        ' Floors come only from the first table, so rows in the second table on
                        ' floors absent from the first are never visited or reported.
                        Dim rsPlantasFXCC As CatObjects.Strings = getPlantas(rsLocalesCU1)

                        For Each Planta As Object In rsPlantasFXCC

                            ' If escaleraIgual holds for both tables the stair is ignored, and if
                            ' puertaIgual also holds for both the door is ignored too; if only the
                            ' stair test passes the door must match; otherwise stair and door must
                            ' both match, apart from the AAL/AAP exemptions inside cruzaLocal.
                            If escaleraIgual(rsLocalesCU1, Planta) And escaleraIgual(rsLocalesFIN, Planta) Then
                                If puertaIgual(rsLocalesCU1, Planta) And puertaIgual(rsLocalesFIN, Planta) Then
                                    'Veriifcar que las plantas coinciden
                                    cruzaLocal(rsLocalesCU1, rsLocalesFIN, False, False, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FXCC", swTXT)
                                    ' The reverse call reports FIN rows with no CU1 counterpart;
                                    ' matched rows get an OK row from each direction, so a fully
                                    ' matching floor yields two OK rows per pair.
                                    cruzaLocal(rsLocalesFIN, rsLocalesCU1, False, False, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FIN", swTXT)

                                Else


                                    cruzaLocal(rsLocalesCU1, rsLocalesFIN, False, True, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FXCC", swTXT)
                                    cruzaLocal(rsLocalesFIN, rsLocalesCU1, False, True, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FIN", swTXT)


                                End If
                            Else
                                cruzaLocal(rsLocalesCU1, rsLocalesFIN, True, True, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FXCC", swTXT)
                                cruzaLocal(rsLocalesFIN, rsLocalesCU1, True, True, Planta, "", dtFileXLS, pCatastral1, pCatastral2, "FIN", swTXT)

                            End If
                        Next
                    End If
                End If

            End If
            Return True
        Catch ex As Exception
            ShowError("cruceRefundido", ex, False)
            Return False

        End Try
    End Function

#End Region


#End Region

#Region "Eventos"

    ''' <summary>
    ''' Opens frmIncluirFXCC modally; its dialog result is not used.
    ''' </summary>
    Private Sub GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem.Click
        Try
            frmIncluirFXCC.ShowDialog()

        Catch ex As Exception
            ShowError("GeneraFINConLosFXCCDelDirectorioSeleccionadoToolStripMenuItem_Click", ex, False)

        End Try

    End Sub

    ''' <summary>
    ''' Unchecking hides optFXCCEnFIN and selects optDirectorio; checking shows the option only
    ''' while chkValidarFXCU1 is also checked.
    ''' </summary>
    Private Sub chkValidaFINN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkValidaFINN.CheckedChanged
        If Not chkValidaFINN.Checked Then
            optFXCCEnFIN.Visible = False
            optDirectorio.Checked = True
        Else
            If chkValidarFXCU1.Checked Then
                optFXCCEnFIN.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dialog result is not checked; on cancel the new dialog's FileName stays empty, so the
    ''' text box keeps its value.
    ''' </summary>
    Private Sub cmdExaminarFINN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExaminarFINN.Click
        Try
            Dim rutaFIN As String
            Dim dlgComun1 As New OpenFileDialog
            With dlgComun1
                .Title = "Seleccione un fichero FIN"
                .Filter = "Todos los ficheros|*.*"
                .ShowDialog()
                rutaFIN = .FileName
            End With


            If rutaFIN <> "" Then txtFicheroFINN.Text = rutaFIN
        Catch ex As Exception
            ShowError("cmdExaminarFINN_Click", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' optDirectorio chooses between picking a folder and picking a single ZIP file, and either
    ''' path goes to txtDirectorio.
    ''' </summary>
    Private Sub cmdExaminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExaminar.Click
        Try

            Dim pathComun As String
            If optDirectorio.Checked Then

                Dim dlgComun1 As New FolderBrowserDialog
                With dlgComun1
                    .Reset()
                    .Description = " Seleccionar una carpeta "
                    ' The folder browser starts in the folder of the FIN file path, or with an
                    ' empty path when the box is blank.
                    .SelectedPath = dirName(IIf(nvl(txtFicheroFINN.Text, "") = "", "", txtFicheroFINN.Text))
                    Dim rc As DialogResult = .ShowDialog
                    If rc = DialogResult.OK Then
                        pathComun = .SelectedPath
                    End If
                    .Dispose()
                End With

            Else
                Dim dlgComun1 As New OpenFileDialog
                With dlgComun1
                    .Title = "Seleccione un ficheros a incorporar"
                    .Filter = "Ficheros Comprimidos (.ZIP)|*.zip"
                    .ShowDialog()
                    pathComun = .FileName
                End With
            End If

            ' If the folder dialog is cancelled pathComun stays Nothing, which VB compares equal
            ' to "", so the text box is left unchanged.
            If pathComun <> "" Then txtDirectorio.Text = pathComun
        Catch ex As Exception
            ShowError("cmdexaminar_Click", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each error-type table is saved as one setting string of rows written as Tipo;texto;Nivel
    ''' joined by #; for example two rows give "A;x;1#B;y;2". A table that is Nothing is saved as an
    ''' empty string.
    ''' </summary>
    Private Sub frmVALCU1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            Dim errorAux As String
            If rsErroresTipoFXCC Is Nothing Then
                SaveSetting("Sigca", "Settings", "ErroresFXCC", "")
            Else
                For Each dw As DataRow In rsErroresTipoFXCC.Rows
                    errorAux = errorAux & dw("Tipo") & ";" & dw("texto") & ";" & dw("Nivel") & "#"
                Next
                ' Every row adds a trailing #, so the last character is cut off.
                errorAux = modCadenas.Left(errorAux, Len(errorAux) - 1)
                SaveSetting("Sigca", "Settings", "ErroresFXCC", errorAux)

            End If

            If rsErroresTipoCruce Is Nothing Then
                SaveSetting("Sigca", "Settings", "ErroresCruceFXCC", "")
            Else
                ' errorAux still holds the FXCC list, so it is cleared before the cruce list is
                ' built.
                errorAux = ""
                For Each dw As DataRow In rsErroresTipoCruce.Rows
                    errorAux = errorAux & dw("Tipo") & ";" & dw("texto") & ";" & dw("Nivel") & "#"
                Next
                errorAux = modCadenas.Left(errorAux, Len(errorAux) - 1)
                SaveSetting("Sigca", "Settings", "ErroresCruceFXCC", errorAux)
            End If

            ' The tables are released only after both settings have been saved; rsErroresTipoFIN
            ' is cleared but never saved here.
            rsErroresTipoFXCC = Nothing
            rsErroresTipoFIN = Nothing
            rsErroresTipoCruce = Nothing

        Catch ex As Exception
            ShowError("frmVALCU1_FormClosing", ex, False)

        End Try

    End Sub

#End Region
End Class
