' Reads, writes and appends shapefile geometry through a main shape stream and a record-offset
' index stream, and builds and queries a spatial index held in an SBN/SBX pair that records each
' feature's extent on a 0–255 byte grid over the layer box. An Abrir* method opens the files and
' loads the header (box mBox, type, record count). ReadShape and ReadPoly walk records in order,
' while ReadShape2 and ReadPoly2 seek a record through its index entry; WriteShape and WritePoly
' append records while advancing mOffset and widening mBox. In write and append modes the readers
' and writers share one FileStream, so any read during writing sets modoEscrituraLectura and the
' next write first calls MoveToBottom. A query calls SearchExtent and then MoveNext repeatedly;
' MoveNext walks the SBN cells when an index is loaded and the window is small, and otherwise
' scans every record. CerrarFichero rewrites both headers with the final length and box and then
' releases the streams.
Imports System.IO
Imports CatObjects
Imports CatObjects.ShapeTypeConstants

Public Class ficheroShapes
	Implements IDisposable

#Region "Variables"
	''' <summary>
	''' File paths must be set before any Abrir* call. An empty SBN name means no spatial index is
	''' loaded. CreaIndiceEspacial rebuilds both index names from the shape name by replacing its
	''' last four characters.
	''' </summary>
	Public NombreFicheroShapes As String, NombreFicheroIndex As String, NombreFicheroSBN As String, NombreFicheroSBX As String	'// Nombre del fichero
	''' <summary>
	''' In write and append modes the reader and the writer of a file wrap the same stream, so a
	''' read also moves the position where the next write will land.
	''' </summary>
	Private streamS As FileStream, streamI As FileStream, streamSBN As FileStream, streamSBX As FileStream		'// stream
	Private readerS As BinaryReader, readerI As BinaryReader, readerSBN As BinaryReader, readerSBX As BinaryReader		'// Lector de binarios
	Private writerS As BinaryWriter, writerI As BinaryWriter, writerSBN As BinaryWriter, writerSBX As BinaryWriter	 	'// Escritor de binarios
	''' <summary>
	''' MatExtent holds, for each SBN cell number from 2 upward, the union of its features' byte
	''' extents. MatNumRegistros holds the byte position of that cell's block in the SBN stream,
	''' with 0 meaning no block. MaxSBN is the highest cell number MoveNext scans.
	''' </summary>
	Private MatExtent() As MI_Rect, MatNumRegistros() As Integer, MaxSBN As Integer

	''' <summary>
	''' Shared iteration state for SearchExtent, MoveToFirst and MoveNext. With the index,
	''' PosMatExtent is the current cell and PosDentroRegistro the entries still unread in its
	''' block. In a sequential scan PosDentroRegistro counts the records already read. SearchBox is
	''' the query mapped to the byte grid.
	''' </summary>
	Private UsarIndiceEspacial As Boolean, SearchBox As MI_Rect, PosMatExtent As Integer, PosDentroRegistro As Integer
	''' <summary>
	''' Query window in map units, already clamped to mBox. Both MoveNext paths use it for the exact
	''' bounding-box test.
	''' </summary>
	Private xminBusqueda As Double, yminBusqueda As Double, xmaxBusqueda As Double, ymaxBusqueda As Double
	''' <summary>
	''' ifOpenWrite is set by AbrirFicheroEscritura and AbrirFicheroAppend. ifOpen is set by
	''' AbrirFicheroLectura and also by any read while writing. CerrarFichero chooses what to close
	''' from these two flags.
	''' </summary>
	Private ifOpen As Boolean = False, ifOpenWrite As Boolean = False
	''' <summary>
	''' Set by every low-level read while ifOpenWrite is true and cleared by MoveToBottom.
	''' WriteShape and WritePoly test it so they put the stream back at the end of the data before
	''' appending.
	''' </summary>
	Private modoEscrituraLectura As Boolean
	''' <summary>
	''' Measured in 16-bit words, like every shapefile offset and length. The value 50 means byte
	''' 100, just past the header. WriteHeader and WriteHeaderSBN reset it to 50, and
	''' CreaIndiceEspacial borrows it while writing SBN offsets.
	''' </summary>
	Private mOffset As Integer														'// Offset del registro que se está escribiendo
	Public nRecords As Integer														'// Número de registros
	''' <summary>
	''' Compared with nRecords in CerrarFichero and EscribeCabecera, which rewrite the headers only
	''' when the record count has changed.
	''' </summary>
	Private nRecordsInicial As Object												'// Número de registros inicial del shape (cuando se pasa de modo escritura a modo lectura)
	Private mVersion As Integer														'// Todos los registros en el shape tendrán la misma versión
	Private mShapeType As Integer													'// Todos los registros en el shape serán del mismo tipo
	Private mBox As MI_Rectangle													'// Extensión del shape
	''' <summary>
	''' A RegLeido of 0 means nothing is cached. CerrarFichero and MoveToFirst reset it, so a
	''' reopened file never serves an earlier object.
	''' </summary>
	Private ShapeCache As Object, RegLeido As Integer = 0							'// ShapeCache: almacena el último shape leido y RegLeido: cuál ha sido el registro leido

#End Region
#Region "API"
	Declare Function GetTickCount Lib "kernel32" () As Integer
	Declare Function timeGetTime Lib "winmm.dll" () As Integer
	Private Declare Function DeleteFile Lib "kernel32" Alias "DeleteFileA" (ByVal lpFileName As String) As Integer
#End Region
#Region "Públicas"
	''' <summary>
	''' Pushes buffered shape and index bytes to disk only in write mode. Errors are logged and not
	''' rethrown.
	''' </summary>
	Friend Sub Flush()
		Try
			If ifOpenWrite Then
				writerS.Flush()
				writerI.Flush()
			End If
		Catch ex As Exception
			ShowDebug("FicheroShapes.Fluch " & ex.Message)
		End Try
	End Sub
	Friend Sub CerrarFichero()
		' A Static local in an instance method is kept per instance, so the lock serialises closes
		' of this object only.
		Static o As New Object
		Try
			SyncLock o
				RegLeido = 0
				' Read-only branch. A file opened for writing that has also been read has ifOpen
				' set too; the write branch below handles that case.
				If ifOpen And Not ifOpenWrite Then
					ifOpen = False
					readerS.Close()
					readerI.Close()
					If Not ifOpenWrite Then
						If streamS IsNot Nothing Then streamS.Close()
						If streamI IsNot Nothing Then streamI.Close()
					End If

					If readerSBN IsNot Nothing Then
						readerSBN.Close() : readerSBX.Close() : readerSBX = Nothing : readerSBN = Nothing
						If Not ifOpenWrite Then streamSBN.Close() : streamSBX.Close() : streamSBN.Dispose() : streamSBX.Dispose()
					End If
					If Not ifOpenWrite Then
						If streamS IsNot Nothing Then streamS.Dispose()
						If streamI IsNot Nothing Then streamI.Dispose()
						streamS = Nothing : streamI = Nothing
					End If

				End If
				' Write branch: the headers must be finalised before the streams close, because
				' writes only ever append records after a placeholder header.
				If ifOpenWrite Then
					ifOpen = False
					ifOpenWrite = False
					' Rewrites the headers when records were added since opening or since the last
					' EscribeCabecera, and also when the layer is still empty, so a new file gets
					' a header.
					If nRecords <> nRecordsInicial Or nRecords = 0 Then
						' The shape header takes mOffset, the end of the data in words. The index
						' length is 100 header bytes plus 8 bytes per record, in words: 10 records
						' give 50+40=90. The order matters because WriteHeader resets mOffset to
						' 50.
						WriteHeader(writerS, mOffset, mVersion, mShapeType, mBox)
						WriteHeader(writerI, 50 + (4 * nRecords), mVersion, mShapeType, mBox)
					End If
					If readerS IsNot Nothing Then readerS.Close() : readerI.Close()
					streamS.Close() : writerS.Close()
					streamI.Close() : writerI.Close()
					If writerSBN IsNot Nothing Then writerSBN.Close() : streamSBN.Close()
					If writerSBN IsNot Nothing Then writerSBX.Close() : streamSBX.Close()
					If writerSBN IsNot Nothing Then streamSBN.Dispose() : streamSBX.Dispose()
					streamS.Dispose()
					streamI.Dispose()
					streamI = Nothing : streamS = Nothing
				End If
			End SyncLock
		Catch ex As Exception
			ShowError("FicheroShapes.cerrarFichero", ex, False)
		End Try
	End Sub
	''' <summary>
	''' Commits both headers in the middle of a write session so other readers see the current
	''' count. WriteHeader leaves the streams just after the 100-byte header and sets mOffset to 50,
	''' so MoveToBottom must restore the append position. The function returns Nothing.
	''' </summary>
	Friend Function EscribeCabecera()
		If nRecords <> nRecordsInicial Then
			WriteHeader(writerS, mOffset, mVersion, mShapeType, mBox)
			WriteHeader(writerI, 50 + (4 * nRecords), mVersion, mShapeType, mBox)
			nRecordsInicial = nRecords
			MoveToBottom()
		End If
		Return Nothing
	End Function
	Friend Function AbrirFicheroLectura() As Boolean
    Try
      ' Reopening always closes first. In write mode this also finalises the headers of the file
      ' being written.
      If ifOpen Or ifOpenWrite Then CerrarFichero()
      ' FileShare.ReadWrite lets another handle keep the file open for writing while this one
      ' reads.
      streamS = New System.IO.FileStream(NombreFicheroShapes, FileMode.Open, FileAccess.Read, System.IO.FileShare.ReadWrite)
      readerS = New System.IO.BinaryReader(streamS)
      streamI = New System.IO.FileStream(NombreFicheroIndex, FileMode.Open, FileAccess.Read, System.IO.FileShare.ReadWrite)
      readerI = New System.IO.BinaryReader(streamI)
      Dim FileLength As Integer, vVersion As Integer, vShapeType As Integer
      ' ReadHeader seeks to byte 0 itself and rejects a file whose first word is not the shapefile
      ' code. The header box is stored in mBox.
      If Not ReadHeader(readerS, FileLength, vVersion, vShapeType, mBox) Then LiberarFicheros() : Return False
      If Not ReadHeader(readerI, FileLength, vVersion, vShapeType, mBox) Then LiberarFicheros() : Return False
      ' Both headers write into FileLength and the index file's length wins. An index length of 90
      ' words gives (90-50)/4 = 10 records.
      nRecords = (FileLength - 50) / 4
      mShapeType = vShapeType

      ' Cargamos los puntos de extensión de cada uno de los shapes en una matriz
      If NombreFicheroSBN <> "" Then
        ' Abrimos el fichero SBN
        streamSBN = New System.IO.FileStream(NombreFicheroSBN, FileMode.Open, FileAccess.Read, System.IO.FileShare.ReadWrite)
        ' Every SBN value below is read big-endian, except the header box and the cell-extent
        ' bytes.
        readerSBN = New System.IO.BinaryReader(streamSBN)
        streamSBX = New System.IO.FileStream(NombreFicheroSBX, FileMode.Open, FileAccess.Read, System.IO.FileShare.ReadWrite)
        readerSBX = New System.IO.BinaryReader(streamSBX)

        Dim FileLengthSBN As Integer, nRecordsSBN As Integer, nRecordsSBX As Integer
        ' Both headers start with a seek to byte 0 and end at byte 100. nRecordsSBN is the feature
        ' count, checked at the end of the load.
        ReadHeaderSBN(readerSBN, FileLengthSBN, nRecordsSBN)
        ReadHeaderSBN(readerSBX, FileLengthSBN, nRecordsSBX)

        ' Lectura de registros dentro del SBN

        Dim TotalRegistros As Integer = 0
        ' The first record must be number 1; it holds the cell table. Any other number only raises
        ' a message box, and reading continues.
        Dim vlRegSBN As Integer = ReadLong(readerSBN, True, False)
        If vlRegSBN <> 1 Then MessageBox.Show("Error")

        ' The length is in words and each table pair is 8 bytes, so 4 words per cell. A length of
        ' 60 gives 1+15 = 16, meaning cells 2 to 16. CuentaCabe rejects a table longer than the
        ' remaining file.
        Dim numRecInt As Integer = 1 + ReadLong(readerSBN, True, False) / 4
        If numRecInt < 1 OrElse Not CuentaCabe(readerSBN, numRecInt - 1, 8) Then Throw New InvalidDataException("Fichero SBN no válido: " & NombreFicheroSBN)
        Dim MaxRecRegistrosPos(numRecInt) As Integer
        Dim SumaRegs As Integer = 0
        ' Each pair holds a cell number and its feature count. Pairs with a zero count are
        ' skipped, and MaxSBN ends as the last cell that has features.
        For x As Integer = 2 To numRecInt
          Dim SBNRegID As Integer = ReadLong(readerSBN, True, False)
          Dim SBNRegNumRec As Integer = ReadLong(readerSBN, True, False)

          If (SBNRegNumRec > 0) Then
            If SBNRegID < 0 OrElse SBNRegID > numRecInt Then Throw New InvalidDataException("Fichero SBN no válido: " & NombreFicheroSBN)
            MaxSBN = SBNRegID
            MaxRecRegistrosPos(SBNRegID) = SBNRegNumRec
            ' The arrays are sized by a rough estimate of one slot per 100 features per cell: a
            ' count of 250 adds Ceiling(2.5) = 3.
            SumaRegs = SumaRegs + Math.Ceiling(SBNRegNumRec / 100)
          End If
        Next
        TotalRegistros = 0

        ' Guarantees that every cell number seen in the table fits in MatExtent and
        ' MatNumRegistros.
        If SumaRegs < MaxSBN Then SumaRegs = MaxSBN
        ReDim MatExtent(SumaRegs)
        ReDim MatNumRegistros(SumaRegs)

        Dim vlRegSBN2 As Integer
        ' Reads feature blocks in table order. The blocks are expected to follow the table in the
        ' same cell order, each with as many entries as its count.
        For y As Integer = 2 To MaxSBN
          If (MaxRecRegistrosPos(y) > 0) Then
            Dim nRegs As Integer = 0
            Do While nRegs < MaxRecRegistrosPos(y)
              ' The position of the block header is saved before it is read, because MoveNext
              ' later seeks here and re-reads the header to check the cell number.
              Dim SBNPosShapeActualSBN As Integer = streamSBN.Position
              vlRegSBN2 = ReadLong(readerSBN, True, False)
              If vlRegSBN2 < 0 OrElse vlRegSBN2 > numRecInt Then Throw New InvalidDataException("Fichero SBN no válido: " & NombreFicheroSBN)
              ' Grows the arrays when a block number exceeds them. Block 500 grows them to
              ' 500*1.1+100 = 650 slots.
              If vlRegSBN2 > SumaRegs Then
                SumaRegs = vlRegSBN2 * 1.1 + 100
                ReDim Preserve MatExtent(SumaRegs)
                ReDim Preserve MatNumRegistros(SumaRegs)
              End If
              Dim vlBytesBloque As Integer = ReadLong(readerSBN, True, False)
              MatNumRegistros(vlRegSBN2) = SBNPosShapeActualSBN ' Registro dentro del SBN de este shape

              ' The block length is in words and each entry is 8 bytes (4 extent bytes and a
              ' feature id), so length/4 gives the entry count: 40 words make 10 entries.
              PosDentroRegistro = vlBytesBloque / 4
              ' Starting from an inverted box (left and bottom 255, right and top 0) lets the
              ' first entry set all four sides. After that the sides grow into the union of all
              ' the block's feature boxes.
              MatExtent(vlRegSBN2).Left = &HFF
              MatExtent(vlRegSBN2).Right = 0
              MatExtent(vlRegSBN2).Bottom = &HFF
              MatExtent(vlRegSBN2).Top = 0

              Do While PosDentroRegistro > 0
                Dim vlExtentX As MI_Rect
                ' Entry bytes come in the order left, bottom, right, top, each a position on the
                ' 0–255 grid.
                vlExtentX.Left = readerSBN.ReadByte
                vlExtentX.Bottom = readerSBN.ReadByte
                vlExtentX.Right = readerSBN.ReadByte
                vlExtentX.Top = readerSBN.ReadByte
                If (vlExtentX.Left < MatExtent(vlRegSBN2).Left) Then MatExtent(vlRegSBN2).Left = vlExtentX.Left
                If (vlExtentX.Right > MatExtent(vlRegSBN2).Right) Then MatExtent(vlRegSBN2).Right = vlExtentX.Right
                If (vlExtentX.Bottom < MatExtent(vlRegSBN2).Bottom) Then MatExtent(vlRegSBN2).Bottom = vlExtentX.Bottom
                If (vlExtentX.Top > MatExtent(vlRegSBN2).Top) Then MatExtent(vlRegSBN2).Top = vlExtentX.Top

                ' The feature id is consumed so that the reader lands on the next entry. MoveNext
                ' reads the ids again when it walks the block.
                Dim SBNOffset As Int64 = ReadLong(readerSBN, True, False)

                TotalRegistros = TotalRegistros + 1 : nRegs = nRegs + 1
                PosDentroRegistro = PosDentroRegistro - 1
              Loop
            Loop
            ' A block count that disagrees with the table only raises a message box; loading goes
            ' on.
            If nRegs <> MaxRecRegistrosPos(y) Then MessageBox.Show("Error leyendo fichero SBN. Ponga incidencia")
          End If
        Next
        ' MaxSBN becomes the number of the last block read, and MoveNext scans cells up to it.
        MaxSBN = vlRegSBN2
        If TotalRegistros < nRecordsSBN Then MessageBox.Show("Error leyendo fichero SBN. Ponga incidencia enviando el shapefile: " & NombreFicheroShapes)

      End If

      ' The file counts as open only after every header and the optional index have loaded.
      ifOpen = True
      If ifOpenWrite Then modoEscrituraLectura = True
      Return True
    Catch ex As Exception
      ' Any exception, including an invalid SBN, shows a message, releases every stream and
      ' returns False.
      MessageBox.Show("ERROR: abriendo fichero " & NombreFicheroShapes)
      AbrirFicheroLectura = False : ifOpen = False : LiberarFicheros()
    End Try
	End Function

	Friend Function AbrirFicheroEscritura() As Boolean
		Try
      If ifOpen Or ifOpenWrite Then CerrarFichero()
			' Deleting first is required because both streams use CreateNew, which fails if the
			' file exists.
			IO.File.Delete(NombreFicheroShapes) : IO.File.Delete(NombreFicheroIndex)
			' FileShare.Read lets other handles read the files while they grow.
			streamS = New System.IO.FileStream(NombreFicheroShapes, FileMode.CreateNew, FileAccess.ReadWrite, System.IO.FileShare.Read)
			writerS = New System.IO.BinaryWriter(streamS)
			streamI = New System.IO.FileStream(NombreFicheroIndex, FileMode.CreateNew, FileAccess.ReadWrite, System.IO.FileShare.Read)
			writerI = New System.IO.BinaryWriter(streamI)
			' These readers share the writer's stream. A read through them sets
			' modoEscrituraLectura, so the next write seeks back to the end.
			readerS = New System.IO.BinaryReader(streamS)			' Lo podemos leer por si acaso lo necesitamos
			readerI = New System.IO.BinaryReader(streamI)

			' Starting nRecordsInicial at 0 makes CerrarFichero write real headers once any record
			' has been added.
			nRecordsInicial = 0 : nRecords = 0
			AbrirFicheroEscritura = True : ifOpenWrite = True
		Catch ex As Exception
			AbrirFicheroEscritura = False : ifOpen = False
			' The original exception is replaced by a bare one, so callers see no detail.
			Throw New Exception()
		End Try
	End Function

	Friend Function AbrirFicheroAppend() As Boolean
    Try
      If ifOpen Or ifOpenWrite Then CerrarFichero()
      ' OpenOrCreate makes an empty file when none exists. Its header then fails, because ReadLong
      ' returns 0 at end of stream, and the method returns False.
      streamS = New System.IO.FileStream(NombreFicheroShapes, FileMode.OpenOrCreate, FileAccess.ReadWrite, System.IO.FileShare.Read)
      readerS = New System.IO.BinaryReader(streamS)
      streamI = New System.IO.FileStream(NombreFicheroIndex, FileMode.OpenOrCreate, FileAccess.ReadWrite, System.IO.FileShare.Read)
      readerI = New System.IO.BinaryReader(streamI)
      writerS = New System.IO.BinaryWriter(streamS)
      writerI = New System.IO.BinaryWriter(streamI)

      Dim FileLength As Integer

      ' The shape header's length goes straight into mOffset, because the length in words is also
      ' the offset where the next record starts.
      If Not ReadHeader(readerS, mOffset, mVersion, mShapeType, mBox) Then LiberarFicheros() : Return False
      ' The index file's length gives the record count, as in AbrirFicheroLectura.
      If Not ReadHeader(readerI, FileLength, mVersion, mShapeType, mBox) Then LiberarFicheros() : Return False

      nRecords = (FileLength - 50) / 4
      nRecordsInicial = nRecords
      ' Moves both streams to their ends so that WriteShape and WritePoly append after the
      ' existing records.
      If Not MoveToBottom() Then LiberarFicheros() : AbrirFicheroAppend = False : ifOpenWrite = False : Return False
      AbrirFicheroAppend = True : ifOpenWrite = True
      Return True
    Catch ex As Exception
      AbrirFicheroAppend = False
      ifOpenWrite = False
      LiberarFicheros()
      Throw New Exception("ERROR: abriendo fichero append: " & NombreFicheroShapes)
    End Try
  End Function

	''' <summary>
	''' Cleanup after a failed open. It closes readers and streams but not writers, and leaves the
	''' open flags for the caller to set.
	''' </summary>
	Private Sub LiberarFicheros()
		If readerS IsNot Nothing Then readerS.Close()
		If readerI IsNot Nothing Then readerI.Close()
		If streamS IsNot Nothing Then streamS.Close()
		If streamI IsNot Nothing Then streamI.Close()
		If readerSBN IsNot Nothing Then readerSBN.Close() : readerSBN = Nothing
		If readerSBX IsNot Nothing Then readerSBX.Close() : readerSBX = Nothing
		If streamSBN IsNot Nothing Then streamSBN.Close()
		If streamSBX IsNot Nothing Then streamSBX.Close()
		streamS = Nothing : streamI = Nothing
	End Sub

	Public Sub New()
		NombreFicheroShapes = "" : NombreFicheroIndex = ""
	End Sub


