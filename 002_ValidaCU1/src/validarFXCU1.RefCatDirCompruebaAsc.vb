' Two helpers: one builds a 14-character reference from the names of a path's parent and
' grandparent folders, and the other reads one value through libFXCU1.LeeAsc and checks it against
' flag bits.
Imports System.IO
Imports engine

Partial Public Class validarFXCU1
    Function dameRefCatDir(ByRef dirActual As String, ByRef RefCat As String) As Boolean
        On Error GoTo noref
        Dim dp As String
        Dim dn As String
        Dim dirant As String
        ' Buscamos el directorio que contiene la Ref
        RefCat = ""
        ' Barremos el path hacia arriba buscando el directorio con la Ref Catastral
        dirant = dirName(dirActual)
        ' Parent name length selects the layout: 5 puts a 9-character grandparent first, 7 puts a
        ' 7-character grandparent after it, and 14 is used whole. Any other length leaves RefCat
        ' empty but still returns True.
        Select Case Len(FileName(dirant))
            Case 5
                dp = FileName(dirant)
                dirant = dirName(dirant)
                If Len(FileName(dirant)) = 9 Then
                    dn = FileName(dirant)
                    RefCat = dn & dp
                End If
            Case 7
                dp = FileName(dirant)
                dirant = dirName(dirant)
                If Len(FileName(dirant)) = 7 Then
                    dn = FileName(dirant)
                    RefCat = dp & dn
                End If
            Case 14
                RefCat = FileName(dirant)
        End Select
        Return True
' Any runtime error lands here, with RefCat already cleared.
noref:
        Return False
    End Function

    Public Function COMPRUEBAasc(ByRef swASC As StreamReader, ByRef nReg As Integer,
                Optional ByRef Resultado As String = "", Optional ByRef TipoValidacion As Integer = 0) As Boolean
        COMPRUEBAasc = False
        If Not libFXCU1.LeeAsc(swASC, nReg, Resultado) Then Exit Function
        ' Bit 1 rejects blank values and bit 2 rejects non-numeric ones, so TipoValidacion 3
        ' requires both.
        If TipoValidacion And 1 Then
            If Trim(Resultado) = "" Then Exit Function
        End If
        If TipoValidacion And 2 Then
            If Not IsNumeric(Resultado) Then Exit Function
        End If
        COMPRUEBAasc = True
    End Function
End Class
