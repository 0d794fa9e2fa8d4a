' Spatial search helpers that bring a query shape into a map layer's projection, run the layer
' search and wrap each result record as an Accesorio. The distance search buffers the shape into a
' polygon and reuses that path with an intersect test. strtok is a stateful tokenizer that keeps
' its position in module fields between calls.
Option Strict Off
Option Explicit On

Imports CatObjects

Partial Public Module Accesorios

    ''' <summary>
    ''' strtok state, shared across calls, so only one string can be tokenized at a time.
    ''' </summary>
    Private n_Renamed As Integer
    Private Nstrn_Renamed As Integer
    Private cadena_Renamed As String
    Private Lstcadena_Renamed As Integer

    Public Function SearchShapeProye(ByVal Layer As MapLayer, ByVal Shape As Object, ByVal SearchMethod As SearchMethodConstants, ByVal Expression As String, ByVal Proye As Proyeccion) As Collection
        Try
            Dim NecesitaReproyectar As Boolean = False
            Dim ProyeFondo As Proyeccion = Layer.Proyeccion
            If ProyeFondo IsNot Nothing Then
                ' Reprojection happens only when the layer has a projection and its identifier
                ' differs; with no layer projection the shape is used unchanged.
                If ProyeFondo.Identif <> Proye.Identif Then NecesitaReproyectar = True
            End If
            Dim ShapeCoor As Object
            If NecesitaReproyectar = True Then
                ' Caller coordinates go to geographic and then to the layer's cartesian system,
                ' both using the caller's ellipsoid.
                ShapeCoor = ProyeFondo.ShapeCartesianas(Proye.ShapeGeograficas(Shape, Proye.Elipsoide), Proye.Elipsoide)
            Else
                ShapeCoor = Shape
            End If
            Dim RelGraf As RecordSet = Layer.SearchShape(ShapeCoor, SearchMethod, Expression)
            Dim ColRel As Collection = New Collection
            While (RelGraf.EOF = False)
                'leemos los datos del recordset
                Dim relgr As Accesorio = New Accesorio
                relgr.tipo = TiposObjetos.NodoPunto
                Dim TablaORigen As String
                ' The source table name is picked for each record from whether an edit is in
                ' progress in G_Paquete.
                If G_Paquete IsNot Nothing AndAlso G_Paquete.EdicionEnCurso Then
                    TablaORigen = "EDICION"
                Else
                    TablaORigen = "FONDO"
                End If
                relgr.LeeDeRecordset(TablaORigen, RelGraf)
                relgr.shape = RelGraf.fields("SHAPE").Value
                If ProyeFondo IsNot Nothing Then relgr.Proye = ProyeFondo.Identif

                If NecesitaReproyectar Then
                    ' lShape holds the geometry back in the caller's projection, while shape keeps
                    ' the layer's coordinates.
                    relgr.lShape = Proye.ShapeCartesianas(ProyeFondo.ShapeGeograficas(relgr.shape, Proye.Elipsoide), Proye.Elipsoide)
                Else
                    relgr.lShape = relgr.shape
                End If

                relgr.NombreTablaFondo = Layer.Name
                ColRel.Add(relgr)
                'siguiente
                RelGraf.MoveNext()
            End While
            SearchShapeProye = ColRel
        Catch ex As Exception
            ' After ShowError the function returns Nothing instead of a collection.
            ShowError("SearchShapeProye", ex, True)
        End Try
    End Function

    Public Function SearchByDistanceProye(ByVal Layer As MapLayer, ByVal Shape As Object, ByVal Distance As Double, ByVal Expression As String, ByVal Proye As Proyeccion) As Collection
        Try
            Dim Poly As Polygon
            ' These identifiers get expansion tolerances of 0.0000001; all others use 0.001 and
            ' 0.00005.
            If Proye.Identif = -1 Or Proye.Identif = -2 Or Proye.Identif = 4230 Or Proye.Identif = 4326 Or Proye.Identif = 4258 Then
                Poly = GeomShapeLib.PoliExpand(0, Distance, Shape.shapetype, Shape, 0.0000001, 0.0000001)
            Else
                Poly = GeomShapeLib.PoliExpand(0, Distance, Shape.shapetype, Shape, 0.001, 0.00005)
            End If
            SearchByDistanceProye = SearchShapeProye(Layer, Poly, SearchMethodConstants.G_INTERSECT, Expression, Proye)
            Exit Function
        Catch ex As Exception
            ShowError("SearchByDistanceProye", ex, True)
        End Try
    End Function

    Public Function strtok(ByVal Cadena As Object, ByVal Separador As String) As Object
        On Error GoTo ERR_ROUTINE

        ' A non-null string starts a new tokenization; DBNull continues the previous one.
        If Not DBNull.Value.Equals(Cadena) Then
            cadena_Renamed = Cadena
            Lstcadena_Renamed = Len(cadena_Renamed)
            n_Renamed = 1
            Nstrn_Renamed = 1
        End If
        If n_Renamed > Lstcadena_Renamed Then
            strtok = DBNull.Value
            Exit Function
        End If
        ' For "a,b" with ",": the first call returns "a" and sets n to 3, the second returns "b"
        ' and sets n to 5, and the third returns DBNull. A trailing separator yields no empty
        ' final token.
        Nstrn_Renamed = InStr(n_Renamed, cadena_Renamed, Separador)
        If Nstrn_Renamed = 0 Then Nstrn_Renamed = Lstcadena_Renamed + 1
        strtok = Mid(cadena_Renamed, n_Renamed, Nstrn_Renamed - n_Renamed)
        ' Max advances at least one character, so an empty separator cannot stay at the same
        ' position.
        n_Renamed = Nstrn_Renamed + Math.Max(Len(Separador), 1)
        Exit Function
ERR_ROUTINE:
        ' An error returns DBNull, the same result as running past the end of the text.
        strtok = DBNull.Value
        Exit Function
    End Function

End Module