#Region " IDisposable Support "
	'lo utilizamos para forzar la liberación de los ficheros, de modo que no esperamos al garbage collector
	Friend Sub Dispose() Implements IDisposable.Dispose
		CerrarFichero()
	End Sub
#End Region

#End Region

#Region "Privadas"

	Private Function ReadHeader(ByRef Reader As BinaryReader, ByRef FileLength As Integer, ByRef Version As Integer, ByRef ShapeType As Integer, ByRef Box As MI_Rectangle) As Boolean
		Dim FileCode As Integer
		' Rewind seeks to byte 0, so the header is read correctly from any current position. 9994
		' is the shapefile file code.
		FileCode = ReadLong(Reader, True, True)
		If FileCode <> 9994 Then MessageBox.Show("ERROR: aparentemente no shapefile:" & FileCode) : Return False
		Dim i As Integer
		' Five unused big-endian words fill bytes 4 to 23.
		i = ReadLong(Reader, True) : i = ReadLong(Reader, True) : i = ReadLong(Reader, True) : i = ReadLong(Reader, True) : i = ReadLong(Reader, True)
		' The file length is counted in 16-bit words; the version and shape type that follow are
		' little-endian.
		FileLength = ReadLong(Reader, True)
		Version = ReadLong(Reader, False)
		ShapeType = ReadLong(Reader, False)
		' The box is stored as xmin, ymin, xmax, ymax, which map to Left, Bottom, Right, Top.
		Box = ReadBox(Reader)
		Dim Valor As Double
		' The Z and M ranges are read and dropped, so the stream ends at byte 100, where the first
		' record begins.
		Valor = ReadDouble(Reader) '// Zmin
		Valor = ReadDouble(Reader) '// Zmax
		Valor = ReadDouble(Reader) '// Mmin
		Valor = ReadDouble(Reader) '// Mmax
		Return True
	End Function
	Private Function WriteHeader(ByVal writer As BinaryWriter, ByVal FileLength As Integer, ByVal Version As Integer, ByVal ShapeType As Integer, ByVal Box As MI_Rectangle) As Boolean
		On Error GoTo L0
		' Rewind makes the header overwrite bytes 0 to 99 whatever the stream position. This is
		' how placeholder headers are later replaced by final ones.
		WriteLong(writer, 9994, True, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)

		WriteLong(writer, FileLength, True)
		WriteLong(writer, Version, False)
		' The shape type is written little-endian by using WriteLong's default.
		WriteLong(writer, ShapeType)
		WriteBox(writer, Box)
		Dim Valor As Double
		Valor = 0.0
		' Z and M ranges are always written as zeros.
		WriteDouble(writer, Valor) '// Zmin
		WriteDouble(writer, Valor) '// Zmax
		WriteDouble(writer, Valor) '// Mmin
		WriteDouble(writer, Valor) '// Mmax
		WriteHeader = True

		' Resetting mOffset is correct for a new file, where the first record starts at word 50.
		' Any caller in the middle of a session must restore mOffset afterwards.
		mOffset = 50
		Exit Function
