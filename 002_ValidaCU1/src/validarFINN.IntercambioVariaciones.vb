' Copies the catastral data carried inside one variation element of an exchange XML into the
' shared DataTables of validarFINN. intercambioVariaciones first turns the main property block
' into a new mvarFincas row and keeps its two reference parts, delegation and municipality in
' locals. It then walks the land, construction-unit, special-property, construction, subparcel and
' distribution lists, adding rows to mvarSuelo, mvarUniConstru, mvarBienesInmuebles, mvarConstru,
' mvarReparto and mvarLocales that carry those same references. Each field value comes from
' getDato, which uses recorreNodos to search a subtree and returns the first non-empty text it
' finds. Any ASC and DXF drawings embedded in the element are then written to a temporary folder
' named after the reference.
Option Strict Off
Option Explicit On

Imports ValidaCU1.Validar
Imports ValidaCU1.gesCoordenadas
Imports ValidaCU1.RefCatastral
Imports Proj4Net
Imports GeoAPI.Geometries

Partial Public Class validarFINN
	'####################################################################################
	'######  Conjunto de rutinas para el intercambio de variaciones del interior del XML
	'#####################################################################################

    '####################################################################################################################
    '#######################      Validaciones Base Finn
    '####################################################################################################################

    'OJO, llamada recursiva de RecorreNodos
    ' Devuelve primer valor de un dato escogido del XML
    ' Se le puede pasar en sError el literal de error desde el que es llamado
    Public Function getDato(ByVal Name As String, ByRef NodeDato As Xml.XmlNode, finca As String, Optional ByVal sError As String = "") As Object
        ' Returns "" when the element is absent or empty. A log line is written only when sError
        ' is given. Most calls in this file pass three arguments, so those missing fields become ""
        ' without any message.
        Try
            getDato = recorreNodos(Name, NodeDato)
            ' If recorreNodos ends in its exception handler without reaching a Return, the result
            ' is Nothing; mapping that to "" means callers and the test below always see a string.
            If getDato Is Nothing Then getDato = ""
            ' getDato is typed Object and Option Strict is Off, so this comparison is late-bound
            ' and treats the value as a string.
            If getDato = "" Then
                If sError <> "" Then
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_ERROR, sError, finca)
                End If
            End If

        Catch ex As Exception
            ' After ShowError, getDato returns whatever it already held, which is Nothing if the
            ' exception came before the first assignment.
            ShowError("getDato", ex, True)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search in document order. Each child is tested by its qualified Name,
    ''' case-sensitively, and the method recurses into a child only when that child does not match.
    ''' The first match with non-empty InnerText wins, so a tag that appears in several sub-blocks
    ''' yields its earliest occurrence.
    ''' </summary>
    Private Function recorreNodos(ByVal Name As String, ByRef NodeDato As Xml.XmlNode) As String
        Try
            Dim Value As String

            ' Leaf nodes, including text nodes, end the recursion with "".
            If NodeDato.ChildNodes.Count = 0 Then Return ""

            For Each nodoElemento As Xml.XmlNode In NodeDato.ChildNodes
                If nodoElemento.Name = Name Then
                    Value = nodoElemento.InnerText
                Else
                    Value = recorreNodos(Name, nodoElemento)
                End If

                ' An empty match does not stop the search. For example, an empty <cv/> followed
                ' later by <cv>12</cv> gives "12".
                If Value <> "" Then Return Value
            Next

            Return ""
        Catch ex As Exception
            ShowError("recorreNodos", ex, True)
        End Try

    End Function

    ''' <summary>
    ''' exp is stored as EXPCATASTRAL on every row. Tipo is appended to each list element name
    ''' before lookup, and a Tipo of "F" also widens the special-property filter below. hayFXCC is
    ''' copied into HAYFXCU1 unchanged.
    ''' </summary>
    Private Function intercambioVariaciones(nodoElemv As Xml.XmlNode, exp As String, Tipo As String, hayFXCC As String) As Boolean
        Try
            Dim Nodo01, elemNodo, nodoVia As Xml.XmlNode
            Dim Count As Integer
            Dim CP1, CP2, FN As String
            Dim delegacion As String
            Dim municipio As String

            Dim miNsMgrFIN As Xml.XmlNamespaceManager

            ' The "df" prefix is bound to the element's own namespace URI, because XPath without a
            ' prefix would not match elements in a default namespace and every SelectSingleNode
            ' below would return Nothing.
            miNsMgrFIN = New Xml.XmlNamespaceManager(nodoElemv.OwnerDocument.NameTable)
            miNsMgrFIN.AddNamespace("df", nodoElemv.NamespaceURI)

            ' The property block is required. If it is absent, or its first child fails the name
            ' test, the function exits before any list is read, so no child rows are added without
            ' a matching mvarFincas row.
            Nodo01 = nodoElemv.SelectSingleNode("df:fincace" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                ' controlamos que sea inmueble o solar
                If UCase(Right(Nodo01.ChildNodes.Item(0).Name, 2)) = "AM" Or UCase(Right(Nodo01.ChildNodes.Item(0).Name, 1)) = "F" Then

                    ' The first child passed the test on its name: it ends in "AM" or "F",
                    ' ignoring case. All property fields are searched beneath it.
                    elemNodo = Nodo01.ChildNodes.Item(0)

                    With mvarFincas
                        .Rows.Add()
                        ' Count is the index of the row just added. The same add-then-index
                        ' pattern is repeated for every table below.
                        Count = .Rows.Count - 1

                        .Rows(Count).Item("EXPCATASTRAL") = exp

                        ' Only pc1 and pc2 pass an error text, so they are the only fields logged
                        ' as "Finca erronea" when missing, keyed by exp. Every other getDato call
                        ' here passes no error text and leaves missing fields as "" without a
                        ' message.
                        .Rows(Count).Item("PCATASTRAL1") = getDato("pc1", elemNodo, exp, "Finca erronea")
                        .Rows(Count).Item("PCATASTRAL2") = getDato("pc2", elemNodo, exp, "Finca erronea")

                        ' CP1 and CP2 are read back from the row and reused for every child row
                        ' and for the FXCC file name.
                        CP1 = .Rows(Count).Item("PCATASTRAL1")
                        CP2 = .Rows(Count).Item("PCATASTRAL2")

                        ' FN is the key handed to later getDato calls. For example, exp "E1" with
                        ' pc1 "AB" and pc2 "CD" gives "E1-ABCD".
                        FN = exp & "-" & CP1 & CP2
                        ' obtiene los datos del nodo

                        .Rows(Count).Item("DELEGACION") = getDato("cd", elemNodo, "")
                        .Rows(Count).Item("MUNICIPIO") = getDato("cmc", elemNodo, "")

                        ' Delegation and municipality are kept in locals because construction-unit
                        ' and construction rows repeat them.
                        delegacion = .Rows(Count).Item("DELEGACION")
                        municipio = .Rows(Count).Item("MUNICIPIO")

                        .Rows(Count).Item("HAYFXCU1") = hayFXCC

                        ' Lee tipo de tomato para saber si es vía normalizada o no.
                        nodoVia = elemNodo.SelectSingleNode("df:dt/df:locs/df:lous", miNsMgrFIN)
                        ' lous is tried first and lors second. If neither exists, the eight
                        ' address columns stay unset.
                        If nodoVia Is Nothing Then
                            nodoVia = elemNodo.SelectSingleNode("df:dt/df:locs/df:lors", miNsMgrFIN)
                            If nodoVia Is Nothing = False Then
                                ' Both branches search the same tags over the whole elemNodo, so
                                ' the branch only decides whether the address columns are filled,
                                ' not where the values come from.
                                .Rows(Count).Item("CODVIA") = getDato("cv", elemNodo, FN)
                                .Rows(Count).Item("NOMVIA") = getDato("nv", elemNodo, FN)
                                .Rows(Count).Item("PRNUMEVIA") = getDato("pnp", elemNodo, FN)
                                .Rows(Count).Item("PRLETRA") = getDato("plp", elemNodo, FN)
                                .Rows(Count).Item("SENUMVIA") = getDato("snp", elemNodo, FN)
                                .Rows(Count).Item("SELETRA") = getDato("slp", elemNodo, FN)
                                .Rows(Count).Item("KM") = getDato("km", elemNodo, FN)
                                .Rows(Count).Item("TEXTODIRECCION") = getDato("td", elemNodo, FN)
                            End If
                        Else
                            ' Vía normalizada
                                .Rows(Count).Item("CODVIA") = getDato("cv", elemNodo, FN)
                                .Rows(Count).Item("NOMVIA") = getDato("nv", elemNodo, FN)
                                .Rows(Count).Item("PRNUMEVIA") = getDato("pnp", elemNodo, FN)
                                .Rows(Count).Item("PRLETRA") = getDato("plp", elemNodo, FN)
                                .Rows(Count).Item("SENUMVIA") = getDato("snp", elemNodo, FN)
                                .Rows(Count).Item("SELETRA") = getDato("slp", elemNodo, FN)
                                .Rows(Count).Item("KM") = getDato("km", elemNodo, FN)
                                .Rows(Count).Item("TEXTODIRECCION") = getDato("td", elemNodo, FN)
                        End If

                        ' These tags are searched across the entire first child, so a tag that
                        ' also appears deeper in a sub-block returns its first occurrence in
                        ' document order.
                        .Rows(Count).Item("SUPSOLAR") = getDato("ss", elemNodo, FN)
                        .Rows(Count).Item("SUPCONSTRUTOTAL") = getDato("sct", elemNodo, FN)
                        .Rows(Count).Item("SUPSOBRERA") = getDato("ssr", elemNodo, FN)
                        .Rows(Count).Item("SUPBAJORA") = getDato("sbr", elemNodo, FN)
                        .Rows(Count).Item("SUPCUEBIERTA") = getDato("sc", elemNodo, FN)
                        .Rows(Count).Item("ANOPONENCIA") = getDato("aapv", elemNodo, FN)
                        .Rows(Count).Item("CODIGOFORMA") = getDato("cfcvc", elemNodo, FN)
                        .Rows(Count).Item("MODREPARTO") = getDato("mr", elemNodo, FN)

                        ' nodoVia is reused here for the property block's second child. TIPOMOV is
                        ' read from that child, while FECHAMOV and FECHAALTERACION still come from
                        ' the first one.
                        nodoVia = Nodo01.ChildNodes.Item(1)
                        .Rows(Count).Item("TIPOMOV") = getDato("tmov", nodoVia, FN)
                        .Rows(Count).Item("FECHAMOV") = getDato("fm", elemNodo, FN)

                        .Rows(Count).Item("FECHAALTERACION") = getDato("fac", elemNodo, FN)
                    End With
                Else
                    Exit Function
                End If
            Else
                'puede no existir. No devolvemos este error
                Exit Function
            End If

            ' Each child of the land list is accepted by the same "AM"/"F" test on its own first
            ' child. Fields are then read beneath that first child.
            Nodo01 = nodoElemv.SelectSingleNode("df:lsuelo" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                For t As Integer = 0 To Nodo01.ChildNodes.Count - 1
                    elemNodo = Nodo01.ChildNodes.Item(t)

                    ' controlamos que sea suelo
                    If UCase(Right(elemNodo.ChildNodes.Item(0).Name, 2)) = "AM" Or UCase(Right(elemNodo.ChildNodes.Item(0).Name, 1)) = "F" Then

                        elemNodo = elemNodo.ChildNodes.Item(0)
                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                        With mvarSuelo
                            .Rows.Add()
                            Count = .Rows.Count - 1
                            .Rows(Count).Item("EXPCATASTRAL") = exp
                            ' Land rows always take the reference parts of the property, never
                            ' those read from the land entry.
                            .Rows(Count).Item("PCATASTRAL1") = CP1
                            .Rows(Count).Item("PCATASTRAL2") = CP2

                            ' obtiene los datos del nodo
                            .Rows(Count).Item("NUMORDEN") = getDato("subp", elemNodo, FN)

                            ' Removes only the first comma from the facade length. For "12,50",
                            ' InStr gives 3, Left returns "12" and Right returns "50", giving
                            ' "1250". With no comma InStr returns 0, which the If treats as False.
                            Dim s2 As String = getDato("long", elemNodo, FN)
                            Dim i2 As Integer = InStr(1, s2, ",")
                            If i2 Then
                                s2 = Left(s2, i2 - 1) + Right(s2, Len(s2) - i2)
                            End If
                            .Rows(Count).Item("LONGFACHADA") = s2

                            .Rows(Count).Item("TIPOFACHADA") = getDato("tipof", elemNodo, FN)
                            .Rows(Count).Item("SUPSUELO") = getDato("sup", elemNodo, FN)

                            .Rows(Count).Item("CODVIA") = getDato("cvpv", elemNodo, FN)
                            .Rows(Count).Item("CODTRAMOPONENCIA") = getDato("ctvpv", elemNodo, FN)

                            .Rows(Count).Item("TIPOVALOR") = getDato("ctv", elemNodo, FN)
                            .Rows(Count).Item("NUMFACHADAS") = getDato("nfach", elemNodo, FN)
                            .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo, FN)
                        End With
                    Else
                        Continue For
                    End If
                Next t
            Else
                ' Puede no existir en el fichero de variaciones
            End If

            ' Construction-unit rows get the same acceptance test as land rows and also carry
            ' delegation and municipality.
            Nodo01 = nodoElemv.SelectSingleNode("df:luc" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                For t As Integer = 0 To Nodo01.ChildNodes.Count - 1
                    elemNodo = Nodo01.ChildNodes.Item(t)

                    ' controlamos que sea Usos Construcción
                    If UCase(Right(elemNodo.ChildNodes.Item(0).Name, 2)) = "AM" Or UCase(Right(elemNodo.ChildNodes.Item(0).Name, 1)) = "F" Then

                        elemNodo = elemNodo.ChildNodes.Item(0)
                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                        With mvarUniConstru
                            .Rows.Add()
                            Count = .Rows.Count - 1
                            .Rows(Count).Item("DELEGACION") = delegacion
                            .Rows(Count).Item("MUNICIPIO") = municipio
                            .Rows(Count).Item("EXPCATASTRAL") = exp
                            .Rows(Count).Item("PCATASTRAL1") = CP1
                            .Rows(Count).Item("PCATASTRAL2") = CP2
                            .Rows(Count).Item("NUMORDEN") = getDato("cuc", elemNodo, FN)
                            .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo, FN)
                            ' Only the first character of the conservation coefficient is kept.
                            ' For "0,80" that is "0", and an empty value stays "".
                            .Rows(Count).Item("COEF_CONSERVACION") = Left(getDato("ccvcuc", elemNodo, FN), 1)
                        End With


                    Else
                        Continue For
                    End If
                Next t
            Else
                ' Puede no existir en el fichero de variaciones
            End If
            '###################################################################
            '######   Bienes Inmuebles de Características Especiales

            Nodo01 = nodoElemv.SelectSingleNode("df:lbicen" & Tipo, miNsMgrFIN)
            ' An entry is accepted when it is named bicec or bij, or whatever its name when Tipo
            ' is "F", ignoring case. Entries that fail the test add no row.
            If Nodo01 Is Nothing = False Then
                For t As Integer = 0 To Nodo01.ChildNodes.Count - 1
                    elemNodo = Nodo01.ChildNodes.Item(t)

                    ' controlamos que sea de características especiales BICEC BIG
                    If elemNodo.Name = "bicec" Or elemNodo.Name = "bij" Or UCase(Tipo) = "F" Then

                        ' BIG y BICEC
                        If UCase(Tipo) <> "F" Then elemNodo = elemNodo.ChildNodes.Item(0)

                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                        With mvarBienesInmuebles
                            .Rows.Add()
                            Count = .Rows.Count - 1
                            .Rows(Count).Item("EXPCATASTRAL") = exp
                            .Rows(Count).Item("PCATASTRAL1") = CP1
                            .Rows(Count).Item("PCATASTRAL2") = CP2
                            ' NUMORDEN comes from cuc and PARTICIPACION from cpt.
                            .Rows(Count).Item("NUMORDEN") = getDato("cuc", elemNodo, FN)
                            .Rows(Count).Item("PARTICIPACION") = getDato("cpt", elemNodo, FN)
                            .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo, FN)
                        End With


                    ElseIf elemNodo.ChildNodes.Item(1).Name = "blccb" Then

                    Else
                        Continue For
                    End If
                Next t
            Else
                ' Puede no existir en el fichero de variaciones
            End If


            '###################################################################
            '######   Construcciones
            mvarCargos = mvarBienesInmuebles
            ' Construction rows use the same "AM"/"F" test and carry delegation and municipality
            ' like construction-unit rows.
            Nodo01 = nodoElemv.SelectSingleNode("df:lcons" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                For t As Integer = 0 To Nodo01.ChildNodes.Count - 1
                    elemNodo = Nodo01.ChildNodes.Item(t)

                    ' controlamos que sea Usos Construcción
                    If UCase(Right(elemNodo.ChildNodes.Item(0).Name, 2)) = "AM" Or UCase(Right(elemNodo.ChildNodes.Item(0).Name, 1)) = "F" Then

                        elemNodo = elemNodo.ChildNodes.Item(0)
                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                        With mvarConstru
                            .Rows.Add()
                            Count = .Rows.Count - 1
                            .Rows(Count).Item("DELEGACION") = delegacion
                            .Rows(Count).Item("MUNICIPIO") = municipio

                            .Rows(Count).Item("EXPCATASTRAL") = exp
                            .Rows(Count).Item("PCATASTRAL1") = CP1
                            .Rows(Count).Item("PCATASTRAL2") = CP2
                            ' NUMORDEN comes from noec and NUMORDENBIEN from car, both searched
                            ' under the inner node.
                            .Rows(Count).Item("NUMORDEN") = getDato("noec", elemNodo, FN)
                            .Rows(Count).Item("NUMORDENBIEN") = getDato("car", elemNodo, FN)
                            .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo, FN)

                            .Rows(Count).Item("ESCALERA") = getDato("es", elemNodo, FN)
                            .Rows(Count).Item("PLANTA") = getDato("pt", elemNodo, FN)
                            .Rows(Count).Item("PUERTA") = getDato("pu", elemNodo, FN)

                            .Rows(Count).Item("DESTINO") = getDato("cdes", elemNodo, FN)
                            .Rows(Count).Item("TIPOLOGIA") = getDato("tip", elemNodo, FN)
                            .Rows(Count).Item("CATEGORIA") = getDato("cat", elemNodo, FN)
                            .Rows(Count).Item("USO") = getDato("usop", elemNodo, FN)

                            .Rows(Count).Item("SUPTOTAL") = getDato("stl", elemNodo, FN)
                            .Rows(Count).Item("SUPPORCHES") = getDato("spt", elemNodo, FN)
                            .Rows(Count).Item("SUPCONSTRU") = getDato("sil", elemNodo, FN)

                            .Rows(Count).Item("MODALIDADREPARTO") = getDato("modl", elemNodo, FN)
                            ' VALOR is filled from ctv, the same tag that fills TIPOVALOR in land
                            ' rows.
                            .Rows(Count).Item("VALOR") = getDato("ctv", elemNodo, FN)

                            .Rows(Count).Item("TIPOREFORMA") = getDato("tr", elemNodo, FN)
                            .Rows(Count).Item("ANOREFORMA") = getDato("ar", elemNodo, FN)
                        End With
                    Else
                        Continue For
                    End If
                Next t
            Else
                ' Puede no existir en el fichero de variaciones
            End If

            '###################################################################
            '######   Subparcela
            Nodo01 = nodoElemv.SelectSingleNode("df:lspr" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                For Each elemNodo In Nodo01.ChildNodes
                    ' Whitespace text nodes have no children, so they are skipped before their
                    ' first child's name is tested.
                    If elemNodo.Name = "#text" Then
                        Continue For
                    End If
                    ' controlamos que seAm subparcela
                    If UCase(Right(elemNodo.ChildNodes.Item(0).Name, 2)) = "AM" Then

                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                    Else
                        Continue For
                    End If
                Next
            Else
                ' Puede no existir en el fichero de variaciones
            End If

            '###################################################################
            '######   Repartos
            Nodo01 = nodoElemv.SelectSingleNode("df:lrepar" & Tipo, miNsMgrFIN)
            If Nodo01 Is Nothing = False Then
                For t As Integer = 0 To Nodo01.ChildNodes.Count - 1
                    elemNodo = Nodo01.ChildNodes.Item(t)
                    ' controlamos que sea un reparto o un local
                    If UCase(Right(elemNodo.ChildNodes.Item(0).Name, 2)) = "AM" Or UCase(Right(elemNodo.ChildNodes.Item(0).Name, 1)) = "F" Then

                        elemNodo = elemNodo.ChildNodes.Item(0)

                        If getDato("pc1", elemNodo, FN) <> CP1 Or getDato("pc2", elemNodo, FN) <> CP2 Then
                        End If

                        Dim elemNodo2 As Xml.XmlNode
                        Dim elemNodo3 As Xml.XmlNode

                        ' The locals list is looked up relative to the inner node. When the path
                        ' is missing, the distribution adds no rows.
                        elemNodo2 = elemNodo.SelectSingleNode("df:idrepcat/df:ner/df:lerep", miNsMgrFIN)

                        If elemNodo2 Is Nothing = False Then
                            For Each elemNodo3 In elemNodo2.ChildNodes
                                ' Children named irepc go to mvarReparto, taking NUMORDENCONSTRU
                                ' from car. Every other child goes to mvarLocales, taking it from
                                ' noec.
                                If elemNodo3.Name = "irepc" Then

                                    With mvarReparto
                                        .Rows.Add()
                                        Count = .Rows.Count - 1
                                        .Rows(Count).Item("EXPCATASTRAL") = exp
                                        .Rows(Count).Item("PCATASTRAL1") = CP1
                                        .Rows(Count).Item("PCATASTRAL2") = CP2
                                        ' NUMORDEN is searched over the whole inner node, so every
                                        ' row from one distribution gets the same value.
                                        .Rows(Count).Item("NUMORDEN") = getDato("noec", elemNodo, FN)

                                        ' TIPOMOV is searched from the list entry that wraps the
                                        ' inner node, so it can also come from that node's
                                        ' siblings.
                                        .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo.ParentNode, FN)
                                        .Rows(Count).Item("NUMORDENCONSTRU") = getDato("car", elemNodo3, FN)


                                    End With
                                Else
                                    ' Como trabajamos en DataTables comunes rellenamos todos los campos.
                                    With mvarLocales
                                        .Rows.Add()
                                        Count = .Rows.Count - 1
                                        .Rows(Count).Item("EXPCATASTRAL") = exp
                                        .Rows(Count).Item("PCATASTRAL1") = CP1
                                        .Rows(Count).Item("PCATASTRAL2") = CP2
                                        .Rows(Count).Item("NUMORDEN") = getDato("noec", elemNodo, FN)

                                        ' Same lookups as the irepc branch, so reparto and locales
                                        ' rows from one distribution share NUMORDEN and TIPOMOV.
                                        .Rows(Count).Item("TIPOMOV") = getDato("tmov", elemNodo.ParentNode, FN)
                                        .Rows(Count).Item("NUMORDENCONSTRU") = getDato("noec", elemNodo3, FN)


                                    End With

                                End If
                            Next
                        Else
                            ' Puede existir Reparto sin locales
                            ' No se trata esto como un error
                        End If
                    Else
                        Continue For
                    End If

                Next t
            Else
                ' Puede no existir en el fichero de variaciones
            End If
            ' ######################## Descargamos FXCC
            Nodo01 = nodoElemv.SelectSingleNode("df:fxcc", miNsMgrFIN)
            ' Unlike the lists above, the fxcc element is looked up without the Tipo suffix.
            If Nodo01 Is Nothing = False Then
                Dim nombreFxcc As String = CP1 & CP2
                ' The reference becomes both a folder name and a file name. It is rejected if it
                ' contains a character invalid in file names or is "." or "..", and in that case
                ' only an error keyed by FN is logged.
                If nombreFxcc.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse nombreFxcc = "." OrElse nombreFxcc = ".." Then
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_ERROR, "Referencia catastral no válida para descargar los FXCC: " & nombreFxcc, FN)
                Else
                    Dim direc As String
                    direc = GetDirTemp()
                    ' For example, a temp folder T and reference ABCD give
                    ' T\FXCCInteriorXML\ABCD\, holding ABCD.ASC and ABCD.DXF.
                    direc = direc & "\FXCCInteriorXML\" & nombreFxcc & "\"
                    CreaDirectorio(direc)

                    ' Descargamos ASC
                    Dim nodoAsc As Xml.XmlNode = Nodo01.SelectSingleNode("df:asc", miNsMgrFIN)
                    If nodoAsc Is Nothing = False Then
                        ' The writer opens in append mode with code page 1252, so processing the
                        ' same reference again adds text to the existing file instead of replacing
                        ' it.
                        Dim Lector As New System.IO.StreamWriter(direc & nombreFxcc & ".ASC", True, System.Text.Encoding.GetEncoding(1252))
                        Lector.WriteLine(nodoAsc.InnerText)
                        Lector.Close()
                        Lector.Dispose()
                    End If
                    ' Descargamos DXF
                    Dim nodoDxf As Xml.XmlNode = Nodo01.SelectSingleNode("df:dxf", miNsMgrFIN)
                    If nodoDxf Is Nothing = False Then
                        Dim Lector As New System.IO.StreamWriter(direc & nombreFxcc & ".DXF", True, System.Text.Encoding.GetEncoding(1252))
                        Lector.WriteLine(nodoDxf.InnerText)
                        Lector.Close()
                        Lector.Dispose()
                    End If
                    ' This information line is written whenever the name passes the check, even if
                    ' neither asc nor dxf was present.
                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Se han descargado los FXCC del interior del XML en " & direc, "Descarga FXCC")
                End If
            End If

        Catch ex As Exception
            ' Any exception abandons the remaining sections for this element. Rows already added
            ' to the tables stay in place.
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_GRAVE, "Error de Programa en la lectura de un nodo. Nodo: " & nodoElemv.Name & ". Desc: " & ex.Message, "Error lectura FIN06")
        End Try
    End Function
End Class
