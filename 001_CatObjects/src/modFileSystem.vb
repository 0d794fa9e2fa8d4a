' Wraps file, folder, temp-path, download and shell-opening tasks for the rest of the program,
' with Win32 entry points declared where the framework is not used. Path text is split by scanning
' characters backwards from the end (dirName, FileName, Basename, GetExtension), and those helpers
' feed copying, deleting, folder creation and the Dir pair at the bottom. That Dir pair shares
' module-level lists: Dir(PathName, Attributes) fills a list and returns its first name, then each
' parameterless Dir call returns the next, so the two-argument call must come first. Downloads go
' through DownloadDataBytes, which tries ProcesaHTTP, then a file download into the folder from
' GetDirTemp, then the URL cache through DescargaFicheroIE. GetDirTemp and DirTempWindows keep
' Static caches between calls.
Option Explicit On

Imports CatObjects.modDXF
Imports CatObjects.Collection


Public Module modFileSystem

    ''' <summary>
    ''' Fields are declared in the order of the Win32 structure that the matching declared function
    ''' takes, so reordering them changes what the API reads.
    ''' </summary>
    Private Structure BROWSEINFO
        Dim hOwner As Integer
        Dim pidlRoot As Integer
        Dim pszDisplayName As String
        Dim lpszTitle As String
        Dim ulFlags As Integer
        Dim lpfn As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure

    Private Structure SHFILEOPSTRUCT
        Dim hwnd As Integer
        Dim wFunc As Integer
        Dim pFrom As String
        Dim Pto As String
        Dim fFlags As Integer
        Dim fAborted As Boolean
        Dim hNameMaps As Integer
        Dim sProgress As String
    End Structure


    Private Structure SHITEMID
        Private cb As Integer
        Private abID As Byte
    End Structure

    Private Structure NETRESOURCE
        Private dwScope As Integer
        Private dwType As Integer
        Private dwDisplayType As Integer
        Private dwUsage As Integer
        Private pLocalName As String
        Private pRemoteName As String
        Private pComment As String
        Private pProvider As String
    End Structure

    Private Structure OSVERSIONINFO
        Private dwOSVersionInfoSize As Integer
        Private dwMajorVersion As Integer
        Private dwMinorVersion As Integer
        Private dwBuildNumber As Integer
        Private dwPlatformId As Integer
        Private szCSDVersion As String
    End Structure

    Private Structure ITEMIDLIST
        Private mkid As SHITEMID
    End Structure

    ''' <summary>
    ''' FO_ values are the operation code for SHFILEOPSTRUCT.wFunc; the FOF_ values are bit flags
    ''' meant to be combined with Or into fFlags.
    ''' </summary>
    Const FO_MOVE = &H1
    Const FO_COPY = &H2
    Const FO_DELETE = &H3
    Const FO_RENAME = &H4
    Const FOF_ALLOWUNDO = &H40
    Const FOF_SILENT = &H4 ' don't display progress UI (confirm prompts may be displayed still) '
    Const FOF_NOCONFIRMATION = &H10 ' respond "yes to all" to any confirm dialog '
    Const FOF_RENAMEONCOLLISION = &H8 ' give the file being operated on a new name (depends on operation) in a collision '

    ''' <summary>
    ''' Passed as the literal 1 in hayConexiónInternet's call to InternetCheckConnection.
    ''' </summary>
    Const FLAG_ICC_FORCE_CONNECTION As Integer = &H1
    ''' <summary>
    ''' Length of the string buffers that DescargaFicheroIE and GetProgramaAsociado hand to the ANSI
    ''' APIs, which write a null-terminated path into them.
    ''' </summary>
    Const MAX_PATH As Integer = 260
    ''' <summary>
    ''' Folder identifiers for SHGetSpecialFolderPath; getDirEspecialSO maps four Spanish folder
    ''' names onto the APPDATA, PERSONAL, COMMON_DOCUMENTS and PROGRAM_FILES values, and
    ''' GetSendtoFiles uses SENDTO.
    ''' </summary>
    Const CSIDL_SENDTO As Integer = &H9
    Const CSIDL_APPDATA As Integer = &H1A
    Const CSIDL_PERSONAL As Integer = &H5
    Const CSIDL_COMMON_DOCUMENTS As Integer = &H2E
    Const CSIDL_PROGRAM_FILES As Integer = &H26
    Const NOERROR As Integer = 0

    ' Browsing for directory.
    Const BIF_RETURNONLYFSDIRS As Integer = &H1
    Const BIF_DONTGOBELOWDOMAIN As Integer = &H2
    Const BIF_STATUSTEXT As Integer = &H4
    Const BIF_RETURNFSANCESTORS As Integer = &H8
    Const BIF_BROWSEFORCOMPUTER As Integer = &H1000
    Const BIF_BROWSEFORPRINTER As Integer = &H2000

    Const RESOURCETYPE_DISK As Integer = 1
    ''' <summary>
    ''' Return codes of FindExecutable; GetProgramaAsociado treats these, and any value under
    ''' ERROR_FILE_SUCCESS (32), as failure.
    ''' </summary>
    Const ERROR_FILE_NO_ASSOCIATION As Long = 31&
    Const ERROR_FILE_NOT_FOUND As Long = 2&
    Const ERROR_PATH_NOT_FOUND As Long = 3&
    Const ERROR_FILE_SUCCESS As Long = 32&
    Const ERROR_BAD_FORMAT As Long = 11&


    ''' <summary>
    ''' HRESULT values; only S_OK is compared, against the result of URLDownloadToCacheFile in
    ''' DescargaFicheroIE.
    ''' </summary>
    Const E_FAIL As Integer = -2147467259
    Const E_OUTOFMEMORY As Integer = -2147024882
    Const S_OK As Integer = 0
    Const ERROR_SUCCESS As Long = 0&
    Const BINDF_GETNEWESTVERSION As Long = &H10
    Const INTERNET_FLAG_RELOAD As Long = &H80000000


    ''' <summary>
    ''' All string-taking entry points use the ANSI "A" variants, so strings are marshalled as ANSI;
    ''' callers pre-fill output strings with spaces to give the API room and cut the result at the
    ''' first null character.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetEnvironmentStrings Lib "shell32.dll" Alias "GetEnvironmentStringsA" (ByVal szEnvVar As String) As String
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function SHFileOperation Lib "shell32.dll" Alias "SHFileOperationA" (ByVal lpFileOp As SHFILEOPSTRUCT) As Integer
    Private Declare Function InternetCheckConnection Lib "wininet.dll" Alias "InternetCheckConnectionA" (ByVal lpszUrl As String, ByVal dwFlags As Integer, ByVal dwReserved As Integer) As Integer

    Private Declare Function SHGetPathFromIDList Lib "shell32.dll" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    Private Declare Function SHGetSpecialFolderLocation Lib "shell32.dll" (ByVal hwndOwner As Integer, ByVal nFolder As Integer, ByVal pidl As ITEMIDLIST) As Integer
    Private Declare Function SHGetSpecialFolderPath Lib "shell32.dll" Alias "SHGetSpecialFolderPathA" (ByVal hwndOwner As Integer, ByVal lpszPath As String, ByVal nFolder As Integer, ByVal fCreate As Integer) As Integer


    Private Declare Function SHBrowseForFolder Lib "shell32.dll" Alias "SHBrowseForFolderA" (ByVal lpBrowseInfo As BROWSEINFO) As Integer


    'Estos API se usan presuntamente para conectar con una ruta
    Private Declare Function WNetAddConnection2 Lib "mpr.dll" Alias "WNetAddConnection2A" (ByVal lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    Private Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFO) As Integer

    Private Declare Function FindExecutable Lib "shell32" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal sResult As String) As Long

    Private Declare Function URLDownloadToCacheFile Lib "urlmon" Alias "URLDownloadToCacheFileA" (ByVal lpUnkcaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwBufLength As Integer, ByVal dwReserved As Integer, ByVal IBindStatusCallback As Integer) As Integer
    Private Declare Function URLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" (ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer


    ''' <summary>
    ''' Envia los ficheros indicados por parámetro a la papelera de reciclaje
    ''' </summary>
    ''' <param name="vntFileName">Lista de rutas de los ficheros que se quieren enviar.</param>
    ''' <returns>Integer. -1 si se produce un error.0 en caso de que sea correcto.</returns>
    ''' <remarks>La utilidad SDELETE (Secure Delete), encontrada en el sitio de  
    ''' Microsoft, http://technet.microsoft.com/en-us/sysinternals/bb897443.aspx ) se puede usar para sobreescribir los ficheros 
    ''' en lugar de borrarlos cuando se ejecuta el DeleteFiles 
    ''' </remarks>
    Public Function EnviarPapelera(ByVal ParamArray vntFileName() As Object) As Integer
        Try
            Dim i As Integer
            ' Arguments that are not existing files are skipped without notice; the first
            ' exception leaves the loop and returns -1, with files before it already in the
            ' recycle bin. When the loop ends normally the function falls off its end and returns
            ' 0, the Integer default.
            For i = modCadenas.LBound(vntFileName, 0) To modCadenas.UBound(vntFileName, 0)

                If IO.File.Exists(vntFileName(i)) Then
                    ' UIOption.OnlyErrorDialogs keeps the progress and confirmation dialogs
                    ' hidden, so a dialog appears only if the deletion fails.
                    My.Computer.FileSystem.DeleteFile(vntFileName(i), Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                End If
            Next
        Catch ex As Exception
            Return -1
        End Try
    End Function


    Public Function getDirEspecialSO(idWnd As Integer, NombreDir As String) As String
        On Error GoTo ErrorHandler

        Dim wFolder As Integer
        ' Names are compared exactly and case-sensitively; a name matching none of the four leaves
        ' wFolder at 0, and that 0 goes to the API unchanged.
        If NombreDir = "Datos de Programa" Then wFolder = CSIDL_APPDATA
        If NombreDir = "Mis Documentos" Then wFolder = CSIDL_PERSONAL
        If NombreDir = "Documentos Compartidos" Then wFolder = CSIDL_COMMON_DOCUMENTS
        If NombreDir = "Archivos de Programa" Then wFolder = CSIDL_PROGRAM_FILES

        ' 261 spaces is MAX_PATH plus one, the room the API needs to write a path and its
        ' terminating null.
        Dim sPath As String = StrDup(261, " ")
        SHGetSpecialFolderPath(idWnd, sPath, wFolder, 0)
        ' The API writes a null after the path; InStr finds it and Left keeps the text before it.
        ' If no null is found InStr gives 0, Left gets -1 and raises, which jumps to ErrorHandler
        ' and the function returns Nothing.
        sPath = Left(sPath, InStr(sPath, Convert.ToChar(0), General.CompareMethod.Binary) - 1)
        Return (sPath)
ErrorHandler:
        ShowError("Error en la llamada a modFileSystem.getDirEspecialSO", Nothing, False)
    End Function


    Public Function AseguraConexionRed(ByVal Path As String) As Boolean
        ' Path is not looked at; every caller gets True.
        Return True    'Las conexiones se desactivan aquí, se hacen desde General
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object holding a String.
    ''' </summary>
    Public Function GetPCUser()
        On Error GoTo ErrorHandler
        Dim UserName As String
        Dim retval As Integer, nSize As Integer

        UserName = Space(255)
        nSize = Len(UserName)
        ' nSize goes ByRef, so the API overwrites it with the length it wrote, and that count
        ' decides how much of the buffer is returned below.
        retval = GetUserName(UserName, nSize)

        If nSize > 0 Then
            GetPCUser = Left(UserName, nSize)
        Else
            ' A failed lookup, and any error below, give ten spaces instead of an empty string, so
            ' callers can't test the result against "".
            GetPCUser = Space(10)
        End If
        Exit Function