L0:
		Return False
	End Function
	Private Function ReadPoint(ByRef reader As BinaryReader) As Point

		Dim FeaturePoint As Point

		FeaturePoint = New Point
		FeaturePoint.X = ReadDouble(reader)  '// x val
		FeaturePoint.Y = ReadDouble(reader)   '// y val
		'// end read and assign values into new point
		If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
		Return FeaturePoint
	End Function
	Private Sub WritePoint(ByVal writer As BinaryWriter, ByVal Point As Point)
		WriteDouble(writer, Point.X)  '// x val
		WriteDouble(writer, Point.Y)   '// y val
	End Sub

#End Region

#Region "Lectura"

#Region "SHP"

  Friend Function ReadShape() As Object
    Try
      ' Records that this read moves the shared stream while writing.
      If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
      Dim Tipo_Registro As Integer, Longitud_Registro As Integer, iOffset As Integer, LongReg2 As Integer
      Dim ShapeType As Integer, NumParts As Integer, NumPoints As Integer

      ' Tipo_Registro receives the big-endian record number from the record header, and LongReg2
      ' the content length.
      Tipo_Registro = ReadLong(readerS, True) '// Tipo del registro
      LongReg2 = ReadLong(readerS, True) '// Longitud del contenido del registro
      ' The index entry is read and discarded so that the index stream stays in step with
      ' sequential reading of the shape stream.
      Longitud_Registro = ReadLong(readerI, True) '// Longitud del contenido del registr
      LongReg2 = ReadLong(readerI, True) '// Longitud del contenido del registr
      ShapeType = ReadLong(readerS, False) '// Tipo de geometría del registro
      Dim obj As Object

      Select Case ShapeType
        Case 0 '// Shape a NULL no son leidos
          obj = Nothing
          ' Null record: both streams are repositioned from the index entry of record
          ' Tipo_Registro+1. For record 3 that entry is at byte 2*(46+16) = 124, which is 100+8*3.
          ' Seeking one byte early and reading a byte lands exactly on the target.
          streamI.Position = 2 * (46 + 4 * (Tipo_Registro + 1)) - 1
          Dim nada As Byte = readerI.ReadByte
          iOffset = ReadLong(readerI, True)
          LongReg2 = ReadLong(readerI, True)
          streamS.Position = 2 * iOffset - 1
          nada = readerS.ReadByte
          Return obj
        Case 1 '// Point
          obj = New Point
          obj.X = ReadDouble(readerS) '// x val
          obj.Y = ReadDouble(readerS) '// y val
          Return obj
        Case 3 '	// Arc
          ShapeType = ShapeTypeConstants.shapeLine
        Case 5 '	// Polygon
          ShapeType = ShapeTypeConstants.shapePolygon
        Case Else
          ' Only types 1, 3 and 5 are decoded here. Any other type shows a message and its data is
          ' read with the polygon layout.
          MessageBox.Show("Error: tipo shape=" & CStr(ShapeType) & Environment.NewLine &
                          "Se debería usar ReadShape2")
          ShapeType = ShapeTypeConstants.shapePolygon
      End Select
      Dim box As MI_Rectangle = ReadBox(readerS)
      NumParts = ReadLong(readerS, False)
      NumPoints = ReadLong(readerS, False)
      ' Nothing is allocated if the part or point counts would need more bytes than remain in the
      ' file, which guards against corrupt counts.
      If Not CuentaCabe(readerS, NumParts, 4) OrElse Not CuentaCabe(readerS, NumPoints, 16) Then Return Nothing
      ' VB array bounds are upper indices, so each array has one spare slot beyond the count.
      Dim NumParts2(NumParts) As Integer, PuntosShape(NumPoints) As Point
      Dim ptsX(NumPoints), ptsY(NumPoints) As Double
      Dim ip As Integer
      For ip = 0 To NumParts - 1
        NumParts2(ip) = ReadLong(readerS, False)
      Next
      For ip = 0 To NumPoints - 1
        ptsX(ip) = ReadDouble(readerS)
        ptsY(ip) = ReadDouble(readerS)
      Next
      If ShapeType = ShapeTypeConstants.shapePolygon Then
        obj = New Polygon(NumParts, NumPoints, NumParts2, ptsX, ptsY)
      ElseIf ShapeType = ShapeTypeConstants.shapeLine Then
        obj = New Line(NumParts, NumPoints, NumParts2, ptsX, ptsY)
      Else
        obj = New Point
        obj.x = ptsX(0)
        obj.y = ptsY(0)
      End If
      ' RegLeido takes the record number from the record header. ReadShape2 uses it as its cache
      ' key. Point records return before this line.
      RegLeido = Tipo_Registro
      ShapeCache = obj
      If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
      Return obj
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  Friend Function MoveToBottom() As Boolean
		If nRecords > 0 Then
			' Mover el puntero al fichero de índices, en la entrada del último registro
			On Error GoTo L0
			' Moves to the index entry of the last record: with 10 records that is byte 2*(46+40)
			' = 172, which is 100+8*9. The extra ReadByte below moves the stream onto the exact
			' byte.
			streamI.Position = 2 * (46 + 4 * nRecords) - 1

      Dim nada As Byte = readerI.ReadByte
      Dim iOffset As Integer = ReadLong(readerI, True)
			Dim LongReg As Integer = ReadLong(readerI, True)
			' The end of the data is the last offset plus the 4-word record header plus the
			' content length. Offset 50 with length 64 gives 118 words, so the shape stream is
			' placed at byte 236.
			mOffset = iOffset + 4 + LongReg
			streamS.Position = 2 * mOffset - 1
			nada = readerS.ReadByte
		End If
		' With no records the streams stay where they are; the flag is cleared in either case. Any
		' seek or read error returns False.
		modoEscrituraLectura = False : Return True
L0:
		Return False
	End Function

	Friend Function MoveToFirst()
		RegLeido = 0
		If UsarIndiceEspacial Then
			' With the index, the scan restarts at cell 2, the root. MoveNext then seeks to that
			' cell's block, so no stream is moved here.
			PosMatExtent = 2 : PosDentroRegistro = 0
		Else
			PosMatExtent = 0 : PosDentroRegistro = 0
			' Without the index, both streams go back to byte 100, the first record, by the same
			' one-byte-early seek and read.
			streamS.Position = 99
			Dim nada As Byte = readerS.ReadByte()
			streamI.Position = 99
      nada = readerI.ReadByte()
			mOffset = 50
		End If
	End Function

	Friend Function ReadShape2(Registro As Integer, Optional Extension As CatObjects.Rectangle = Nothing) As Object
		Try
			Dim Tipo_Registro As Integer, Longitud_Registro As Integer, iOffset As Integer, LongReg2 As Integer
			Dim ShapeType As Integer, NumParts As Integer, NumPoints As Integer, iContPartes As Integer
      Dim NumPartes2() As Integer

      If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
      ' A repeat request for the last record, with no Extension, returns the cached object without
      ' reading the file.
      If RegLeido = Registro AndAlso Extension Is Nothing Then Return ShapeCache		' Si lo tenemos leido no hace nada
			' Random access by record number: the index entry gives the offset, then the shape
			' stream is moved to byte 2*offset.
			streamI.Position = 2 * (46 + 4 * Registro) - 1
      Dim nada As Byte = readerI.ReadByte
      iOffset = ReadLong(readerI, True)
      LongReg2 = ReadLong(readerI, True)
			streamS.Position = 2 * iOffset - 1
      nada = readerS.ReadByte

      Tipo_Registro = ReadLong(readerS, True) '// Tipo del registro
			' A record number in the shape file that differs from the requested one means the
			' index and data disagree; the call shows a message and returns Nothing.
			If Tipo_Registro <> Registro Then MessageBox.Show("Error: shapefile extraño: no coincide número de registro") : Return Nothing
			Longitud_Registro = ReadLong(readerS, True)					'// Longitud del contenido del registr
      ShapeType = ReadLong(readerS, False) '// Tipo de geometría del registro

			Select Case ShapeType
				Case 0
					Return Nothing
				' Z and M variants (11 and 21, and likewise for the other types) are read with
				' their base layout; their extra values are never read. Points outside Extension
				' are rejected, with its edges counted as inside.
				Case 1, 11, 21
					Dim FeaturePoint As New Point
					FeaturePoint.X = ReadDouble(readerS)  '// x val
					FeaturePoint.Y = ReadDouble(readerS)   '// y val
					If Extension IsNot Nothing Then
						If FeaturePoint.X < Extension.Left Or FeaturePoint.X > Extension.Right Or FeaturePoint.Y < Extension.Bottom Or FeaturePoint.Y > Extension.Top Then Return Nothing
					End If
					Return FeaturePoint
				Case 3, 13, 23
					ShapeType = shapeLine : GoTo A
				Case 5, 15, 25
					ShapeType = shapePolygon : GoTo A
				Case 8, 18, 28
					ShapeType = shapeMultipoint : GoTo A
				Case Else
					MessageBox.Show("Error: tipo shape=" & CStr(ShapeType)) : Return Nothing
			End Select
