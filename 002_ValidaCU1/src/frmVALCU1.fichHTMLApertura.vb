' Builds the HTML summary page that reports the results of three validations, FXCC, FIN and the
' cross check between them, as one string. Each error array supplies its counts at indices 1 to 4,
' which fill the Avisos, Leves, Graves and Fatales columns, and each route supplies the folder
' prefix for that validation's detail link. The cross row shows an extra notice when FXCC or FIN
' has serious or fatal errors. Totals per severity and farm counts for the cross follow, and any
' exception is routed to modTrazas.ShowError. The parameters are passed ByRef but are only read.
Partial Public Class frmVALCU1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The return value is built by repeatedly appending to the function name, so the string grows
    ''' in table order and must end with the closing tags added last. Each error array needs at
    ''' least five elements because indices 1 to 4 are read and index 0 is ignored. Every route is
    ''' concatenated directly with "VistaResumen.htm", so it must already end with a path separator.
    ''' </summary>
    Private Function fichHTMLApertura(ByRef erroresFXCU1() As Integer, ByRef erroresFINN() As Integer, ByRef erroresCruce() As Integer, ByRef rutaCu1 As String, ByRef rutaFINN As String, ByRef rutaCruce As String, ByRef TipoCruce As String, ByRef numFincasFXCC As Integer, ByRef numFincasFin As Integer, ByRef numCruzan As Integer) As String
        ' Any exception, such as an index outside an error array or an Integer overflow in the
        ' totals, goes to the Catch block below.
        Try
            ' This first piece opens the page, header and table, writes the FXCC and FIN rows, and
            ' stops inside the last cell of the cross row, so one of the two branches below must
            ' close that cell and row. The date comes from the current culture's short date
            ' format. Routes and counts are inserted without HTML escaping.
            fichHTMLApertura = "<html>" & _
                "<style><!-- a:hover{text-decoration:none;}a{text-decoration:none; color='#3366CC'}--></style>" & _
                "<body marginwidth='0' marginheight='0' leftmargin='0' topmargin='10' bgcolor='FFFFFF'> " & _
                "<table width='80%' border='0' cellspacing='0' align='center'>" & _
                "<tr>" & _
                    "<td width='65%' align='left' bgcolor='#3366CC'>" & _
                        "<font color='FFFFFF' face='Verdana'><b><font size='4'>" & _
                            "Validaciones de FXCU1 - FIN y Cruce</font></b></font>" & _
                        "<br><font size='2' color='FFFFFF' face='Verdana'>Fecha:&nbsp;&nbsp;&nbsp;&nbsp; " & _
                            System.DateTime.Now.ToShortDateString & "</font></td><td width='34%' align='left' bgcolor='#3366CC' valign='top'>" & _
                            "<font color='#FFFFFF' face='Verdana' size='2'>Agencia Nacional de Fincas</font>" & _
                        "</td>" & _
                    "</tr>" & _
                    "<tr><td colspan='2'>&nbsp; </td>  </tr>" & _
                "</table>" & _
                "<div align='center'>" & _
                 "<table width='80%' border='1' cellspacing='0' cellpadding='2' bordercolorlight='#FFFFFF' bordercolordark='#FFFFFF'>" & _
                 "<tr>" & _
                 "<td width='50%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Descripción</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Avisos</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Leves</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Graves</b></font></td>" & _
                 "<td width='5%' align='left' bgcolor='#3366CC'><font color='FFFFFF' face='Verdana' size='2'><b>Fatales</b></font></td>" & _
                 "<td width='30%' align='left' bgcolor='#3366CC'>&nbsp;</td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td width='50%' align='left' bgcolor='#FFFFFF'><b><font face='Verdana' size='2'>Validaciones de FXCC</font></b></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresFXCU1(1) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresFXCU1(2) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresFXCU1(3) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresFXCU1(4) & "</font></td>" & _
                 "<td width='30%' align='center' bgcolor='#FFFFFF'><font face='Verdana' size='2'><a href='" & rutaCu1 & "VistaResumen.htm'>Detalle de errores</a></font></td>" & _
                 "</tr>" & _
                 "<tr>" & _
                 "<td width='50%' align='left' bgcolor='#DEEBF5'><b><font face='Verdana' size='2'>Validaciones de FIN</font></b></td>" & _
                "<td width='5%' align='left' bgcolor='#DEEBF5'><font face='Verdana' size='2'>" & erroresFINN(1) & "</font></td>" & _
                "<td width='5%' align='left' bgcolor='#DEEBF5'><font face='Verdana' size='2'>" & erroresFINN(2) & "</font></td>" & _
                "<td width='5%' align='left' bgcolor='#DEEBF5'><font face='Verdana' size='2'>" & erroresFINN(3) & "</font></td>" & _
                "<td width='5%' align='left' bgcolor='#DEEBF5'><font face='Verdana' size='2'>" & erroresFINN(4) & "</font></td>" & _
                "<td width='30%' align='center' bgcolor='#DEEBF5'><font face='Verdana' size='2'><a href='" & rutaFINN & "VistaResumen.htm'>Detalle de errores</a></font></td>" & _
                "</tr>" & _
                "<tr>" & _
                 "<td width='50%' align='left' bgcolor='#FFFFFF'><b><font face='Verdana' size='2'>" & _
                    "Cruce</font></b></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresCruce(1) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresCruce(2) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresCruce(3) & "</font></td>" & _
                 "<td width='5%' align='left' bgcolor='#FFFFFF'><font face='Verdana' size='2'>" & erroresCruce(4) & "</font></td>" & _
                 "<td width='30%' align='center' bgcolor='#FFFFFF'><font face='Verdana' size='2'>"
            'Si las validaciones de FXCC o FIN tienen errores graves o fatales, el cruce no es válido.
            If erroresFXCU1(3) > 0 Or erroresFINN(3) > 0 Or erroresFXCU1(4) > 0 Or erroresFINN(4) > 0 Then
                ' Only the FXCC and FIN counts at indices 3 and 4 are tested, and the cross's own
                ' serious or fatal counts never trigger this notice. For example, FXCU1(4)=1 with
                ' every other count 0 is enough to show the text, even though it only mentions
                ' GRAVES. The detail link to the cross is still written after the notice.
                fichHTMLApertura = fichHTMLApertura & _
           "Las validaciones de FXCC y/o FIN tienen errores GRAVES. El cruce por lo tanto NO ES VALIDO.<br><a href='" & _
                rutaCruce & "VistaResumen.htm'>Detalle de errores</a></font></td></tr>"
            Else
                ' With no serious or fatal errors in FXCC or FIN, the cell holds only the link,
                ' and the cell and row are closed the same way as in the other branch.
                fichHTMLApertura = fichHTMLApertura & _
                "<a href='" & rutaCruce & "VistaResumen.htm'>Detalle de errores</a></font></td></tr>"
            End If

            ' Each total adds the same index across the three arrays. For example, serious counts
            ' of 2, 0 and 1 give totalGraves = 3. VB's default overflow checking throws if a sum
            ' exceeds Integer.MaxValue.
            Dim totalAvisos As Integer = erroresFXCU1(1) + erroresFINN(1) + erroresCruce(1)
            Dim totalLeves As Integer = erroresFXCU1(2) + erroresFINN(2) + erroresCruce(2)
            Dim totalGraves As Integer = erroresFXCU1(3) + erroresFINN(3) + erroresCruce(3)
            Dim totalFatales As Integer = erroresFXCU1(4) + erroresFINN(4) + erroresCruce(4)
            'Estimamos numéricamente el total de registros de FXCC que han sido tratados
            Dim numFincas As Integer
            ' The number of FXCC farms counted as crossed is the smaller of numFincasFXCC and
            ' numCruzan. For example, 120 and 100 give 100, so the "No cruzan" cell shows 20. With
            ' 80 and 100 it gives 80 and shows 0, so the FXCC remainder is never negative.
            If numFincasFXCC < numCruzan Then numFincas = numFincasFXCC Else numFincas = numCruzan
            ' An empty spacer row is written first, then the totals row. Only its label cell has
            ' the blue background, and the four sums line up under the severity columns.
            fichHTMLApertura = fichHTMLApertura & _
               "<tr>" & _
                 "<td width='50%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='5%' align='left'>&nbsp;</td>" & _
                 "<td width='30%' align='left'>&nbsp;</td>" & _
               "</tr>" & _
               "<tr><td width='50%' align='right' bgcolor='#3366CC'><b><font color='#FFFFFF' face='Verdana' size='2'>Totales</font></b></td>" & _
                  "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & totalAvisos & _
                  "</font></b></td>" & _
                  "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & totalLeves & _
                  "</font></b></td>" & _
                  "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & totalGraves & _
                  "</font></b></td>" & _
                  "<td width='5%' align='left'><b><font face='Verdana' size='2'>" & totalFatales & _
                  "</font></b></td>" & _
                  "<td width='30%' align='right'>&nbsp;</td>" & _
                  "</tr>"


            ' This row has empty cells and acts as a visual separator between the totals and the
            ' farm count block.
            fichHTMLApertura = fichHTMLApertura & "<TR>" & _
                              "<TD align=right width='50%'><B><FONT face=Verdana color=#ffffff size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=right width='30%'>&nbsp;</TD>" & _
                              "</TR>"

            ' This is the header row for the farm counts, with the cross type text inserted as is
            ' into the label. "Total" and "Cruzan" reuse the positions of the third and fourth
            ' severity columns, and "No cruzan" takes the wide link column.
            fichHTMLApertura = fichHTMLApertura & "<TR>" & _
                              "<TD align=left width='50%' bgColor=#3366cc><B><FONT face=Verdana color=#ffffff size=2>Total Fincas (Cruce contra " & TipoCruce & ")</FONT></B></TD>" & _
                              "<TD align=left width='5%' bgColor=#3366cc><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%' bgColor=#3366cc><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%' bgColor=#3366cc><B><FONT face=Verdana size=2 color=#ffffff>Total</FONT></B></TD>" & _
                              "<TD align=left width='5%' bgColor=#3366cc><B><FONT face=Verdana size=2 color=#ffffff>Cruzan</FONT></B></TD>" & _
                              "<TD align=left width='30%' bgColor=#3366cc><B><FONT face=Verdana size=2 color=#ffffff>No cruzan</FONT></B></TD>" & _
                              "</TR>"

            ' The crossed cell uses the capped value from the minimum above. "No cruzan" is the
            ' FXCC total minus that value, and this cell has no font tag, unlike the cells around
            ' it.
            fichHTMLApertura = fichHTMLApertura & "<TR>" & _
                              "<TD align=left width='50%'><B><FONT face=Verdana size=2>Fincas FXCC tratadas</FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2>" & numFincasFXCC & "</FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2>" & numFincas & "</FONT></B></TD>" & _
                              "<TD align=left width='30%'><B>" & numFincasFXCC - numFincas & "</B></TD>" & _
                              "</TR>"
            ' The FIN row uses numCruzan directly without capping, so "No cruzan" becomes negative
            ' when numCruzan exceeds numFincasFin. For example, 90 FIN farms with 100 crossing
            ' give -10.
            fichHTMLApertura = fichHTMLApertura & "<TR>" & _
                              "<TD align=left width='50%'><B><FONT face=Verdana size=2>Fincas FIN tratadas</FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2></FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2>" & numFincasFin & "</FONT></B></TD>" & _
                              "<TD align=left width='5%'><B><FONT face=Verdana size=2>" & numCruzan & "</FONT></B></TD>" & _
                              "<TD align=left width='30%'><B>" & numFincasFin - numCruzan & "</B></TD>" & _
                              "</TR>"

            ' This closes the results table, the centered div, and then a second table tag, the
            ' body and the document.
            fichHTMLApertura = fichHTMLApertura & "</table><p>&nbsp;</div></table></body></html>"

        Catch ex As Exception
            ' After the error is reported, the function returns whatever the string held at that
            ' moment. That is Nothing if the failure happened in the first concatenation, because
            ' the assignment never completed, and otherwise a partial page without its closing
            ' tags.
            modTrazas.ShowError("fichHTMLApertura", ex, False)
        End Try

    End Function

End Class
