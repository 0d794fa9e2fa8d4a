' Reads and writes dBASE-style .DBF tables. dBASEField holds one column's descriptor and its value
' in the current record, and turns that value into the fixed-width text a record stores.
' FicheroDBASE keeps one stream with a BinaryReader and a BinaryWriter that share its position.
' AbrirFicheroLectura, AbrirFicheroEscritura and AbrirFicheroAppend open that stream, and
' ReadHeader or WriteHeader turns the header into the Fields collection or the collection into a
' header. After that, ReadRecord, ReadRecord2, WriteRecord and WriteRecord2 move bytes between the
' record area and each field's Value, each working from wherever the previous call left the
' stream. CerrarFichero writes the 0x1A end marker and the final record count back to the header.
Imports CatObjects
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

''' <summary>
''' One column of the table: its name, its type letter (C, N, L, D or other), its width and its
''' decimals as found in a descriptor, plus its value in the current record.
''' </summary>
Public Class dBASEField
    Public FieldName As String
    Public FieldType As String
    ''' <summary>
    ''' Replaced by every ReadRecord and read by WriteRecord and WriteRecord2; it may hold Nothing
    ''' or DBNull.
    ''' </summary>
    Public Value As Object
    ''' <summary>
    ''' A fixed-point format string such as "F2", built from FieldDec and used only when FieldDec is
    ''' nonzero.
    ''' </summary>
    Private Formato As String
    Private mvarFieldLen As Integer
    Private mvarFieldDec As Integer

    ''' <summary>
    ''' With FieldDec 3 this gives "F3". With 0 it returns early and leaves the old format in place,
    ''' which does no harm because N fields with no decimals take the rounding path instead.
    ''' </summary>
    Private Sub ActualizaFormato()
        If mvarFieldDec = 0 Then Return
        Formato = "F" & Trim(mvarFieldDec)
    End Sub

    Public Property FieldDec As Integer
        Get
            Return mvarFieldDec
        End Get
        Set(value As Integer)
            mvarFieldDec = value
            Call ActualizaFormato()
        End Set
    End Property

    Public Property Fieldlen As Integer
        Get
            Return mvarFieldLen
        End Get
        Set(value As Integer)
            mvarFieldLen = value
        End Set
    End Property

    ''' <summary>
    ''' Works in two stages. First it converts by type, then a common step fits the text to
    ''' Fieldlen: longer text is cut from the right, and shorter text is padded on the left so
    ''' numbers end up right-aligned.
    ''' </summary>
    Friend ReadOnly Property ValueAsString As String
        Get
            Dim mValue As String
            Try
                If FieldType = "C" Then
                    mValue = Value & ""
                    Dim Longitud As Integer = Len(mValue)
                    ' C text is padded on the right here, so the common step later sees the exact
                    ' width and leaves it left-aligned.
                    If Longitud < mvarFieldLen Then
                        mValue = mValue & StrDup(mvarFieldLen - Longitud, " ")
                    End If
                ElseIf FieldType = "N" Then
                    If DBNull.Value.Equals(Value) Then Return Space(mvarFieldLen)
                    If Trim(Value) = "" Then Return Space(mvarFieldLen)
                    If mvarFieldDec = 0 Then
                        ' Math.Round rounds halves to even by default, so 2.5 gives 2 and 3.5
                        ' gives 4. At width 5, the value 12.6 becomes "13" and then "   13".
                        Dim valent As Double = Math.Round(CDbl(Value))
                        mValue = LTrim(valent)
                    Else
                        ' ToString follows the current culture, so a comma decimal separator is
                        ' swapped for a dot. With 2 decimals and width 6, 3.14159 gives "3.14" and
                        ' then "  3.14".
                        mValue = Replace(CDbl(Value).ToString(Formato), ",", ".", 1, -1, 0)
                    End If
                ElseIf FieldType = "L" Then
                    ' CBool throws on DBNull or on text it can't read as a boolean, and that lands
                    ' in the Catch below, which yields blanks.
                    If CBool(Value) = True Then
                        mValue = "T"
                    Else
                        mValue = "F"
                    End If
                ElseIf FieldType = "D" Then
                    If DBNull.Value.Equals(Value) Then Return Space(mvarFieldLen)
                    If Trim(Value) = "" Then Return Space(mvarFieldLen)
                    mValue = CStr(Value)

                Else
                    mValue = Value
                End If

                ' When Fieldlen is 0 neither branch runs, and the converted text comes back at
                ' whatever length it has.
                Dim valuelen As Integer = Len(mValue)
                If valuelen > mvarFieldLen And mvarFieldLen > 0 Then
                    mValue = Left(mValue, mvarFieldLen)
                ElseIf valuelen < mvarFieldLen And mvarFieldLen > 0 Then
                    mValue = StrDup(mvarFieldLen - valuelen, " ") & mValue
                End If
            Catch ex As Exception
                ' Any failed conversion, such as letters in an N field, gives blanks of the
                ' field's width, so the record keeps its size.
                mValue = Space(mvarFieldLen)
            End Try

            Return mValue
        End Get
    End Property

    Public Sub New()
        FieldName = ""
        mvarFieldLen = 0
        mvarFieldDec = 0
    End Sub
End Class
''' <summary>
''' Mode is tracked by two flags: ifOpen means read-only, ifOpenWrite means created or appending.
''' Each Abrir* method first closes whatever mode was open before.
''' </summary>
Public Class FicheroDBASE
    Implements IDisposable

    Public NombreFichero As String
    ''' <summary>
    ''' Keyed by field name. The order of the collection is the order in which field bytes follow
    ''' one another in every record.
    ''' </summary>
    Public Fields As Collection
    ''' <summary>
    ''' Deletion flag of the current record. ReadRecord sets it from the leading '*', and
    ''' WriteRecord and WriteRecord2 write it back as '*' or a space.
    ''' </summary>
    Public Borrado As Boolean

    Private nFichero As Integer ' Numero de fichero para abrirlo con el FileOpen
    Private stream As Stream
    Private reader As BinaryReader
    Private writer As BinaryWriter
    Private ifOpen As Boolean
    Private ifOpenWrite As Boolean

    Private NumFields As Integer
    Private HeaderLength As Integer
    ''' <summary>
    ''' Record count held in bytes 4-7 of the header. WriteRecord raises it, and closing writes it
    ''' back.
    ''' </summary>
    Public NumRecords As Integer
    Private RecordLength As Integer
    ''' <summary>
    ''' Count as of opening or of the last header update. When it differs from NumRecords, the
    ''' header on disk is out of date.
    ''' </summary>
    Private nRecordsInicial
    Private TipoCodificacionCaracteres As Byte
    Private NullChar As String

    ''' <summary>
    ''' Refers to the same collection, and the same field objects, as Fields after a read.
    ''' ReadRecord2 returns them when the same record is asked for again.
    ''' </summary>
    Private FieldsCache As New Collection
    ''' <summary>
    ''' Number of the record whose values Fields holds now; 0 means none.
    ''' </summary>
    Private RegLeido As Integer = 0


    ''' <summary>
    ''' Decodes C fields on read: 850 when the header's code-page byte is 0, otherwise 1252.
    ''' </summary>
    Private Encoder As Encoding
    ''' <summary>
    ''' Encodes C fields on write. It is set to 1252 when a header is written, and to the file's own
    ''' encoding when appending to a readable file.
    ''' </summary>
    Private EncoderWrite As Encoding

    Private Declare Function DeleteFile Lib "kernel32" Alias "DeleteFileA" (ByVal lpFileName As String) As Integer

    Private Declare Function OemToChar Lib "User32" Alias "OemToCharA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Integer
    Private Declare Function CharToOem Lib "User32" Alias "CharToOemA" (ByVal lpszSrc As String, ByVal lpszDst As String) As Integer

    ''' <summary>
    ''' Pushes buffered writer bytes into the stream, and only in write mode. Errors are only passed
    ''' to ShowDebug.
    ''' </summary>
    Friend Sub Flush()
        Try
            If ifOpenWrite Then
                writer.Flush()
            End If
        Catch ex As Exception
            ShowDebug("FicherodBase.Fluch " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' In write mode this brings the header up to date before releasing the reader, the writer and
    ''' the stream. Errors are passed to ShowDebug, not thrown.
    ''' </summary>
    Public Sub CerrarFichero()

        ' A Static local in an instance method exists once per object, so this lock only
        ' serializes closes of the same FicheroDBASE.
        Static lock As New Object

        Try

            SyncLock lock
                If ifOpen Then
                    ifOpen = False
                    reader.Close()

                    ' In write mode the stream is kept open here and closed further down, together
                    ' with the writer.
                    If ifOpenWrite = False Then stream.Close()
                End If

                If ifOpenWrite Then
                    ifOpenWrite = False
                    ' The zero-count case makes sure that a newly created empty file still gets an
                    ' end marker.
                    If nRecordsInicial <> NumRecords Or NumRecords = 0 Then
                        MoveToBottom()
                        ' The 0x1A byte goes right after the last record. The count then
                        ' overwrites bytes 4-7 in little-endian order, the way ReadHeader reads
                        ' it.
                        writer.Write(CByte(&H1A))
                        stream.Position = 4
                        writer.Write(NumRecords)
                    End If
                    writer.Flush()
                    ifOpenWrite = False

                    If reader IsNot Nothing Then
                        reader.Close()
                        reader.Dispose()
                    End If

                    writer.Close()
                    stream.Close()
                    stream.Dispose()
                    writer.Dispose()

                    writer = Nothing
                    reader = Nothing
                End If
            End SyncLock



        Catch ex As Exception
            ShowDebug("CerrarFichero: Error " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Brings the record count on disk up to date without closing. It leaves the stream at offset
    ''' 8, and since WriteRecord writes at the current position, MoveToBottom must come before the
    ''' next append.
    ''' </summary>
    Friend Function EscribeCabecera()
        'escribe la informacion del numero de registros
        If nRecordsInicial <> NumRecords Then
            MoveToBottom()
            writer.Write(CByte(&H1A))
            stream.Position = 4
            writer.Write(NumRecords)

            ' Syncing the baseline means CerrarFichero won't repeat this update unless more
            ' records are added.
            nRecordsInicial = NumRecords
        End If

    End Function


    Friend Function AbrirFicheroLectura() As Boolean
        If ifOpen Or ifOpenWrite Then CerrarFichero()

        ' FileShare.ReadWrite lets other handles read and write while this one reads. Errors from
        ' opening are not caught here and reach the caller.
        stream = New FileStream(NombreFichero, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        reader = New BinaryReader(stream)
        RegLeido = 0


        If ReadHeader() Then
            AbrirFicheroLectura = True
        Else
            AbrirFicheroLectura = False
        End If
        ' The flag is set even when the header couldn't be read, so a later CerrarFichero still
        ' closes the stream.
        ifOpen = True
    End Function

    ''' <summary>
    ''' Fields must already hold the column definitions, because WriteHeader builds the header from
    ''' them. Any existing file with this name is replaced.
    ''' </summary>
    Public Function AbrirFicheroEscritura() As Boolean
        Try
            If ifOpen Or ifOpenWrite Then CerrarFichero()
            If File.Exists(NombreFichero) Then File.Delete(NombreFichero)
            stream = New FileStream(NombreFichero, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read)
            writer = New BinaryWriter(stream)
            reader = New BinaryReader(stream)

            ' The count starts at zero in the header and is written for real when the file is
            ' closed.
            NumRecords = 0
            nRecordsInicial = 0
            If Not WriteHeader() Then
                stream.Close()
                Return False
            End If
            ' Lets reads through this object decode C fields in the same code page that writes
            ' use.
            Encoder = Encoding.GetEncoding(1252)

            AbrirFicheroEscritura = True
            ifOpenWrite = True


        Catch ex As Exception
            AbrirFicheroEscritura = False
            ifOpen = False
        End Try

    End Function

    ''' <summary>
    ''' Reopens an existing table to add records at its end. The result tells whether the header
    ''' could be read.
    ''' </summary>
    Friend Function AbrirFicheroAppend() As Boolean
        Try
            If ifOpen Or ifOpenWrite Then CerrarFichero()

            stream = New FileStream(NombreFichero, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
            reader = New BinaryReader(stream)
            writer = New BinaryWriter(stream)
            AbrirFicheroAppend = ReadHeader()
            ' When the header can't be read, as with a newly created empty file, writes fall back
            ' to 1252.
            EncoderWrite = If(AbrirFicheroAppend, Encoder, Encoding.GetEncoding(1252))
            ' When no records are added, closing leaves the header untouched.
            nRecordsInicial = NumRecords
            ' Lands on the old end marker, so the first appended record overwrites it and closing
            ' writes a new one.
            If MoveToBottom() = False Then
                AbrirFicheroAppend = False
                ifOpenWrite = False
                Exit Function
            End If

            ifOpenWrite = True

        Catch ex As Exception
            AbrirFicheroAppend = False
            ifOpenWrite = False
            Throw New Exception("ERROR: abriendo fichero append: " & NombreFichero)
        End Try

    End Function

    Public Sub New()
        ifOpen = False
        ifOpenWrite = False
        NombreFichero = ""
        Fields = New Collection
        ' One NUL character, used by ReadHeader to trim the padding off field names.
        NullChar = Convert.ToChar(0)
    End Sub

    Public Sub Dispose()
        CerrarFichero()
    End Sub


    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dispose()
    End Sub
    ''' <summary>
    ''' Parses the 32-byte file header and then the 32-byte field descriptors up to the 0x0D
    ''' terminator. It fills Fields, NumFields, NumRecords, HeaderLength, RecordLength and Encoder,
    ''' and leaves the stream at the first record.
    ''' </summary>
    Private Function ReadHeader() As Boolean
        Dim bTemp As Byte
        Dim nTemp As Integer
        Dim i As Integer
        Dim nSize As Integer

        Try
            stream.Position = 0
            bTemp = reader.ReadByte()   '0' Type of dBASE File
            bTemp = ReadByte()          '1-3' Last Update dates
            bTemp = ReadByte()
            bTemp = ReadByte()
            ' Bytes 4-7 are the record count, 8-9 the header length and 10-11 the record length,
            ' all little-endian.
            NumRecords = ReadLong()
            HeaderLength = ReadInt()
            RecordLength = ReadInt()

            ' These 17 bytes take the stream from offset 12 to offset 29, where the code-page byte
            ' sits.
            For i = 1 To 17
                bTemp = ReadByte()       '14-28'  Reserved
            Next

            ' WriteHeader stores a nonzero byte here, so files it creates are read back as 1252.
            TipoCodificacionCaracteres = ReadByte()
            'Delphi 3 usa el dos
            If TipoCodificacionCaracteres = 0 Then
                Encoder = Encoding.GetEncoding(850)
            Else
                Encoder = Encoding.GetEncoding(1252)
            End If

            For i = 19 To 20
                bTemp = ReadByte()       '29-30'  Reserved
            Next
            Fields = New Collection


            Dim Out As String
            Dim nOccurs As Integer
            Dim field As dBASEField

            ' Reads the first byte of the first descriptor ahead of time. The loop stops when that
            ' byte is the 0x0D terminator rather than a name.
            bTemp = ReadByte()
            Dim Inicio As Integer = 0
            NumFields = 0

            While bTemp <> &HD
                NumFields += 1
                field = New dBASEField
                field.FieldName = Convert.ToChar(bTemp) & ReadString(10)

                ' Names sit in an 11-byte slot padded with NUL bytes, which are stripped from the
                ' end.
                While Mid(field.FieldName, Len(field.FieldName), 1) = NullChar
                    field.FieldName = Left(field.FieldName, Len(field.FieldName) - 1)
                End While

                field.FieldType = ReadString(1)
                nOccurs = ReadLong()
                field.Fieldlen = ReadByte()
                ' No stored offset is used for positioning: field positions come from adding the
                ' widths in descriptor order, and Inicio keeps that sum.
                Inicio += field.Fieldlen
                field.FieldDec = ReadByte()

                For i = 1 To 14
                    bTemp = ReadByte() '17-31' Reservado
                Next
                ' 11+1+4+1+1+14 bytes make a full 32-byte descriptor. This byte is the first name
                ' byte of the next descriptor, or the terminator.
                bTemp = ReadByte()
                Try
                    ' Collection.Add throws on a duplicate key, which sends the field to the
                    ' renaming branch.
                    Fields.Add(field, field.FieldName, "")
                Catch ex As Exception
                    ' The suffix is the field's position. A third field repeating "CODE" becomes
                    ' "CODE_3", and a 9-character name is cut to 7 so that name plus suffix stays
                    ' within 9.
                    Dim suffix As String = "_" & Trim(Fields.Count + 1)
                    If Len(field.FieldName) + Len(suffix) > 9 Then
                        field.FieldName = Left(field.FieldName, 9 - Len(suffix))
                    End If
                    field.FieldName = field.FieldName & suffix
                    Fields.Add(field, field.FieldName, "")
                End Try
            End While

            ' Bytes the descriptors don't cover become an extra C field, so they are still read
            ' and written back. A record length of 50 against fields totalling 40 gives a RESTO
            ' field of 50-40-1 = 9 bytes.
            If RecordLength > Inicio + 1 Then
                field = New dBASEField
                field.FieldName = "RESTO_" & Trim(Fields.Count + 1)
                field.FieldType = "C"
                field.Fieldlen = RecordLength - Inicio - 1
                Inicio += field.Fieldlen
                field.FieldDec = 0

                Fields.Add(field, field.FieldName, "")
            End If


            ' Skips any bytes between the terminator and the first record. With 1 field and a
            ' header length of 297, that is 297-33-32 = 232 bytes.
            nSize = HeaderLength - 33 - NumFields * 32
            If nSize > 0 Then Out = ReadString(nSize)

            ReadHeader = True
        Catch ex As Exception
            ' Any read error, such as a file shorter than its header, gives False. Fields may then
            ' be only partly filled.
            ReadHeader = False
        End Try

    End Function

    ''' <summary>
    ''' Writes the header and the descriptors at the current position, which is offset 0 on a
    ''' freshly created file. Fields must be filled first. It returns False on any error.
    ''' </summary>
    Private Function WriteHeader() As Boolean
        On Error GoTo error_

        Dim i As Integer
        Dim field As dBASEField

        Dim b As Byte = 3
        writer.Write(b)
        WriteByte(90)   'Year
        WriteByte(8)   'Month
        WriteByte(25)   'Day

        WriteLong(NumRecords)

        ' 32 header bytes, 32 per field and 1 terminator: 3 fields give 129.
        HeaderLength = Fields.Count * 32 + 33
        WriteInt(HeaderLength)

        ' Starts at 1 for the deletion byte, so two fields of widths 10 and 8 give 19.
        RecordLength = 1
        For Each field In Fields
            If field.Fieldlen < 0 Then
                MessageBox.Show("ERROR escribiendo fichero DBF: el campo " & field.FieldName & " tiene una longitud menor de cero")
                ' Nothing converts to False for the Boolean result, and the caller then closes the
                ' stream.
                Return Nothing
            End If

            RecordLength = RecordLength + field.Fieldlen
        Next
        WriteInt(RecordLength)

        ' These 16 zeros plus the next one take the stream from offset 12 to 29, matching the
        ' layout ReadHeader expects.
        For i = 1 To 16
            WriteByte(0) '17-31' Reservado
        Next

        WriteByte(0)

        EncoderWrite = Encoding.GetEncoding(1252)

        WriteByte(&H59) 'Id of Code Page of .DBF.
        WriteByte(0) '31-32' Reservado
        WriteByte(0)

        For Each field In Fields
            ' The name is padded with NUL bytes, which ReadHeader strips, and the type letter is
            ' padded with a space.
            WriteString(UCase(field.FieldName), 11, 0)
            WriteString(UCase(field.FieldType), 1, 32)
            WriteLong(0)
            ' Width and decimals each get one byte. A width above 255 fails the conversion, and
            ' the error is routed to error_.
            WriteByte(field.Fieldlen)
            WriteByte(field.FieldDec)
            For i = 1 To 14
                WriteByte(0) '17-31' Reservado
            Next
        Next
        WriteByte(13)

        Return True
error_:
        Return False

    End Function

    ''' <summary>
    ''' Reads one record from the current position into the Value of each field and into Borrado,
    ''' leaving the stream at the start of the next record.
    ''' </summary>
    Friend Function ReadRecord() As Boolean
        Try
            Dim f As dBASEField
            Dim Marca As String
            Dim mBuffer() As Byte

            Dim length As Integer = 0
            ' At end of stream or at the 0x1A end marker this returns Nothing, which the Boolean
            ' result turns into False.
            Dim Siguiente As Integer = reader.PeekChar()
            If Siguiente = -1 OrElse Siguiente = &H1A Then Return Nothing
            Marca = reader.ReadChar()
            If Marca = "*" Then
                Borrado = True
            Else
                Borrado = False
            End If

            For Each f In Fields
                If f.FieldType = "C" Then
                    mBuffer = reader.ReadBytes(f.Fieldlen)
                    ' C fields are decoded with the code page chosen from the header.
                    Dim str As New String(Encoder.GetChars(mBuffer))
                    f.Value = str
                ElseIf f.FieldType = "N" Then
                    If f.FieldDec > 0 Then
                        f.Value = ReadNumericDouble(f.Fieldlen)
                    Else
                        f.Value = ReadNumericLong(f.Fieldlen)
                    End If
                ElseIf f.FieldType = "L" Then
                    Dim cTemp As String = ReadString(1)
                    ' Only T or Y count as true. Blanks, F, N or '?' all give False.
                    If cTemp = "T" Or cTemp = "Y" Then
                        f.Value = True
                    Else
                        f.Value = False
                    End If
                Else
                    f.Value = ReadString(f.Fieldlen)
                End If

                length += f.Fieldlen
            Next

            ' Skips record bytes no field accounts for, which keeps the stream aligned on the next
            ' record.
            If RecordLength > length + 1 Then
                ReadString(RecordLength - length - 1)
            End If
            RegLeido += 1
            ' Only the reference is stored, so the cache and Fields hold the same objects.
            FieldsCache = Fields
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Seeks to just past the last record. With a header of 97, 10 records and a record length of
    ''' 41, that is 97+410 = 507. Resetting RegLeido makes ReadRecord2 read again instead of using
    ''' the cache.
    ''' </summary>
    Friend Function MoveToBottom() As Boolean
        Dim ok As Boolean
        Dim b As Byte
        Try
            stream.Position = HeaderLength + NumRecords * RecordLength
            ok = True
            RegLeido = 0
        Catch ex As Exception
            ok = False
        End Try
        MoveToBottom = ok
    End Function
    ''' <summary>
    ''' Random access with 1-based numbers. When the number asked for is the record last read,
    ''' Fields keeps its values and no I/O is done.
    ''' </summary>
    Friend Function ReadRecord2(Registro As Integer)
        If RegLeido = Registro Then
            Fields = FieldsCache
            Return Nothing
        End If

        ' Fills HeaderLength and RecordLength from Fields when no header has set them.
        If HeaderLength = 0 Or RecordLength = 0 Then WriteHeader()
        ' Record 3 with a header of 97 and a record length of 41 starts at 97+2*41 = 179.
        stream.Position = HeaderLength + (Registro - 1) * RecordLength
        ReadRecord()
        ' Set even when ReadRecord returned False.
        RegLeido = Registro
    End Function

    ''' <summary>
    ''' Overwrites record number Registro in place, using the same encoding rules as WriteRecord.
    ''' NumRecords is left unchanged.
    ''' </summary>
    Friend Function WriteRecord2(Registro As Integer)
        Dim field As dBASEField
        If Registro < 1 Then
            MessageBox.Show("Error: El programa ha intentado escribir en una zona erronea del fichero." &
                            vbCrLf &
                            "Salve su trabajo y comuniquelo a SS.CC y ponga un SINOI explicando lo ocurrido.",
                            "Error en WriteRecord2", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        stream.Position = HeaderLength + (Registro - 1) * RecordLength

        If Borrado = True Then
            WriteByte(Asc("*"))
        Else
            WriteByte(Asc(" "))
        End If

        For Each field In Fields
            ' Values that aren't strings, such as numbers, Nothing or DBNull, are converted
            ' through ValueAsString.
            If field.FieldType = "C" And TypeOf field.Value Is String Then
                Dim value As String = IIf(field.Value Is Nothing, "", field.Value)
                If value.Length < field.Fieldlen Then
                    value = value & Space(field.Fieldlen - value.Length)
                ElseIf value.Length > field.Fieldlen Then
                    value = Left(value, field.Fieldlen)
                End If
                Dim buffer() As Byte = EncoderWrite.GetBytes(value)
                writer.Write(buffer)

            Else
                WriteString(field.ValueAsString, field.Fieldlen, 20)
            End If

        Next

    End Function
    ''' <summary>
    ''' Appends one record at the current stream position, so the stream must already sit past the
    ''' last record. That holds after AbrirFicheroEscritura, after AbrirFicheroAppend and after
    ''' earlier WriteRecord calls.
    ''' </summary>
    Public Function WriteRecord()
        Dim field As dBASEField
        NumRecords += 1

        If Borrado = True Then
            WriteByte(Asc("*"))
        Else
            WriteByte(Asc(" "))
        End If

        For Each field In Fields
            If field.FieldType = "C" And TypeOf field.Value Is String Then ' Optimizacion para cadenas
                Dim value As String
                ' Nothing and DBNull are both written as blanks.
                If field.Value Is Nothing Then
                    value = ""
                ElseIf DBNull.Value.Equals(field.Value) Then
                    value = ""
                Else
                    value = field.Value
                End If

                If value.Length < field.Fieldlen Then
                    value = value & Space(field.Fieldlen - value.Length)
                ElseIf value.Length > field.Fieldlen Then
                    value = Left(value, field.Fieldlen)
                End If

                ' The code page (1252 or 850) is single-byte, so the padded string yields exactly Fieldlen bytes
                ' and the record keeps its width.
                Dim buffer() As Byte = EncoderWrite.GetBytes(value)
                writer.Write(buffer)


            Else
                WriteString(field.ValueAsString, field.Fieldlen, 20)
            End If

        Next

    End Function

#Region "Low-level IO"

    Private Function ReadByte() As Byte
        Return reader.ReadByte
    End Function

    Private Sub WriteByte(ByVal Valor As Byte)
        writer.Write(Valor)
    End Sub

    Private Function ReadString(ByVal Length As Integer) As String
        Dim str As New String(reader.ReadChars(Length))
        Return str
    End Function

    ''' <summary>
    ''' Writes exactly Length bytes: the text is cut to Length, each character is written as its Asc
    ''' code, and the rest is filled with PadChar.
    ''' </summary>
    Private Sub WriteString(ByVal Valor As String, ByVal Length As Integer, ByVal PadChar As Byte)
        Dim i As Integer
        Dim b As Byte
        Dim diff As Integer
        If Len(Valor) > Length Then Valor = Left(Valor, Length)
        For i = 1 To Len(Valor)
            Try
                ' If a character's code can't be stored in a byte, the error is swallowed and b
                ' keeps the previous character's value.
                b = Asc(Mid(Valor, i, 1))
            Catch ex As Exception
            End Try
            writer.Write(b)
        Next

        'llena huecos a la derecha con el caracter de relleno
        diff = Length - Len(Valor)
        If diff > 0 Then
            For i = 1 To diff
                writer.Write(PadChar)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Blank fields read as 0.
    ''' </summary>
    Private Function ReadNumericLong(ByVal Length As Integer) As Long
        Dim cad As String
        cad = New String(reader.ReadChars(Length))
        If Trim(cad) = "" Then
            Return 0
        End If
        ' If CLng fails on text it can't parse, execution resumes past the Return, and the
        ' function yields its default of 0. " 42" gives 42.
        On Error Resume Next
        Return CLng(cad)
    End Function

    Private Sub WriteNumericLong(ByVal Valor As Integer, ByVal Length As Integer)
        Dim cad As String
        Dim anchoDelCampo As Integer

        cad = Valor

        If Len(cad) > Length Then cad = Left(cad, Length)

        anchoDelCampo = Length - Len(cad)

        If anchoDelCampo > 0 Then
            Dim i As Integer
            For i = 1 To anchoDelCampo
                writer.Write(" ")
            Next
        End If

        writer.Write(cad)
    End Sub

    ''' <summary>
    ''' Val stops at the first character it can't use and always takes '.' as the decimal point, so
    ''' "  3.14" gives 3.14 and a blank field gives 0.
    ''' </summary>
    Private Function ReadNumericDouble(ByVal Length As Integer) As Double
        Dim cad As String
        cad = New String(reader.ReadChars(Length))
        Return Val(cad)
    End Function

    ''' <summary>
    ''' Reads a raw 8-byte double, not the text numbers the records hold.
    ''' </summary>
    Private Function ReadDouble() As Double
        Return reader.ReadDouble
    End Function

    Private Sub WriteDouble(ByVal Valor As Double)
        writer.Write(Valor)
    End Sub

    ''' <summary>
    ''' By default this reads 4 little-endian bytes, which is how ReadHeader gets the record count.
    ''' Any error gives 0.
    ''' </summary>
    Private Function ReadLong(Optional ByVal BigEndian As Boolean = False, Optional ByVal Rewind As Boolean = False) As Integer
        Dim udtRead As LeeLong
        Try
            ReadLong = 0
            If BigEndian Then
                If Rewind Then stream.Position = 0
                ' Bit1 sits at offset 3 of LeeLong, so the first byte read becomes the most
                ' significant. Bytes 00 00 01 02 give 258.
                udtRead.Bit1 = reader.ReadByte
                udtRead.Bit2 = reader.ReadByte
                udtRead.Bit3 = reader.ReadByte
                udtRead.Bit4 = reader.ReadByte
                ReadLong = udtRead.Entero
            Else
                ReadLong = reader.ReadInt32
            End If
        Catch ex As Exception
            ReadLong = 0
        End Try
    End Function


    ''' <summary>
    ''' The default path writes 4 little-endian bytes, as WriteHeader does for the record count.
    ''' Errors are only passed to ShowDebug.
    ''' </summary>
    Private Sub WriteLong(ByVal Valor As Integer, Optional ByVal BigEndian As Boolean = False, Optional ByVal Rewind As Boolean = False)
        Dim i As Integer, cociente As Integer, resto As Integer, bytTmp() As Byte
        Try
            ReDim bytTmp(4)
            If BigEndian Then
                cociente = Valor
                ' Splits the value from the low byte up. For 258: CInt(258/256)=1, so the
                ' remainder is 258-256=2 into bytTmp(3); then 1 into bytTmp(2) and 0 into the
                ' others. Bytes go out from bytTmp(0) first, as 00 00 01 02.
                For i = 3 To 0 Step -1
                    resto = CInt(cociente / 256)
                    resto = resto * 256
                    If resto > cociente Then resto = resto - 256
                    bytTmp(i) = cociente - resto
                    cociente = CInt(resto / 256)
                Next

                'grabamos en BigEndian,
                'primero el Byte con ponderación menor
                If Rewind Then
                    stream.Position = 0
                    writer.Write(bytTmp(0))
                Else
                    writer.Write(bytTmp(0))
                End If

                For i = 1 To 3
                    writer.Write(bytTmp(i))
                Next
            Else
                writer.Write(Valor)
            End If
        Catch ex As Exception
            ShowDebug("WriteLong: Error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The default path reads 2 little-endian bytes, which ReadHeader uses for the header and
    ''' record lengths. Errors give 0.
    ''' </summary>
    Private Function ReadInt(Optional ByVal BigEndian As Boolean = False, Optional ByVal Rewind As Boolean = False) As Short
        Dim udtRead As LeeLong
        Try
            ReadInt = 0
            If BigEndian Then
                If Rewind Then stream.Position = 0
                udtRead.Bit1 = reader.ReadByte
                udtRead.Bit2 = reader.ReadByte
                ReadInt = udtRead.Entero
            Else
                ReadInt = reader.ReadInt16
            End If
        Catch ex As Exception
            ReadInt = 0
        End Try
    End Function

    ''' <summary>
    ''' The default path writes 2 little-endian bytes.
    ''' </summary>
    Private Sub WriteInt(ByVal Valor As Short, Optional ByVal BigEndian As Boolean = False, Optional ByVal Rewind As Boolean = False)
        Dim i As Integer, cociente As Short, resto As Short, bytTmp(2) As Byte
        If BigEndian Then
            cociente = Valor
            ' For 300: CInt(300/256)=1, so 300-256=44 goes to bytTmp(1) and 1 to bytTmp(0). The
            ' output is 01 2C.
            For i = 1 To 0 Step -1
                resto = CInt(cociente / 256)
                resto = resto * 256
                If resto > cociente Then resto = resto - 256
                bytTmp(i) = cociente - resto
                cociente = resto / 256
            Next

            If Rewind Then
                stream.Position = 0
                writer.Write(bytTmp(0))
            Else
                writer.Write(bytTmp(0))
            End If
            writer.Write(bytTmp(1))
        Else
            writer.Write(Valor)
        End If
    End Sub

    ''' <summary>
    ''' Explicit layout places the four bytes over Entero. On a little-endian host, Bit4 at offset 0
    ''' is the least significant byte and Bit1 at offset 3 the most significant.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Private Structure LeeLong
        <FieldOffset(0)> Public Bit4 As Byte
        <FieldOffset(1)> Public Bit3 As Byte
        <FieldOffset(2)> Public Bit2 As Byte
        <FieldOffset(3)> Public Bit1 As Byte
        <FieldOffset(0)> Public Entero As Integer
    End Structure

#End Region

End Class
