Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Math
Imports CatObjects
Imports System.Reflection
Imports Proj4Net
Imports System.IO.Compression

Module modSDO

    ''' <summary>
    ''' Builds an SdoGeometry from shape arrays. Partes holds the 0-based first vertex of each part.
    ''' X and Y hold NumPuntos points. Ordinates are stored as interleaved X,Y pairs. On error it
    ''' shows the message and returns Nothing.
    ''' </summary>
    Private Function getSDO_GEOMETRY(ByVal tipoShape As CatObjects.ShapeTypeConstants, ByVal NumPartes As Integer,
                                     ByVal NumPuntos As Integer,
                                     ByVal Partes() As Integer, ByVal X() As Double, ByVal Y() As Double) As CatObjects.SdoGeometry
        Try
            Dim Parte As Integer
            Dim indice As Integer
            Dim iniVertice As Integer
            Dim finVertice As Integer
            Dim Vertice As Integer
            Dim ValorX As Double
            Dim ValorY As Double
            Dim i As Integer

            Dim oGeometry As New CatObjects.SdoGeometry

            If tipoShape = ShapeTypeConstants.shpPolygon Then
                '[u07.07.2008] ajustes para instrucciones cad
                ReDim oGeometry._ordinates(NumPuntos * 2 - 1)
                ' Polygons get one elementInfo triplet (offset, type, interpretation) per part.
                ReDim oGeometry._elementInfo((NumPartes) * 3 - 1)
            Else
                'Redimensionamos ordinates y elemento_info
                If NumPartes = 1 Then
                    ReDim oGeometry._ordinates(NumPuntos * 2 - 1)
                Else
                    ' A non-polygon with several parts is sized for its first part only, which
                    ' holds Partes(1) points.
                    ReDim oGeometry._ordinates(Partes(1) * 2 - 1)
                End If
                ReDim oGeometry._elementInfo(2)
            End If

            'Establecemos tipo de objeto
            Select Case tipoShape
                Case ShapeTypeConstants.shpPoint
                    ' gtype 2001, 2002 and 2003 are the 2D point, line and polygon codes.
                    oGeometry._gtype = 2001
                    oGeometry._elementInfo(0) = 1
                    oGeometry._elementInfo(1) = 1
                    oGeometry._elementInfo(2) = 1
                Case ShapeTypeConstants.shpPolyline
                    oGeometry._gtype = 2002
                    oGeometry._elementInfo(0) = 1
                    oGeometry._elementInfo(1) = 2
                    oGeometry._elementInfo(2) = 1
                Case ShapeTypeConstants.shpMultiPoint
                    oGeometry._gtype = 2005
                    oGeometry._elementInfo(0) = 1
                    oGeometry._elementInfo(1) = 1
                    oGeometry._elementInfo(2) = oGeometry._ordinates.Length \ 2
                Case ShapeTypeConstants.shpPolygon
                    oGeometry._gtype = 2003
                    oGeometry._elementInfo(0) = 1
                    ' 1003 marks the exterior ring, 2003 an interior ring, and interpretation 1
                    ' means straight segments.
                    oGeometry._elementInfo(1) = 1003
                    oGeometry._elementInfo(2) = 1
                    For i = 1 To NumPartes - 1
                        ' Offsets are 1-based into ordinates. A part starting at vertex 5 gets 1 +
                        ' 2 * 5 = 11.
                        oGeometry._elementInfo(3 * i) = 1 + 2 * Partes(i)
                        oGeometry._elementInfo(1 + 3 * i) = 2003
                        oGeometry._elementInfo(2 + 3 * i) = 1
                    Next i
                Case ShapeTypeConstants.shpNullShape
                    oGeometry._gtype = 2003
                    oGeometry._elementInfo(0) = 1
                    oGeometry._elementInfo(1) = 1003
                    ' Interpretation 3 describes the ring as a rectangle.
                    oGeometry._elementInfo(2) = 3
            End Select
            '08.01.2006
            If tipoShape = ShapeTypeConstants.shpPoint Then
                oGeometry._ordinates(0) = X(0)
                oGeometry._ordinates(1) = Y(0)
            ElseIf tipoShape = ShapeTypeConstants.shpPolygon Then
                'polígono: las coordenadas de cada parte se guardan en orden inverso
                For Parte = 0 To NumPartes - 1
                    iniVertice = Partes(Parte)
                    If Parte = NumPartes - 1 Then
                        finVertice = NumPuntos - 1
                    Else
                        finVertice = Partes(Parte + 1) - 1
                    End If

                    indice = iniVertice
                    ' Each part keeps its own slot range but its vertices are reversed. For
                    ' example, vertices 0..3 are stored as 3,2,1,0. LeePuntosSDO reverses them
                    ' back.
                    For Vertice = finVertice To iniVertice Step -1
                        ValorX = X(Vertice)
                        ValorY = Y(Vertice)
                        oGeometry._ordinates(indice * 2) = ValorX
                        oGeometry._ordinates(indice * 2 + 1) = ValorY
                        indice = indice + 1
                    Next Vertice
                Next Parte
            ElseIf tipoShape = ShapeTypeConstants.shpPolyline OrElse tipoShape = ShapeTypeConstants.shpMultiPoint _
                OrElse tipoShape = ShapeTypeConstants.shpNullShape Then
                ' Only the first part of the shape is written, and each vertex index is used
                ' directly as its ordinate slot.
                Parte = 0
                iniVertice = Partes(Parte)
                If Parte = NumPartes - 1 Then
                    finVertice = NumPuntos - 1
                Else
                    finVertice = Partes(Parte + 1) - 1
                End If
                For Vertice = iniVertice To finVertice
                    ValorX = X(Vertice)
                    ValorY = Y(Vertice)
                    oGeometry._ordinates(Vertice * 2) = ValorX
                    oGeometry._ordinates(Vertice * 2 + 1) = ValorY
                Next Vertice
            End If
            getSDO_GEOMETRY = oGeometry
        Catch ex As Exception
            ShowError("Recordset.getSDO_GEOMETRY. " & ex.Message, Nothing, False)
            getSDO_GEOMETRY = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inverse of getSDO_GEOMETRY. It fills the ByRef arrays and leaves the SdoGeometry unchanged.
    ''' </summary>
    Public Function LeePuntosSDO(ByVal SDO As SdoGeometry, ByRef Numpuntos As Integer, ByRef NumPartes As Integer, ByRef Partes() As Integer,
                                 ByRef X() As Double, ByRef Y() As Double) As Boolean
        Dim ent As Array
        Dim Tipo As Integer
        Dim Ordinates() As Double
        Dim i As Integer
        Dim j As Integer

        Dim iniPart As Integer
        Dim finPart As Integer
        Dim vertice As Integer

        Try
            'Asignamos puntos y partes a matrices locales para no tocar el SDO original.

            'si es un vertice exterior, a1=2, a3=1 -> cuando creamos nuevo sdo a1=2 y a3=1 extraido del sdo con un punto de rodilla y un vértice actual en el incioal
            'si es un vértice interior, a1=3, a3=4 -> a5 vale 3 o 4, en el exterior vale 3 o 4. En vértices interiores a1 vale 3 y a3 puede valer 5, 6 o 8

            'Asignamos Tipo_obj /0ntero, elem_info /2 enteros, ordinates: array variante
            Tipo = SDO._gtype
            If Tipo = 2001 Then
                'punto
                Numpuntos = 1
                NumPartes = 1
                ' The caller's arrays are only replaced when too small. Larger arrays are reused
                ' with their extra entries untouched.
                If Numpuntos > modCadenas.UBound(X, 0) Then
                    ReDim X(Numpuntos)
                    ReDim Y(Numpuntos)
                End If

                ' A point with _point at (0,0) is read from ordinates, including a real point at
                ' the origin.
                If SDO._point.X = 0 And SDO._point.Y = 0 Then
                    X(0) = SDO._ordinates(0)
                    Y(0) = SDO._ordinates(1)
                Else
                    X(0) = SDO._point.X
                    Y(0) = SDO._point.Y
                End If
            Else
                'polilínes, polígonos y multipuntos
                ent = SDO.ElementInfo
                Ordinates = SDO._ordinates

                Numpuntos = Ordinates.Length / 2
                If Numpuntos > modCadenas.UBound(X, 0) Then
                    ReDim X(Numpuntos + 1)
                    ReDim Y(Numpuntos + 1)
                End If

                ' There is one triplet per part. Partes(i) = (offset - 1) / 2 undoes the offset
                ' rule, so offset 11 gives vertex 5.
                NumPartes = ent.Length / 3
                If modCadenas.UBound(Partes, 0) < NumPartes Then
                    ' Grows with five spare slots and keeps the existing contents.
                    ReDim Preserve Partes(NumPartes + 5)
                End If

                'SI ES EXTERIOR, AUNQUE TENGA HUECOS, SOLO CONSIDERAMOS A5=1
                For i = 0 To NumPartes - 1
                    'Es a 3x-2, siendo x el número de part
                    Partes(i) = (ent(i * 3) - 1) / 2
                Next i

                'SABIENDO EL Nº DE PARTES, CARGO LOS PUNTOS 
                For i = 0 To NumPartes - 1
                    'para cada parte, quiero los vértices desde part(i) hasta el punto anterior a part(i+1)
                    iniPart = Partes(i)
                    If i = NumPartes - 1 Then
                        finPart = Numpuntos - 1
                    Else
                        finPart = Partes(i + 1) - 1
                    End If

                    ' Polygons and multipolygons were stored reversed per part, so reading
                    ' backwards restores the original vertex order.
                    If Tipo = 2003 Or Tipo = 2007 Then
                        'POLIGONO, abriendo desde = matriz en orden inverso
                        vertice = iniPart
                        For j = finPart To iniPart Step -1
                            'tomamos el punto 
                            X(j) = Ordinates(vertice * 2)
                            Y(j) = Ordinates(vertice * 2 + 1)
                            vertice = vertice + 1
                        Next j
                    Else

                        For j = iniPart To finPart
                            'tomamos el punto 
                            X(j) = Ordinates(j * 2)
                            Y(j) = Ordinates(j * 2 + 1)
                        Next j
                    End If

                Next i

            End If

            LeePuntosSDO = True

        Catch ex As Exception
            ' Errors are rethrown with the function name added, unlike getSDO_GEOMETRY, which
            ' returns Nothing.
            Throw New Exception("RecSetDirect.LeePuntosSDO. " & ex.Message)
        End Try

    End Function

End Module
