Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Reads and writes a main shape file and its offset index in the shapefile layout, and builds and
''' queries an optional SBN/SBX spatial index pair. In that layout headers are 100 bytes, record
''' headers are big-endian, and offsets and lengths count 16-bit words. Only one mode is open at a
''' time, because every open method first closes whatever is already open.
''' </summary>
Public Class ficheroShapes
    Implements IDisposable

    ''' <summary>
    ''' Full paths of the main file, its offset index and the two spatial-index files. Callers set
    ''' the first two before opening; CreaIndiceEspacial derives and assigns the last two.
    ''' </summary>
    Public NombreFicheroShapes As String
    Public NombreFicheroIndex As String
    Public NombreFicheroSBN As String
    Public NombreFicheroSBX As String
    ''' <summary>
    ''' Each file has a single FileStream. In write and append modes the reader and the writer of a
    ''' file wrap that same stream, so any read moves the position the next write will use.
    ''' </summary>
    Private streamS As FileStream
    Private streamI As FileStream
    Private streamSBN As FileStream
    Private streamSBX As FileStream
    Private readerS As BinaryReader
    Private readerI As BinaryReader
    Private readerSBN As BinaryReader
    Private readerSBX As BinaryReader
    Private writerS As BinaryWriter
    Private writerI As BinaryWriter
    Private writerSBN As BinaryWriter
    Private writerSBX As BinaryWriter


    ''' <summary>
    ''' Shape extent in a 0..255 grid laid over the file bounding box mBox, which is the precision
    ''' of the spatial index. Right and Top hold the larger values.
    ''' </summary>
    Private Structure MI_Rect
        Dim Top As Byte
        Dim Bottom As Byte
        Dim Left As Byte
        Dim Right As Byte
    End Structure

    ''' <summary>
    ''' Extent in real map coordinates: Left and Right bound X, Bottom and Top bound Y. On disk the
    ''' order is Left, Bottom, Right, Top.
    ''' </summary>
    Public Structure MI_Rectangle
        Dim Top As Double
        Dim Bottom As Double
        Dim Left As Double
        Dim Right As Double
    End Structure

    ''' <summary>
    ''' Indexed by bin number. MatExtent holds each bin's grid extent. MatNumRegistros holds the SBN
    ''' stream position of the bin's record header, and 0 marks a bin with no record, which MoveNext
    ''' skips.
    ''' </summary>
    Private MatExtent() As MI_Rect
    Private MatNumRegistros() As Integer
    ''' <summary>
    ''' Highest bin number MoveNext walks to; set while loading the SBN file.
    ''' </summary>
    Private MaxSBN As Integer
    ''' <summary>
    ''' Chosen by SearchExtent; selects which branch MoveNext runs.
    ''' </summary>
    Private UsarIndiceEspacial As Boolean
    Private SearchBox As MI_Rect
    ''' <summary>
    ''' MoveNext cursor. In index mode PosMatExtent is the current bin and PosDentroRegistro counts
    ''' the entries still unread in it; in sequential mode PosDentroRegistro is the last record
    ''' number visited.
    ''' </summary>
    Private PosMatExtent As Integer
    Private PosDentroRegistro As Integer
    ''' <summary>
    ''' Search window in real coordinates, kept for the exact test that follows the coarse grid
    ''' test.
    ''' </summary>
    Private xminBusqueda As Double, yminBusqueda As Double, xmaxBusqueda As Double, ymaxBusqueda As Double


    ''' <summary>
    ''' Pushes buffered bytes of both writers to their streams; does nothing unless a write or
    ''' append session is open.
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

    ''' <summary>
    ''' Closes whatever mode is open. For a write or append session it first rewrites both headers
    ''' so they carry the final length, record count and bounding box.
    ''' </summary>
    Public Sub CerrarFichero()
        Try

            ' A Static local in an instance method exists once per instance, so this lock
            ' serializes concurrent closes of the same object.
            Static key As New Object()

            SyncLock key
                ' Resetting the last-read record number invalidates the ReadShape2 cache.
                RegLeido = 0
                ' Read-only session. Reads made during a write session also set ifOpen, which is
                ' why write mode is excluded here and handled in the branch below.
                If (ifOpen And Not ifOpenWrite) Then
                    ifOpen = False
                    ' si es lectura
                    readerS.Close()
                    readerI.Close()
                    If Not ifOpenWrite Then
                        If streamS IsNot Nothing Then streamS.Close()
                        If streamI IsNot Nothing Then streamI.Close()
                    End If
                    ' Spatial-index readers exist only when an SBN name was set at open. Setting
                    ' them to Nothing makes SearchExtent fall back to a sequential scan.
                    If readerSBN IsNot Nothing Then
                        readerSBN.Close()
                        readerSBX.Close()
                        readerSBX = Nothing
                        readerSBN = Nothing
                        If Not ifOpenWrite Then
                            streamSBN.Close()
                            streamSBX.Close()
                            streamSBN.Dispose()
                            streamSBX.Dispose()
                        End If
                    End If

                    If Not ifOpenWrite Then
                        If streamS IsNot Nothing Then streamS.Dispose()
                        If streamI IsNot Nothing Then streamI.Dispose()
                        streamS = Nothing
                        streamI = Nothing
                    End If
                End If
                If ifOpenWrite Then
                    ifOpen = False
                    ifOpenWrite = False
                    ' Headers are rewritten only when records were added since open or since the
                    ' last EscribeCabecera, or when nothing was written, so an empty file still
                    ' gets a header. Example: appending 3 records to 10 writes a main length of
                    ' mOffset words and an index length of 50 + 4 * 13 = 102 words.
                    If (nRecords <> nRecordsInicial Or nRecords = 0) Then
                        WriteHeader(writerS, mOffset, mVersion, mShapeType, mBox)
                        ' Index length in 16-bit words: a 50-word header plus 4 words (offset and
                        ' length) per record.
                        WriteHeader(writerI, 50 + 4 * nRecords, mVersion, mShapeType, mBox)
                    End If
                    ' debo cerrar
                    If readerS IsNot Nothing Then
                        readerS.Close()
                        readerI.Close()
                    End If
                    streamS.Close()
                    writerS.Close()
                    streamI.Close()
                    writerI.Close()
                    If writerSBN IsNot Nothing Then
                        writerSBN.Close()
                        streamSBN.Close()
                        writerSBX.Close()
                        streamSBX.Close()
                        streamSBN.Dispose()
                        streamSBX.Dispose()
                    End If

                    streamS.Dispose()
                    streamI.Dispose()
                    streamI = Nothing
                    streamS = Nothing
                End If
            End SyncLock
        Catch ex As Exception
            ShowError("FicheroShapes.cerrarFichero", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Commits headers in the middle of a session when records were added. WriteHeader leaves both
    ''' streams just after the header and resets mOffset to 50, so MoveToBottom must follow to
    ''' restore the append position and the offset from the last index entry.
    ''' </summary>
    Friend Function EscribeCabecera()
        If (nRecords <> nRecordsInicial) Then
            WriteHeader(writerS, mOffset, mVersion, mShapeType, mBox)
            WriteHeader(writerI, 50 + 4 * nRecords, mVersion, mShapeType, mBox)
            ' New baseline, so CerrarFichero skips the header rewrite unless more records are
            ' appended.
            nRecordsInicial = nRecords
            MoveToBottom()
        End If
    End Function


    ''' <summary>
    ''' Opens the main and index files for shared reading and takes the record count from the index
    ''' header. If an SBN name is set, it also loads the bin table and each bin's grid extent and
    ''' record position for MoveNext. FileShare.ReadWrite lets another writer keep the files open
    ''' meanwhile.
    ''' </summary>
    Friend Function AbrirFicheroLectura() As Boolean
        Try
            If ifOpen Or ifOpenWrite Then
                CerrarFichero()
            End If
            streamS = New FileStream(NombreFicheroShapes, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            readerS = New BinaryReader(streamS)
            streamI = New FileStream(NombreFicheroIndex, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            readerI = New BinaryReader(streamI)

            Dim FileLength As Integer
            Dim Version As Integer
            Dim ShapeType As Integer
            Dim IdShape As Integer


            ' Both headers must carry the file code. On failure the streams are released and False
            ' is returned without marking anything open.
            If Not ReadHeader(readerS, FileLength, Version, ShapeType, mBox) Then LiberarFicheros() : Return False
            If Not ReadHeader(readerI, FileLength, Version, ShapeType, mBox) Then LiberarFicheros() : Return False

            ' The index length counts 16-bit words: 50 for the header and 4 per record. For
            ' example, 90 words gives (90 - 50) / 4 = 10 records.
            nRecords = CInt((FileLength - 50) / 4)
            mShapeType = ShapeType

            ' The SBN name is never assigned in the constructor, and VB string comparison treats
            ' Nothing as equal to "", so no spatial index is loaded unless a name is set.
            If NombreFicheroSBN <> "" Then
                streamSBN = New FileStream(NombreFicheroSBN, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                readerSBN = New BinaryReader(streamSBN)
                streamSBX = New FileStream(NombreFicheroSBX, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                readerSBX = New BinaryReader(streamSBX)

                Dim NRegistrosSBN As Integer
                Dim NRegistrosSBX As Integer
                ' Return values are not checked here; both header reads leave their readers at
                ' byte 100.
                ReadHeaderSBN(readerSBN, FileLength, NRegistrosSBN)
                ReadHeaderSBN(readerSBX, FileLength, NRegistrosSBX)


                Dim Entero As Integer
                ' The first SBN record should have id 1. Its length in words divided by 4, plus
                ' one, gives Mas, the highest bin id in the table, since each table entry is 8
                ' bytes (4 words). Example: a stored length of 124 gives Mas = 32.
                Entero = ReadLong(readerSBN, True)
                If Entero <> 1 Then MessageBox.Show("Error")
                Dim Mas As Integer
                Mas = CInt(1 + ReadLong(readerSBN, True) / 4)
                Dim NumRegistros(Mas) As Integer
                Dim Suma As Integer = 0
                ' Each table entry is a pair (bin id, entry count). Non-empty bins keep their
                ' count and the last one sets MaxSBN. Suma sizes the arrays at one slot per 100
                ' entries, rounded up.
                For i As Integer = 2 To Mas
                    Dim EnteroSBN As Integer
                    EnteroSBN = ReadLong(readerSBN, True)
                    Dim Num As Integer
                    Num = ReadLong(readerSBN, True)
                    If Num > 0 Then
                        MaxSBN = EnteroSBN
                        NumRegistros(EnteroSBN) = Num
                        Suma = CInt(Suma + Math.Ceiling(Num / 100))
                    End If
                Next
                Dim cont As Integer
                cont = 0
                ' The arrays get at least MaxSBN + 1 slots and grow by 10 percent plus 100
                ' whenever a record id exceeds their size.
                If Suma < MaxSBN Then Suma = MaxSBN
                ReDim MatExtent(Suma)
                ReDim MatNumRegistros(Suma)
                ' Reads bin records in file order. For each non-empty bin it keeps consuming
                ' records until the entries read reach that bin's table count, so the table must
                ' agree with the records that follow it.
                For id As Integer = 2 To MaxSBN
                    If NumRegistros(id) > 0 Then
                        Dim Cont2 As Integer = 0
                        Do While Cont2 < NumRegistros(id)

                            Dim Posicion As Integer
                            ' The position of the record header is kept so MoveNext can seek
                            ' straight back to it and re-read the entries.
                            Posicion = CInt(streamSBN.Position)

                            IdShape = ReadLong(readerSBN, True)
                            If IdShape > Suma Then
                                Suma = CInt(IdShape * 1.1 + 100)
                                ReDim Preserve MatExtent(Suma)
                                ReDim Preserve MatNumRegistros(Suma)
                            End If
                            Dim xx As Integer
                            xx = ReadLong(readerSBN, True)

                            MatNumRegistros(IdShape) = Posicion

                            ' The record length is in words and each entry is 8 bytes (4 grid
                            ' bytes plus a 4-byte feature id), so length / 4 is the entry count;
                            ' for example, 12 words means 3 entries.
                            PosDentroRegistro = CInt(xx / 4)
                            ' Seeded with an inverted box (left 255, right 0, bottom 255, top 0)
                            ' so the first entry replaces it. The result is the union of every
                            ' entry extent in this record.
                            MatExtent(IdShape).Left = 255
                            MatExtent(IdShape).Right = 0
                            MatExtent(IdShape).Bottom = 255
                            MatExtent(IdShape).Top = 0
                            Do While PosDentroRegistro > 0
                                Dim ExtentShape As MI_Rect
                                ' Entry grid bytes are stored in the order left, bottom, right,
                                ' top.
                                ExtentShape.Left = readerSBN.ReadByte
                                ExtentShape.Bottom = readerSBN.ReadByte
                                ExtentShape.Right = readerSBN.ReadByte
                                ExtentShape.Top = readerSBN.ReadByte
                                If ExtentShape.Left < MatExtent(IdShape).Left Then MatExtent(IdShape).Left = ExtentShape.Left
                                If ExtentShape.Right > MatExtent(IdShape).Right Then MatExtent(IdShape).Right = ExtentShape.Right
                                If ExtentShape.Bottom < MatExtent(IdShape).Bottom Then MatExtent(IdShape).Bottom = ExtentShape.Bottom
                                If ExtentShape.Top > MatExtent(IdShape).Top Then MatExtent(IdShape).Top = ExtentShape.Top
                                Dim FeatureId As Long
                                ' The feature id is read only to advance past it; MoveNext reads
                                ' it again when iterating.
                                FeatureId = ReadLong(readerSBN, True)

                                cont = cont + 1
                                Cont2 = Cont2 + 1
                                PosDentroRegistro = PosDentroRegistro - 1
                            Loop

                        Loop
                        ' A count mismatch only shows a message; loading continues.
                        If Cont2 <> NumRegistros(id) Then MessageBox.Show("Error leyendo fichero SBN. Ponga incidencia")


                    End If
                Next
                ' MaxSBN ends as the id of the last record loaded, which bounds the bin walk in
                ' MoveNext.
                MaxSBN = IdShape

                ' cont counts entries across all bins. Fewer than the header's feature count only
                ' produces a warning.
                If cont < NRegistrosSBN Then
                    MessageBox.Show("Error leyendo fichero SBN. Ponga incidencia enviando el shapefile: " & NombreFicheroShapes)
                End If

            End If

            AbrirFicheroLectura = True

            ifOpen = True
            If ifOpenWrite Then
                modoEscrituraLectura = True
            End If
        Catch
            ' Any failure while opening shows a message, releases the streams and returns False.
            MessageBox.Show("ERROR: abriendo fichero " & NombreFicheroShapes)
            AbrirFicheroLectura = False
            ifOpen = False
            LiberarFicheros()
        End Try
    End Function

    ''' <summary>
    ''' Starts a new pair of files, deleting any existing ones. Readers on the same streams let
    ''' MoveToBottom and GetExtent read back what was written. No header is written until the first
    ''' record.
    ''' </summary>
    Public Function AbrirFicheroEscritura() As Boolean
        Try
            If ifOpen Or ifOpenWrite Then
                CerrarFichero()
            End If
            File.Delete(NombreFicheroShapes)
            File.Delete(NombreFicheroIndex)
            streamS = New FileStream(NombreFicheroShapes, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read)
            writerS = New BinaryWriter(streamS)
            streamI = New FileStream(NombreFicheroIndex, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read)
            writerI = New BinaryWriter(streamI)
            readerS = New BinaryReader(streamS)
            readerI = New BinaryReader(streamI)
            ' A zero baseline means CerrarFichero always rewrites the headers for this session.
            nRecordsInicial = 0
            nRecords = 0
            AbrirFicheroEscritura = True
            ifOpenWrite = True
        Catch ex As Exception
            AbrirFicheroEscritura = False
            ifOpen = False
            ' Failure surfaces as an exception rather than a False result.
            Throw New Exception
        End Try
    End Function

    ''' <summary>
    ''' Opens existing files for reading and writing so records can be added after the existing
    ''' ones. The main header length (in words) goes into mOffset, the index length gives the record
    ''' count, and MoveToBottom positions both files at the end. An empty or newly created file
    ''' yields 0 from ReadLong, fails the header check and returns False.
    ''' </summary>
    Friend Function AbrirFicheroAppend() As Boolean
        Dim IndexLength As Integer
        Try
            If Me.ifOpen Or Me.ifOpenWrite Then
                CerrarFichero()
            End If
            streamS = New FileStream(NombreFicheroShapes, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
            readerS = New BinaryReader(streamS)
            streamI = New FileStream(NombreFicheroIndex, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
            readerI = New BinaryReader(streamI)

            writerS = New BinaryWriter(streamS)
            writerI = New BinaryWriter(streamI)

            If Not ReadHeader(readerS, mOffset, mVersion, mShapeType, mBox) Then LiberarFicheros() : Return False
            If Not ReadHeader(readerI, IndexLength, mVersion, mShapeType, mBox) Then LiberarFicheros() : Return False
            nRecords = CInt((IndexLength - 50) / 4)
            ' The baseline lets CerrarFichero rewrite headers only when something was appended.
            nRecordsInicial = nRecords

            If Not Me.MoveToBottom Then
                LiberarFicheros()
                AbrirFicheroAppend = False
                ifOpenWrite = False
                Return False
            End If

            AbrirFicheroAppend = True
            ifOpenWrite = True

            Return True
        Catch ex As Exception
            AbrirFicheroAppend = False
            ifOpenWrite = False
            LiberarFicheros()
            Throw New Exception("ERROR: abriendo fichero append: " & NombreFicheroShapes)
        End Try

    End Function


    ''' <summary>
    ''' Releases readers and streams after a failed open. Callers set ifOpen and ifOpenWrite
    ''' themselves.
    ''' </summary>
    Private Sub LiberarFicheros()
        If readerS IsNot Nothing Then readerS.Close()
        If readerI IsNot Nothing Then readerI.Close()
        If streamS IsNot Nothing Then streamS.Close()
        If streamI IsNot Nothing Then streamI.Close()
        If readerSBN IsNot Nothing Then readerSBN.Close()
        If readerSBX IsNot Nothing Then readerSBX.Close()
        If streamSBN IsNot Nothing Then streamSBN.Close()
        If streamSBX IsNot Nothing Then streamSBX.Close()
        readerSBN = Nothing
        readerSBX = Nothing
        streamS = Nothing
        streamI = Nothing
    End Sub

    Public Sub New()
        NombreFicheroShapes = ""
        NombreFicheroIndex = ""
    End Sub

    ''' <summary>
    ''' Closing through CerrarFichero means disposal also finalizes headers after writing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CerrarFichero()
    End Sub

    ' Funciones propias de un fichero de shapes
    'Modo Binario HEADER
    Dim ifOpen As Boolean = False
    ''' <summary>
    ''' ifOpenWrite is True from a write or append open until close. ifOpen is True in read mode and
    ''' is also set by any read during a write session.
    ''' </summary>
    Dim ifOpenWrite As Boolean = False
    ''' <summary>
    ''' Set by every low-level read during a write session. WriteShape and WritePoly check it and
    ''' call MoveToBottom first, because the read moved the shared stream away from the append
    ''' point.
    ''' </summary>
    Private modoEscrituraLectura As Boolean
    ''' <summary>
    ''' Offset, in 16-bit words, where the next record goes. WriteHeader resets it to 50, an append
    ''' open loads it from the header length, and CreaIndiceEspacial borrows it for SBX offsets and
    ''' restores it.
    ''' </summary>
    Private mOffset As Integer
    ''' <summary>
    ''' Reads the 100-byte header from position 0. It contains the big-endian file code, five
    ''' ignored ints, the big-endian file length in words, version and type as little-endian ints,
    ''' and the bounding box, followed by four doubles (the Z and M ranges) that are skipped. It
    ''' returns False only when the file code is wrong.
    ''' </summary>
    Private Function ReadHeader(ByRef Reader As BinaryReader, ByRef FileLength As Integer, ByRef Version As Integer, ByRef ShapeType As Integer, ByRef Box As MI_Rectangle) As Boolean
        Dim i As Integer
        Dim Offset As Double

        ' Rewind seeks to 0 first, so the header can be reread from any position; the reader ends
        ' at byte 100.
        i = ReadLong(Reader, True, True)
        If i <> 9994 Then
            MessageBox.Show("ERROR: aparentemente no shapefile:" & i)
            Return False
        End If
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        FileLength = ReadLong(Reader, True)
        Version = ReadLong(Reader, False) '1000
        ShapeType = ReadLong(Reader, False) '3 era el tipo...
        Box = ReadBox(Reader)
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)
        Return True

    End Function


    ''' <summary>
    ''' Writes a 100-byte header from byte 0 in the layout ReadHeader expects, with zeros for the Z
    ''' and M ranges. It leaves the writer at byte 100 and resets mOffset to 50, the first record
    ''' offset in words, so callers must re-seek before adding more records.
    ''' </summary>
    Private Function WriteHeader(writer As BinaryWriter, FileLength As Integer, Version As Integer, ShapeType As Integer, Box As MI_Rectangle) As Boolean
        On Error GoTo error1
        Dim Offset As Double

        WriteLong(writer, 9994, True, True) ' Valor del campo 0..3
        WriteLong(writer, 0, True) ' Valor del campo 4..7..
        WriteLong(writer, 0, True)
        WriteLong(writer, 0, True)
        WriteLong(writer, 0, True)
        WriteLong(writer, 0, True) ' Valor del campo 24..27
        WriteLong(writer, FileLength, True)
        WriteLong(writer, Version) ' 1000
        WriteLong(writer, ShapeType) ' 3 era el tipo...
        WriteBox(writer, Box)
        Offset = 0.0#
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        WriteHeader = True
        mOffset = 50
        Exit Function
error1:
        Return False
    End Function

    'Modo binario READPOINT
    Private Function ReadPoint(ByRef reader As BinaryReader) As Point
        ' X then Y are read as little-endian doubles. During a write session the read is flagged
        ' so the next write re-seeks to the end.
        Dim PuntoLeer As New Point
        PuntoLeer.X = ReadDouble(reader) ' X
        PuntoLeer.Y = ReadDouble(reader) ' Y
        If ifOpenWrite Then
            ifOpen = True
            modoEscrituraLectura = True
        End If
        Return (PuntoLeer)
    End Function

    'Modo binario WRITEPOINT 
    Private Sub WritePoint(writer As BinaryWriter, Point As Point)
        WriteDouble(writer, Point.X)

        WriteDouble(writer, Point.Y)

    End Sub

    ''' <summary>
    ''' Record number and shape last produced by ReadShape, ReadShape2 or MoveNext. ReadShape2
    ''' returns the cached shape when asked for the same record without a filter.
    ''' </summary>
    Dim RegLeido As Integer = 0
    Dim ShapeCache
    'Modo binario READSHAPE
    Friend Function ReadShape()
        ' Reads the next record sequentially, advancing the main and index readers together by one
        ' record each, and builds a Point, Line or Polygon. It returns Nothing for a null record,
        ' for counts that exceed the remaining data, or on any exception.
        Dim Length As Integer
        Dim Id As Integer
        Dim Tipo As Integer
        Try
            If ifOpenWrite Then
                ifOpen = True
                modoEscrituraLectura = True
            End If
            ' Record header: big-endian record number and content length in words. The index entry
            ' then supplies the offset and length, overwriting Length.
            Id = ReadLong(readerS, True)
            Length = ReadLong(readerS, True)
            Dim pos As Integer
            pos = ReadLong(readerI, True)
            Length = ReadLong(readerI, True)
            Tipo = ReadLong(readerS)

            Dim ShapeTypeShape As ShapeTypeConstants

            Dim ExtentShape As MI_Rectangle
            Dim numParts As Integer
            Dim numPoints As Integer
            Dim PointsX() As Double

            Dim PointsY() As Double
            Dim Parts() As Integer
            Dim Points() As Point

            Select Case Tipo
                ' A null shape (type 0) has no content. The code seeks the main file to the start
                ' of record Id + 1 using that record's index entry and returns Nothing. The index
                ' entry of record n sits at byte 92 + 8n, reached as 2 * (46 + 4n) - 1 plus one
                ' byte read; for n = 1 that is byte 100.
                Case 0
                    ReadShape = Nothing
                    'Selrow no es de tipo punto o poligono
                    'el indice apunta a deleted
                    'Debe apuntar al shape correcto
                    streamI.Position = 2 * (46 + 4 * (Id + 1)) - 1
                    Dim aa As Byte
                    aa = readerI.ReadByte()
                    pos = ReadLong(readerI, True)
                    Length = ReadLong(readerI, True)

                    ' Offsets are in words. Seeking to 2 * pos - 1 and reading one byte leaves the
                    ' reader at byte 2 * pos; for example, pos 50 gives byte 100.
                    streamS.Position = 2 * pos - 1
                    aa = readerS.ReadByte()
                    GoTo salir
                ' A point is returned directly and is not stored in ShapeCache or RegLeido.
                Case 1
                    Dim MiShape As Object
                    MiShape = New Point
                    MiShape.X = ReadDouble(readerS)
                    MiShape.Y = ReadDouble(readerS)
                    Return MiShape

                Case 3
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypeLine
                Case 5
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypePolygon
                ' Any other code is read with the polygon layout after the message.
                Case Else
                    MessageBox.Show("Error: tipo shape=" & Tipo & Environment.NewLine & "Se debería usar ReadShape2")
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypePolygon
            End Select

            ExtentShape = ReadBox(readerS)
            numParts = ReadLong(readerS)
            numPoints = ReadLong(readerS)
            ' Counts are checked before allocating, so a corrupt count larger than the remaining
            ' bytes returns Nothing.
            If Not CabeEnFichero(readerS, numParts, 4) OrElse Not CabeEnFichero(readerS, numPoints, 16) Then Return Nothing

            ' Arrays are one slot larger than the count; only indexes 0 to count - 1 are filled.
            ReDim Parts(0 To numParts)
            ReDim Points(0 To numPoints)
            ReDim PointsX(0 To numPoints)
            ReDim PointsY(0 To numPoints)

            'determinar las partes
            For PartShapes = 0 To numParts - 1
                Parts(PartShapes) = ReadLong(readerS)
            Next PartShapes

            For PointsShapes = 0 To numPoints - 1
                PointsX(PointsShapes) = ReadDouble(readerS)
                PointsY(PointsShapes) = ReadDouble(readerS)
            Next

            If ShapeTypeShape = ShapeTypeConstants.moShapeTypePolygon Then
                ReadShape = New Polygon(numParts, numPoints, Parts, PointsX, PointsY)
            ElseIf ShapeTypeShape = ShapeTypeConstants.moShapeTypeLine Then
                ReadShape = New Line(numParts, numPoints, Parts, PointsX, PointsY)
            Else
                ReadShape = New Point
                ReadShape.x = PointsX(0)
                ReadShape.y = PointsY(0)
            End If
            RegLeido = Id
            ShapeCache = ReadShape

            If ifOpenWrite Then
                ifOpen = True
                modoEscrituraLectura = True
            End If
        Catch
            Return Nothing
        End Try

salir:
    End Function

    ' Modo Binario: MoveToBottom**
    Friend Function MoveToBottom() As Boolean
        ' Positions both files after the last record and recomputes mOffset from the last index
        ' entry as offset + 4 header words + content length. Example: a last record at 50 with
        ' length 10 gives mOffset 64 and the main file at byte 128. With no records, positions are
        ' left alone. Clears modoEscrituraLectura and returns False only if the reads fail.
        If nRecords > 0 Then
            Dim TempSize As Integer
            Dim TempRecno As Integer
            On Error GoTo SalirMove
            ' The last record's index entry is at byte 92 + 8 * nRecords, reached by seeking one
            ' byte earlier and reading that byte.
            streamI.Position = 2 * (46 + 4 * nRecords) - 1
            Dim aux As Byte
            aux = readerI.ReadByte
            TempRecno = ReadLong(readerI, True)
            TempSize = ReadLong(readerI, True)

            mOffset = TempRecno + 4 + TempSize
            streamS.Position = 2 * mOffset - 1
            aux = readerS.ReadByte
        End If
        modoEscrituraLectura = False
        Return True
SalirMove:
        Return False
    End Function


    Friend Function MoveToFirst()
        ' Resets the MoveNext cursor. Index mode restarts at root bin 2 with no entries pending;
        ' sequential mode seeks both files to the first record and sets mOffset to 50. The window
        ' set by SearchExtent is kept.
        RegLeido = 0
        If UsarIndiceEspacial Then
            PosMatExtent = 2
            PosDentroRegistro = 0
        Else
            PosMatExtent = 0
            PosDentroRegistro = 0
            ' Position 99 plus one byte read leaves the reader at byte 100, where the first record
            ' follows the header.
            streamS.Position = 99
            Dim a As Byte
            a = readerS.ReadByte
            streamI.Position = 99
            a = readerI.ReadByte
            mOffset = 50
        End If
    End Function

    ''' <summary>
    ''' Record count, taken from the index header or incremented on each write. nRecordsInicial is
    ''' the count at open or at the last header commit.
    ''' </summary>
    Public nRecords As Integer
    Private nRecordsInicial
    Private mVersion As Integer
    Private mShapeType As Integer
    ''' <summary>
    ''' File bounding box: read from the header at open, widened by each written record, and used as
    ''' the reference for the 0..255 grid.
    ''' </summary>
    Private mBox As MI_Rectangle

    ''' <summary>
    ''' Random-access read of record Registro through the index, returning a Point, Line, Polygon or
    ''' Points object. With Extension, shapes whose point or box lies outside it return Nothing.
    ''' Codes X, X + 10 and X + 20 are read alike, using only the 2D part.
    ''' </summary>
    Friend Function ReadShape2(Registro As Integer, Optional Extension As Rectangle = Nothing)

        Dim Length As Integer
        Dim Id As Integer
        Dim Tipo As Integer
        Try
            Dim abiertoParaEscritura As Boolean = ifOpenWrite
            If abiertoParaEscritura Then
                ifOpen = True
                modoEscrituraLectura = True
            End If
            ' The cache is used only without a filter, since the cached shape was never tested
            ' against an extent.
            If RegLeido = Registro AndAlso Extension Is Nothing Then
                Return ShapeCache
            End If
            ' The index entry of record n is at byte 92 + 8n; for example, record 3 is at byte
            ' 116.
            streamI.Position = 2 * (46 + 4 * Registro) - 1
            Dim xx As Byte
            xx = readerI.ReadByte()
            Dim pos As Integer
            pos = ReadLong(readerI, True)
            Length = ReadLong(readerI, True)
            streamS.Position = 2 * pos - 1
            xx = readerS.ReadByte()
            Id = ReadLong(readerS, True)
            ' The record number stored in the main file must match the one requested; a mismatch
            ' shows a message and returns Nothing.
            If Id <> Registro Then
                MessageBox.Show("Error: shapefile extraño: no coincide número de registro")
                Return Nothing
            End If

            Length = ReadLong(readerS, True)
            Dim Points() As Point
            Tipo = ReadLong(readerS)

            Dim ShapeTypeShape As ShapeTypeConstants

            Dim ExtentShape As MI_Rectangle
            Dim numParts As Integer
            Dim numPoints As Integer
            Dim PointsX() As Double
            Dim PointsY() As Double
            Dim Parts() As Integer

            Select Case Tipo
                Case 0
                    Return Nothing
                    'Selrow no es de tipo punto o poligono
                    'el indice apunta a deleted
                    'Debe apuntar al shape correcto

                Case 1, 11, 21 ' Es un punto
                    Dim MiShape As New Point
                    MiShape.X = ReadDouble(readerS)
                    MiShape.Y = ReadDouble(readerS)
                    ' Extension.Top is the upper Y bound and Bottom the lower one.
                    If Extension IsNot Nothing Then
                        If MiShape.X < Extension.Left Or MiShape.X > Extension.Right Then Return Nothing
                        If MiShape.Y < Extension.Bottom Or MiShape.Y > Extension.Top Then Return Nothing
                    End If
                    Return MiShape
                Case 3, 13, 23
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypeLine
                Case 5, 15, 25
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypePolygon
                Case 8, 18, 28
                    ShapeTypeShape = ShapeTypeConstants.moShapeTypeMultipoint
                Case Else
                    MessageBox.Show("Error: tipo shape=" & Tipo)
                    Return Nothing
            End Select

            ExtentShape = ReadBox(readerS)
            ' A box is rejected only when it lies wholly to one side of Extension; Exit Function
            ' then returns Nothing.
            If Extension IsNot Nothing Then
                If ExtentShape.Right < Extension.Left Then Exit Function
                If ExtentShape.Left > Extension.Right Then Exit Function
                If ExtentShape.Top < Extension.Bottom Then Exit Function
                If ExtentShape.Bottom > Extension.Top Then Exit Function
            End If
            ' Multipoint content has no part count or part array, so numParts stays 0.
            If ShapeTypeShape <> ShapeTypeConstants.moShapeTypeMultipoint Then numParts = ReadLong(readerS)
            numPoints = ReadLong(readerS)
            If Not CabeEnFichero(readerS, numParts, 4) OrElse Not CabeEnFichero(readerS, numPoints, 16) Then Return Nothing

            ReDim PointsX(0 To numPoints)
            ReDim PointsY(0 To numPoints)

            'determinar las partes
            If ShapeTypeShape <> ShapeTypeConstants.moShapeTypeMultipoint Then
                ReDim Parts(0 To numParts)
                For PartShapes = 0 To numParts - 1
                    Parts(PartShapes) = ReadLong(readerS)
                Next PartShapes
            End If

            ' ReadPoint also raises the write-session flag, so a later write re-seeks to the end.
            ReDim Points(numPoints)
            For PointsShapes = 0 To numPoints - 1
                Points(PointsShapes) = ReadPoint(readerS)
                PointsX(PointsShapes) = Points(PointsShapes).X
                PointsY(PointsShapes) = Points(PointsShapes).Y

            Next


            If ShapeTypeShape = ShapeTypeConstants.moShapeTypePolygon Then
                ReadShape2 = New Polygon(numParts, numPoints, Parts, PointsX, PointsY)
            ElseIf ShapeTypeShape = ShapeTypeConstants.moShapeTypeLine Then
                ReadShape2 = New Line(numParts, numPoints, Parts, PointsX, PointsY)
            ElseIf ShapeTypeShape = ShapeTypeConstants.moShapeTypeMultipoint Then
                ReadShape2 = New Points
                For PointsShapes = 0 To numPoints - 1
                    ReadShape2.add(Points(PointsShapes))
                Next
            Else
                ReadShape2 = New Point
                ReadShape2.x = PointsX(0)
                ReadShape2.y = PointsY(0)
            End If
            ' The record is cached only after a complete, unfiltered-or-passing read.
            RegLeido = Registro
            ShapeCache = ReadShape2
        Catch
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends one shape object as a record to both files, writing headers on the first record and
    ''' widening mBox. Points and multipoints become type-1 point records (a multipoint keeps only
    ''' its first item); lines become type 3, and other shapes type 5.
    ''' </summary>
    Public Sub WriteShape(shape)

        Dim ContenidoLength As Integer

        Dim Tipo As Integer
        Dim numParts As Integer
        Dim numPoints As Integer

        Dim Parts() As Integer
        Dim Points() As Point

        If shape.ShapeType = ShapeTypeConstants.moShapeTypePoint Or shape.ShapeType = ShapeTypeConstants.moShapeTypeMultipoint Then
            Tipo = 1
            ' Point content length in 16-bit words: a 4-byte type plus 8-byte X and Y is 20 bytes,
            ' or 10 words.
            ContenidoLength = 10
        Else
            If TypeOf shape Is Line Then
                Tipo = 3
            ElseIf TypeOf shape Is Points Then
                MessageBox.Show("No soportado escribir multipunto")
                Exit Sub
            Else
                Tipo = 5
            End If
            numParts = shape.Parts.Count
            numPoints = GeomShapeLib.GetNumPuntos(shape)
            ' For polygons the count passed to PoliCreate, which fills Parts and Points, includes
            ' one extra point per part.
            If TypeOf shape Is Polygon Then numPoints = numPoints + numParts
            GeomShapeLib.PoliCreate(shape, numPoints, numParts, Parts, Points)
            ' 22 words cover type, box and the two counts (4 + 32 + 4 + 4 = 44 bytes), plus 2
            ' words per part index and 8 per XY point. For example, 1 part and 5 points gives 22 +
            ' 2 + 40 = 64 words.
            ContenidoLength = 22 + 2 * numParts + 8 * numPoints

        End If
        ' A read since the last write moved the shared stream, so the writer is re-seeked to the
        ' end first.
        If modoEscrituraLectura Then MoveToBottom()
        ' On the first record, header fields are taken from this shape and provisional headers are
        ' written. This places both writers at byte 100 and mOffset at 50; the final length and
        ' box are written at close.
        If nRecords = 0 Then
            mShapeType = Tipo
            mVersion = 1000
            If TypeOf shape Is Point Then
                mBox.Top = shape.Y
                mBox.Bottom = shape.Y
                mBox.Left = shape.X
                mBox.Right = shape.X
            Else
                mBox.Top = shape.Extent.Top
                mBox.Bottom = shape.Extent.Bottom
                mBox.Left = shape.Extent.Left
                mBox.Right = shape.Extent.Right
            End If
            WriteHeader(writerS, 50, mVersion, mShapeType, mBox)
            WriteHeader(writerI, 50, mVersion, mShapeType, mBox)

        End If

        nRecords = nRecords + 1

        ' Record header: record number and content length are big-endian and the shape type is
        ' little-endian. The index entry stores this record's offset and length in words.
        WriteLong(writerS, nRecords, True, False)
        WriteLong(writerS, ContenidoLength, True, False)
        WriteLong(writerS, Tipo, False, False)

        WriteLong(writerI, mOffset, True, False)
        WriteLong(writerI, ContenidoLength, True, False)

        ' The next offset adds 4 header words plus the content; for example, 50 + 4 + 10 = 64
        ' after a first point.
        mOffset = mOffset + 4 + ContenidoLength
        If Tipo = 1 Then
            If shape.ShapeType = ShapeTypeConstants.moShapeTypePoint Then
                WriteDouble(writerS, shape.X)
                WriteDouble(writerS, shape.Y)

                ' Widens the file box to include the point. The first record seeded the box from
                ' the same point, so that call changes nothing.
                If mBox.Top < shape.Y Then mBox.Top = shape.Y
                If mBox.Bottom > shape.Y Then mBox.Bottom = shape.Y
                If mBox.Right < shape.X Then mBox.Right = shape.X
                If mBox.Left > shape.X Then mBox.Left = shape.X
            Else

                Dim Pto As Point
                Pto = shape.Item(0)
                WriteDouble(writerS, Pto.X)
                WriteDouble(writerS, Pto.Y)
                If mBox.Top < Pto.Y Then mBox.Top = Pto.Y
                If mBox.Bottom > Pto.Y Then mBox.Bottom = Pto.Y
                If mBox.Right < Pto.X Then mBox.Right = Pto.X
                If mBox.Left > Pto.X Then mBox.Left = Pto.X
            End If
        Else
            Dim mBx As MI_Rectangle
            mBx.Top = shape.Extent.Top
            mBx.Bottom = shape.Extent.Bottom
            mBx.Right = shape.Extent.Right
            mBx.Left = shape.Extent.Left

            If mBox.Top < mBx.Top Then mBox.Top = mBx.Top
            If mBox.Bottom > mBx.Bottom Then mBox.Bottom = mBx.Bottom
            If mBox.Right < mBx.Right Then mBox.Right = mBx.Right
            If mBox.Left > mBx.Left Then mBox.Left = mBx.Left
            WriteBox(writerS, mBx)

            WriteLong(writerS, numParts, False, False)
            WriteLong(writerS, numPoints, False, False)

            For PartShapes = 0 To numParts - 1
                WriteLong(writerS, Parts(PartShapes), False, False)
            Next

            For PointsShapes = 0 To numPoints - 1
                WritePoint(writerS, Points(PointsShapes))

            Next
        End If

    End Sub

    ''' <summary>
    ''' Random-access read of a record into caller arrays using project codes 21 point, 22 line and
    ''' 23 polygon, with multipoint reported as 21. When xMin is non-zero, the window xMin..XMax,
    ''' YMin..YMax acts as a filter and records outside it return False. A runtime error also
    ''' returns False.
    ''' </summary>
    Friend Function ReadPoly2(Registro As Integer, ByRef Tipo As Integer, ByRef numParts As Integer, ByRef numPoints As Integer, ByRef Parts() As Integer, ByRef PointsX() As Double, ByRef PointsY() As Double,
                        Optional xMin As Double = 0, Optional YMin As Double = 0, Optional XMax As Double = 0, Optional YMax As Double = 0) As Boolean
        On Error GoTo error1
        Dim Length As Integer
        Dim Id As Integer
        Dim Pos As Integer
        Dim Dato As Integer
        If ifOpenWrite Then
            ifOpen = True
            modoEscrituraLectura = True
        End If
        ' The result defaults to True, so unfiltered reads succeed unless a check below returns
        ' early.
        ReadPoly2 = True

        streamI.Position = 2 * (46 + 4 * Registro) - 1
        Dim xx As Byte
        xx = readerI.ReadByte()
        Pos = ReadLong(readerI, True)
        Length = ReadLong(readerI, True)
        streamS.Position = 2 * Pos - 1
        xx = readerS.ReadByte()
        Id = ReadLong(readerS, True)

        If Id <> Registro Then
            MessageBox.Show("Error: shapefile extraño: no coincide número de registro")
            Return False
        End If
        Length = ReadLong(readerS, True)

        Dato = ReadLong(readerS)

        Select Case Dato
            Case 1, 11, 21 ' Es un punto
                Tipo = 21
                numParts = 0
                numPoints = 1
                ReDim PointsX(0 To 1)
                ReDim PointsY(0 To 1)
                PointsX(0) = ReadDouble(readerS)
                PointsY(0) = ReadDouble(readerS)
                ' Filtering happens only when xMin is non-zero, so a window starting exactly at X
                ' = 0 reads as no filter.
                If xMin <> 0 Then
                    ReadPoly2 = False
                    If PointsX(0) < xMin Then Exit Function
                    If PointsX(0) > XMax Then Exit Function
                    If PointsY(0) < YMin Then Exit Function
                    If PointsY(0) > YMax Then Exit Function
                    Return True
                End If
                Exit Function
            Case 3, 13, 23
                Tipo = 22
            Case 5, 15, 25
                Tipo = 23
            ' Multipoint: the box is skipped, points are copied, no parts are set, no window test
            ' is applied, and True is returned.
            Case 8, 18, 28
                Tipo = 21
                Dim ExtentMulti As MI_Rectangle
                ExtentMulti = ReadBox(readerS)
                numPoints = ReadLong(readerS)
                If Not CabeEnFichero(readerS, numPoints, 16) Then Return False
                ReDim PointsX(0 To numPoints)
                ReDim PointsY(0 To numPoints)
                For PointsShapes = 0 To numPoints - 1
                    PointsX(PointsShapes) = ReadDouble(readerS)
                    PointsY(PointsShapes) = ReadDouble(readerS)
                Next
                Exit Function
            Case Else
                MessageBox.Show("Error: tipo shape=" & Dato)
                Return False
        End Select

        Dim ExtentShape As MI_Rectangle

        ExtentShape = ReadBox(readerS)
        ' The result is set to False before the test and back to True only when the box overlaps
        ' the window; Exit Function returns the False.
        If xMin <> 0 Then
            ReadPoly2 = False
            If ExtentShape.Right < xMin Then Exit Function
            If ExtentShape.Left > XMax Then Exit Function
            If ExtentShape.Top < YMin Then Exit Function
            If ExtentShape.Bottom > YMax Then Exit Function
            ReadPoly2 = True
        End If

        numParts = ReadLong(readerS)
        numPoints = ReadLong(readerS)
        If Not CabeEnFichero(readerS, numParts, 4) OrElse Not CabeEnFichero(readerS, numPoints, 16) Then Return False

        Dim PartShapes As Integer
        Dim PointShapes As Integer
        ReDim Parts(0 To numParts)
        ReDim PointsX(0 To numPoints)
        ReDim PointsY(0 To numPoints)

        'determinar las partes
        For PartShapes = 0 To numParts - 1
            Parts(PartShapes) = ReadLong(readerS)
        Next
        For PointShapes = 0 To numPoints - 1
            PointsX(PointShapes) = ReadDouble(reader:=readerS)
            PointsY(PointShapes) = ReadDouble(reader:=readerS)
        Next
        Exit Function
error1:
        Return False
    End Function

    ''' <summary>
    ''' Sequential counterpart of ReadPoly2. It reads the next record from the current main-file
    ''' position, advances the index reader in step, and fills the arrays with the same 21/22/23
    ''' codes. The record's stored length is used to finish exactly at the next record, skipping
    ''' trailing Z and M data. It returns False at end of file, for unknown types or bad counts, and
    ''' on exceptions.
    ''' </summary>
    Friend Function ReadPoly(ByRef Tipo As Integer, ByRef numParts As Integer, ByRef numPoints As Integer, ByRef Parts() As Integer, ByRef PointsX() As Double, ByRef PointsY() As Double) As Boolean
        Try
            Dim Length As Integer
            Dim Id As Integer
            If ifOpenWrite Then
                ifOpen = True
                modoEscrituraLectura = True
            End If
            ReadPoly = True
            ' PeekChar returning -1 means no data remains, which ends a sequential scan.
            If readerS.PeekChar = -1 Then
                ReadPoly = False
                Exit Function
            End If
            Id = ReadLong(readerS, True)
            Length = ReadLong(readerS, True)

            Dim Pos As Integer
            Pos = ReadLong(readerI, True)
            Length = ReadLong(readerI, True)
            Dim finRegistro As Long
            ' Position after the 8-byte record header plus the content length (words times two) is
            ' where the next record starts. For example, a header ending at byte 108 with length
            ' 10 gives byte 128.
            finRegistro = readerS.BaseStream.Position + Length * 2 '2 bytes cada unidad

            Dim Dato As Integer
            Dato = ReadLong(readerS)

            Select Case Dato
                Case 1, 11, 21 ' Es un punto
                    Tipo = 21
                    numParts = 0
                    numPoints = 1
                    ReDim PointsX(0 To 1)
                    ReDim PointsY(0 To 1)
                    PointsX(0) = ReadDouble(readerS)
                    PointsY(0) = ReadDouble(readerS)
                    ' A point jumps straight to the record end, so any Z or M values are skipped.
                    readerS.BaseStream.Position = finRegistro
                    Exit Function
                Case 3, 13, 23, 33
                    Tipo = 22
                Case 5, 15, 25, 35
                    Tipo = 23
                Case 8
                    Tipo = 21
                    Dim ExtentMulti As MI_Rectangle
                    ExtentMulti = ReadBox(readerS)
                    numPoints = ReadLong(readerS)
                    If Not CabeEnFichero(readerS, numPoints, 16) Then Return False
                    ReDim PointsX(0 To numPoints)
                    ReDim PointsY(0 To numPoints)
                    For PointsShapes = 0 To numPoints - 1
                        PointsX(PointsShapes) = ReadDouble(readerS)
                        PointsY(PointsShapes) = ReadDouble(readerS)
                    Next
                    Exit Function
                Case Else
                    MessageBox.Show("Error: tipo shape=" & Dato)
                    ReadPoly = False
                    Exit Function
            End Select

            Dim ExtentShape As MI_Rectangle


            ExtentShape = ReadBox(readerS)

            numParts = ReadLong(readerS)
            numPoints = ReadLong(readerS)
            If Not CabeEnFichero(readerS, numParts, 4) OrElse Not CabeEnFichero(readerS, numPoints, 16) Then Return False

            Dim PartShapes As Integer
            Dim PointShapes As Integer
            ReDim Parts(0 To numParts)
            ReDim PointsX(0 To numPoints)
            ReDim PointsY(0 To numPoints)

            'determinar las partes
            For PartShapes = 0 To numParts - 1
                Parts(PartShapes) = ReadLong(readerS)
            Next
            For PointShapes = 0 To numPoints - 1
                PointsX(PointShapes) = ReadDouble(reader:=readerS)
                PointsY(PointShapes) = ReadDouble(reader:=readerS)
            Next
            ' Codes above 10 carry extra per-point values: a min/max pair and one double per point
            ' are consumed. Codes above 30 carry a second such block. Anything still left is
            ' skipped byte by byte below.
            If Dato > 10 Then 'csi PolyLineArea
                Dim Temp As Double
                Temp = ReadDouble(reader:=readerS)
                Temp = ReadDouble(reader:=readerS)
                For PointsShapes = 0 To numPoints - 1
                    Temp = ReadDouble(reader:=readerS)
                Next
                If Dato > 30 Then 'csi Eso es un polygonZ
                    Temp = ReadDouble(reader:=readerS)
                    Temp = ReadDouble(reader:=readerS)
                    For PointsShapes = 0 To numPoints - 1
                        Temp = ReadDouble(reader:=readerS)
                    Next
                End If
            End If

            ' If the reader is already past the end, the count is negative and the loop does not
            ' run.
            If finRegistro <> readerS.BaseStream.Position Then
                Dim nBytesdeMas As Integer
                nBytesdeMas = finRegistro - readerS.BaseStream.Position
                For i As Integer = 1 To nBytesdeMas
                    readerS.ReadByte()
                Next
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends a record from raw arrays. Project code 21 is a point, 22 a line, 24 is refused, and
    ''' any other code is a polygon. It computes the record box from the points and otherwise
    ''' follows WriteShape: re-seek if a read happened, headers on the first record, record and
    ''' index entries, then advance mOffset. PointsX and PointsY need at least one element.
    ''' </summary>
    Public Sub WritePoly(Tipo As Integer, numParts As Integer, numPoints As Integer, Parts() As Integer, PointsX() As Double, PointsY() As Double)
        Dim ContenidoLength As Integer
        Dim Tipo2 As Integer
        If Tipo = 21 Then
            Tipo2 = 1
            ContenidoLength = 10
        Else
            If Tipo = 22 Then
                Tipo2 = 3
            ElseIf Tipo = 24 Then
                MessageBox.Show("No soportado escribir multipunto")
                Exit Sub
            Else
                Tipo2 = 5
            End If
            ' Same size formula as WriteShape; for example, 2 parts and 10 points give 22 + 4 + 80
            ' = 106 words.
            ContenidoLength = 22 + 2 * numParts + 8 * numPoints
        End If

        Dim PartShapes As Integer
        Dim PointShapes As Integer

        Dim Extent As MI_Rectangle
        ' The box is seeded from the first point and widened by the rest; a point's box is just
        ' its own coordinate.
        Extent.Top = PointsY(0)
        Extent.Bottom = PointsY(0)
        Extent.Left = PointsX(0)
        Extent.Right = PointsX(0)
        If Tipo2 <> 1 Then
            For PointShapes = 1 To numPoints - 1
                If Extent.Top < PointsY(PointShapes) Then Extent.Top = PointsY(PointShapes)
                If Extent.Bottom > PointsY(PointShapes) Then Extent.Bottom = PointsY(PointShapes)
                If Extent.Right < PointsX(PointShapes) Then Extent.Right = PointsX(PointShapes)
                If Extent.Left > PointsX(PointShapes) Then Extent.Left = PointsX(PointShapes)
            Next
        End If

        If modoEscrituraLectura Then MoveToBottom()
        If nRecords = 0 Then
            mShapeType = Tipo2
            mVersion = 1000
            mBox.Top = Extent.Top
            mBox.Bottom = Extent.Bottom
            mBox.Left = Extent.Left
            mBox.Right = Extent.Right
            WriteHeader(writerS, 50, mVersion, mShapeType, mBox)
            WriteHeader(writerI, 50, mVersion, mShapeType, mBox)
        End If

        ' The box is widened after the first header was written, so the provisional header holds
        ' only the first record's box; the full box is written at close.
        If mBox.Top < Extent.Top Then mBox.Top = Extent.Top
        If mBox.Bottom > Extent.Bottom Then mBox.Bottom = Extent.Bottom
        If mBox.Right < Extent.Right Then mBox.Right = Extent.Right
        If mBox.Left > Extent.Left Then mBox.Left = Extent.Left


        nRecords = nRecords + 1

        WriteLong(writerS, nRecords, True, False)
        WriteLong(writerS, ContenidoLength, True, False)
        WriteLong(writerS, Tipo2, False, False)

        WriteLong(writerI, mOffset, True, False)
        WriteLong(writerI, ContenidoLength, True, False)

        mOffset = mOffset + 4 + ContenidoLength

        If Tipo2 = 1 Then
            WriteDouble(writerS, PointsX(0))
            WriteDouble(writerS, PointsY(0))
        Else
            WriteBox(writerS, Extent)
            WriteLong(writerS, numParts, False, False)
            WriteLong(writerS, numPoints, False, False)
            For PartShapes = 0 To numParts - 1
                WriteLong(writerS, Parts(PartShapes), False, False)
            Next
            For PointShapes = 0 To numPoints - 1
                WriteDouble(writerS, PointsX(PointShapes))
                WriteDouble(writerS, PointsY(PointShapes))
            Next
        End If
    End Sub

    Private Function ReadBox(ByRef reader As BinaryReader) As MI_Rectangle
        ' The four doubles are little-endian, in the order Xmin, Ymin, Xmax, Ymax.
        ReadBox.Left = ReadDouble(reader)
        ReadBox.Bottom = ReadDouble(reader)
        ReadBox.Right = ReadDouble(reader)
        ReadBox.Top = ReadDouble(reader)
        If ifOpenWrite Then
            ifOpen = True
            modoEscrituraLectura = True
        End If
    End Function

    Private Sub WriteBox(writer As BinaryWriter, Box As MI_Rectangle)
        WriteDouble(writer, Box.Left)
        WriteDouble(writer, Box.Bottom)
        WriteDouble(writer, Box.Right)
        WriteDouble(writer, Box.Top)
    End Sub

    Private Function ReadDouble(ByRef reader As BinaryReader) As Double
        ' Like every low-level read, this flags a read during a write session so the next write
        ' re-seeks.
        ReadDouble = reader.ReadDouble
        If ifOpenWrite Then
            ifOpen = True
            modoEscrituraLectura = True
        End If

    End Function

    ''' <summary>
    ''' Checks that numElementos items of the given size fit in the bytes remaining, so a corrupt
    ''' count cannot drive a huge allocation. Negative counts are rejected. The product is computed
    ''' as Long: 200,000,000 points × 16 bytes = 3.2e9, beyond Integer.
    ''' </summary>
    Private Function CabeEnFichero(reader As BinaryReader, numElementos As Integer, bytesPorElemento As Integer) As Boolean
        If numElementos < 0 Then Return False
        Return CLng(numElementos) * bytesPorElemento <= reader.BaseStream.Length - reader.BaseStream.Position
    End Function

    Private Sub WriteDouble(writer As BinaryWriter, Valor As Double)
        writer.Write(Valor)


    End Sub
    ''' <summary>
    ''' Windows millisecond tick counters exported by kernel32 and winmm.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32" () As Integer
    Public Declare Function timeGetTime Lib "winmm.dll" () As Integer
    Private Declare Function DeleteFile Lib "kernel32" Alias "DeleteFileA" (ByVal lpFileName As String) As Integer

    'Modo binario READINT
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)>
    Private Structure LeeLong
        ''' <summary>
        ''' Explicit layout overlays four bytes on Entero, with Bit4 at the lowest address. On a
        ''' little-endian machine Bit1 is the most significant byte, so storing big-endian file
        ''' bytes into Bit1..Bit4 in read order yields the value; for example, 00 00 01 2C gives
        ''' 300.
        ''' </summary>
        <System.Runtime.InteropServices.FieldOffset(0)> Public Bit4 As Byte
        <System.Runtime.InteropServices.FieldOffset(1)> Public Bit3 As Byte
        <System.Runtime.InteropServices.FieldOffset(2)> Public Bit2 As Byte
        <System.Runtime.InteropServices.FieldOffset(3)> Public Bit1 As Byte
        <System.Runtime.InteropServices.FieldOffset(0)> Public Entero As Integer
    End Structure

    ''' <summary>
    ''' Reads a 4-byte integer, either big-endian byte by byte through LeeLong or little-endian
    ''' through ReadInt32. Rewind seeks to 0 before a big-endian read. Any exception, including end
    ''' of stream, returns 0, so callers see 0 rather than an error.
    ''' </summary>
    Private Function ReadLong(ByRef Reader As BinaryReader, Optional BigEndian As Boolean = False, Optional Rewind As Boolean = False) As Integer
        Dim Lee As LeeLong
        Try
            If ifOpenWrite Then
                ifOpen = True
                modoEscrituraLectura = True
            End If

            ReadLong = 0
            If BigEndian Then
                If Rewind Then
                    CType(Reader.BaseStream, FileStream).Position = 0
                    Lee.Bit1 = Reader.ReadByte()
                Else
                    Lee.Bit1 = Reader.ReadByte()
                End If
                Lee.Bit2 = Reader.ReadByte()
                Lee.Bit3 = Reader.ReadByte()
                Lee.Bit4 = Reader.ReadByte()
                ReadLong = Lee.Entero
            Else
                ReadLong = Reader.ReadInt32
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    'Modo binario WRITELONG
    Private Sub WriteLong(ByRef writer As BinaryWriter, ByRef Valor As Integer, Optional ByRef BigEndian As Boolean = False, Optional ByRef Rewind As Boolean = False)

        ' Big-endian values are split into four bytes by repeated division by 256 and written most
        ' significant first; little-endian values go through BinaryWriter.Write(Integer). Rewind
        ' seeks to 0 before the first byte. Errors are rethrown.
        On Error GoTo error1
        Dim entero2 As Integer
        If BigEndian Then
            Dim cadena As Byte() = New Byte(4) {}
            Dim valor2 As Integer
            valor2 = Valor
            For i As Integer = 3 To 0 Step -1
                ' CInt rounds to nearest, so the quotient can round up; subtracting 256 when the
                ' product exceeds the value gives the floor. Example, 300: 300 / 256 rounds to 1,
                ' 256 ≤ 300, so the byte is 44 with a carry of 1; the next byte is 1 and the rest
                ' are 0, written as 00 00 01 2C.
                entero2 = CInt(valor2 / 256)
                entero2 = entero2 * 256
                If entero2 > valor2 Then
                    entero2 = entero2 - 256
                End If
                cadena(i) = CByte(valor2 - entero2)
                valor2 = CInt(entero2 / 256)
            Next

            If Rewind Then
                CType(writer.BaseStream, FileStream).Position = 0
                writer.Write(cadena(0))
            Else
                writer.Write(cadena(0))
            End If
            For i As Integer = 1 To 3
                writer.Write(cadena(i))
            Next

        Else
            writer.Write(Valor)
        End If
        Exit Sub
error1:
        Throw Err.GetException()
    End Sub

    ''' <summary>
    ''' Translates between project codes (21 point, 22 line, 23 polygon, 24 multipoint) and the
    ''' header type codes 1, 3, 5 and 8. The getter folds the +10 and +20 variants onto their base
    ''' code and returns 23 for anything else; the setter stores 23 for an unknown value.
    ''' </summary>
    Public Property TipoShape As Integer
        '21: puntos
        '22: linea
        '23: Polígonos
        '24: Multipunto
        Set(value As Integer)
            Select Case value
                Case 21
                    mShapeType = 1
                Case 24
                    mShapeType = 8
                Case 22
                    mShapeType = 3
                Case 23
                    mShapeType = 5
                Case Else
                    mShapeType = 23
            End Select
        End Set
        Get
            Select Case mShapeType
                Case 1, 11, 21
                    Return 21

                Case 3, 13, 23
                    Return 22

                Case 5, 15, 25
                    Return 23
                Case 8, 18, 28
                    Return 24

                Case Else
                    Return 23 'Polígonos
            End Select

        End Get
    End Property

    ''' <summary>
    ''' Gets or sets mVersion, which goes into the headers. WriteShape and WritePoly set it to 1000
    ''' when writing the first record.
    ''' </summary>
    Default Public Property Version(Version2 As Integer)
        Set(value As Object)
            mVersion = value
        End Set
        Get
            Return mVersion
        End Get
    End Property

    'SBN

    Private Function ReadHeaderSBN(Reader As BinaryReader, ByRef FileLength As Integer, ByRef nFeatures As Integer) As Boolean
        ' Reads the 100-byte SBN/SBX header from position 0: big-endian file code, a little-endian
        ' constant that must match or False is returned, four ignored ints, file length in words,
        ' feature count, box, four doubles and a trailing int. It leaves the reader at byte 100.
        Dim i As Integer

        i = ReadLong(Reader, True, True)
        If i <> 9994 Then
            MessageBox.Show("ERROR: aparentemente no shapefile:" & i)
            Return False
        End If
        Dim ShpSpatialIndx As Integer
        ShpSpatialIndx = ReadLong(Reader)
        If ShpSpatialIndx <> 1895759871 Then
            MessageBox.Show("ERROR: aparentemente no SBN/SBX:" & i)
            Return False
        End If
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        i = ReadLong(Reader, True)
        FileLength = ReadLong(Reader, True)
        nFeatures = ReadLong(Reader, True)

        Dim Box As MI_Rectangle
        Box = ReadBox(Reader)
        Dim Offset As Double
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)
        Offset = ReadDouble(Reader)

        i = ReadLong(Reader, False) '1000
        Return True

    End Function


    ''' <summary>
    ''' Writes a 100-byte header in the layout ReadHeaderSBN reads. The box is copied from bytes 36
    ''' to 67 of the main file header through readerS with each double's bytes reversed, so the main
    ''' file must be open for reading. mOffset is reset to 50.
    ''' </summary>
    Private Function WriteHeaderSBN(writer As BinaryWriter, FileLength As Integer, NumeroFeatures As Integer, Box As MI_Rectangle) As Boolean
        On Error GoTo error1
        Dim i As Integer
        Dim Offset As Double

        i = 9994
        WriteLong(writer, i, True, True) ' Valor del campo 0..3
        i = 1895759871
        WriteLong(writer, i) ' Valor del campo 4..7.. Magic number
        i = 0
        WriteLong(writer, i, True)
        i = 0
        WriteLong(writer, i, True)
        i = 0
        WriteLong(writer, i, True)
        i = 0
        WriteLong(writer, i, True) ' Valor del campo 24..27
        WriteLong(writer, FileLength, True)
        WriteLong(writer, NumeroFeatures, True)
        Dim byt As Byte
        ' Position 35 plus one byte read reaches byte 36, where the box starts in the main header.
        streamS.Position = 35
        byt = readerS.ReadByte()
        Dim head(8) As Byte
        For i = 1 To 4
            For j As Integer = 1 To 8
                head(j) = readerS.ReadByte
            Next

            For j As Integer = 8 To 1 Step -1
                writer.Write(head(j))
            Next
        Next

        Offset = 0.0#
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        WriteDouble(writer, Offset)
        i = 0
        WriteLong(writer, i)
        WriteHeaderSBN = True
        mOffset = 50
        Exit Function
error1:
        Return False
    End Function

    ''' <summary>
    ''' Maps a real box onto the 0..255 grid over mBox. Left and Bottom are truncated; Right and Top
    ''' are truncated and then raised by one unless already 255, so the cells cover the box.
    ''' Example: with mBox X from 0 to 1000, the range 100..200 becomes 25..52. Coordinates outside
    ''' mBox, or an mBox of zero width or height, make a conversion throw, which returns an all-zero
    ''' rectangle.
    ''' </summary>
    Private Function GetExtentByte(Left As Double, Right As Double, Bottom As Double, Top As Double) As MI_Rect
        Try
            Dim a As Integer
            a = CInt(Math.Truncate(255 * (Left - mBox.Left) / (mBox.Right - mBox.Left)))
            GetExtentByte.Left = CByte(a)
            a = CInt(Math.Truncate(255 * (Right - mBox.Left) / (mBox.Right - mBox.Left)))
            If a < 255 Then a = a + 1
            GetExtentByte.Right = CByte(a)
            a = CInt(Math.Truncate(255 * (Bottom - mBox.Bottom) / (mBox.Top - mBox.Bottom)))
            GetExtentByte.Bottom = CByte(a)
            a = CInt(Math.Truncate(255 * (Top - mBox.Bottom) / (mBox.Top - mBox.Bottom)))
            If a < 255 Then a = a + 1
            GetExtentByte.Top = CByte(a)
        Catch ex As Exception
            GetExtentByte.Top = 0
            GetExtentByte.Left = 0
            GetExtentByte.Bottom = 0
            GetExtentByte.Right = 0
        End Try
    End Function

    ''' <summary>
    ''' Sets the window for MoveNext: clips it to mBox, chooses index or sequential scanning, and
    ''' resets the cursor. It must run before the first MoveNext.
    ''' </summary>
    Friend Sub SearchExtent(Left As Double, Right As Double, Bottom As Double, Top As Double)
        If Left < mBox.Left Then Left = mBox.Left
        If Right > mBox.Right Then Right = mBox.Right
        If Bottom < mBox.Bottom Then Bottom = mBox.Bottom
        If Top > mBox.Top Then Top = mBox.Top

        ' A window that is empty after clipping puts the cursor past the last record, so
        ' sequential MoveNext returns False at once.
        If Left > Right Or Bottom > Top Then
            PosDentroRegistro = nRecords + 1
            UsarIndiceEspacial = False
        Else
            xminBusqueda = Left
            yminBusqueda = Bottom
            xmaxBusqueda = Right
            ymaxBusqueda = Top
            If readerSBN Is Nothing Then
                UsarIndiceEspacial = False
            Else
                ' The index is used only when loaded and the window is under a quarter of the full
                ' width or height. For example, a 1000-wide box and a 200-wide window give 800 <
                ' 1000, so the index is used; larger windows are scanned sequentially.
                If (Right - Left) * 4 < mBox.Right - mBox.Left Or (Top - Bottom) * 4 < mBox.Top - mBox.Bottom Then
                    UsarIndiceEspacial = True
                Else
                    UsarIndiceEspacial = False
                End If
            End If

            If UsarIndiceEspacial Then
                SearchBox = GetExtentByte(Left, Right, Bottom, Top)

                PosMatExtent = 2
                PosDentroRegistro = 0
            Else
                PosMatExtent = 0
                PosDentroRegistro = 0
                ' The sequential scan starts at the first record, byte 100.
                streamS.Position = 99
                Dim a As Byte
                a = readerS.ReadByte
                streamI.Position = 99
                a = readerI.ReadByte
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the next record meeting the window, filling the arrays and FeatureId and caching the
    ''' shape. In index mode it walks bins up to MaxSBN, skips bins whose grid extent misses
    ''' SearchBox, then applies a per-entry grid test followed by the exact ReadPoly2 test. The
    ''' cursor persists, so each call resumes at the following entry. Sequential mode reads with
    ''' ReadPoly and tests a box built from the points.
    ''' </summary>
    Friend Function MoveNext(ByRef FeatureId As Long, ByRef NumPartes As Integer, ByRef NumPuntos As Integer, ByRef Partes() As Integer, ByRef PointsX() As Double, ByRef PointsY() As Double) As Boolean
        Dim Data As Boolean
        Dim Tipo As Integer
        On Error GoTo error1
        If UsarIndiceEspacial Then
            Do While PosMatExtent <= MaxSBN
                If PosDentroRegistro = 0 Then
                    Do While PosMatExtent <= MaxSBN
                        ' A zero in MatNumRegistros means the bin has no record.
                        If (MatNumRegistros(PosMatExtent) <> 0 And MatExtent(PosMatExtent).Left <= SearchBox.Right And MatExtent(PosMatExtent).Right >= SearchBox.Left And MatExtent(PosMatExtent).Bottom <= SearchBox.Top And MatExtent(PosMatExtent).Top >= SearchBox.Bottom) Then
                            Exit Do
                        End If
                        PosMatExtent = PosMatExtent + 1
                    Loop
                    If PosMatExtent > MaxSBN Then
                        Exit Do
                    End If
                    Dim Pos2 As Integer
                    Pos2 = MatNumRegistros(PosMatExtent)
                    ' The SBN position persists between calls. ReadPoly2 moves only the main and
                    ' index streams, so the next call continues reading entries from here.
                    streamSBN.Position = Pos2
                    Dim IdShape As Integer
                    IdShape = ReadLong(readerSBN, True)
                    If IdShape <> PosMatExtent Then
                        MessageBox.Show("Error: SBN extraño: no coincide número de registro")
                        Return False
                    End If
                    Dim xx As Integer
                    xx = ReadLong(readerSBN, True)
                    ' Entry count is the length in words divided by 4, since each entry is 8
                    ' bytes.
                    PosDentroRegistro = CInt(xx / 4)
                End If
                Do While PosDentroRegistro > 0
                    Dim ExtentShape As MI_Rect
                    ExtentShape.Left = readerSBN.ReadByte
                    ExtentShape.Bottom = readerSBN.ReadByte
                    ExtentShape.Right = readerSBN.ReadByte
                    ExtentShape.Top = readerSBN.ReadByte
                    FeatureId = ReadLong(readerSBN, True)
                    PosDentroRegistro = PosDentroRegistro - 1
                    Dim ok As Boolean
                    ok = True
                    ' An entry is excluded only when it lies wholly on one side of the query
                    ' cells; touching edges count as overlap.
                    If ExtentShape.Bottom > SearchBox.Top Then ok = False
                    If SearchBox.Bottom > ExtentShape.Top Then ok = False
                    If ExtentShape.Left > SearchBox.Right Then ok = False
                    If SearchBox.Left > ExtentShape.Right Then ok = False
                    If ok Then
                        If ReadPoly2(FeatureId, Tipo, NumPartes, NumPuntos, Partes, PointsX, PointsY, xminBusqueda, yminBusqueda, xmaxBusqueda, ymaxBusqueda) Then
                            Data = True
                            ' When the bin is exhausted, the cursor advances so the next call
                            ' starts at the following bin.
                            If PosDentroRegistro = 0 Then
                                PosMatExtent = PosMatExtent + 1
                            End If
                            RegLeido = FeatureId
                            ShapeCache = RecomponerShape(Tipo, NumPartes, NumPuntos, Partes, PointsX, PointsY)
                            Return Data
                        End If
                    End If
                Loop
                PosMatExtent = PosMatExtent + 1
            Loop
            Return False
        Else
            Do While PosDentroRegistro < nRecords
                PosDentroRegistro = PosDentroRegistro + 1
                ' A failed read of the last record ends the scan; failures on earlier records are
                ' skipped.
                If PosDentroRegistro = nRecords Then
                    If ReadPoly(Tipo, NumPartes, NumPuntos, Partes, PointsX, PointsY) = False Then Exit Do
                Else
                    If ReadPoly(Tipo, NumPartes, NumPuntos, Partes, PointsX, PointsY) = False Then Continue Do
                End If

                Dim Extent As MI_Rectangle
                Extent.Left = PointsX(0)
                Extent.Right = PointsX(0)
                Extent.Top = PointsY(0)
                Extent.Bottom = PointsY(0)
                Dim i As Integer
                ' The extent is built from the points rather than the stored box.
                For i = 0 To NumPuntos - 1
                    If Extent.Left > PointsX(i) Then Extent.Left = PointsX(i)
                    If Extent.Right < PointsX(i) Then Extent.Right = PointsX(i)
                    If Extent.Top < PointsY(i) Then Extent.Top = PointsY(i)
                    If Extent.Bottom > PointsY(i) Then Extent.Bottom = PointsY(i)
                Next
                Dim ok As Boolean
                ok = True
                If Extent.Bottom > ymaxBusqueda Then ok = False
                If yminBusqueda > Extent.Top Then ok = False
                If Extent.Left > xmaxBusqueda Then ok = False
                If xminBusqueda > Extent.Right Then ok = False
                If ok Then
                    ' In sequential mode the feature id is the record number, since records are
                    ' read in order from the first.
                    FeatureId = PosDentroRegistro
                    Data = True
                    RegLeido = FeatureId
                    ShapeCache = RecomponerShape(Tipo, NumPartes, NumPuntos, Partes, PointsX, PointsY)
                    Return Data
                End If
            Loop
            Return False
        End If
error1:
        Return Data

    End Function

    ''' <summary>
    ''' Builds a Polygon or Line from the arrays according to the type code; any other code becomes
    ''' a Point at the first coordinate.
    ''' </summary>
    Private Function RecomponerShape(TipoShape As ShapeTypeConstants, NumPartes As Integer, NumPuntos As Integer, Partes() As Integer, PointsX() As Double, PointsY() As Double)
        If TipoShape = ShapeTypeConstants.moShapeTypePolygon Then
            Return New Polygon(NumPartes, NumPuntos, Partes, PointsX, PointsY)
        ElseIf TipoShape = ShapeTypeConstants.moShapeTypeLine Then
            Return New Line(NumPartes, NumPuntos, Partes, PointsX, PointsY)
        Else
            RecomponerShape = New Point
            RecomponerShape.x = PointsX(0)
            RecomponerShape.y = PointsY(0)
        End If
    End Function


    ''' <summary>
    ''' Builds the SBN/SBX pair for the open file; with fewer than 20 records the index is removed
    ''' instead. Bins form a binary tree splitting mBox alternately by X and by Y, and each record
    ''' goes into the deepest bin that contains it. The files are then closed and reopened for
    ''' reading to load the new index. After an exception the file is left closed and the result is
    ''' False.
    ''' </summary>
    Public Function CreaIndiceEspacial(Optional forzar As Boolean = False) As Boolean
        Dim offsetShapes As Integer = mOffset
        Try
            If nRecords < 20 Then
                If NombreFicheroSBN <> "" Then
                    If readerSBN IsNot Nothing Then
                        readerSBN.Close()
                        streamSBN.Close()
                        streamSBN.Dispose()
                        readerSBN = Nothing
                    End If
                    If readerSBX IsNot Nothing Then
                        readerSBX.Close()
                        streamSBX.Close()
                        streamSBX.Dispose()
                        readerSBX = Nothing
                    End If

                    If File.Exists(NombreFicheroSBN) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBN)
                    If File.Exists(NombreFicheroSBX) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBX)
                    NombreFicheroSBN = ""
                    NombreFicheroSBX = ""
                    ' Reopens in read mode; with the names cleared, no index is loaded.
                    AbrirFicheroLectura()
                    Return True
                Else
                    Return True
                End If
            Else
                CreaIndiceEspacial = False
                Dim quad As Integer
                ' Depth comes from records / 5, halved with rounding until 1 or less, clamped to
                ' 1..16. For example, 200 records give 40, 20, 10, 5, 2, 1: five halvings, so 32
                ' bins.
                quad = CInt(nRecords / 5)
                Dim niveles As Integer = 0
                Do While quad > 1
                    niveles = niveles + 1
                    quad = CInt(quad / 2)
                Loop
                If niveles < 1 Then niveles = 1
                If niveles > 16 Then niveles = 16

                Dim PosInicio(niveles), PosFin(niveles) As Integer
                ' quad = 2 ^ levels is the highest bin index. Bin 2 is the root covering mBox, and
                ' the children of bin m are 2m - 1 and 2m (3 and 4 under 2, 5 and 6 under 3).
                quad = CInt(Math.Pow(2, niveles))
                Dim bbox(quad) As MI_Rectangle
                bbox(2).Left = mBox.Left
                bbox(2).Bottom = mBox.Bottom
                bbox(2).Right = mBox.Right
                bbox(2).Top = mBox.Top
                Dim posdesde As Integer
                posdesde = 2
                Dim poshasta As Integer
                poshasta = 2
                Dim modo As Boolean = True
                ' PosInicio and PosFin hold the first and last bin of each level: level 1 is 2..2,
                ' level 2 is 3..4, level 3 is 5..8.
                PosInicio(1) = 2
                PosFin(1) = 2
                Dim niv As Integer = 0

                Dim ii As Integer = 2
                Do While ii < quad
                    niv = niv + 1
                    Dim m1 As Integer
                    m1 = ii

                    ' Split direction alternates per level. The first level halves X (first child
                    ' is the right half, second the left); the next halves Y (first child top,
                    ' second bottom).
                    modo = Not modo
                    Dim t As Integer
                    Dim t2 As Integer
                    t = posdesde
                    t2 = poshasta
                    For m As Integer = t To t2
                        If modo Then
                            If ii = quad Then Exit Do
                            ii = ii + 1
                            bbox(ii).Right = bbox(m).Right
                            bbox(ii).Left = bbox(m).Left
                            bbox(ii).Top = bbox(m).Top
                            bbox(ii).Bottom = (bbox(m).Top + bbox(m).Bottom) / 2
                            If ii = quad Then Exit Do
                            ii = ii + 1
                            bbox(ii).Right = bbox(m).Right
                            bbox(ii).Left = bbox(m).Left
                            bbox(ii).Top = bbox(ii - 1).Bottom
                            bbox(ii).Bottom = bbox(m).Bottom
                        Else
                            If ii = quad Then Exit Do

                            ii = ii + 1
                            bbox(ii).Top = bbox(m).Top
                            bbox(ii).Bottom = bbox(m).Bottom
                            bbox(ii).Right = bbox(m).Right
                            bbox(ii).Left = (bbox(m).Right + bbox(m).Left) / 2
                            If ii = quad Then Exit Do

                            ii = ii + 1
                            bbox(ii).Top = bbox(m).Top
                            bbox(ii).Bottom = bbox(m).Bottom
                            bbox(ii).Right = bbox(ii - 1).Left
                            bbox(ii).Left = bbox(m).Left

                        End If
                    Next
                    posdesde = m1 + 1


                    poshasta = ii
                    PosInicio(niv + 1) = posdesde
                    PosFin(niv + 1) = poshasta
                Loop

                ' The same tree is rebuilt in the 0..255 grid with midpoints rounded up; the root
                ' 0..255 splits into 128..255 and 0..127.
                ReDim MatExtent(quad)
                MatExtent(2).Left = 0
                MatExtent(2).Bottom = 0
                MatExtent(2).Right = 255
                MatExtent(2).Top = 255

                posdesde = 2
                poshasta = 2
                modo = True
                ii = 2
                Do While (ii < quad)
                    Dim m1 As Integer
                    m1 = ii

                    modo = Not modo
                    Dim t As Integer
                    Dim t2 As Integer
                    t = posdesde
                    t2 = poshasta
                    For m As Integer = t To t2
                        If modo Then
                            If ii = quad Then Exit Do
                            ii = ii + 1
                            MatExtent(ii).Right = MatExtent(m).Right
                            MatExtent(ii).Left = MatExtent(m).Left
                            MatExtent(ii).Top = MatExtent(m).Top
                            MatExtent(ii).Bottom = CByte((CLng(MatExtent(m).Top) + MatExtent(m).Bottom + 1) / 2)
                            If ii = quad Then Exit Do
                            ii = ii + 1
                            MatExtent(ii).Right = MatExtent(m).Right
                            MatExtent(ii).Left = MatExtent(m).Left
                            MatExtent(ii).Top = MatExtent(ii - 1).Bottom - 1
                            MatExtent(ii).Bottom = MatExtent(m).Bottom
                        Else
                            If ii = quad Then Exit Do

                            ii = ii + 1
                            MatExtent(ii).Top = MatExtent(m).Top
                            MatExtent(ii).Bottom = MatExtent(m).Bottom
                            MatExtent(ii).Right = MatExtent(m).Right
                            MatExtent(ii).Left = CByte((CLng(MatExtent(m).Right) + MatExtent(m).Left + 1) / 2)

                            If ii = quad Then Exit Do
                            ii = ii + 1
                            MatExtent(ii).Top = MatExtent(m).Top
                            MatExtent(ii).Bottom = MatExtent(m).Bottom
                            MatExtent(ii).Right = MatExtent(ii - 1).Left - 1
                            MatExtent(ii).Left = MatExtent(m).Left

                        End If
                    Next
                    posdesde = m1 + 1
                    poshasta = ii
                Loop
                ' Each bin's Right and Top are raised by one cell unless already 255, so
                ' neighbouring bins share their edge cell; for example, the left child becomes
                ' 0..128.
                For i As Integer = 1 To quad
                    If MatExtent(i).Right < 255 Then MatExtent(i).Right = MatExtent(i).Right + 1
                    If MatExtent(i).Top < 255 Then MatExtent(i).Top = MatExtent(i).Top + 1
                Next

                ' Per-bin collections of grid bytes and record numbers, filled in record order.
                ' Collection indexes start at 1.
                Dim ColLeft(quad) As Collection
                For i As Integer = 1 To quad
                    ColLeft(i) = New Collection
                Next
                Dim ColRight(quad) As Collection
                For i As Integer = 1 To quad
                    ColRight(i) = New Collection
                Next
                Dim ColBottom(quad) As Collection
                For i As Integer = 1 To quad
                    ColBottom(i) = New Collection
                Next
                Dim ColTop(quad) As Collection
                For i As Integer = 1 To quad
                    ColTop(i) = New Collection
                Next

                Dim ColId(quad) As Collection
                For i As Integer = 1 To quad
                    ColId(i) = New Collection
                Next

                streamS.Position = 99
                Dim a As Byte
                a = readerS.ReadByte
                Dim Registro As Integer
                Registro = 0

                ' Each record is read with ReadPoly2 without a window, and its box is built from
                ' its points.
                Do While Registro < nRecords
                    Registro = Registro + 1

                    Dim PartsSh(5) As Integer
                    Dim PointsSX(100) As Double
                    Dim PointsSY(100) As Double
                    Dim Tipo As Integer
                    Dim nParts As Integer
                    Dim nPoints As Integer
                    ReadPoly2(Registro, Tipo, nParts, nPoints, PartsSh, PointsSX, PointsSY)
                    Dim BoxShape As MI_Rectangle
                    BoxShape.Left = PointsSX(0)
                    BoxShape.Right = PointsSX(0)
                    BoxShape.Top = PointsSY(0)
                    BoxShape.Bottom = PointsSY(0)

                    For i As Integer = 0 To nPoints - 1
                        If BoxShape.Left > PointsSX(i) Then BoxShape.Left = PointsSX(i)
                        If BoxShape.Right < PointsSX(i) Then BoxShape.Right = PointsSX(i)
                        If BoxShape.Top < PointsSY(i) Then BoxShape.Top = PointsSY(i)
                        If BoxShape.Bottom > PointsSY(i) Then BoxShape.Bottom = PointsSY(i)
                    Next
                    Dim ExtentByte As MI_Rect
                    ExtentByte = GetExtentByte(BoxShape.Left, BoxShape.Right, BoxShape.Bottom, BoxShape.Top)
                    Dim NivelShape As Integer = 2
                    Dim PosNiv As Integer = 0
                    ' Descends the levels, scanning each level's bins in order. The first bin that
                    ' fully contains the shape in real coordinates becomes the candidate and
                    ' descent continues; the first bin that overlaps it in the grid without
                    ' containing it stops the descent. The shape stays in the root if nothing
                    ' contains it.
                    For i = 1 To niveles
                        posdesde = 0
                        PosNiv = 0
                        Dim d1 As Integer
                        d1 = PosInicio(i)
                        Dim d2 As Integer
                        d2 = PosFin(i)

                        For j = d1 To d2
                            If bbox(j).Left <= BoxShape.Left And bbox(j).Right >= BoxShape.Right And bbox(j).Bottom <= BoxShape.Bottom And bbox(j).Top >= BoxShape.Top Then
                                posdesde = j
                                PosNiv = PosNiv + 1
                                Exit For
                            ElseIf MatExtent(j).Left < ExtentByte.Right And MatExtent(j).Right >= ExtentByte.Left And MatExtent(j).Bottom < ExtentByte.Top And MatExtent(j).Top >= ExtentByte.Bottom Then
                                PosNiv = PosNiv + 2
                                Exit For
                            End If
                        Next
                        If PosNiv = 1 Then NivelShape = posdesde
                        If PosNiv > 1 Then Exit For
                    Next
                    Dim ExtentByte2 As MI_Rect
                    ExtentByte2 = GetExtentByte(BoxShape.Left, BoxShape.Right, BoxShape.Bottom, BoxShape.Top)
                    ColLeft(NivelShape).Add(ExtentByte2.Left + 0, "", "")
                    ColRight(NivelShape).Add(ExtentByte2.Right + 0, "", "")
                    ColBottom(NivelShape).Add(ExtentByte2.Bottom + 0, "", "")
                    ColTop(NivelShape).Add(ExtentByte2.Top + 0, "", "")
                    ColId(NivelShape).Add(Registro + 0, "", "")


                Loop

                If readerSBN IsNot Nothing Then
                    readerSBN.Close()
                    streamSBN.Close()
                    streamSBN.Dispose()
                    readerSBN = Nothing
                End If
                If readerSBX IsNot Nothing Then
                    readerSBX.Close()
                    streamSBX.Close()
                    streamSBX.Dispose()
                    readerSBX = Nothing
                End If


                ' Names come from the main path with its last four characters replaced, so
                ' "roads.shp" gives "roads.SBN" and "roads.SBX". Existing files are deleted.
                NombreFicheroSBN = modCadenas.Left(NombreFicheroShapes, modCadenas.Len(NombreFicheroShapes) - 4) & ".SBN"
                If File.Exists(NombreFicheroSBN) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBN)
                NombreFicheroSBX = modCadenas.Left(NombreFicheroShapes, modCadenas.Len(NombreFicheroShapes) - 4) & ".SBX"
                If File.Exists(NombreFicheroSBX) Then My.Computer.FileSystem.DeleteFile(NombreFicheroSBX)

                streamSBN = New FileStream(NombreFicheroSBN, FileMode.CreateNew, FileAccess.Write, FileShare.Write)
                writerSBN = New BinaryWriter(streamSBN)
                streamSBX = New FileStream(NombreFicheroSBX, FileMode.CreateNew, FileAccess.Write, FileShare.Write)
                writerSBX = New BinaryWriter(streamSBX)

                ' Provisional headers are written; WriteHeaderSBN also sets mOffset to 50, where
                ' SBX offsets start.
                WriteHeaderSBN(writerSBN, 50, nRecords, mBox)
                WriteHeaderSBN(writerSBX, 50, nRecords, mBox)
                ' Record 1 is the bin table. It is trimmed to the highest non-empty bin, and its
                ' length of (quad - 1) * 4 words is 8 bytes for each bin from 2 to quad, which the
                ' reader turns back into quad as 1 + length / 4.
                WriteLong(writerSBN, 1, True, False)

                'Calcular nivel correcto
                For i = quad To 2 Step -1
                    If ColId(i).Count <> 0 Then
                        quad = i
                        Exit For
                    End If
                Next
                WriteLong(writerSBN, (quad - 1) * 4, True, False)

                ' Each SBN record gets an SBX entry of offset and length in words, and mOffset
                ' advances by 4 header words plus the length. For example, quad 32 gives a
                ' 124-word table, so the next offset is 178.
                WriteLong(writerSBX, mOffset, True, False)
                WriteLong(writerSBX, (quad - 1) * 4, True, False)
                Console.WriteLine(1, mOffset, (quad - 1) * 4)
                mOffset = mOffset + 4 + (quad - 1) * 4
                Dim posiciones(quad) As Integer
                Dim pos As Integer
                pos = 1
                For i = 2 To quad
                    ' Non-empty bins are numbered consecutively from 2 in the table and empty ones
                    ' are written as two zeros. posiciones maps a tree bin to its record id.
                    If ColId(i).Count > 0 Then
                        pos = pos + 1
                        posiciones(i) = pos
                        WriteLong(writerSBN, pos, True, False)
                        WriteLong(writerSBN, ColId(i).Count, True, False)
                    Else
                        WriteLong(writerSBN, 0, False, False)
                        WriteLong(writerSBN, 0, False, False)
                    End If
                Next
                For i = 2 To quad
                    If posiciones(i) <> 0 Then
                        WriteLong(writerSBN, posiciones(i), True, False)
                        WriteLong(writerSBN, ColId(i).Count * 4, True, False)
                        WriteLong(writerSBX, mOffset, True, False)
                        WriteLong(writerSBX, ColId(i).Count * 4, True, False)
                        mOffset = mOffset + 4 + ColId(i).Count * 4


                        ' Entries are written in reverse insertion order, each as four grid bytes
                        ' (left, bottom, right, top) followed by a big-endian record number.
                        For a1 = ColId(i).Count To 1 Step -1
                            a = CByte(ColLeft(i)(a1))
                            writerSBN.Write(a)
                            a = CByte(ColBottom(i)(a1))
                            writerSBN.Write(a)
                            a = CByte(ColRight(i)(a1))
                            writerSBN.Write(a)
                            a = CByte(ColTop(i)(a1))
                            writerSBN.Write(a)
                            Dim b As Integer
                            b = CInt(ColId(i)(a1))
                            WriteLong(writerSBN, b, True, False)


                        Next
                    End If
                Next

                ' Final headers: the SBN length is the final offset, and the SBX length is 50 plus
                ' 4 words per record, the last record id being posiciones(quad).
                WriteHeaderSBN(writerSBN, mOffset, nRecords, mBox)
                WriteHeaderSBN(writerSBX, 50 + 4 * posiciones(quad), nRecords, mBox)

                Console.WriteLine(pos)
                writerSBN.Close()
                writerSBX.Close()
                ' Restores the main-file offset borrowed for SBX offsets, since CerrarFichero
                ' writes mOffset as the main length when a write session is open.
                mOffset = offsetShapes
                CerrarFichero()
                ' Reopening for reading loads the newly written index into MatExtent and
                ' MatNumRegistros.
                AbrirFicheroLectura()

                Return True
            End If

        Catch ex As Exception
            ShowError("CreaIndiceEspacial", ex, False)
            ' Closes any partly written index files and restores the borrowed offset before
            ' closing the shape files.
            If writerSBN IsNot Nothing Then writerSBN.Close()
            If writerSBX IsNot Nothing Then writerSBX.Close()
            mOffset = offsetShapes
            CerrarFichero()
        End Try
    End Function


    Friend Sub GetExtent(ByRef Top As Double, ByRef Bottom As Double, ByRef Left As Double, ByRef Right As Double)
        ' Rereads the main header for the box and also refreshes mOffset (the header length in
        ' words), version and type. The main reader is left at byte 100; during a write session
        ' this flags the read, so the next write re-seeks to the end.
        ReadHeader(readerS, mOffset, mVersion, mShapeType, mBox)
        Top = mBox.Top
        Bottom = mBox.Bottom
        Left = mBox.Left
        Right = mBox.Right
    End Sub

End Class
