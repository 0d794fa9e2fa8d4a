' Builds zip archives in memory, or reads them from a file or stream, using System.IO.Compression.
' The class holds one ZipArchive and the stream under it. The parameterless constructor opens the
' archive in Create mode, and the Add* methods write entries into it. The other constructors open
' it in Read mode for the List* and Unzip* methods. WriteZipStream closes the archive to finish it
' and hands back the rewound memory stream, and WriteZipFile copies that stream to disk. Dispose
' releases both the archive and the stream.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.IO.Compression


Public Class ZipUtilsNET
    Implements IDisposable

    ''' <summary>
    ''' The archive is open in Create or Read mode depending on the constructor, which decides
    ''' whether the Add* or the Unzip* methods can work.
    ''' </summary>
    Private mvarZipArchive As ZipArchive
    ''' <summary>
    ''' The stream under the archive. Dispose disposes it even when a caller supplied it.
    ''' </summary>
    Private mvarStream As System.IO.Stream
    Private disposedValue As Boolean = False

    Public Sub New()
        mvarStream = New System.IO.MemoryStream()
        ' leaveOpen True keeps the MemoryStream usable after WriteZipStream disposes the archive
        ' to finish it.
        mvarZipArchive = New System.IO.Compression.ZipArchive(mvarStream, System.IO.Compression.ZipArchiveMode.Create, True)
    End Sub

    Public Sub New(Fichero As String)
        mvarStream = New System.IO.FileStream(Fichero, FileMode.Open, FileAccess.Read)
        ' Without leaveOpen, disposing the archive also closes this read-only FileStream.
        mvarZipArchive = New System.IO.Compression.ZipArchive(mvarStream, System.IO.Compression.ZipArchiveMode.Read)
    End Sub

    Public Sub New(Stream As System.IO.Stream)
        mvarStream = Stream
        mvarZipArchive = New System.IO.Compression.ZipArchive(mvarStream, System.IO.Compression.ZipArchiveMode.Read)
    End Sub

    ''' <summary>
    ''' Entries with an empty Name are directory entries whose FullName ends in a slash. For
    ''' example, "docs/" goes to ListDirectories and "docs/a.txt" goes to ListFiles.
    ''' </summary>
    Public Function ListFiles() As List(Of String)
        Dim mvarResult As New List(Of String)
        For Each archivo As ZipArchiveEntry In mvarZipArchive.Entries
            If archivo.Name <> "" Then mvarResult.Add(archivo.FullName)
        Next
        Return mvarResult
    End Function
    Public Function ListDirectories() As List(Of String)
        Dim mvarResult As New List(Of String)
        For Each archivo As ZipArchiveEntry In mvarZipArchive.Entries
            If archivo.Name = "" Then mvarResult.Add(archivo.FullName)
        Next
        Return mvarResult
    End Function
    ''' <summary>
    ''' An empty FullName returns the first entry's stream. Otherwise the FullName must match
    ''' exactly and with the same case. Returns Nothing when no entry matches.
    ''' </summary>
    Public Function UnzipFileStream(Optional ByVal FullName As String = "") As System.IO.Stream
        For Each archivo As ZipArchiveEntry In mvarZipArchive.Entries
            If FullName = "" Or archivo.FullName = FullName Then Return archivo.Open
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The array is declared with upper bound Length - 1, so 10 bytes give indices 0 to 9. An empty
    ''' entry gives bound -1, which makes a zero-length array. A name that matches nothing makes
    ''' CopyTo throw on the Nothing stream.
    ''' </summary>
    Public Function UnzipFileBytes(Optional ByVal FullName As String = "") As Byte()
        Dim result As New MemoryStream
        Using mvarStream As System.IO.Stream = UnzipFileStream(FullName)
            mvarStream.CopyTo(result)
        End Using
        result.Position = 0
        Dim mvarResult(CInt(result.Length - 1)) As Byte
        result.Read(mvarResult, 0, CInt(result.Length))
        result.Close()
        result.Dispose()
        Return mvarResult
    End Function

    ''' <summary>
    ''' Creates or overwrites destinationPath from the first matching entry only. Exceptions are
    ''' swallowed after the output stream is disposed, so the caller gets no error.
    ''' </summary>
    Public Sub UnzipFile(destinationPath As String, Optional ByVal FullName As String = "")
        Dim mvarStream As System.IO.Stream
        Try
            For Each archivo As ZipArchiveEntry In mvarZipArchive.Entries
                If FullName = "" Or archivo.FullName = FullName Then
                    mvarStream = New System.IO.FileStream(destinationPath, FileMode.Create, FileAccess.Write)
                    Using mvarItem As System.IO.Stream = UnzipFileStream(FullName)
                        mvarItem.CopyTo(mvarStream)
                    End Using
                    mvarStream.Close()
                    Exit For
                End If
            Next
        Catch ex As Exception
            If Not mvarStream Is Nothing Then
                mvarStream.Dispose()
                mvarStream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A separator is appended to both sides, so the base itself passes while a sibling with the
    ''' same prefix fails. For example, with base "C:\out", "C:\out\a.txt\" passes and "C:\outx\a\"
    ''' fails. An empty base means the current directory.
    ''' </summary>
    Private Function IsInsideDirectory(baseDirectory As String, fullPath As String) As Boolean
        Dim mvarBase As String = System.IO.Path.GetFullPath(If(baseDirectory = "", ".", baseDirectory))
        Dim mvarSep As String = System.IO.Path.DirectorySeparatorChar.ToString()
        If Not mvarBase.EndsWith(mvarSep) Then mvarBase &= mvarSep
        Return (fullPath & mvarSep).StartsWith(mvarBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Each entry path is resolved to a full path and skipped if it falls outside
    ''' destinationDirectory. Directory entries become folders. File entries get the dirName folder
    ''' created if it is missing, then go through UnzipFile by FullName.
    ''' </summary>
    Public Sub UnzipToDirectory(destinationDirectory As String)
        For Each archivo As ZipArchiveEntry In mvarZipArchive.Entries
            If archivo.Name = "" Then
                Dim mvarItem As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(destinationDirectory, archivo.FullName))
                If Not IsInsideDirectory(destinationDirectory, mvarItem) Then Continue For
                My.Computer.FileSystem.CreateDirectory(mvarItem)
            Else
                Dim mvarItem As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(destinationDirectory, archivo.FullName))
                If Not IsInsideDirectory(destinationDirectory, mvarItem) Then Continue For
                Dim mvarDirectory As String = dirName(mvarItem)
                If Not Directory.Exists(mvarDirectory) Then Directory.CreateDirectory(mvarDirectory)
                UnzipFile(mvarItem, archivo.FullName)
            End If
        Next
    End Sub

    Public Sub AddFileBytes(fichero As String, fileBytes As Byte())
        Dim mvarStream As New System.IO.MemoryStream(fileBytes)
        mvarStream.Position = 0
        AddStream(fichero, mvarStream)
    End Sub

    ''' <summary>
    ''' Copies from the stream's current position and leaves the stream open for the caller.
    ''' CreateEntry only works on an archive in Create mode.
    ''' </summary>
    Public Sub AddStream(fichero As String, Stream As System.IO.Stream)
        Dim zipDoc As ZipArchiveEntry = mvarZipArchive.CreateEntry(fichero)
        Using zipStream As Stream = zipDoc.Open()
            Stream.CopyTo(zipStream)
        End Using
    End Sub

    ''' <summary>
    ''' Removes RelativePath plus one separator from the front by length without checking that it
    ''' matches. With "C:\data", posi is 8, so "C:\data\a\x.txt" (15 characters) becomes "a\x.txt".
    ''' </summary>
    Public Sub AddFile(fichero As String, RelativePath As String)
        Dim mvarStream As New System.IO.FileStream(fichero, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        If RelativePath <> "" Then
            Dim posi As Integer = RelativePath.Length
            If Right(RelativePath, 1) <> "\" Then posi += 1
            fichero = Right(fichero, fichero.Length - posi)
        End If
        AddStream(fichero, mvarStream)
        mvarStream.Close()
        mvarStream.Dispose()
    End Sub

    ''' <summary>
    ''' A trailing "\" is added first. If Directorio equals RelativePath, the trimmed name is "" and
    ''' no directory entry is made. In recursive mode, files are added before subdirectories, all
    ''' trimmed against the same RelativePath.
    ''' </summary>
    Public Sub AddDirectory(Directorio As String, RelativePath As String, Optional ByVal Recursivo As Boolean = False)
        If Right(Directorio, 1) <> "\" Then Directorio += "\"
        Dim mvarNombre As String = Directorio
        If RelativePath <> "" Then
            Dim posi As Integer = RelativePath.Length
            If Right(RelativePath, 1) <> "\" Then posi += 1
            mvarNombre = Right(mvarNombre, mvarNombre.Length - posi)
        End If
        If mvarNombre <> "" Then
            Dim zipDir As ZipArchiveEntry = mvarZipArchive.CreateEntry(mvarNombre, CompressionLevel.NoCompression)
        End If
        If Recursivo Then
            For Each mvarNameFile As String In My.Computer.FileSystem.GetFiles(Directorio)
                Dim mvarFile As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(Directorio, mvarNameFile))
                AddFile(mvarFile, RelativePath)
            Next
            For Each mvarNameDir As String In My.Computer.FileSystem.GetDirectories(Directorio)
                Dim mvarDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(Directorio, mvarNameDir))
                AddDirectory(mvarDir, RelativePath, True)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Requires at least one path. dir shrinks until every path starts with it. "C:\data\a\x.txt" and
    ''' "C:\data\b\y.txt" start from "C:\data\a", end at "C:\data", and are stored as "a\x.txt" and
    ''' "b\y.txt". A dir of 5 characters or fewer means full paths are stored.
    ''' </summary>
    Public Sub AddFiles(fichero As String())
        Dim dir As String = IO.Path.GetDirectoryName(fichero(0))
        For Each f As String In fichero
            If dir.Length > 5 Then
                ' The match ignores case and requires f to start with dir followed by a
                ' separator.
                Do While Not f.StartsWith(dir & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
                    dir = IO.Path.GetDirectoryName(dir)
                    If dir.Length <= 5 Then Exit Do
                Loop
            End If
        Next
        ' An empty dir makes AddFile keep each full path as the entry name.
        If dir.Length <= 5 Then dir = ""
        For Each item As String In fichero
            AddFile(item, dir)
        Next
    End Sub
    ''' <summary>
    ''' Disposing the archive writes out the finished zip, and no more entries can be added
    ''' afterwards. The stream survives only because the parameterless constructor set leaveOpen.
    ''' </summary>
    Public Function WriteZipStream() As System.IO.Stream
        mvarZipArchive.Dispose()
        mvarStream.Position = 0
        Return mvarStream
    End Function
    ''' <summary>
    ''' Returns False when the parent folder is missing, when the file exists and SobreEscribir is
    ''' False, or on any exception. A bare file name has an empty directory, which fails the Exists
    ''' check.
    ''' </summary>
    Public Function WriteZipFile(FilePath As String, Optional SobreEscribir As Boolean = True) As Boolean
        Try
            If Not Directory.Exists(Path.GetDirectoryName(FilePath)) Then
                Return False
            End If
            If File.Exists(FilePath) Then
                If SobreEscribir Then
                    File.Delete(FilePath)
                Else
                    Return False
                End If
            End If
            Using result As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Me.WriteZipStream.CopyTo(result)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeated calls do nothing. The archive is disposed before the stream
        ' it writes to.
        If Not Me.disposedValue Then
            If Not mvarZipArchive Is Nothing Then mvarZipArchive.Dispose()
            If Not mvarStream Is Nothing Then mvarStream.Dispose()
            Me.disposedValue = True
        End If
    End Sub

    ' Este código se agrega para implementar correctamente el patrón descartable IDisposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en Dispose(disposing As Boolean).
        Dispose(True)
    End Sub

#End Region

End Class