A:
      Dim box As MI_Rectangle = ReadBox(readerS)
			If Extension IsNot Nothing Then
        ' Rejects the record from its stored box alone, before any point is read, when the box and
        ' Extension do not touch.
        If box.Right < Extension.Left Then Return Nothing
        If box.Left > Extension.Right Then Return Nothing
        If box.Top < Extension.Bottom Then Return Nothing
        If box.Bottom > Extension.Top Then Return Nothing
      End If
      ' Multipoint records have no part count, so NumParts stays 0 and the CuentaCabe check below
      ' passes for it.
      If ShapeType <> shapeMultipoint Then NumParts = ReadLong(readerS, False)
			NumPoints = ReadLong(readerS, False)
			If Not CuentaCabe(readerS, NumParts, 4) OrElse Not CuentaCabe(readerS, NumPoints, 16) Then Return Nothing
			Dim ptsX(NumPoints) As Double, ptsY(NumPoints) As Double

      If ShapeType <> shapeMultipoint Then
        ReDim NumPartes2(NumParts)
        For iContPartes = 0 To NumParts - 1
          NumPartes2(iContPartes) = ReadLong(readerS, False)
        Next
      End If
      ' Points are read one at a time through ReadPoint, which also marks the stream as moved
      ' while writing.
      Dim Puntos(NumPoints) As Point
			For iContPartes = 0 To NumPoints - 1
				Puntos(iContPartes) = ReadPoint(readerS)
        ptsX(iContPartes) = Puntos(iContPartes).X
        ptsY(iContPartes) = Puntos(iContPartes).Y
      Next

      Dim obj As Object
      If ShapeType = shapePolygon Then
        obj = New Polygon(NumParts, NumPoints, NumPartes2, ptsX, ptsY)
      ElseIf ShapeType = shapeLine Then
        obj = New Line(NumParts, NumPoints, NumPartes2, ptsX, ptsY)
      ElseIf ShapeType = shapeMultipoint Then
        obj = New Points
        For iContPartes = 0 To NumPoints - 1
          obj.add(Puntos(iContPartes))
        Next
      Else
        obj = New Point
        obj.x = ptsX(0)
        obj.y = ptsY(0)
      End If
      RegLeido = Registro
      ShapeCache = obj
      Return obj
    Catch ex As Exception
      Return Nothing
    End Try
  End Function
#End Region

#End Region
#Region "Escritura"
#Region "SHP"
	Friend Sub WriteShape(ByVal shape As Object)
		Dim LongReg, ShapeType2 As Integer
		Dim NumParts As Integer, NumPoints As Integer, NumParts2() As Integer, ptsf() As Point, iContPartes As Integer
		' Points and multipoints both become a type 1 record of 10 words: 4 bytes of type plus two
		' 8-byte coordinates. A multipoint keeps only its first item.
		If shape.ShapeType = shapePoint Or shape.ShapeType = shapeMultipoint Then
			ShapeType2 = 1 : LongReg = 10		 ' Si son puntos-tienen que tener el mismo número de ellos y no llevan bounding box
		Else
			If TypeOf shape Is Line Then
				ShapeType2 = 3
			ElseIf TypeOf shape Is Points Then
				' No se hacerlo
				MessageBox.Show("No soportado escribir multipunto") : Exit Sub
			Else
				ShapeType2 = 5
			End If

			' For polygons the point count is raised by one per part before PoliCreate fills
			' NumParts2 and ptsf, and the record length below uses the raised count.
			NumParts = CInt(shape.Parts.Count) : NumPoints = GetNumPuntos(shape)
			If TypeOf shape Is Polygon Then NumPoints = NumPoints + NumParts
      PoliCreate(shape, NumPoints, NumParts, NumParts2, ptsf)
      ' The length is in words: 22 for the type, box and two counts, 2 per part index, and 8 per
      ' point. One part with 5 points gives 22+2+40 = 64 words, or 128 bytes.
      LongReg = 22 + (2 * NumParts) + (8 * NumPoints)

    End If

    ' A read since the last write moved the shared stream, so the streams are put back at the end
    ' first.
    If modoEscrituraLectura Then MoveToBottom()

    ' On the first record the header box is seeded from this shape, and placeholder headers of
    ' length 50 are written. CerrarFichero or EscribeCabecera later writes the real length.
    ' WriteHeader also sets mOffset to 50, the first record's offset.
    If nRecords = 0 Then				'					' Escribir la cabecera
      mShapeType = ShapeType2
      mVersion = 1000
      If TypeOf shape Is Point Then
        mBox.Top = shape.Y : mBox.Bottom = shape.Y : mBox.Left = shape.X : mBox.Right = shape.X
      Else
        mBox.Top = shape.Extent.Top : mBox.Bottom = shape.Extent.Bottom : mBox.Left = shape.Extent.Left : mBox.Right = shape.Extent.Right
      End If
      WriteHeader(writerS, 50, mVersion, mShapeType, mBox)
      WriteHeader(writerI, 50, mVersion, mShapeType, mBox)
    End If

    ' Record numbers are 1-based and consecutive, so record n always has its index entry at byte
    ' 100+8*(n-1).
    nRecords = nRecords + 1
    WriteLong(writerS, nRecords, True, False)				'					ID del registro
    WriteLong(writerS, LongReg, True, False)				'					Longitud del registro
    WriteLong(writerS, ShapeType2, False, False)						'					Tipo de shape en Shp

    ' The index entry takes the offset before mOffset advances, so it points at this record's
    ' header.
    WriteLong(writerI, mOffset, True)				'					Escribir el índice
    WriteLong(writerI, LongReg, True)	'					Escribir la longitud del registro
    ' The next record starts after this record's 4-word header and its content: from 50 with
    ' length 64 the next offset is 118.
    mOffset = mOffset + 4 + LongReg

    If ShapeType2 = 1 Then							'					Escribir los datos
      If shape.ShapeType = shapePoint Then
        WriteDouble(writerS, shape.X) : WriteDouble(writerS, shape.Y)
        If mBox.Top < shape.Y Then mBox.Top = shape.Y
        If mBox.Bottom > shape.Y Then mBox.Bottom = shape.Y
        If mBox.Right < shape.X Then mBox.Right = shape.X
        If mBox.Left > shape.X Then mBox.Left = shape.X
      Else
        ' For a multipoint only Item(0) is written; the header box widens by that point alone.
        Dim pt As Point = shape.Item(0)
        WriteDouble(writerS, pt.X) : WriteDouble(writerS, pt.Y)
        If mBox.Top < pt.Y Then mBox.Top = pt.Y
        If mBox.Bottom > pt.Y Then mBox.Bottom = pt.Y
        If mBox.Right < pt.X Then mBox.Right = pt.X
        If mBox.Left > pt.X Then mBox.Left = pt.X
      End If
    Else
      ' Non-point records store their own extent and widen the layer box mBox, which is written at
      ' close.
      Dim ExtentX As MI_Rectangle
      ExtentX.Top = shape.Extent.Top : ExtentX.Bottom = shape.Extent.Bottom : ExtentX.Right = shape.Extent.Right : ExtentX.Left = shape.Extent.Left				'	// Extensión del registro
      If mBox.Top < ExtentX.Top Then mBox.Top = ExtentX.Top
      If mBox.Bottom > ExtentX.Bottom Then mBox.Bottom = ExtentX.Bottom
      If mBox.Right < ExtentX.Right Then mBox.Right = ExtentX.Right
      If mBox.Left > ExtentX.Left Then mBox.Left = ExtentX.Left
      WriteBox(writerS, ExtentX)

      WriteLong(writerS, NumParts, False, False)					'					Número de partes
      WriteLong(writerS, NumPoints, False, False)				'					Número de puntos
      For iContPartes = 0 To NumParts - 1						'					Escribir las partes
        WriteLong(writerS, NumParts2(iContPartes), False, False)
      Next
      For iContPartes = 0 To NumPoints - 1					'					Escribir los puntos
        WritePoint(writerS, ptsf(iContPartes))
      Next
    End If

  End Sub

  Friend Function ReadPoly2(ByVal Registro As Integer, ByRef Tipo As Integer, ByRef numParts As Integer, ByRef numPoints As Integer, ByRef Parts() As Integer, ByRef PointsX As Double(), ByRef PointsY As Double(), _
                            Optional ByVal xMin As Double = 0, Optional ByVal YMin As Double = 0, Optional ByVal XMax As Double = 0, Optional ByVal YMax As Double = 0) As Boolean
    ' Any runtime error in the reads jumps to L0 and returns False.
    On Error GoTo L0
    If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
		ReadPoly2 = True
		streamI.Position = 2 * (46 + 4 * Registro) - 1
    Dim nada As Byte = readerI.ReadByte
    Dim iOffset As Integer = ReadLong(readerI, True)
		Dim LongReg2 As Integer = ReadLong(readerI, True)

		streamS.Position = 2 * iOffset - 1
    nada = readerS.ReadByte
    Dim Tipo_Registro As Integer = ReadLong(readerS, True)							'// Tipo del registro
    ' The same record number check as ReadShape2: a mismatch shows a message and returns False.
    If Tipo_Registro <> Registro Then MessageBox.Show("Error: shapefile extraño: no coincide número de registro") : Return False
    Dim LongReg As Integer
    LongReg = ReadLong(readerS, True)					'// Longitud del contenido del registro
    Dim ShapeType As Integer = ReadLong(readerS, False)					'// Tipo de geometría del registro

    Select Case ShapeType
      Case 1, 11, 21
        Tipo = shapePoint : numParts = 0 : numPoints = 1
        ReDim PointsX(1) : ReDim PointsY(1)
        PointsX(0) = ReadDouble(readerS) : PointsY(0) = ReadDouble(readerS)
        ' The box filter is applied only when xMin is non-zero. A point on the window edge passes;
        ' one outside returns False with the point already filled in.
        If xMin <> 0 Then
          ReadPoly2 = False
          If PointsX(0) < xMin Then Exit Function
          If PointsX(0) > XMax Then Exit Function
          If PointsY(0) < YMin Then Exit Function
          If PointsY(0) > YMax Then Exit Function
          Return True
        Else
          ' With no filter the function ends here with the True set at entry.
          Exit Function
        End If
      Case 3, 13, 23
        Tipo = shapeLine
      Case 5, 15, 25
				Tipo = shapePolygon
			' Multipoints come back as shapePoint with every point filled in; no parts are
			' returned and no window filter is applied.
			Case 8, 18, 28
				Tipo = shapePoint
        Dim boxPuntos As MI_Rectangle = ReadBox(readerS)
        numPoints = ReadLong(readerS, False)
        If Not CuentaCabe(readerS, numPoints, 16) Then Return False
        ReDim PointsX(numPoints) : ReDim PointsY(numPoints)
        For i As Integer = 0 To numPoints - 1
          PointsX(i) = ReadDouble(readerS) : PointsY(i) = ReadDouble(readerS)
        Next
        Exit Function
      Case Else
        MessageBox.Show("Error: tipo shape=" & CStr(ShapeType))
        Return False
    End Select
    Dim box As MI_Rectangle = ReadBox(readerS)
    ' Rejects a line or polygon from its stored box alone, before its parts and points are read.
    ' Exit Function then returns the False set just before.
    If xMin <> 0 Then
      ReadPoly2 = False
      If box.Right < xMin Then Exit Function
      If box.Left > XMax Then Exit Function
      If box.Top < YMin Then Exit Function
      If box.Bottom > YMax Then Exit Function
      ReadPoly2 = True
    End If
    numParts = ReadLong(readerS, False)

    numPoints = ReadLong(readerS, False)
    If Not CuentaCabe(readerS, numParts, 4) OrElse Not CuentaCabe(readerS, numPoints, 16) Then Return False
    ' The output arrays are resized one slot beyond the counts, replacing whatever the caller
    ' passed in.
    ReDim Parts(numParts) : ReDim PointsX(numPoints) : ReDim PointsY(numPoints)
		Dim i3 As Integer
    For i3 = 0 To numParts - 1
      Parts(i3) = ReadLong(readerS, False)
    Next
    For i3 = 0 To numPoints - 1
      PointsX(i3) = ReadDouble(readerS) : PointsY(i3) = ReadDouble(readerS)
    Next
    Exit Function
