' Splits a parent parcel's rounded area among its non-segregated children whose centroids fall
' inside its shape, storing the results in each Tag. When their rounded areas don't already add
' up, they are scaled one by one in sorted order, and the rounding leftover goes to the largest
' one.
Imports CatObjects
Imports System.Object
Imports System.Math

Partial Public Class Parcelario
    Public Enum TiposCAD
        CADArea
        CADLine
        CADPoint
        CADText
    End Enum

    Public Sub AjustaSuperficieSubparcelas()
        Dim Objeto As Parcelario, ObjetoMayor As Parcelario
        Dim MayorArea As Integer
        Dim Msg As String
        Dim SupParcelario As Integer

        On Error GoTo ControlError

        MayorArea = -1
        SupParcelario = area

        ' Set before the early exits, so a segregated or childless parcel still gets its rounded
        ' area.
        Tag = CInt(SupParcelario)

        'Si ya subparcela no compute
        If Estado = e_estado.Segregada Then Exit Sub
        'Si no tiene hijos, no hay nada que ajustar
        If mvarHijos.Count = 0 Then Exit Sub

        Dim coll As New Collection
        For Each Objeto In mvarHijos
            ' Every child is reset, including segregated or outside ones, which keep this plain
            ' rounded area.
            Objeto.Tag = CInt(Objeto.area)

            'Si ya subparcela no compute
            If Objeto.Estado = e_estado.Segregada Then Continue For

            'Suma la suoerficie de las subparcelas
            If mvarShape.IsPointIn(Objeto.Centroide) Then
                coll.Add(Objeto, "", "")
                If Objeto.Tag > MayorArea Then
                    MayorArea = Objeto.Tag
                    ObjetoMayor = Objeto
                End If
                SupParcelario = SupParcelario - Objeto.Tag
            End If
        Next
        ' An exact match needs no scaling.
        If SupParcelario = 0 Then
            GoTo ApunteMis
        End If
        Dim dArea As Double
        Dim SupTotal As Double = Tag
        Dim SupParcela As Double = 0

        Dim Sort As New Utils.clsSort

        Sort.MaxItems = coll.Count

        Dim ii As Integer = 0
        For Each Objeto In coll
            ii += 1
            Sort.AddObjeto(ii, Objeto, Objeto.area)
        Next

        Sort.DoSort(coll.Count)

        For ii = 1 To coll.Count
            Objeto = Sort.ObjetoOrdenado(ii)
            If Not ((SupTotal - SupParcela) = 0) Then
                ' Parent 100 with children 30 and 60 leaves 10: dArea=(100+10)/100=1.1 gives 33,
                ' leaving 7; then (67+7)/67 gives 66, leaving 1.
                dArea = ((SupTotal - SupParcela) + SupParcelario) / (SupTotal - SupParcela)
            Else
                dArea = 1
            End If
            'Ajusta superficie
            SupParcelario = SupParcelario - (CInt(Objeto.area * dArea) - Objeto.Tag)
            Objeto.Tag = CInt(Objeto.area * dArea)
            SupParcela = SupParcela + Objeto.Tag
        Next

ApunteMis:
        ' The first child with the largest rounded area absorbs what rounding left.
        If SupParcelario <> 0 AndAlso ObjetoMayor IsNot Nothing Then
            ObjetoMayor.Tag = ObjetoMayor.Tag + SupParcelario
        End If

        Exit Sub

ControlError:
        ShowError("AjustaSuperficieSubparcelas", Nothing, False)
    End Sub
End Class