ErrorHandler:
        GetPCUser = Space(10)
    End Function

    ''' <summary>
    ''' Returns the text before the last backslash or slash, or "" when there is none.
    ''' "C:\a\b.txt" gives "C:\a", and "C:\b.txt" gives "C:" with no trailing backslash, so
    ''' callers append "\" themselves.
    ''' </summary>
    Public Function dirName(ByVal FullFile As String) As String

        Dim i As Integer
        Dim comp As Boolean
        Dim letra As String
        Dim index As Integer

        i = Len(FullFile)
        If i = 0 Then
            dirName = ""
            Exit Function
        End If
        comp = False
        index = 0
        ' Starting one past the length lets the first pass of the loop, which decrements first,
        ' read the last character.
        i = i + 1

        While Not comp
            i = i - 1
            If i = 0 Then
                dirName = ""
                Exit Function
            End If
            letra = Mid(FullFile, i, 1)
            If letra = "." Then
                If index = 0 Then
                    index = i
                End If
            ElseIf letra = "\" Or letra = "/" Then
                comp = True
            Else
                ' Reaching the first character without seeing a separator means the text has no
                ' folder part, so "" comes back; a lone "\" at position 1 is found as a separator
                ' instead and yields "".
                If i = 1 Then
                    dirName = ""
                    Exit Function
                End If
            End If
        End While

        ' Keeps everything before the separator at i; for "C:\a\b.txt" the separator is at 5, so
        ' Left(…, 4) gives "C:\a".
        dirName = Left(FullFile, i - 1)

        If Mid(dirName, i - 1, 1) = "\" Then
            dirName = Left(FullFile, i - 2)
        End If

    End Function

    ''' <summary>
    ''' Returns the text after the last backslash or slash, or the whole input when there is none.
    ''' The last character is never examined, so "C:\a\" gives "a\"; Dir checks for a trailing
    ''' backslash before calling this.
    ''' </summary>
    Public Function FileName(ByVal FullFile As String) As String

        Dim i As Integer
        Dim comp As Boolean
        Dim letra As String
        Dim index As Integer
        Dim fil As String

        letra = ""
        i = Len(FullFile)
        If i = 0 Then
            FileName = ""
        Else
            comp = False
            index = 0
            While Not comp
                ' Decrementing before reading starts the scan at Len - 1, which is why the last
                ' character is skipped, as the summary notes.
                i = i - 1
                letra = Mid(FullFile, i, 1)
                If letra = "." Then
                    If index = 0 Then
                        index = i
                    End If
                ElseIf letra = "\" Or letra = "/" Or i = 1 Then
                    comp = True
                End If
            End While
            fil = Left(FullFile, i - 1)
            If letra = "\" Or letra = "/" Then
                ' Takes the Len - i characters after the separator: "C:\a\b.txt" has its last "\"
                ' at 5, so Mid(…, 6, 5) gives "b.txt".
                FileName = Mid(FullFile, i + 1, Len(FullFile) - i)
            Else
                FileName = FullFile
            End If
        End If

    End Function

    Public Function NoExten(ByVal FullFile As String) As String
        ' Delegates to Basename, so the folder part is kept and only the last extension goes.
        NoExten = Basename(FullFile)
    End Function

    ''' <summary>
    ''' Drops the last extension and keeps the folder: "C:\d\f.tar.gz" gives "C:\d\f.tar". A dot
    ''' before the last "\", "/" or ":" does not count.
    ''' </summary>
    Public Function Basename(ByVal FullFile As String) As String

        Dim i As Integer
        Dim letra As String

        i = Len(FullFile)
        If i = 0 Then
            Basename = ""
            Exit Function
        End If

        ' The scan starts at Len - 1, so a dot as the very last character is not seen: "a." comes
        ' back unchanged.
        While i > 1
            i = i - 1
            letra = Mid(FullFile, i, 1)
            If letra = "." Then
                ' Keeps the text before the dot: in "C:\d\f.tar.gz" (13 characters) the last dot
                ' is at 11, so Left(…, 10) gives "C:\d\f.tar".
                Basename = Left(FullFile, i - 1)
                Exit Function
            ElseIf letra = "\" Or letra = "/" Or letra = ":" Then
                Basename = FullFile
                Exit Function
            End If
        End While

        Basename = FullFile

    End Function

    Public Function GetExtension(ByVal FullFile As String) As String

        Dim i As Integer
        Dim letra As String

        i = Len(FullFile)
        If i = 0 Then
            GetExtension = ""
            Exit Function
        End If

        ' Same backward scan as Basename, but returns the part after the last dot without the dot.
        While i > 1
            i = i - 1
            letra = Mid(FullFile, i, 1)
            If letra = "." Then
                ' For "C:\d\f.tar.gz" the dot is at 11, so Right(…, 13 - 11) gives "gz".
                GetExtension = Right(FullFile, Len(FullFile) - i)
                Exit Function
            ElseIf letra = "\" Or letra = "/" Or letra = ":" Then
                GetExtension = ""
                Exit Function
            End If
        End While

        GetExtension = ""

    End Function

    Public Sub CopiaDirectorio(ByVal dirOrigen As String, ByVal dirDestino As String, ByRef motivo As String, Optional ByVal CrearDirectorio As Boolean = False, Optional ByVal SobreescribirFich As Boolean = False)
        Try
            ' Without CrearDirectorio the target folder must already exist, or the first copy
            ' raises and the catch below fills motivo.
            If CrearDirectorio Then IO.Directory.CreateDirectory(dirDestino)
            ' Only files directly in dirOrigen are copied; subfolders and their contents are not.
            ' A failure part way leaves the files before it already copied, and motivo becomes ""
            ' only when every copy succeeds.
            For Each fichero As String In IO.Directory.GetFiles(dirOrigen)
                ' With SobreescribirFich False an existing target file raises, which stops the
                ' loop and puts the exception message into motivo.
                IO.File.Copy(fichero, dirDestino & "\" & FileName(fichero), SobreescribirFich)
            Next
            motivo = ""
        Catch ex As Exception
            If TypeOf ex Is IO.DirectoryNotFoundException Then
                motivo = "No se ha encontrado el directorio " & dirOrigen
            Else
                motivo = ex.Message
            End If
        End Try

    End Sub

    Public Function CortarString(ByVal Cadena As String, ByVal Ncaracteres As Integer) As String
        Dim nombreFichero As String
        Dim Directorio As String
        Dim pos As Integer
        Dim i As Integer

        CortarString = ""

        If Len(Cadena) > Ncaracteres Then
            nombreFichero = FileName(Cadena)
            Cadena = Left(Cadena, Len(Cadena) - Len(nombreFichero))
            pos = InStr(1, Cadena, "\", General.CompareMethod.Binary)
            If pos > 0 Then
                Directorio = Left(Cadena, pos)
                Cadena = Right(Cadena, Len(Cadena) - Len(Directorio))
            Else
                Directorio = ""
            End If
            ' When the first folder, the dots and the file name already use the whole budget, the
            ' middle part is dropped and the result is longer than Ncaracteres.
            Ncaracteres = Ncaracteres - Len(nombreFichero) - Len(Directorio) - 3
            If Ncaracteres > 0 Then
                CortarString = Directorio & "..." & Right(Cadena, Ncaracteres) & nombreFichero
            Else
                CortarString = Directorio & "..." & nombreFichero
            End If
        Else
            CortarString = Cadena
        End If
    End Function

    Public Function BorraFichero(ByVal FileViejo As String, Optional ByRef Motivo As String = "") As Boolean
        Dim a As String

        Try
            ' The file-name part is used as a search pattern, so FileViejo may hold wildcards and
            ' every match is deleted; a missing folder raises and returns False through the outer
            ' catch.
            Dim aa As String() = IO.Directory.GetFiles(dirName(FileViejo), FileName(FileViejo))
            If aa.Length = 0 Then
                ' Nothing matching counts as success: there is nothing left to delete.
                Return True
            End If
            For Each a In aa
                FileViejo = a
                Try
                    IO.File.Delete(FileViejo)
                    ' The result is set True by any successful delete and never reset, so it stays
                    ' False only when no match could be deleted.
                    BorraFichero = True
                Catch exUnauthorized As Exception
                    ' The attributes must equal ReadOnly plus Archive exactly; a read-only file
                    ' with any other attribute, such as Hidden, is not retried. An exception from
                    ' GetAttributes here reaches the outer catch and returns False even after
                    ' earlier matches were deleted.
                    If IO.File.GetAttributes(FileViejo) = (IO.FileAttributes.ReadOnly Or IO.FileAttributes.Archive) Then
                        IO.File.SetAttributes(FileViejo, IO.FileAttributes.Normal)
                        Try
                            IO.File.Delete(FileViejo)
                            BorraFichero = True
                        Catch exUnauthorized2 As Exception
                            Motivo = exUnauthorized2.Message
                        End Try
                    End If

                    ' Runs after the retry as well, so Motivo ends up holding the first failure's
                    ' message even when the retry also failed or succeeded.
                    Motivo = exUnauthorized.Message
                End Try
            Next
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function MueveFichero(ByVal FileViejo As String, ByVal FileNuevo As String, Optional ByVal RenameOnCollision As Boolean = False, Optional ByVal noPreguntar As Boolean = False) As Boolean
        Try
            ' noPreguntar overwrites an existing target without asking and takes precedence over
            ' RenameOnCollision.
            If noPreguntar Then
                My.Computer.FileSystem.MoveFile(FileViejo, FileNuevo, True)
            Else
                If RenameOnCollision Then
                    Try
                        My.Computer.FileSystem.MoveFile(FileViejo, FileNuevo, False)
                    Catch RenameEx As System.IO.IOException
                        Dim MySaveFileDialog As New SaveFileDialog()
                        MySaveFileDialog.FileName = FileNuevo
                        If MySaveFileDialog.ShowDialog() <> DialogResult.OK Then Return False
                        FileNuevo = MySaveFileDialog.FileName
                        My.Computer.FileSystem.MoveFile(FileViejo, FileNuevo, True)
                    Catch ex As Exception
                        Return False
                    End Try
                Else
                    ' With neither option File.Move is used, which raises when FileNuevo exists,
                    ' and the outer catch turns that into False.
                    System.IO.File.Move(FileViejo, FileNuevo)
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    Public Function GetSendtoFiles() As CatObjects.Collection
        'Devuelve los ficheros del directorio "Enviar a..." (interfaz CSIDL_SENDTO)

        Dim qPath As String
        Dim FileNow2 As String
        Dim GetPath As Integer
        Dim FileEncontrado As CatObjects.Collection

        FileEncontrado = New CatObjects.Collection
        qPath = Space(261)
        ' SHGetSpecialFolderPath returns nonzero on success; the result is compared with 1, and on
        ' failure an empty collection comes back.
        GetPath = SHGetSpecialFolderPath(0, qPath, CSIDL_SENDTO, 0)
        If GetPath = 1 Then
            qPath = Left(qPath, InStr(1, qPath, Convert.ToChar(0), General.CompareMethod.Binary) - 1)
            ' This calls the module's own Dir below, not the VB runtime one; with the default
            ' Normal attribute it lists files only, and each name returned has no folder part, so
            ' the folder is put back in front.
            FileNow2 = Dir(qPath & "\*.*")
            Do While FileNow2 <> ""
                If FileNow2 <> "." And FileNow2 <> ".." Then
                    Call FileEncontrado.Add(qPath & "\" & FileNow2, "", "")
                    Console.WriteLine(qPath & "\" & FileNow2)
                End If
                FileNow2 = Dir()
            Loop
        End If
        Return FileEncontrado

    End Function

    Public Function GetDirTemp() As String
        Static m_dirTemp As String
        Dim r As String
        Dim DirTemporal As String

        ' The folder comes from G_DirectorioTemporal when set, else from the DirectorioTemporal
        ' entry read with GetSetting; environment variables in it are expanded before use.
        DirTemporal = G_DirectorioTemporal
        If DirTemporal = "" Then
            DirTemporal = GetSetting("Sigca", "Settings", "DirectorioTemporal", "")
        End If

        If DirTemporal <> "" Then
            r = ExpandeVariablesDeEntorno(DirTemporal)
            ' m_dirTemp is Static and holds the last folder that passed the existence check, so
            ' the check and its message run only when the expanded path differs from it. A missing
            ' folder is not cached, so the message reappears on every call until the setting
            ' changes.
            If r <> m_dirTemp Then  'Solo compruebo si el directorio existe la primera vez
                If Not ExisteDirectorio(r) Then
                    MessageBox.Show("El directorio " & DirTemporal & " no existe. El programa usará como directorio temporal el de Windows.")
                    r = DirTempWindows()
                    DirTemporal = ""
                Else
                    m_dirTemp = r
                End If
            End If
        Else
            r = DirTempWindows()
        End If

        ' Callers append file names directly, as DownloadDataBytes does with "image.a", so the
        ' result is made to end in a backslash.
        If Right(r, 1) <> "\" Then r = r & "\"

        Return r
    End Function

    Public Function DirTempWindows() As String
        Static m_keyTemp As Integer
        Static m_dirWindowTemp As String
        Dim t As String

        Try

            ' A Static Integer starts at 0; the fixed marker value written below means
            ' m_dirWindowTemp has been filled, so the framework lookup runs once per process.
            If m_keyTemp = 31416 Then
                t = m_dirWindowTemp
            Else
                t = My.Computer.FileSystem.SpecialDirectories.Temp
                ' A temp path equal to the Windows folder itself is replaced by its Temp
                ' subfolder; the comparison is on upper case, so "c:\windows" matches too.
                If UCase(t) = "C:\WINDOWS" Or UCase(t) = "C:\WINDOWS\" Then t = "C:\Windows\Temp\"
                If Right(t, 1) <> "\" Then t = t & "\"

                m_keyTemp = 31416
                m_dirWindowTemp = t
            End If

        Catch ex As Exception
            ' On an exception t is still unassigned, so Nothing is returned after the error is
            ' shown.
            ShowError("DirTempWindows", ex, True)
        End Try
        Return t
    End Function

    Public Function ExpandeVariablesDeEntorno(ByVal texto As String) As String
        'Sustituye las variables de entorno incluidas en la cadena de entrada.
        ExpandeVariablesDeEntorno = texto
        ' Expands only the first %NAME% pair. For "%TEMP%\x" the first GetFirstWord returns the
        ' text before the first % (here "") and leaves "TEMP%\x", the second returns "TEMP" and
        ' leaves "\x", and the result is the variable's value with "\x" after it.
        If InStr(texto, "%", General.CompareMethod.Binary) = 0 Then Exit Function
        Dim sPart1, var, s1, s2 As String
        s1 = texto
        var = GetFirstWord(s1, "%")
        If InStr(texto, "%", General.CompareMethod.Binary) = 0 Then Exit Function
        s2 = GetFirstWord(s1, "%")
        sPart1 = s1
        ' An undefined or empty variable leaves the original text untouched; any later %…% pairs
        ' in sPart1 stay literal, and because GetFirstWord trims, spaces around the pieces are
        ' lost.
        s2 = Environment.GetEnvironmentVariable(s2)
        If s2 <> "" Then ExpandeVariablesDeEntorno = var & s2 & sPart1
    End Function

    ''' <summary>
    ''' InString is ByRef and is consumed: the function returns the text before the first Caracter
    ''' and leaves in InString only what follows it, so repeated calls walk through a delimited
    ''' string. With no separator the whole string is returned and InString becomes "".
    ''' </summary>
    Private Function GetFirstWord(ByRef InString As String, Optional ByVal Caracter As String = ";", Optional ByVal HacerTrim As Boolean = True) As String

        If HacerTrim Then
            InString = Trim(InString)
        End If
        Dim p As String
        ' InStr gives the 1-based position, so subtracting 1 gives the number of characters before
        ' the separator; 0 means the separator is the first character and an empty word comes
        ' back.
        p = InStr(1, InString, Caracter, General.CompareMethod.Binary) - 1

        If p = 0 Then p = 0
        If p < 0 Then
            GetFirstWord = InString
            InString = ""
        Else
            GetFirstWord = Left$(InString, p)
            ' Removes the word and the separator itself from the front, so the separator may be
            ' several characters long.
            InString = Right(InString, Len(InString) - p - Len(Caracter))
            If HacerTrim Then
                GetFirstWord = Trim(GetFirstWord)
                InString = Trim(InString)
            End If

            If GetFirstWord = Caracter Then GetFirstWord = ""
        End If

    End Function


    ''' <summary>
    ''' Fills Ficheros with the names matching Mascara and Subdirectorios with the names of all
    ''' subfolders, both without folder part and both 1-based: three files give Ficheros an upper
    ''' bound of 3 with entries 1 to 3, and element 0 stays empty. Returns False for a blank start
    ''' folder or any error, since the handler is empty.
    ''' </summary>
    Public Function RecorreDirectorio(ByVal DirectorioInicio As String, ByRef Subdirectorios() As String, ByRef Ficheros() As String, Optional ByVal Mascara As String = "*.*") As Boolean
        Dim FileNow As String
        Dim nFile As Integer
        Dim nEstepFile As Integer
        Dim arrayFile() As String
        Dim DirNow As String
        Dim nDir As Integer
        Dim nEstepDir As Integer
        Dim arrayDir() As String
        Dim i As Integer

        On Error GoTo ErrorHandler

        RecorreDirectorio = False

        If Trim(DirectorioInicio) = "" Then
            Exit Function
        End If

        ' The module's Dir treats a trailing backslash as "list everything", and the file search
        ' needs DirectorioInicio & Mascara to form a valid path.
        If Right(DirectorioInicio, 1) <> "\" Then
            DirectorioInicio = DirectorioInicio & "\"
        End If


        FileNow = Dir(DirectorioInicio & Mascara, General.FileAttribute.Normal)
        nFile = 1
        nEstepFile = 20
        ' The scratch arrays grow by 20 slots whenever the next index would pass the end, and are
        ' copied to exact-size results afterwards.
        ReDim arrayFile(nEstepFile)
        While Len(FileNow) <> 0
            arrayFile(nFile) = FileNow
            nFile = nFile + 1
            If nFile > nEstepFile Then
                nEstepFile = nEstepFile + 20
                ReDim Preserve arrayFile(nEstepFile)
            End If
            FileNow = Dir
        End While
        nFile = nFile - 1

        ' The folder listing passes only DirectorioInicio, ending in a backslash, so Mascara does
        ' not filter subfolders.
        DirNow = Dir(DirectorioInicio, General.FileAttribute.Directory)
        nDir = 1
        nEstepDir = 20
        ReDim arrayDir(nEstepDir)
        While Len(DirNow) > 0
            If DirNow <> "." And DirNow <> ".." Then
                arrayDir(nDir) = DirNow
                nDir = nDir + 1
                If nDir > nEstepDir Then
                    nEstepDir = nEstepDir + 20
                    ReDim Preserve arrayDir(nEstepDir)
                End If
            End If
            DirNow = Dir()
        End While
        nDir = nDir - 1
        ' ReDim gives nDir + 1 slots, and an empty folder yields an upper bound of 0 with nothing
        ' in it.
        ReDim Subdirectorios(nDir)
        For i = 1 To nDir
            Subdirectorios(i) = arrayDir(i)
        Next

        ReDim Ficheros(nFile)
        For nEstepFile = 1 To nFile
            Ficheros(nEstepFile) = arrayFile(nEstepFile)
        Next

        RecorreDirectorio = True
        Exit Function
ErrorHandler:
    End Function


    Public Function hayConexiónInternet(ByVal Url As String) As Boolean
        Dim ret As Integer
        Dim prefijo As String

        Try
            prefijo = LCase(Left(Url, 7))
            If prefijo <> "http://" AndAlso LCase(Left(Url, 8)) <> "https://" Then
                Url = "http://" & Url
            End If
            ' Flag 1 is FLAG_ICC_FORCE_CONNECTION; a nonzero result means the connection check
            ' succeeded.
            ret = InternetCheckConnection(Url, 1, 0)
            If ret = 0 Then
                hayConexiónInternet = False
            Else
                hayConexiónInternet = True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function FicherosIguales(sReader1 As IO.Stream, sReader2 As IO.Stream) As Boolean
        Dim Source As Byte()
        Dim Dest As Byte()
        Dim i As Integer

        Try
            '+1 por si el fichero tiene 0 de tamaño
            Source = New Byte(sReader1.Length) {}
            ' Reading starts at each stream's current position, which is not reset here, so
            ' callers must rewind streams they have already read. A length beyond the Integer
            ' range makes CInt raise, and the catch returns False.
            Dest = New Byte(sReader2.Length) {}
            sReader1.Read(Source, 0, CInt(sReader1.Length))
            sReader2.Read(Dest, 0, CInt(sReader2.Length))

            ' Different lengths give different upper bounds and False without comparing bytes; the
            ' extra last slot is 0 in both arrays and never affects the result.
            If modCadenas.UBound(Source, 0) <> modCadenas.UBound(Dest, 0) Then
                Return False
            Else
                Dim iguales As Boolean
                Dim iu As Integer = modCadenas.UBound(Source, 0)
                For i = 0 To iu
                    ' Reset on every pass, so iguales ends True only when the loop finds no
                    ' differing byte.
                    iguales = True
                    If Source(i) <> Dest(i) Then
                        iguales = False
                        Exit For
                    End If
                Next
                Return iguales
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function FicherosIguales(File1 As String, File2 As String) As Boolean
        Dim sReader1, sReader2 As IO.Stream
        Try
            ' FileStream(path, FileMode.Open) asks for read and write access, so a file that can't
            ' be opened for writing gives False here.
            sReader1 = New IO.FileStream(File1, IO.FileMode.Open)
            sReader2 = New IO.FileStream(File2, IO.FileMode.Open)

            FicherosIguales = FicherosIguales(sReader1, sReader2)
            sReader1.Close()
            sReader1.Dispose()
            sReader2.Close()
            sReader2.Dispose()
        Catch ex As Exception
            If sReader1 IsNot Nothing Then sReader1.Dispose()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A JPG whose longer side passes MAX_LADO_JPG pixels is stored scaled down to that side, so
    ''' sSal receives it re-encoded that way and True comes back. Any other image, or a stream that
    ''' is no JPG, gives False with the reason in Motivo.
    ''' </summary>
    Private Const MAX_LADO_JPG As Integer = 2048
    ''' <summary>
    ''' Rewinds the input before decoding. For a 4000 by 3000 JPG, Lado is 4000 and the copy is 2048
    ''' by CInt(3000 * 2048 / 4000) = 1536, keeping the proportions. sSal is left positioned at its
    ''' end after Save, so the caller must rewind it before reading.
    ''' </summary>
    Private Function repixelaSiEsNecesarioJPG(sEntrada As IO.Stream, ByRef sSal As IO.Stream, ByRef Motivo As String) As Boolean
        Try
            sEntrada.Position = 0
            ' Image.FromStream raises for data that is not an image, which the catch turns into
            ' False with the message in Motivo.
            Using Imagen As Image = Image.FromStream(sEntrada)
                If Not Imagen.RawFormat.Equals(Imaging.ImageFormat.Jpeg) Then
                    Motivo = "No es un JPG"
                    Return False
                End If
                Dim Lado As Integer = Math.Max(Imagen.Width, Imagen.Height)
                If Lado <= MAX_LADO_JPG Then
                    Motivo = "El JPG no necesita repixelarse"
                    Return False
                End If
                Using Reducida As New Bitmap(Imagen, CInt(Imagen.Width * MAX_LADO_JPG / Lado), CInt(Imagen.Height * MAX_LADO_JPG / Lado))
                    sSal = New IO.MemoryStream
                    Reducida.Save(sSal, Imaging.ImageFormat.Jpeg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Motivo = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares two streams byte by byte like FicherosIguales, but rewinds both first and again in
    ''' Finally, so callers can reuse them. When the bytes differ it also accepts the pair if
    ''' sReader1 is a JPG over MAX_LADO_JPG pixels whose scaled-down re-encoding equals sReader2
    ''' byte for byte.
    ''' </summary>
    Public Function FicheroIgualOracle(sReader1 As IO.Stream, sReader2 As IO.Stream) As Boolean
        Dim Source As Byte()
        Dim Dest As Byte()
        Dim i As Integer
        Dim Motivo As String
        Dim sSal As IO.Stream

        Try
            '+1 por si el fichero tiene 0 de tamaño
            Source = New Byte(sReader1.Length) {}
            Dest = New Byte(sReader2.Length) {}
            sReader1.Position = 0
            sReader2.Position = 0
            sReader1.Read(Source, 0, CInt(sReader1.Length))
            sReader2.Read(Dest, 0, CInt(sReader2.Length))

            If modCadenas.UBound(Source, 0) <> modCadenas.UBound(Dest, 0) Then
                FicheroIgualOracle = False
                Exit Function
            Else
                Dim iguales As Boolean
                Dim iu As Integer = modCadenas.UBound(Source, 0)
                For i = 0 To iu
                    iguales = True
                    If Source(i) <> Dest(i) Then
                        iguales = False
                        Exit For
                    End If
                Next
                If Not iguales Then
                    'Puede que sea un JPG muy pesado (que no entra en el modelo de datos)
                    If repixelaSiEsNecesarioJPG(sReader1, sSal, Motivo) Then
                        Source = Nothing
                        ' Sized Length + 1 like the first arrays, so the upper bounds stay
                        ' comparable with Dest's.
                        Source = New Byte(sSal.Length) {}
                        sSal.Position = 0
                        sSal.Read(Source, 0, CInt(sSal.Length))

                        If modCadenas.UBound(Source, 0) <> modCadenas.UBound(Dest, 0) Then
                            FicheroIgualOracle = False
                            Exit Function
                        Else
                            iguales = True
                            iu = modCadenas.UBound(Source, 0)
                            For i = 0 To iu
                                iguales = True
                                If Source(i) <> Dest(i) Then
                                    FicheroIgualOracle = False
                                    iguales = False
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' Any image that is not a JPG over the size limit, or a stream that can't
                        ' be decoded, ends the comparison as unequal.
                        FicheroIgualOracle = False
                        Exit Function
                    End If
                End If

                FicheroIgualOracle = iguales
            End If
        Catch ex As Exception
            Return False
        Finally
            sReader1.Position = 0
            sReader2.Position = 0
        End Try

    End Function


    ''' <summary>
    ''' Clears the ReadOnly bit and calls itself with one attempt fewer to check again, returning
    ''' True once the file is writable. With intentos = 1 a read-only file gets its flag cleared,
    ''' but the recursive call with 0 returns False before checking, so at least 2 is needed to see
    ''' True after a clear.
    ''' </summary>
    Public Function asegurarFicheroEscritura(path As String, intentos As Integer) As Boolean
        Try
            If intentos = 0 Then
                Return False
            End If

            Dim fileAttribute As System.IO.FileAttributes = System.IO.File.GetAttributes(path)
            Dim esReadOnly As Boolean = (fileAttribute And System.IO.FileAttributes.ReadOnly) <> 0
            If esReadOnly Then
                ' ReadOnly is known to be set here, so subtracting its value removes just that bit
                ' and keeps the others.
                System.IO.File.SetAttributes(path, CType(CInt(fileAttribute) - CInt(System.IO.FileAttributes.ReadOnly), System.IO.FileAttributes))
                ' DoEvents lets pending window messages run before the attributes are read again.
                Application.DoEvents()
                Return asegurarFicheroEscritura(path, intentos - 1)
            Else
                Return True
            End If

        Catch ex As Exception
            ' After the error is shown the function ends without a Return, giving False.
            ShowError("Error en SetAttr. (asegurarFicheroEscritura)", Nothing, False)
        End Try
    End Function

    Public Function CopiaFichero(ByVal FileViejo As String, ByVal FileNuevo As String, Optional ByVal RenameOnCollision As Boolean = False, Optional ByVal noPreguntar As Boolean = False, Optional ByRef MotivoNoCopia As String = "") As Boolean
        Try
            ' Same three modes as MueveFichero, except that the default branch below overwrites an
            ' existing target instead of failing, and failures put the exception message in
            ' MotivoNoCopia.
            If noPreguntar Then
                My.Computer.FileSystem.CopyFile(FileViejo, FileNuevo, True)
            Else
                If RenameOnCollision Then
                    Try
                        My.Computer.FileSystem.CopyFile(FileViejo, FileNuevo, False)
                    Catch RenameEx As System.IO.IOException
                        Dim MySaveFileDialog As New SaveFileDialog()
                        MySaveFileDialog.FileName = FileNuevo
                        If MySaveFileDialog.ShowDialog() <> DialogResult.OK Then Return False
                        FileNuevo = MySaveFileDialog.FileName
                        My.Computer.FileSystem.CopyFile(FileViejo, FileNuevo, True)
                    Catch ex As Exception
                        MotivoNoCopia = ex.Message
                        Return False
                    End Try
                Else
                    System.IO.File.Copy(FileViejo, FileNuevo, True)
                End If
            End If

            Return True
        Catch ex As Exception
            MotivoNoCopia = ex.Message
            Return False
        End Try

    End Function

    Public Function CreaDirectorio(ByVal NuevoDirectorio As String) As Boolean
        On Error GoTo ErrorHandler
        ' The trailing backslash is removed so that dirName returns the parent rather than the
        ' folder itself.
        If Right(NuevoDirectorio, 1) = "\" Then
            NuevoDirectorio = Left(NuevoDirectorio, Len(NuevoDirectorio) - 1)
        End If

        On Error Resume Next
        If IO.Directory.Exists(NuevoDirectorio & "\") Then
            CreaDirectorio = True
            Exit Function
        End If
        On Error GoTo ErrorHandler

        ' Creates the parent first by recursion, so missing folders are made from the top down;
        ' the recursion stops at the first ancestor that already exists, and a failure anywhere
        ' returns False through the empty handler.
        If CreaDirectorio(dirName(NuevoDirectorio)) = False Then
            Exit Function
        End If

        My.Computer.FileSystem.CreateDirectory(NuevoDirectorio)
        CreaDirectorio = True

        Exit Function
ErrorHandler:
    End Function


    ''' <summary>
    ''' No return type is declared, so the result is an Object and is not set. Only files directly
    ''' in Directory are checked, and the date compared is the creation time from getFechasFichero.
    ''' </summary>
    Public Function BorraFicherosViejos(ByVal Directorio As String, ByVal NumeroDias As Integer)
        Dim Archivos() As String
        Dim BorraEste As String
        Dim fecha1, fecha2, fecha3 As Date
        Try
            Archivos = IO.Directory.GetFiles(Directorio)
            For Each Archivo As String In Archivos
                BorraEste = Archivo
                Call getFechasFichero(Archivo, fecha1, fecha2, fecha3)
                ' With NumeroDias 7, a file created 8 days ago is older than now minus 7 days and
                ' is deleted; one created 6 days ago is kept.
                If fecha1 < Date.Now.AddDays(-NumeroDias) Then
                    BorraFichero(BorraEste)
                End If
            Next
        Catch ex As Exception
            ShowError("No se puede borrar " & Directorio, ex, True)
        End Try

    End Function


    Public Function SeleccionaDirectorio(Optional ByVal VentanaPadre As Integer = 0, Optional ByVal CrearNuevaCarpeta As Boolean = False) As String
        ' This local variable hides the module's Dir functions inside this method.
        Dim Dir As String
        Dim oFolder As System.Windows.Forms.FolderBrowserDialog
        Dim DlgResult As DialogResult


        Dir = ""
        oFolder = New System.Windows.Forms.FolderBrowserDialog
        With oFolder
            .Reset()
            .Description = " Seleccionar una carpeta "
            .SelectedPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
            .ShowNewFolderButton = CrearNuevaCarpeta
            DlgResult = .ShowDialog()

            ' Cancelling leaves Dir as "", so callers test for an empty result.
            If DlgResult = DialogResult.OK Then
                Dir = .SelectedPath
            End If
            .Dispose()
        End With

        Return Dir

    End Function


    Public Function ExisteFichero(ByVal Fichero As String) As Boolean
        Return IO.File.Exists(Fichero)
    End Function


    Public Function ExisteDirectorio(ByVal Directorio As String) As Boolean
        Try
            ExisteDirectorio = False
            ' A trailing backslash is added before the check; any exception, such as one from
            ' invalid path characters, gives False.
            If Right(Directorio, 1) <> "\" Then
                Directorio = Directorio & "\"
            End If
            If Not IO.Directory.Exists(Directorio) Then
                ExisteDirectorio = False
            Else
                ExisteDirectorio = True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RenombraFichero(ByVal FileViejo As String, ByVal FileNuevo As String, Optional ByVal RenameOnCollision As Boolean = False) As Boolean

        On Error GoTo ErrorHandler

        ' File.Move raises when FileNuevo exists or FileViejo is missing, and the empty handler
        ' then returns False.
        System.IO.File.Move(FileViejo, FileNuevo)
        RenombraFichero = True
        Exit Function
ErrorHandler:

    End Function


    Public Function TengoPermisodeEscritura(ByVal DirectorioParcela As String) As Boolean
        Dim NumFichero As String
        Dim MyFileSystem As System.IO.StreamWriter

        On Error GoTo ErrorHandler

        TengoPermisodeEscritura = False
        ' Probes write access by creating a file with a fixed name in the folder and deleting it
        ' again; if a file with that name already exists it is not created, but it is still
        ' deleted.
        NumFichero = DirectorioParcela & "\" & "PruebaDeFichero.txt"

        ' Through the module's Dir, an empty match list makes the parameterless Dir return
        ' Nothing, and VB's = treats Nothing as equal to "", so the file is created only when
        ' absent.
        If Dir(NumFichero) = "" Then
            MyFileSystem = New System.IO.StreamWriter(NumFichero)
            MyFileSystem.Close()
        End If

        BorraFichero(NumFichero)

        TengoPermisodeEscritura = True
        Exit Function
ErrorHandler:
    End Function

    Public Sub DameRutaPrograma(ByRef Ruta As String)
        Try
            ' Checks the fixed Spanish-named program folder first, then the program's subfolder
            ' under the system's Program Files, and falls back to the folder the running
            ' application was started from, which is also used if any check raises.
            If My.Computer.FileSystem.DirectoryExists("C:\Archivos de Programa\Sigca2") Then
                Ruta = "C:\Archivos de Programa\Sigca2"
            Else
                If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\Sigca2") Then
                    Ruta = My.Computer.FileSystem.SpecialDirectories.ProgramFiles & "\Sigca2"
                Else
                    Ruta = My.Application.Info.DirectoryPath
                End If
            End If
        Catch ex As Exception
            Ruta = My.Application.Info.DirectoryPath
        End Try
    End Sub


    ''' <summary>
    ''' Recupera la fecha de creación, la de última modificación y la de último acceso a un fichero.
    ''' </summary>
    ''' <param name="fileName">Ruta completa del fichero sobre el cual consultar los datos.</param>
    ''' <param name="fechaCreation">Parámetro de salida. Recupera la fecha de creación del fichero.</param>
    ''' <param name="fechaLastAccess">Parámetro de salida. Recupera la fecha del último acceso del fichero.</param>
    ''' <param name="fechaLastWrite">Parámetro de salida. Recupera la fecha de última modificación del fichero.</param>
    ''' <returns>Si los datos se han recuperado, devuelve True. En caso contrario devuelve False.</returns>
    ''' <remarks>La última fecha del fichero en las versions VB6 era corrompía la fecha, sumándole una hora si esta estaba en verano. 
    ''' Para hacerlo igual, se le resta esta hora.
    ''' </remarks>
    Public Function getFechasFichero(fileName As String, ByRef fechaCreation As Date, ByRef fechaLastAccess As Date, ByRef fechaLastWrite As Date) As Boolean
        Try
            fechaCreation = System.IO.File.GetCreationTime(fileName)
            fechaLastAccess = System.IO.File.GetLastAccessTime(fileName)
            fechaLastWrite = System.IO.File.GetLastWriteTime(fileName)

            'En el código VB6 cuando era verano, se le sumaba una hora
            If fechaLastWrite.IsDaylightSavingTime Then
                fechaLastWrite = fechaLastWrite.AddHours(-1)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CreaSeguridadShapefiles(ByVal rutaSalida As String) As String
        'calcula la suma de comprobación de los shapefiles para el txt de seguridad
        '------------------------------------------------------------------------
        Dim Fichero As String
        Dim suma As Integer
        Dim Letra As Integer

        Try
            ' The module's Dir with Archive lists files matching *.shp; names are lowered so they
            ' match the fixed list, and LCase of the Nothing that ends the listing gives "", which
            ' stops the loop.
            Fichero = LCase(Dir(rutaSalida & "\*.shp", General.FileAttribute.Archive))
            Do While Fichero <> ""
                If "altipun.shp" = Fichero Or
                    "bloqueo.shp" = Fichero Or
                    "constru.shp" = Fichero Or
                    "ejes.shp" = Fichero Or
                    "elemlin.shp" = Fichero Or
                    "elempun.shp" = Fichero Or
                    "elemtex.shp" = Fichero Or
                    "errlin.shp" = Fichero Or
                    "hojas.shp" = Fichero Or
                    "limites.shp" = Fichero Or
                    "masa.shp" = Fichero Or
                    "parcela.shp" = Fichero Or
                    "subparce.shp" = Fichero Or
                    "mapa.shp" = Fichero Or
                    "zonvalor_pon.shp" = Fichero Or
                    "zonvalor_ccon.shp" = Fichero Or
                    "urbanis.shp" = Fichero Or
                    "poligono.shp" = Fichero Or
                    "sunau_n.shp" = Fichero Or
                    "muestras.shp" = Fichero Or
                    "sim_bloqueo.shp" = Fichero Then
                    ' FileLen returns a Long but suma is an Integer, so a total beyond the Integer
                    ' range raises and the catch returns "".
                    suma = suma + FileLen(rutaSalida & "\" & Fichero)
                End If
                Fichero = LCase(Dir())
            Loop

            Dim nUnaLetra As Integer
            Dim unaLetra As String
            Dim rnd As New Random()
            ' rnd.Next(1, 6) gives 1 to 5, plus 1 gives 2 to 6, so the letter is one of C to G
            ' (codes 67 to 71).
            nUnaLetra = Convert.ToInt32(Math.Truncate(CDec(rnd.Next(1, 6) + 1)))
            rnd = Nothing
            unaLetra = Convert.ToChar(65 + nUnaLetra)
            ' The result is the letter followed by the hex of the sum plus the letter's code: a
            ' sum of 1000 with letter D (68) gives Hex(1068) = "42C", so "D42C"; subtracting the
            ' leading letter's code from the hex value gives back the sum.
            Return (unaLetra & Hex(suma + Asc(unaLetra)))
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Function DownloadDataBytes(ByVal Url As String, Optional method As String = "GET") As Byte()
        Try
            Dim FileIn As String = GetDirTemp() & "image.a"
            'Como en citrix lo hace fatal, trato de cargar el fichero desde citrix
            Try
                ' When EstamosEnCitrix is False the body is fetched in memory first, and only a
                ' Nothing result falls back to a file download; when it is True the file download
                ' is used directly. Errors here are shown but not raised, so the file and cache
                ' attempts below still run.
                If Not EstamosEnCitrix() Then
                    Dim BytesStream As IO.MemoryStream = ProcesaHTTP(Url, method, "")
                    If BytesStream Is Nothing Then
                        My.Computer.Network.DownloadFile(Url, FileIn)
                    Else
                        Return BytesStream.ToArray()
                    End If
                Else
                    My.Computer.Network.DownloadFile(Url, FileIn)
                End If
            Catch ex As Exception
                ShowError("Error My.Computer.Network.DownloadFile", ex, True)
            End Try

            ' A file left from the download is read whole and deleted.
            If System.IO.File.Exists(FileIn) Then
                Dim FS As IO.FileStream = New IO.FileStream(FileIn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                FS.Position = 0
                ' The array has exactly Length elements.
                ' The temp file is deleted after reading.
                Dim Bytes(CInt(FS.Length) - 1) As Byte
                FS.Read(Bytes, 0, CInt(FS.Length))
                FS.Close()
                FS.Dispose()
                FS = Nothing
                System.IO.File.Delete(FileIn)
                Return Bytes
            End If

            'Lo intento con acceso a cache
            Dim FileTempIE As String
            ' Last attempt through the URL cache; the cached file is read but not deleted, since
            ' it belongs to the cache.
            If DescargaFicheroIE(Url, FileTempIE) Then
                Dim FS As IO.FileStream = New IO.FileStream(FileTempIE, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                FS.Position = 0
                Dim tv(CInt(FS.Length) - 1) As Byte
                FS.Read(tv, 0, CInt(FS.Length))
                FS.Close()
                FS.Dispose()
                FS = Nothing
                Return tv
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function DownloadFile(sSourceUrl As String, sLocalFile As String) As Boolean
        Try
            ' URLDownloadToFile returns 0 on success; on an exception the error is shown and the
            ' function ends without a Return, giving False.
            Return (URLDownloadToFile(0, sSourceUrl, sLocalFile, 0, 0) = 0)
        Catch ex As Exception
            ShowError("DownloadFile", ex, True)
        End Try
    End Function

    Public Function DescargaFicheroIE(ByVal sSourceUrl As String, ByRef sLocalFile As String, Optional ByVal Reload As Boolean = False) As Boolean
        Dim lResult As Integer
        Dim sTempFilename As String

        Try
            ' Set up a buffer for the temporary file name.
            sTempFilename = Space$(MAX_PATH)

            ' Call the Windows API function.
            lResult = URLDownloadToCacheFile(0, sSourceUrl, _
                    sTempFilename, Len(sTempFilename), 0, 0)

            ' If successful, return the temporary file location
            If lResult = S_OK Then
                ' URLDownloadToCacheFile writes the cache path into the buffer followed by a null,
                ' and the text before it is the path returned to the caller through sLocalFile.
                sLocalFile = Left(sTempFilename, InStr(sTempFilename, vbNullChar, General.CompareMethod.Binary) - 1)
                DescargaFicheroIE = True
            Else
                sLocalFile = Nothing
                DescargaFicheroIE = False
            End If
        Catch ex As Exception
            ShowError("DescargaFicheroIE", ex, True)
        End Try

    End Function

    Public Function GetProgramaAsociado(Path As String) As String
        Dim pos As Long
        Dim Found As String = Space$(MAX_PATH)
        Dim Ret As Long

        ' FindExecutable takes the file name and its folder separately; for "C:\d\a.pdf" it gets
        ' "a.pdf" and "C:\d\".
        Ret = FindExecutable(FileName(Path), dirName(Path) & "\", Found)
        Select Case Ret
            Case ERROR_FILE_NO_ASSOCIATION
                Return ""
            Case ERROR_FILE_NOT_FOUND
                Return ""
            Case ERROR_PATH_NOT_FOUND
                Return ""
            Case ERROR_BAD_FORMAT
                Return ""
            ' Any value of 32 or more is success and the executable path is cut at the null; a
            ' value under 32 not listed above also ends at the Return "" below.
            Case Is >= ERROR_FILE_SUCCESS
                pos = InStr(Found, vbNullChar, General.CompareMethod.Binary)
                If pos Then
                    Return Left$(Found, pos - 1)
                End If
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Process.Start returns Nothing when no new process is started, for example when an existing
    ''' one handles the file, and that also gives False. Missing files raise to the caller.
    ''' Mono's Process.Start of a document never reaches xdg-open, so on Linux the file (its
    ''' backslashes as slashes) goes to xdg-open itself, neither waited for nor its exit code read.
    ''' </summary>
    Public Function AbrirConProgramaAsociado(NombreFichero As String) As Boolean
        ' The path is wrapped in quotes so that names with spaces reach xdg-open as a single
        ' argument.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Return Process.Start(New ProcessStartInfo("xdg-open", """" & Replace(NombreFichero, "\", "/") & """") With {.UseShellExecute = False}) IsNot Nothing
        If Process.Start(NombreFichero) Is Nothing Then
            Return (False)
        Else
            Return (True)
        End If
    End Function


    ''' <summary>
    ''' Decides only by whether the Windows user name starts with "C", in either case; an empty user
    ''' name gives False.
    ''' </summary>
    Public Function EstamosEnCitrix() As Boolean
        Try
            EstamosEnCitrix = False
            If UCase(Left(Environment.UserName, 1)) = "C" Then
                EstamosEnCitrix = True
                Exit Function
            End If
        Catch ex As Exception
            ShowError("EstamosEnCitrix", ex, False)
        End Try
    End Function

    Public Sub AbrirEnExplorador(Pagina As String)
        If EstamosEnCitrix() Then
            ' When EstamosEnCitrix is True the page goes as an argument to a browser executable at
            ' a fixed path, and a missing executable raises to the caller; otherwise it opens with
            ' the program associated to it.
            Process.Start("C:\Program Files (x86)\Citrix\System32\iexplore.exe", Pagina)
        Else
            AbrirConProgramaAsociado(Pagina)
        End If
    End Sub

    Public Sub AbrirConChrome(Pagina As String)
        Try
            ' The browser is started from a fixed path; a missing executable is reported through
            ' ShowError and not raised.
            Process.Start("C:\Program Files (x86)\Google\Chrome\Application\chrome.exe", Pagina)
        Catch ex As Exception
            ShowError("AbrirConChrome", ex, False)
        End Try
    End Sub

    Public Sub BorraDirectorio(ruta As String)
        Try

            If ExisteDirectorio(ruta) Then
                Dim unArchivo As String
                ' Every file in the tree, subfolders included, goes through BorraFichero, but the
                ' folders themselves are left in place and BorraFichero's result is not checked.
                For Each unArchivo In IO.Directory.GetFiles(ruta, "*.*", IO.SearchOption.AllDirectories)
                    BorraFichero(unArchivo)
                Next
            End If
        Catch ex As Exception
            ShowError("BorraDirectorio", ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Devuelve una foto del servicio WMS para el rectangulo de entrada.
    ''' </summary>
    Public Function DameImagenWMS(MapaRect As CatObjects.Rectangle, srs As String, ByRef Motivo As String) As Bitmap
        Try
            ' Builds a WMS GetMap request for a 1600 by 1600 PNG with fixed layers and styles; the
            ' bounding box is left, bottom, right, top, each rounded by CInt with banker's
            ' rounding, so 1234.5 becomes 1234.
            Dim url As String = "http://ovc.catastro.meh.es/Cartografia/INSPIRE/spadgcwms.aspx?service=wms&request=getmap&srs=" & srs & "&width=1600&height=1600&FORMAT=image/png" & "&Layers=CP.CADASTRALPARCEL,BU.BUILDING,AD.ADDRESS,BU.BUILDINGPART,BU.OTHERCONSTRUCTION&styles=ELFCADASTRE,ELFCADASTRE,NUMBER.ELFCADASTRE,ELFCADASTRE,DEFAULT&bbox=" & CInt(MapaRect.Left) & "," & CInt(MapaRect.Bottom) & "," & CInt(MapaRect.Right) & "," & CInt(MapaRect.Top)

            Dim bytebuff As Byte()
            bytebuff = DownloadDataBytes(url)
            ' When the download fails DownloadDataBytes returns Nothing, the MemoryStream
            ' constructor raises, and the catch sets Motivo and returns Nothing.
            Dim ImageStream As IO.MemoryStream = New System.IO.MemoryStream(bytebuff)

            Using SourceImage As Image = Image.FromStream(ImageStream)
                ' The copy into a new Bitmap detaches the result from SourceImage and its stream,
                ' which GDI+ otherwise needs kept alive; SourceImage is disposed when the Using
                ' block ends.
                Dim DialogBoxImage As New Bitmap(SourceImage)
                Motivo = ""
                Return DialogBoxImage
            End Using
        Catch ex As Exception
            Motivo = "No se han podido encontrar datos en el servicio WMS"
            Return Nothing
        End Try
    End Function

    Public Function ObtenerURLGMLEdificios(refcat As String, huso As String, tipo As String) As String
        Dim URL As String = ""

        Try

            ' Five tipo values are recognised; any other leaves URL as "". refcat and huso are
            ' appended as given, without URL encoding.
            Select Case tipo
                Case "BUILDING"
                    URL = "http://ovc.catastro.meh.es/INSPIRE/wfsBU.aspx?service=wfs&version=2&request=getfeature&STOREDQUERIE_ID=GETBUILDINGBYPARCEL&refcat=" & refcat & "&srsname=" & huso
                Case "BUILDINGPART"
                    URL = "http://ovc.catastro.meh.es/INSPIRE/wfsBU.aspx?service=wfs&version=2&request=getfeature&STOREDQUERIE_ID=GETBUILDINGPARTBYPARCEL&refcat=" & refcat & "&srsname=" & huso
                Case "OTHERCONS"
                    URL = "http://ovc.catastro.meh.es/INSPIRE/wfsBU.aspx?service=wfs&version=2&request=getfeature&STOREDQUERIE_ID=GETOTHERBUILDINGBYPARCEL&refcat=" & refcat & "&srsname=" & huso
                Case "PARCELA"
                    URL = "http://ovc.catastro.meh.es/INSPIRE/wfsCP.aspx?service=wfs&version=2&request=getfeature&STOREDQUERIE_ID=GETPARCEL&refcat=" & refcat & "&srsname=" & huso
                Case "ALLCONS"
                    URL = "http://ovc.catastro.meh.es/INSPIRE/wfsBU.aspx?service=wfs&version=2&request=getfeature&STOREDQUERIE_ID=GETALLCONSTRUCTIONBYPARCEL&refcat=" & refcat & "&srsname=" & huso
            End Select
            Return URL
        Catch ex As Exception
            ShowError("ObtenerURLGMLEdificios", ex, False)
        End Try

    End Function

    Public Function ProcesaHTTP(Url As String, method As String, postData As String) As System.IO.Stream
        Try

            Dim strmRet As IO.Stream = New System.IO.MemoryStream()

            ' Looks up default credentials for Basic authentication on this URL and gives them to
            ' the request's proxy.
            Dim credential As System.Net.NetworkCredential = System.Net.CredentialCache.DefaultCredentials.GetCredential(New Uri(Url), "Basic")
            ' proceed as needed now that you can set the credentials to be used for this request 
            '   to those of the currently logged in user 

            Dim WebReq As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(Url), Net.HttpWebRequest)
            WebReq.Proxy.Credentials = credential
            WebReq.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; MS Web Services Client Protocol 2.0.50727.1873)"
            WebReq.Headers.Add("SOAPAction", Url)

            If postData <> "" Then
                ' ContentLength is the UTF-8 byte count, matching the default UTF-8 encoding of
                ' the StreamWriter that writes the body below.
                WebReq.ContentLength = System.Text.Encoding.UTF8.GetByteCount(postData)
            End If

            WebReq.Method = method

            If method = "POST" Then
                WebReq.ContentType = "text/xml"
                WebReq.Referer = "SIGCA-DGC"
                Dim sWriter As IO.StreamWriter
                sWriter = New IO.StreamWriter(WebReq.GetRequestStream())
                sWriter.Write(postData)
                sWriter.Close()

                ' For POST the live response stream is returned as is, and the caller must read
                ' and close it.
                Return WebReq.GetResponse.GetResponseStream
            Else

                'http://www.infoq.com/es/news/2013/11/NET-web-proxy-authentication
                Dim client = New Net.WebClient()
                client.Headers.Add("Referer", "SIGCA-DGC")
                client.Headers.Add("UserAgent", "Mozilla/4.0 (compatible; MSIE 6.0; MS Web Services Client Protocol 2.0.50727.1873)")
                Dim sResponse As Object = client.OpenRead(Url)
                sResponse.CopyTo(strmRet)
                sResponse.Close()
                client.Dispose()

                ' CopyTo leaves strmRet positioned at its end; ToArray in DownloadDataBytes reads
                ' it regardless, but other readers must rewind first. Any exception returns
                ' Nothing.
                Return strmRet

            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


#Region "dir de vb6"

    ''' <summary>
    ''' Filled by Dir(PathName, Attributes) with full paths and read by the parameterless Dir;
    ''' mvar_inicializar tells that Dir to reset its Static indexes on its next call.
    ''' </summary>
    Private mvar_ListaFicherosDir As String()
    Private mvar_ListaDirectoriosDir As String()
    Private mvar_inicializar As Boolean

    ''' <summary>
    ''' Returns the next name, without folder part, from the list filled by the last Dir(PathName,
    ''' …) call, the file list taking precedence over the folder list. Calling it before any such
    ''' call finds mvar_ListaFicherosDir still Nothing, so .Length raises.
    ''' </summary>
    Public Function Dir() As String
        Static mvar_IndexFiles As Integer
        Static mvar_IndexDirectory As Integer
        If mvar_inicializar Then
            mvar_IndexFiles = 0
            mvar_IndexDirectory = 0
        End If
        mvar_inicializar = False
        If mvar_ListaFicherosDir.Length > 0 Then
            mvar_IndexFiles = mvar_IndexFiles + 1
            If mvar_IndexFiles <= mvar_ListaFicherosDir.Length Then
                Return (FileName(mvar_ListaFicherosDir(mvar_IndexFiles - 1)))
            Else
                ' Past the end the index resets to 0 and the function falls off its end, returning
                ' Nothing: with two files, the third call gives Nothing and a fourth would start
                ' again at the first.
                mvar_IndexFiles = 0
            End If
        ElseIf mvar_ListaDirectoriosDir.Length > 0 Then
            mvar_IndexDirectory = mvar_IndexDirectory + 1
            If mvar_IndexDirectory <= mvar_ListaDirectoriosDir.Length Then
                Return (FileName(mvar_ListaDirectoriosDir(mvar_IndexDirectory - 1)))
            Else
                mvar_IndexDirectory = 0
            End If
        End If
    End Function

    Public Function Dir(ByVal PathName As String, Optional ByVal Attributes As General.FileAttribute = General.FileAttribute.Normal) As String
        Try
            ' Both lists are cleared, so the parameterless Dir only ever walks the result of this
            ' latest call.
            mvar_ListaFicherosDir = {}
            mvar_ListaDirectoriosDir = {}
            mvar_inicializar = True
            Dim mascara As String
            ' A trailing backslash lists everything in that folder; otherwise the last part of the
            ' path is the search pattern, so "C:\d\*.shp" searches "C:\d" for "*.shp".
            If PathName.EndsWith("\") Then
                mascara = "*.*"
            Else
                mascara = FileName(PathName)
            End If

            If IO.Directory.Exists(dirName(PathName)) Then
                Select Case Attributes

                    ' Normal, ReadOnly and Archive all list files and Directory lists folders; any
                    ' other value, including combined flags, matches no case and returns Nothing.
                    Case General.FileAttribute.Normal, General.FileAttribute.ReadOnly, General.FileAttribute.Archive
                        mvar_ListaFicherosDir = IO.Directory.GetFiles(dirName(PathName), mascara)
                        Return Dir()
                    Case General.FileAttribute.Directory
                        mvar_ListaDirectoriosDir = IO.Directory.GetDirectories(dirName(PathName) & "\", mascara)
                        Return Dir()
                End Select
            Else
                ' A missing folder gives "" without touching the lists.
                Return ""

            End If

        Catch ex As Exception
            modTrazas.ShowError("Dir", ex, False)
        End Try
    End Function


#End Region

End Module