L0:
    Return False
  End Function
  Friend Function ReadPoly(ByRef Tipo As Integer, ByRef numParts As Integer, ByRef numPoints As Integer, ByRef Parts() As Integer, ByRef PointsX As Double(), ByRef PointsY As Double()) As Boolean
    Try
      If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
      Dim Tipo_Registro As Integer, Longitud_Registro As Integer, iOffset As Integer, LongReg2 As Integer
      Dim ShapeType As Integer, iContPartes As Integer
      ReadPoly = True
      ' End of the shape stream ends the sequential read with False.
      If readerS.PeekChar = -1 Then Return False
      Tipo_Registro = ReadLong(readerS, True)					'// Tipo del registro
      LongReg2 = ReadLong(readerS, True)				'// Longitud del contenido del registro
      ' The index entry is consumed to keep the index stream in step with this read. Its length
      ' replaces the one from the shape header and is used to find the record's end.
      Longitud_Registro = ReadLong(readerI, True)					'// Longitud del contenido del registr
      LongReg2 = ReadLong(readerI, True)					'// Longitud del contenido del registr

      ' The end of the record is the position after its header plus twice the length in words: 64
      ' words end 128 bytes on.
      Dim iLongRegs2 As Int64 = readerS.BaseStream.Position + 2 * LongReg2
      ShapeType = ReadLong(readerS, False)					'// Tipo de geometría del registro
      Select Case ShapeType
        Case 1, 11, 21
          Tipo = shapePoint : numParts = 0 : numPoints = 1
          ReDim PointsX(1) : ReDim PointsY(1)
          PointsX(0) = ReadDouble(readerS) : PointsY(0) = ReadDouble(readerS)
          ' Point records jump to the record end, skipping any Z or M values.
          readerS.BaseStream.Position = iLongRegs2
          Exit Function
        Case 3, 13, 23, 33
          Tipo = shapeLine
        Case 5, 15, 25, 35
          Tipo = shapePolygon
        Case 8 'muy raro
          Tipo = shapePoint
          Dim boxPuntos As MI_Rectangle = ReadBox(readerS)
          numPoints = ReadLong(readerS, False)
          If Not CuentaCabe(readerS, numPoints, 16) Then Return False
          ReDim PointsX(numPoints) : ReDim PointsY(numPoints)
          For i As Integer = 0 To numPoints - 1
            PointsX(i) = ReadDouble(readerS) : PointsY(i) = ReadDouble(readerS)
          Next
          Exit Function
        Case Else
          MessageBox.Show("Error: tipo shape=" & CStr(ShapeType)) : Return False
      End Select
      Dim box As MI_Rectangle = ReadBox(readerS)
      numParts = ReadLong(readerS, False)
      numPoints = ReadLong(readerS, False)
      If Not CuentaCabe(readerS, numParts, 4) OrElse Not CuentaCabe(readerS, numPoints, 16) Then Return False
      ReDim Parts(numParts) : ReDim PointsX(numPoints) : ReDim PointsY(numPoints)
      For iContPartes = 0 To numParts - 1
        Parts(iContPartes) = ReadLong(readerS, False)
      Next
      For iContPartes = 0 To numPoints - 1
        PointsX(iContPartes) = ReadDouble(readerS)
        PointsY(iContPartes) = ReadDouble(readerS)
      Next

      ' Types above 10 carry a range (two doubles) plus one double per point, which are read and
      ' dropped. Types above 30 carry a second such block.
      If ShapeType > 10 Then
        Dim Temp As Double
        Temp = ReadDouble(readerS)
        Temp = ReadDouble(readerS)
        For iContPartes = 0 To numPoints - 1
          Temp = ReadDouble(readerS)
        Next
        If ShapeType > 30 Then
          Temp = ReadDouble(readerS)
          Temp = ReadDouble(readerS)
          For iContPartes = 0 To numPoints - 1
            Temp = ReadDouble(readerS)
          Next
        End If
      End If

      ' Any content still left up to the end computed from the index entry is read off byte by
      ' byte, so the next call starts on a record header.
      If iLongRegs2 <> readerS.BaseStream.Position Then
        Dim BytesRestantes As Integer = iLongRegs2 - readerS.BaseStream.Position
        For iContPartes = 1 To BytesRestantes
          readerS.ReadByte()
        Next
      End If

    Catch ex As Exception
      Return False
    End Try
  End Function
  Friend Sub WritePoly(ByVal Tipo As Integer, ByVal numParts As Integer, ByVal numPoints As Integer, ByVal Parts() As Integer, ByVal PointsX() As Double, ByVal PointsY() As Double)
    Dim LongReg, ShapeType2 As Integer
    If Tipo = shapePoint Then
      ShapeType2 = 1 : LongReg = 10		 ' Si son puntos-tienen que tener el mismo número de ellos y no llevan bounding box
    Else
      If Tipo = shapeLine Then
        ShapeType2 = 3
      ElseIf Tipo = 24 Then
        ' No se hacerlo
        MessageBox.Show("No soportado escribir multipunto") : Exit Sub
      Else
        ShapeType2 = 5
      End If

      LongReg = 22 + (2 * numParts) + (8 * numPoints)
    End If

    Dim ExtentX As MI_Rectangle				'	// Extensión del registro
    ' The extent is seeded from the first point. For points that is the whole extent; otherwise it
    ' widens over the rest.
    ExtentX.Top = PointsY(0) : ExtentX.Bottom = PointsY(0) : ExtentX.Left = PointsX(0) : ExtentX.Right = PointsX(0)

    If ShapeType2 <> 1 Then
      For i As Integer = 1 To numPoints - 1
        If ExtentX.Top < PointsY(i) Then ExtentX.Top = PointsY(i)
        If ExtentX.Bottom > PointsY(i) Then ExtentX.Bottom = PointsY(i)
        If ExtentX.Right < PointsX(i) Then ExtentX.Right = PointsX(i)
        If ExtentX.Left > PointsX(i) Then ExtentX.Left = PointsX(i)
      Next
    End If

    If modoEscrituraLectura Then MoveToBottom()
    ' On the first record, the header box is seeded from this record and placeholder headers are
    ' written, which also resets mOffset to 50.
    If nRecords = 0 Then				'// Escribir la cabecera
      mShapeType = ShapeType2
      mVersion = 1000
      mBox.Top = ExtentX.Top : mBox.Bottom = ExtentX.Bottom : mBox.Left = ExtentX.Left : mBox.Right = ExtentX.Right
      WriteHeader(writerS, 50, mVersion, mShapeType, mBox)
      WriteHeader(writerI, 50, mVersion, mShapeType, mBox)
    End If

    ' The layer box grows on every record, including the first, where it is already equal to
    ' ExtentX.
    If mBox.Top < ExtentX.Top Then mBox.Top = ExtentX.Top
    If mBox.Bottom > ExtentX.Bottom Then mBox.Bottom = ExtentX.Bottom
    If mBox.Right < ExtentX.Right Then mBox.Right = ExtentX.Right
    If mBox.Left > ExtentX.Left Then mBox.Left = ExtentX.Left

    nRecords = nRecords + 1
    WriteLong(writerS, nRecords, True, False)				'//	ID del registro
    WriteLong(writerS, LongReg, True, False)				'	//	Longitud del registro
    WriteLong(writerS, ShapeType2, False, False) '//Tipo de shape en Shp

    ' The index entry takes the record's start offset before mOffset advances by the 4-word header
    ' plus the content.
    WriteLong(writerI, mOffset, True, False) '// Escribir el índice
    WriteLong(writerI, LongReg, True, False) '// Escribir la longitud del registro
    mOffset = mOffset + 4 + LongReg

    If ShapeType2 = 1 Then '//Escribir los datos
      WriteDouble(writerS, PointsX(0)) : WriteDouble(writerS, PointsY(0))
    Else
      WriteBox(writerS, ExtentX)
      WriteLong(writerS, numParts, False, False)				'	//				Número de partes
      WriteLong(writerS, numPoints, False, False)				'	//				Número de puntos
      Dim i As Integer
      For i = 0 To numParts - 1		'	//				 Escribir las partes
        WriteLong(writerS, Parts(i), False, False)
      Next
      For i = 0 To numPoints - 1 '//Escribir los puntos
        WriteDouble(writerS, PointsX(i)) : WriteDouble(writerS, PointsY(i))
      Next
    End If
  End Sub
#End Region


#Region "Low Level"

  ''' <summary>
  ''' Checks that count elements of the given size fit in the remaining bytes. The multiply is done
  ''' in Long so that huge counts cannot overflow. For example, 1000 points of 16 bytes need at
  ''' least 16000 bytes left. A negative count fails.
  ''' </summary>
  Private Function CuentaCabe(ByVal reader As BinaryReader, ByVal cuenta As Integer, ByVal bytesPorElemento As Integer) As Boolean
    If cuenta < 0 Then Return False
    Return CLng(cuenta) * bytesPorElemento <= reader.BaseStream.Length - reader.BaseStream.Position
  End Function

  ''' <summary>
  ''' Shapefile box order is xmin, ymin, xmax, ymax, read as little-endian doubles.
  ''' </summary>
  Private Function ReadBox(ByRef reader As BinaryReader) As MI_Rectangle
    ReadBox.Left = ReadDouble(reader)
    ReadBox.Bottom = ReadDouble(reader)
    ReadBox.Right = ReadDouble(reader)
    ReadBox.Top = ReadDouble(reader)
    If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
	End Function

	Private Sub WriteBox(ByVal writer As BinaryWriter, ByVal Box As MI_Rectangle)
		WriteDouble(writer, Box.Left)
		WriteDouble(writer, Box.Bottom)
		WriteDouble(writer, Box.Right)
		WriteDouble(writer, Box.Top)
	End Sub

	''' <summary>
	''' BinaryReader reads doubles little-endian, which matches shapefile coordinates.
	''' </summary>
	Private Function ReadDouble(ByRef reader As BinaryReader) As Double
    ReadDouble = reader.ReadDouble()
    If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
  End Function

	Private Sub WriteDouble(ByVal writer As BinaryWriter, ByVal Valor As Double)
		writer.Write(Valor)
	End Sub

	''' <summary>
	''' Big-endian words are read byte by byte into LeeLong. Little-endian words come from
	''' ReadInt32. Rewind applies only in the big-endian branch.
	''' </summary>
	Private Function ReadLong(ByRef Reader As BinaryReader, Optional ByVal BigEndian As Boolean = False, Optional ByVal Rewind As Boolean = False) As Integer
		Dim vLong As LeeLong
    Try
      If ifOpenWrite Then ifOpen = True : modoEscrituraLectura = True
      ReadLong = 0
      If BigEndian Then
        If Rewind Then CType(Reader.BaseStream, System.IO.FileStream).Position = 0 : vLong.Bit1 = Reader.ReadByte Else vLong.Bit1 = Reader.ReadByte
        vLong.Bit2 = Reader.ReadByte : vLong.Bit3 = Reader.ReadByte : vLong.Bit4 = Reader.ReadByte
        ' The bytes 00 00 27 0A fill Bit1 to Bit4; Bit4 is the lowest byte of Entero, so Entero is
        ' 0x270A, which is 9994.
        ReadLong = vLong.Entero
      Else
        ReadLong = Reader.ReadInt32()
      End If

    Catch ex As Exception
      Return 0
    End Try
  End Function

	''' <summary>
	''' Big-endian values are split into bytes with LongReg(3) holding the lowest byte, and written
	''' highest first. Rewind seeks to byte 0 before writing; this is how the header writers
	''' overwrite an existing header. Errors reach the caller.
	''' </summary>
	Private Sub WriteLong(ByRef writer As BinaryWriter, ByRef Valor As Integer, Optional ByRef BigEndian As Boolean = False, Optional ByRef Rewind As Boolean = False)
    ' Any error jumps to L0, which rethrows it as an exception.
    On Error GoTo L0
    Dim LongReg(4) As Byte
    If BigEndian Then
			Dim Resto As Integer, Cociente As Integer, i As Integer
			Resto = Valor
			' Splits Valor into bytes, lowest into LongReg(3), by rounding the quotient and
			' correcting it down to a floor. For 1000: the first pass gives 1024, corrected to
			' 768, so LongReg(3)=232 and 3 remains; the next gives LongReg(2)=3, and the bytes are
			' 00 00 03 E8.
			For i = 3 To 0 Step -1
				Cociente = CLng(Resto / &H100)
				Cociente = Cociente * &H100
				If Cociente > Resto Then Cociente = Cociente - &H100
				LongReg(i) = Resto - Cociente
				Resto = Cociente / &H100
			Next
			If Rewind Then CType(writer.BaseStream, System.IO.FileStream).Position = 0 : writer.Write(LongReg(0)) Else writer.Write(LongReg(0))
			For i = 1 To 3
				writer.Write(LongReg(i))
			Next
			Exit Sub
		End If
		' The little-endian path writes the four bytes of the Integer through BinaryWriter.
		writer.Write(Valor)
    Exit Sub
