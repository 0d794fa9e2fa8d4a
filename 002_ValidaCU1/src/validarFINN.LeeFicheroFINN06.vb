' Loads a FIN exchange XML file, checks it against the configured schema, and fills the class's
' shared tables: one municipality row from the root's header values and one expediente row per
' "uden" block, whose element list is passed to intercambioVariaciones with that block's
' expediente code. After parsing, it writes a per-expediente summary to erroreshtml, updates the
' progress form and, when asked, runs validaRestoErrores. A failed schema check returns before any
' table row is added.
Imports CAT.Aplicacion.General
Imports CPoint = GeoAPI.Geometries.Coordinate
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports CAT.Aplicacion.General.Alfanumerico

Partial Public Class validarFINN

#Region "   Variables miembro"

#End Region

#Region "NUEVOS FINN"


    ''' <summary>
    ''' Returns True once the file has been parsed, even if later element handling reports problems.
    ''' Returns False when schema validation fails, or when any exception reaches the Catch, where
    ''' the function ends without a Return and so yields the Boolean default, False.
    ''' </summary>
    Private Function leeFicheroFINN06(ByVal path As String, Optional ValidarRestoErrores As Boolean = True) As Boolean

        Dim existe As Boolean
        Dim codExpediente As String

        Dim codMunicipio As String

        existe = False

        Try

            ' Reset before loading so that a False left by an earlier file does not fail this one;
            ' the flag is read again right after Load.
            ValidaXML = True

            ' TRATAMIENTO DEL XML LARGO: comprobación del esquema.
            Dim doc As XmlDocument = New XmlDocument()
            Dim setxml As New XmlReaderSettings()
            ' The schema is read from the setting EsquemaFIN (Sigca, Settings), by default the
            ' finentrada.xsd shipped beside the program; a failed read ends in the Catch's line.
            setxml.Schemas.Add("http://www.catastro.meh.es/", General.GetSetting("Sigca", "Settings", "EsquemaFIN", IO.Path.Combine(Application.StartupPath, "finentrada.xsd")))
            setxml.ValidationType = ValidationType.Schema
            AddHandler setxml.ValidationEventHandler, AddressOf ValidationEventHandler

            ' The Using closes the reader, and with it the file, even when Load throws on
            ' malformed XML.
            Using readerxml As XmlReader = XmlReader.Create(path, setxml)
                doc.Load(readerxml)
            End Using

            If Not ValidaXML Then
                Return False
            End If

            ' Pasamos las entidades correctas al datatable
            Dim rootNode As XmlNode
            ' The document element is taken as the root, whatever nodes come before it.
            rootNode = doc.DocumentElement

            ' Añadimos un municipio a la tabla
            With mvarMunicipios
                ' Exactly one municipality row is appended per file, and the With below writes
                ' into that newest row by taking the last index.
                .Rows.Add()
                With .Rows(.Rows.Count - 1)
                    ' Datos identificativos
                    .Item("DELEMEH") = getDato("cd", rootNode, "Error en muncipio", "")
                    .Item("MUNICIPIO") = getDato("eng", rootNode, "Error en muncipio", "")
                    ' datos de la remesa
                    .Item("FECHA") = getDato("fip", rootNode, "Error en muncipio", "")
                    .Item("HORA") = getDato("hfi", rootNode, "Error en muncipio", "")
                    .Item("DESC") = getDato("dfi", rootNode, "Error en muncipio", "")
                    ' Codigo de la entidad
                    .Item("CODENTIDAD") = getDato("ced", rootNode, "Error en muncipio", "")
                End With
            End With

            ' Datos generales del fichero
            Dim numExpedientes As Integer = getDato("cuexp", rootNode, "Error en muncipio", "")

            Dim numFincas As Integer = getDato("cufin", rootNode, "Error en muncipio", "")
            Dim numBienes As Integer = getDato("cubi", rootNode, "Error en muncipio", "")
            Dim numTitulares As Integer = getDato("cutit", rootNode, "Error en muncipio", "")

            ' ELEMENTOS UADMINISTRATIVOS.

            Dim udenNode As XmlNode = doc.DocumentElement.ChildNodes(1)
            For Each rootNode In udenNode.ChildNodes
                ' Reset for each block, so the graphic-information value from one expediente never
                ' carries into the next.
                Dim expcat As String = "" ' expcat es simplemente para pasarle valor

                ' no recorremos la cabecera
                If rootNode.Name = "uden" Then

                    ' datos del expediente.
                    If rootNode.ChildNodes(0).Name = "exp" Then
                        Dim nodoExp As XmlNode = rootNode.ChildNodes(0)
                        With mvarExpedientes
                            .Rows.Add()
                            With .Rows(.Rows.Count - 1)
                                .Item("EXPCATASTRAL") = getDato("rexpec", nodoExp, "Expedientes Erroneos", "")
                                .Item("TIPOEXP") = getDato("texp", nodoExp, "Expedientes Erroneos", "")
                                .Item("FECHA") = getDato("fre", nodoExp, "Expedientes Erroneos", "")
                                .Item("NUMURBANA") = getDato("nbu", nodoExp, "Expedientes Erroneos", "")
                                .Item("NUMRUSTICA") = getDato("nbr", nodoExp, "Expedientes Erroneos", "")
                                .Item("NUMESPECIALES") = getDato("nbce", nodoExp, "Expedientes Erroneos", "")
                                .Item("TIPOINTER") = getDato("tint", nodoExp, "Expedientes Erroneos", "")

                                ' informacion gráfica
                                expcat = getDato("einfg", nodoExp, "Expedientes Erroneos", "")

                                ' codExpediente is declared outside the loop, so a block without a
                                ' leading "exp" passes its elements with the previous block's
                                ' code, or Nothing for the first block.
                                codExpediente = .Item("EXPCATASTRAL")
                            End With
                        End With
                    End If

                    ' elementos del expediente
                    If rootNode.ChildNodes(1).Name = "lelem" Then
                        ' A "uden" with fewer than two children makes ChildNodes(1) return
                        ' Nothing, and reading its Name throws, which ends in the Catch.
                        For Each nodoelem As XmlNode In rootNode.ChildNodes(1).ChildNodes
                            ' "elemv" and "elemf" go through the same routine and differ only by
                            ' the "v" or "f" flag. "elemr" only adds a warning, and any other name
                            ' is ignored.
                            Select Case (nodoelem.Name)
                                Case "elemv"
                                    ' variaciones
                                    If Not intercambioVariaciones(nodoelem, codExpediente, "v", expcat) Then
                                    End If
                                Case "elemf"
                                    ' fincas
                                    If Not intercambioVariaciones(nodoelem, codExpediente, "f", expcat) Then
                                    End If
                                Case "elemr"
                                    ' registro
                                    erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_AVISO, "En el FIN viene un Intercambio de registros. No está aun soportado por esta versión", "Aviso")
                            End Select
                        Next
                    End If
                End If
            Next

            ' Mostramos por pantalla el resumen de los expedientes
            For Each nodoExpe As DataRow In mvarExpedientes.Rows
                ' Each expediente gets five information lines tagged with its catastral code. The
                ' mixed-case names such as "tipoExp" still find TIPOEXP, because DataRow lookup by
                ' name falls back to a case-insensitive match.
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Tipo Expediente  : " & nodoExpe.Item("tipoExp"), "Información EXP: " & nodoExpe.Item("EXPCATASTRAL"))
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Fecha Expediente : " & nodoExpe.Item("Fecha"), "Información EXP: " & nodoExpe.Item("EXPCATASTRAL"))

                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Fincas URBANAS   : " & nodoExpe.Item("numurbana"), "Información EXP: " & nodoExpe.Item("EXPCATASTRAL"))
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Fincas RUSTICAS  : " & nodoExpe.Item("numrustica"), "Información EXP: " & nodoExpe.Item("EXPCATASTRAL"))
                erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_INFORMACION, "Fincas ESPECIALES: " & nodoExpe.Item("numespeciales"), "Información EXP: " & nodoExpe.Item("EXPCATASTRAL"))
            Next

            frmPaciencia.lblAbajo.Text = "Realizando el resto de validaciones..."

            ' Passing False stops after parsing and the summary, skipping the wider checks.
            If ValidarRestoErrores Then
                If Not validaRestoErrores() Then
                End If
            End If

            Return True


        Catch s As Exception
            ' Any failure lands here, from adding the schema through the element handlers, and is
            ' logged as fatal under a fixed reference code.
            erroreshtml.insertaLinea(LEVEL_ERROR.LEVEL_FATAL, "No se ha podido leer el FINN", "0000000-0000000")
        End Try

    End Function

#End Region

End Class