L0:
    Throw Err.GetException()
  End Sub

#End Region

#End Region

#Region "Propiedades"

	Public Property TipoShape() As Integer
		Get
			' Maps the raw header type, including its Z and M variants, to a ShapeTypeConstants
			' value. Unknown types read as shapePolygon.
			Select Case mShapeType
				Case 1, 11, 21
					Return shapePoint
				Case 3, 13, 23
					Return shapeLine
				Case 5, 15, 25
					Return shapePolygon
				Case 8, 18, 28
					Return shapeMultipoint
				Case Else
					Return shapePolygon
			End Select
		End Get
		Set(ByVal Value As Integer)
			Select Case Value
				Case shapePoint
					mShapeType = 1
				Case shapeMultipoint
					mShapeType = 8
				Case shapeLine
					mShapeType = 3
				Case shapePolygon
					mShapeType = 5
				Case Else
					' Any other value stores 23, which the getter maps back to shapeLine.
					mShapeType = 23
			End Select
		End Set
	End Property

	Public Property Version(ByVal Version2 As Integer)
		Get
			' WriteShape and WritePoly set mVersion to 1000 on the first record, replacing any
			' value set here before it.
			Return mVersion
		End Get
		Set(ByVal Value As Object)
			mVersion = Value
		End Set
	End Property

#End Region

#Region "Location Index"


	Private Function ReadHeaderSBN(ByVal Reader As BinaryReader, ByRef FileLength As Integer, ByRef nFeatures As Integer) As Boolean
		Dim FileCode As Integer, nByte As Byte
		' The SBN and SBX headers begin with the same file code as the shape header and are read
		' from byte 0.
		FileCode = ReadLong(Reader, True, True)
		If FileCode <> 9994 Then MessageBox.Show("ERROR: aparentemente no shapefile:" & FileCode) : Return False
		Dim i As Integer
		i = ReadLong(Reader, False)
		' The second word must equal a fixed marker, read little-endian. On a mismatch the reader
		' shows a message and returns False.
		If i <> &H70FEFFFF Then MessageBox.Show("ERROR: aparentemente no SBN/SBX:" & FileCode) : Return False

		' Four unused big-endian words, then the length in words and the feature count.
		i = ReadLong(Reader, True)
		i = ReadLong(Reader, True)
		i = ReadLong(Reader, True)
		i = ReadLong(Reader, True)

		FileLength = ReadLong(Reader, True)
		nFeatures = ReadLong(Reader, True)
		' The box is read only to move past it; the layer box comes from the shape header instead.
		Dim Box As MI_Rectangle = ReadBox(Reader)

		Dim Valor As Double
		Valor = ReadDouble(Reader) '// Zmin
		Valor = ReadDouble(Reader) '// Zmax
		Valor = ReadDouble(Reader) '// Mmin
		Valor = ReadDouble(Reader) '// Mmax

		' A trailing word brings the reader to byte 100, where the first SBN record starts.
		i = ReadLong(Reader, False)
		Return True
	End Function

	Private Function WriteHeaderSBN(ByVal writer As BinaryWriter, ByVal FileLength As Integer, ByVal NumeroFeatures As Integer, ByVal Box As MI_Rectangle) As Boolean
		' GRUPO 1
		On Error GoTo L0
		' Rewind lets the final call in CreaIndiceEspacial overwrite the placeholder header.
		WriteLong(writer, 9994, True, True)
		WriteLong(writer, &H70FEFFFF, False, False)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)
		WriteLong(writer, 0, True)

		WriteLong(writer, FileLength, True)
		WriteLong(writer, NumeroFeatures, True)
		Dim nByte As Byte, nCaracteres(8) As Byte, nContCaracteres As Integer
		' Copies the shape header's 32-byte box (bytes 36 to 67) from streamS, writing each 8-byte
		' double with its bytes reversed. readerS must be open, and streamS is moved.
		streamS.Position = 35
		nByte = readerS.ReadByte()
		For nContCaracteres = 1 To 4
			Dim nContCorte As Integer
			For nContCorte = 1 To 8
				nCaracteres(nContCorte) = readerS.ReadByte()
			Next
			For nContCorte = 8 To 1 Step -1
				writer.Write(nCaracteres(nContCorte))
			Next
		Next
		' GRUPO 3

		Dim Valor As Double
		Valor = 0.0
		WriteDouble(writer, Valor) '// Zmin
		WriteDouble(writer, Valor) '// Zmax
		WriteDouble(writer, Valor) '// Mmin
		WriteDouble(writer, Valor) '// Mmax
		' The trailing word completes the 100-byte header.
		WriteLong(writer, 0, False, False)
		WriteHeaderSBN = True

		' CreaIndiceEspacial relies on this reset to start counting SBN offsets at word 50.
		mOffset = 50
		Exit Function
L0:
		Return False
  End Function

#End Region

#Region "Indice espacial"
	''' <summary>
	''' A box on the 0–255 grid spanning mBox, as stored in SBN entries.
	''' </summary>
	Private Structure MI_Rect
		Dim Top As Byte, Bottom As Byte, Left As Byte, Right As Byte
	End Structure
	''' <summary>
	''' A box in map units.
	''' </summary>
	Public Structure MI_Rectangle
		Dim Top As Double, Bottom As Double, Left As Double, Right As Double
	End Structure
	''' <summary>
	''' Maps map coordinates to the 0–255 grid over mBox. Right and top round up one step so that
	''' the byte box covers the real one. With mBox x from 0 to 1000, Left 100 gives Truncate(25.5)
	''' = 25 and Right 300 gives 76+1 = 77. Any error in the conversion, such as a value outside
	''' 0–255 or a zero-width mBox, yields an all-zero box.
	''' </summary>
	Private Function GetExtentByte(ByVal Left As Double, ByVal Right As Double, ByVal Bottom As Double, ByVal Top As Double) As MI_Rect
		Try
			Dim Valor As Integer
			Valor = Math.Truncate(255 * (Left - mBox.Left) / (mBox.Right - mBox.Left))
			GetExtentByte.Left = Valor
			Valor = Math.Truncate(255 * (Right - mBox.Left) / (mBox.Right - mBox.Left))
			If Valor < 255 Then Valor = Valor + 1
			GetExtentByte.Right = Valor
			Valor = Math.Truncate(255 * (Bottom - mBox.Bottom) / (mBox.Top - mBox.Bottom))
			GetExtentByte.Bottom = Valor
			Valor = Math.Truncate(255 * (Top - mBox.Bottom) / (mBox.Top - mBox.Bottom))
			If Valor < 255 Then Valor = Valor + 1
			GetExtentByte.Top = Valor
		Catch ex As Exception
			GetExtentByte.Top = 0 : GetExtentByte.Left = 0 : GetExtentByte.Bottom = 0 : GetExtentByte.Right = 0
		End Try
	End Function

	Friend Sub SearchExtent(ByVal Left As Double, ByVal Right As Double, ByVal Bottom As Double, ByVal Top As Double)
		' Ajuste
		If Left < mBox.Left Then Left = mBox.Left
		' Clamps the query to the layer box before any test.
		If Right > mBox.Right Then Right = mBox.Right
		If Bottom < mBox.Bottom Then Bottom = mBox.Bottom
		If Top > mBox.Top Then Top = mBox.Top
		' A window that lies outside mBox becomes empty after clamping: with mBox x from 0 to 100,
		' Left 150 and Right 200 give Left 150 > Right 100. PosDentroRegistro is then set past
		' nRecords, so a sequential MoveNext returns False at once.
		If Left > Right Or Bottom > Top Then PosDentroRegistro = nRecords + 1 : UsarIndiceEspacial = False : Return
		xminBusqueda = Left : yminBusqueda = Bottom : xmaxBusqueda = Right : ymaxBusqueda = Top

		If readerSBN Is Nothing Then
			UsarIndiceEspacial = False
		Else
			' The index is used only when it is loaded and the window is under a quarter of the
			' layer in either axis. With a layer 1000 wide, a window 200 wide gives 800 < 1000, so
			' the index is used.
			If (Right - Left) * 4 < mBox.Right - mBox.Left Or (Top - Bottom) * 4 < mBox.Top - mBox.Bottom Then UsarIndiceEspacial = True Else UsarIndiceEspacial = False
		End If
		If UsarIndiceEspacial Then
			' The byte window is compared with cell and entry extents in MoveNext, and the scan
			' starts at root cell 2.
			SearchBox = GetExtentByte(Left, Right, Bottom, Top)
			PosMatExtent = 2 : PosDentroRegistro = 0
		Else
			PosMatExtent = 0 : PosDentroRegistro = 0
			' The sequential path resets both streams to byte 100, so SearchExtent must be called
			' before the first MoveNext.
			streamS.Position = 99
			Dim nada As Byte = readerS.ReadByte()
			streamI.Position = 99
			nada = readerI.ReadByte()
		End If
	End Sub

	''' <summary>
	''' Rebuilds the cached object that MoveNext stores in ShapeCache. Anything that is not a
	''' polygon or line becomes a Point from the first coordinates.
	''' </summary>
	Private Function RecomponerShape(ByVal TipoShape As ShapeTypeConstants, ByVal NumPartes As Integer, ByVal NumPuntos As Integer, ByVal Partes() As Integer, ByVal PointsX() As Double, ByVal PointsY() As Double) As Object
		If TipoShape = shapePolygon Then
			Return New Polygon(NumPartes, NumPuntos, Partes, PointsX, PointsY)
		ElseIf TipoShape = shapeLine Then
			Return New Line(NumPartes, NumPuntos, Partes, PointsX, PointsY)
		Else
			Dim obj As Object = New Point
			obj.x = PointsX(0) : obj.y = PointsY(0)
			Return obj
		End If
	End Function

	Friend Function MoveNext(ByRef FeatureId As Int64, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef PointsX() As Double, ByRef PointsY() As Double) As Boolean
		' Any runtime error jumps to L1, and the function returns its current value, which is
		' False unless already set.
		On Error GoTo L1
		Dim LongReg As Integer
		Dim TipoShape As Integer
		If UsarIndiceEspacial Then
			' Es un lío con el greedy. Primero seleccionamos el área
			' Seleccionamos aquellas celdas de la matriz con extensión espacial
			While PosMatExtent <= MaxSBN
				' With no entries left, the scan moves on to the next cell that has a block and
				' whose byte extent touches SearchBox on every side.
				If PosDentroRegistro = 0 Then
					While PosMatExtent <= MaxSBN
						If MatNumRegistros(PosMatExtent) <> 0 And CUInt(MatExtent(PosMatExtent).Left) <= CUInt(SearchBox.Right) And CUInt(MatExtent(PosMatExtent).Right) >= CUInt(SearchBox.Left) And CUInt(MatExtent(PosMatExtent).Bottom) <= CUInt(SearchBox.Top) And CUInt(MatExtent(PosMatExtent).Top) >= CUInt(SearchBox.Bottom) Then
							Exit While
						End If
						PosMatExtent = PosMatExtent + 1
					End While
					' Está dentro del registro, ahora nos vamos a al registro
          If PosMatExtent > MaxSBN Then Exit While
          Dim RegSBN As Integer = MatNumRegistros(PosMatExtent)
          ' Seeks to the cell's block header saved at load time. The cell number there must match
          ' the cell being scanned.
          streamSBN.Position = RegSBN
          Dim vlRegSBN2 As Integer = ReadLong(readerSBN, True, False)
          If vlRegSBN2 <> PosMatExtent Then MessageBox.Show("Error: SBN extraño: no coincide número de registro") : Return False
          Dim vlBytesBloque As Integer = ReadLong(readerSBN, True, False)
          ' The block length in words divided by 4 gives the number of 8-byte entries.
          PosDentroRegistro = vlBytesBloque / 4
        End If

				Do While PosDentroRegistro > 0
					Dim vlExtentX As MI_Rect
					vlExtentX.Left = readerSBN.ReadByte
					vlExtentX.Bottom = readerSBN.ReadByte
					vlExtentX.Right = readerSBN.ReadByte
					vlExtentX.Top = readerSBN.ReadByte

					' The entry's feature id is the record number passed to ReadPoly2.
					FeatureId = ReadLong(readerSBN, True, False)
					PosDentroRegistro = PosDentroRegistro - 1
					Dim vBien As Boolean = True
					' A cheap byte-grid test first. Only entries whose byte box touches SearchBox
					' go on to the exact check.
					If vlExtentX.Bottom > SearchBox.Top Then vBien = False
					If SearchBox.Bottom > vlExtentX.Top Then vBien = False
					If vlExtentX.Left > SearchBox.Right Then vBien = False
					If SearchBox.Left > vlExtentX.Right Then vBien = False
          If vBien Then
            ' ReadPoly2 reads the record and applies the exact box test in map units. It moves the
            ' shape and index streams but not the SBN stream, so the next call resumes reading
            ' entries where this one stopped.
            If ReadPoly2(FeatureId, TipoShape, NumPartes, NumPuntos, Partes, PointsX, PointsY, xminBusqueda, yminBusqueda, xmaxBusqueda, ymaxBusqueda) Then
              MoveNext = True
              ' When the block is used up, the cell advances so the next call starts scanning the
              ' cells that follow.
              If PosDentroRegistro = 0 Then PosMatExtent = PosMatExtent + 1
              RegLeido = FeatureId
              ShapeCache = RecomponerShape(TipoShape, NumPartes, NumPuntos, Partes, PointsX, PointsY)
              Exit Function
            End If
          End If
        Loop
				PosMatExtent = PosMatExtent + 1
			End While
			Return False
		Else
			' Sequential path: PosDentroRegistro counts records read, and ReadPoly reads the next
			' record from the current stream positions.
			Do While PosDentroRegistro < nRecords
				PosDentroRegistro = PosDentroRegistro + 1
				' A failed read of the last record ends the scan. A failed read of an earlier
				' record is skipped.
				If PosDentroRegistro = nRecords Then
					If Not ReadPoly(TipoShape, NumPartes, NumPuntos, Partes, PointsX, PointsY) Then
						Exit Do
					End If
				Else
					If Not ReadPoly(TipoShape, NumPartes, NumPuntos, Partes, PointsX, PointsY) Then Continue Do
				End If

				Dim i As Integer, Extremos As MI_Rectangle
				' The extent is rebuilt from the points, because ReadPoly does not return the
				' stored box.
				Extremos.Left = PointsX(0) : Extremos.Right = PointsX(0) : Extremos.Top = PointsY(0) : Extremos.Bottom = PointsY(0)
				For i = 0 To NumPuntos - 1
					If Extremos.Left > PointsX(i) Then Extremos.Left = PointsX(i)
					If Extremos.Right < PointsX(i) Then Extremos.Right = PointsX(i)
					If Extremos.Top < PointsY(i) Then Extremos.Top = PointsY(i)
					If Extremos.Bottom > PointsY(i) Then Extremos.Bottom = PointsY(i)
				Next i
				Dim bien As Boolean = True
				If Extremos.Bottom > ymaxBusqueda Then bien = False
				If yminBusqueda > Extremos.Top Then bien = False
				If Extremos.Left > xmaxBusqueda Then bien = False
				If xminBusqueda > Extremos.Right Then bien = False
				If bien Then
					' In a sequential scan the read count equals the record number.
					FeatureId = PosDentroRegistro
					MoveNext = True
					RegLeido = FeatureId
          ShapeCache = RecomponerShape(TipoShape, NumPartes, NumPuntos, Partes, PointsX, PointsY)
          Return True
				End If
			Loop
			Return False
		End If
		Exit Function
L1:
	End Function

	<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)>
	Private Structure LeeLong
		<System.Runtime.InteropServices.FieldOffset(0)> Public Bit4 As Byte
		<System.Runtime.InteropServices.FieldOffset(1)> Public Bit3 As Byte
		<System.Runtime.InteropServices.FieldOffset(2)> Public Bit2 As Byte
		<System.Runtime.InteropServices.FieldOffset(3)> Public Bit1 As Byte
		<System.Runtime.InteropServices.FieldOffset(0)> Public Entero As Integer
	End Structure
	Public Function CreaIndiceEspacial(Optional ByVal forzar As Boolean = False) As Boolean
		' mOffset is borrowed to count SBN offsets and is restored from this copy on every exit
		' path.
		Dim offsetShapes As Integer = mOffset
		Try
			' With fewer than 20 records no index is built. Any existing SBN and SBX files are
			' deleted, the names are cleared, and the layer is reopened for reading without an
			' index.
			If nRecords < 20 Then
        ' No lo crea si hay pocos registros
        If NombreFicheroSBN = "" Then Return True
        ' Cerramos estos ficheros
        If readerSBN IsNot Nothing Then readerSBN.Close() : streamSBN.Close() : streamSBN.Dispose() : readerSBN = Nothing
        If readerSBX IsNot Nothing Then readerSBX.Close() : streamSBX.Close() : streamSBX.Dispose() : readerSBX = Nothing
				If IO.File.Exists(NombreFicheroSBN) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBN)
				If IO.File.Exists(NombreFicheroSBX) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBX)
        ' Abrimos el fichero
        NombreFicheroSBN = "" : NombreFicheroSBX = ""
        AbrirFicheroLectura()
				Return True
			End If
			' Each halving of nRecords/5 adds a level. For 100 records, 20 gives 10, 5, 2.5
			' (rounded to 2), then 1, so there are 4 levels. The result is kept between 1 and 16.
			Dim NumNiveles As Integer, NumRegistrosPorNivel As Integer = nRecords / 5
			While NumRegistrosPorNivel > 1
				NumRegistrosPorNivel = NumRegistrosPorNivel / 2 : NumNiveles = NumNiveles + 1
			End While
      If NumNiveles < 1 Then NumNiveles = 1
      If NumNiveles > 16 Then NumNiveles = 16
      Dim RegistrosOK(NumNiveles) As Integer, RegistrosNOK(NumNiveles) As Integer
			' 2^levels cells are numbered from 2: cell 2 is the root, its children are 3 and 4,
			' and so on; 4 levels give cells 2 to 16.
			NumRegistrosPorNivel = 2 ^ NumNiveles
      Dim SearchMatrix(NumRegistrosPorNivel) As MI_Rectangle
      ' SearchMatrix holds the cell boxes in map units, and the root covers the whole layer box.
      SearchMatrix(2).Left = mBox.Left : SearchMatrix(2).Bottom = mBox.Bottom : SearchMatrix(2).Right = mBox.Right : SearchMatrix(2).Top = mBox.Top
      Dim RegistroInicialNivel As Integer = 2, RegistroFinalNivel As Integer = 2, vez As Boolean = True
			RegistrosOK(1) = 2 : RegistrosNOK(1) = 2
			Dim Nivel As Integer = 0, i As Integer = 2
      While i < NumRegistrosPorNivel
				Nivel = Nivel + 1
				Dim RegIn As Integer = i
				' vez alternates, so the first split halves x and the next halves y. Each parent
				' yields two children: the right or top half first, then the left or bottom half.
				vez = Not vez
        For i2 As Integer = RegistroInicialNivel To RegistroFinalNivel
          If vez Then
            If i = NumRegistrosPorNivel Then GoTo FinIndice
            i = i + 1
            SearchMatrix(i).Right = SearchMatrix(i2).Right : SearchMatrix(i).Left = SearchMatrix(i2).Left : SearchMatrix(i).Top = SearchMatrix(i2).Top
            SearchMatrix(i).Bottom = (SearchMatrix(i2).Top + SearchMatrix(i2).Bottom) / 2
            If i = NumRegistrosPorNivel Then GoTo FinIndice
            i = i + 1
            SearchMatrix(i).Right = SearchMatrix(i2).Right : SearchMatrix(i).Left = SearchMatrix(i2).Left : SearchMatrix(i).Top = SearchMatrix(i - 1).Bottom : SearchMatrix(i).Bottom = SearchMatrix(i2).Bottom
          Else
            If i = NumRegistrosPorNivel Then GoTo FinIndice
            i = i + 1
            SearchMatrix(i).Top = SearchMatrix(i2).Top : SearchMatrix(i).Bottom = SearchMatrix(i2).Bottom : SearchMatrix(i).Right = SearchMatrix(i2).Right : SearchMatrix(i).Left = (SearchMatrix(i2).Right + SearchMatrix(i2).Left) / 2
            If i = NumRegistrosPorNivel Then GoTo FinIndice
            i = i + 1
            SearchMatrix(i).Top = SearchMatrix(i2).Top : SearchMatrix(i).Bottom = SearchMatrix(i2).Bottom : SearchMatrix(i).Right = SearchMatrix(i - 1).Left : SearchMatrix(i).Left = SearchMatrix(i2).Left
          End If
        Next i2

				' Records the first and last cell of the level just built. For 4 levels these
				' ranges are 2–2, 3–4, 5–8 and 9–16.
				RegistroInicialNivel = RegIn + 1 : RegistroFinalNivel = i
				RegistrosOK(Nivel + 1) = RegistroInicialNivel : RegistrosNOK(Nivel + 1) = RegistroFinalNivel
			End While
FinIndice:
			' The same tree on the 0–255 grid. The midpoints are rounded up, and the second child
			' ends one step below the first, so sibling byte cells never share a row or column.
			ReDim MatExtent(NumRegistrosPorNivel)
      MatExtent(2).Left = 0 : MatExtent(2).Bottom = 0 : MatExtent(2).Right = &HFF : MatExtent(2).Top = &HFF
			RegistroInicialNivel = 2 : RegistroFinalNivel = 2 : vez = True
			i = 2
			While i < NumRegistrosPorNivel
				Dim RegIn As Integer = i
				vez = Not vez
        For i2 As Integer = RegistroInicialNivel To RegistroFinalNivel
          If vez Then
            If i = NumRegistrosPorNivel Then GoTo FinIndice2
            i = i + 1
            MatExtent(i).Right = MatExtent(i2).Right : MatExtent(i).Left = MatExtent(i2).Left : MatExtent(i).Top = MatExtent(i2).Top
            ' A parent from 0 to 255 splits at (255+0+1)/2 = 128, giving children 128 to 255 and 0
            ' to 127.
            MatExtent(i).Bottom = (CLng(MatExtent(i2).Top) + MatExtent(i2).Bottom + 1) / 2
            If i = NumRegistrosPorNivel Then GoTo FinIndice2
            i = i + 1
            MatExtent(i).Right = MatExtent(i2).Right : MatExtent(i).Left = MatExtent(i2).Left : MatExtent(i).Top = MatExtent(i - 1).Bottom - 1 : MatExtent(i).Bottom = MatExtent(i2).Bottom
          Else
            If i = NumRegistrosPorNivel Then GoTo FinIndice2
            i = i + 1
            MatExtent(i).Top = MatExtent(i2).Top : MatExtent(i).Bottom = MatExtent(i2).Bottom : MatExtent(i).Right = MatExtent(i2).Right : MatExtent(i).Left = (CLng(MatExtent(i2).Right) + MatExtent(i2).Left + 1) / 2
            If i = NumRegistrosPorNivel Then GoTo FinIndice2
            i = i + 1
            MatExtent(i).Top = MatExtent(i2).Top : MatExtent(i).Bottom = MatExtent(i2).Bottom : MatExtent(i).Right = MatExtent(i - 1).Left - 1 : MatExtent(i).Left = MatExtent(i2).Left
          End If
        Next i2

				RegistroInicialNivel = RegIn + 1 : RegistroFinalNivel = i
			End While

FinIndice2:
			Dim i5 As Integer
			' Right and top grow by one step unless already at 255, matching GetExtentByte's
			' rounding.
			For i5 = 1 To NumRegistrosPorNivel	 ' Ajuste de extensión
				If MatExtent(i5).Right < 255 Then MatExtent(i5).Right = MatExtent(i5).Right + 1
				If MatExtent(i5).Top < 255 Then MatExtent(i5).Top = MatExtent(i5).Top + 1
			Next
      Dim MatrixExtLeft(NumRegistrosPorNivel), MatrixExtBottom(NumRegistrosPorNivel) As Collection, MatrixExtRight(NumRegistrosPorNivel) As Collection, MatrixExtTop(NumRegistrosPorNivel) As Collection, MatrixFeatureId(NumRegistrosPorNivel) As Collection
			Dim i3 As Integer

      For i3 = 1 To NumRegistrosPorNivel : MatrixExtBottom(i3) = New Collection : Next
			For i3 = 1 To NumRegistrosPorNivel : MatrixExtRight(i3) = New Collection : Next
			For i3 = 1 To NumRegistrosPorNivel : MatrixExtTop(i3) = New Collection : Next
			For i3 = 1 To NumRegistrosPorNivel : MatrixExtLeft(i3) = New Collection : Next
			For i3 = 1 To NumRegistrosPorNivel : MatrixFeatureId(i3) = New Collection : Next

      streamS.Position = 99
      Dim nada As Byte = readerS.ReadByte()
      i3 = 0
      While i3 < nRecords
        i3 = i3 + 1
        Dim shapX(5) As Integer, PuntosX(100), PuntosY(100) As Double
        Dim shapY As Integer, numParts As Integer, numPtos As Integer
        ' Each record is read unfiltered through its index entry. ReadPoly2 resizes the arrays to
        ' fit the record.
        ReadPoly2(i3, shapY, numParts, numPtos, shapX, PuntosX, PuntosY)
        ' Buscamos las extensiones
        Dim ExtentSlave As MI_Rectangle

        ExtentSlave.Left = PuntosX(0) : ExtentSlave.Right = PuntosX(0) : ExtentSlave.Top = PuntosY(0) : ExtentSlave.Bottom = PuntosY(0)
        For i2 As Integer = 0 To numPtos - 1
          If ExtentSlave.Left > PuntosX(i2) Then ExtentSlave.Left = PuntosX(i2)
          If ExtentSlave.Right < PuntosX(i2) Then ExtentSlave.Right = PuntosX(i2)
          If ExtentSlave.Top < PuntosY(i2) Then ExtentSlave.Top = PuntosY(i2)
          If ExtentSlave.Bottom > PuntosY(i2) Then ExtentSlave.Bottom = PuntosY(i2)
        Next i2
				' The feature's byte box is used for the overlap tests in the descent below.
				Dim ExtentBytes As MI_Rect = GetExtentByte(ExtentSlave.Left, ExtentSlave.Right, ExtentSlave.Bottom, ExtentSlave.Top)

				' The descent starts at the root. At each level, the first cell that either fully
				' contains the real box or overlaps the byte box decides: containment moves down
				' into that cell, while overlap stops at the current cell.
				Dim NextRegistro As Integer = 2, i6 As Integer = 0, NumRegsAsignadosOK As Integer = 0
        For i4 As Integer = 1 To NumNiveles
          i6 = 0 : NumRegsAsignadosOK = 0
          For i5 = RegistrosOK(i4) To RegistrosNOK(i4)
            If (SearchMatrix(i5).Left <= ExtentSlave.Left And SearchMatrix(i5).Right >= ExtentSlave.Right And SearchMatrix(i5).Bottom <= ExtentSlave.Bottom And SearchMatrix(i5).Top >= ExtentSlave.Top) Then
              i6 = i5 : NumRegsAsignadosOK = NumRegsAsignadosOK + 1 : Exit For
            ElseIf (MatExtent(i5).Left < ExtentBytes.Right And MatExtent(i5).Right >= ExtentBytes.Left And MatExtent(i5).Bottom < ExtentBytes.Top And MatExtent(i5).Top >= ExtentBytes.Bottom) Then
              NumRegsAsignadosOK = NumRegsAsignadosOK + 2 : Exit For
            End If
          Next
          ' A level where no cell matches leaves the feature in the parent cell and carries on to
          ' the next level.
          If NumRegsAsignadosOK = 1 Then NextRegistro = i6
          If NumRegsAsignadosOK > 1 Then Exit For
        Next i4
				Dim ext As MI_Rect = GetExtentByte(ExtentSlave.Left, ExtentSlave.Right, ExtentSlave.Bottom, ExtentSlave.Top)
				' The feature's byte box and record number are appended to the chosen cell's
				' lists.
				MatrixExtLeft(NextRegistro).Add(ext.Left + 0) : MatrixExtRight(NextRegistro).Add(ext.Right + 0) : MatrixExtBottom(NextRegistro).Add(ext.Bottom + 0) : MatrixExtTop(NextRegistro).Add(ext.Top + 0) : MatrixFeatureId(NextRegistro).Add(i3 + 0)
      End While
      ' Algoritmo: Meto todos los puntos
      ' Busco dentro del k-d tree todas aquellas hijas de la que está dentro. No me cabe me subo a la madre y me cabe, me meto en la madre.
      If readerSBN IsNot Nothing Then readerSBN.Close() : streamSBN.Close() : streamSBN.Dispose() : readerSBN = Nothing
      If readerSBX IsNot Nothing Then readerSBX.Close() : streamSBX.Close() : streamSBX.Dispose() : readerSBX = Nothing
			' The index names come from the shape name with its last four characters replaced, so
			' a name ending in ".shp" yields ".SBN".
			NombreFicheroSBN = Left(NombreFicheroShapes, Len(NombreFicheroShapes) - 4) & ".SBN"
			If IO.File.Exists(NombreFicheroSBN) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBN)
			NombreFicheroSBX = Left(NombreFicheroShapes, Len(NombreFicheroShapes) - 4) & ".SBX"
			If IO.File.Exists(NombreFicheroSBX) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBX)

      streamSBN = New System.IO.FileStream(NombreFicheroSBN, FileMode.CreateNew, FileAccess.Write, System.IO.FileShare.Write)
      writerSBN = New System.IO.BinaryWriter(streamSBN)
      streamSBX = New System.IO.FileStream(NombreFicheroSBX, FileMode.CreateNew, FileAccess.Write, System.IO.FileShare.Write)
      writerSBX = New System.IO.BinaryWriter(streamSBX)

      ' These placeholder headers are overwritten at the end with the real lengths.
      WriteHeaderSBN(writerSBN, 50, nRecords, mBox) : WriteHeaderSBN(writerSBX, 50, nRecords, mBox)

      ' Record 1 is the cell table that AbrirFicheroLectura reads first.
      Dim RegistroSBN As Integer = 1

      WriteLong(writerSBN, RegistroSBN, True, False)
      ' The table ends at the last cell that has features. Its length counts 4 words per cell from
      ' 2 upward: cells 2 to 16 give 60.
      Dim regUltimoRegistroSBN As Integer = NumRegistrosPorNivel
      For i3 = NumRegistrosPorNivel To 2 Step -1
        If MatrixFeatureId(i3).Count <> 0 Then regUltimoRegistroSBN = i3 : Exit For
      Next
      NumRegistrosPorNivel = regUltimoRegistroSBN
      Dim nBytes As Integer = (NumRegistrosPorNivel - 1) * 4
      WriteLong(writerSBN, nBytes, True, False)	'					Longitud de los bytes
      ' Each SBX entry gives the offset and length of one SBN record, in words, like the shape
      ' index.
      WriteLong(writerSBX, mOffset, True, False)				'					Escribir el índice
      WriteLong(writerSBX, nBytes, True, False)	'					Escribir la longitud del registro
      Console.WriteLine(CStr(1), mOffset, (NumRegistrosPorNivel - 1) * 4)
      mOffset = mOffset + 4 + (NumRegistrosPorNivel - 1) * 4
      Dim RegistrosAsignados(NumRegistrosPorNivel) As Integer, NumRegistrosReales As Integer = 1
      ' Non-empty cells are renumbered consecutively from 2 in the table; empty cells are written
      ' as zero pairs.
      For i3 = 2 To NumRegistrosPorNivel
        If MatrixFeatureId(i3).Count > 0 Then	' Sólo escribir los que tienen elementos
          NumRegistrosReales = NumRegistrosReales + 1
          RegistrosAsignados(i3) = NumRegistrosReales
          WriteLong(writerSBN, NumRegistrosReales, True, False) : WriteLong(writerSBN, MatrixFeatureId(i3).Count, True, False)
        Else
          WriteLong(writerSBN, 0, False, False) : WriteLong(writerSBN, 0, False, False)
        End If
      Next i3
      ' One block per non-empty cell, in table order, each headed by its new number and a length
      ' of 4 words per feature.
      For i3 = 2 To NumRegistrosPorNivel
        If RegistrosAsignados(i3) <> 0 Then
          WriteLong(writerSBN, RegistrosAsignados(i3), True, False) : WriteLong(writerSBN, MatrixFeatureId(i3).Count * 4, True, False)
          WriteLong(writerSBX, mOffset, True, False) : WriteLong(writerSBX, MatrixFeatureId(i3).Count * 4, True, False)
          mOffset = mOffset + 4 + MatrixFeatureId(i3).Count * 4
          Dim i7 As Integer
          ' Entries are written in reverse order of insertion; each entry is four extent bytes
          ' followed by a big-endian record number.
          For i7 = MatrixFeatureId(i3).Count To 1 Step -1
            nada = MatrixExtLeft(i3)(i7)
            writerSBN.Write(nada)
            nada = MatrixExtBottom(i3)(i7)
            writerSBN.Write(nada)
            nada = MatrixExtRight(i3)(i7)
            writerSBN.Write(nada)
            nada = MatrixExtTop(i3)(i7)
            writerSBN.Write(nada)
            Dim Fid As Integer = CInt(MatrixFeatureId(i3)(i7))
            WriteLong(writerSBN, Fid, True, False)
          Next i7
        End If
      Next i3
      ' Final headers: the SBN takes its end offset, and the SBX takes 50 plus 4 words per SBN
      ' record, using the last assigned record number as the count.
      WriteHeaderSBN(writerSBN, mOffset, nRecords, mBox) : WriteHeaderSBN(writerSBX, 50 + (4 * RegistrosAsignados(regUltimoRegistroSBN)), nRecords, mBox)
      Console.WriteLine(NumRegistrosReales)
      ' mOffset is restored, and the layer is closed and reopened for reading so that the new
      ' index loads into MatExtent and MatNumRegistros.
      writerSBN.Close() : writerSBX.Close() : mOffset = offsetShapes : CerrarFichero() : AbrirFicheroLectura()
      Return True
    Catch ex As Exception
      ShowError("CreaIndiceEspacial", ex, False)
      If writerSBN IsNot Nothing Then writerSBN.Close()
      If writerSBX IsNot Nothing Then writerSBX.Close()
      mOffset = offsetShapes
      CerrarFichero()
    End Try
    Return False
	End Function

  Friend Sub GetExtent(ByRef Top As Double, ByRef Bottom As Double, ByRef Left As Double, ByRef Right As Double)
    ' Re-reads the header from byte 0, refreshing mBox and the type. mOffset takes the file
    ' length, and the shape stream is left at byte 100.
    ReadHeader(readerS, mOffset, mVersion, mShapeType, mBox)
    Top = mBox.Top : Bottom = mBox.Bottom : Left = mBox.Left : Right = mBox.Right
  End Sub
#End Region

End Class
