' Performs file operations (upload, download, listing, delete, rename, folder create and remove,
' copy, thumbnails) on a server given by URI. Each operation sends an ftp URI through an
' FtpWebRequest and an http or https URI through the shared WebDavClient. FTPProps holds one
' location (server URI, folder, file name) with its credentials and passive flag, and most
' operations have an overload that unpacks it into explicit parameters. Each WebDAV branch sets
' the client's Server, BasePath, User and Pass, then calls it and reads the resulting status, so
' every call overwrites the settings of the one before. Listings come back as string arrays, and
' ExtFileInfo parses each line into name, type, size and date for the folder-level routines built
' on top.
Imports System.Net
Imports System.Net.Mail
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Threading

''' <summary>
''' Every member is Shared. The state kept between calls is WebDavClient, the KeepAlive flag and the
''' semaphore inside GetThumbsOfFTPProps.
''' </summary>
Public Class clsFTPWebDav
    Const className As String = "clsFTPWebDav"
    ''' <summary>
    ''' One client serves every WebDAV call. Each branch below sets Server, BasePath, User and Pass
    ''' right before using it, so nothing set by an earlier call carries over.
    ''' </summary>
    Public Shared ReadOnly WebDavClient As WebDAVClient = New WebDAVClient()
    ''' <summary>
    ''' Copied onto the KeepAlive of every FtpWebRequest built here. Copy overrides it with True on
    ''' the source request when source and destination share a host. It starts as False.
    ''' </summary>
    Public Shared Property KeepAlive() As Boolean
        Get
            Return _KeepAlive
        End Get
        Set(ByVal value As Boolean)
            _KeepAlive = value
        End Set
    End Property
    Private Shared _KeepAlive As Boolean
    Public Shared Function CreateNewURI(ByVal OldUri As Uri, ByVal path As String) As Uri
        If String.IsNullOrEmpty(path) Then
            Return OldUri
        End If
        ' Collapses doubled slashes from callers that join "/" & Folder & "/" & File with an empty
        ' part, such as "/" & "" & "/a.jpg".
        path = path.Replace("//", "/")
        Dim NewPath As String = If(OldUri.PathAndQuery = "/", "", OldUri.PathAndQuery) & If(path.Substring(0, 1) = "/", "", "/") & path
        NewPath = NewPath.Replace("//", "/")
        ' NewPath starts with "/", so resolving it against OldUri keeps scheme, host and port and
        ' replaces the whole path.
        Return New Uri(OldUri, NewPath)
    End Function
    ''' <summary>
    ''' Describes one remote location. FullUri joins ServerUri, Folder and File, while GetDirectory
    ''' and GetFile split FullUri into parent and last segment. The WebDAV branches use these two
    ''' parts as BasePath and item name.
    ''' </summary>
    Public Class FTPProps
        Public Function Clone() As FTPProps
            ' MemberwiseClone is a shallow copy, so the clone shares its Credentials and
            ' extFileInfo objects with the original. The string and value fields can then be
            ' changed on the clone alone.
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Copies the location, credentials and flags. imgWidth, imgHeight and isInitialized are
        ''' not copied, unlike Clone. ServerUri is written through the field, so the scheme check of
        ''' the property is skipped.
        ''' </summary>
        Public Sub New(ByVal ftpProps As FTPProps)
            Me._ServerUri = ftpProps.ServerUri
            Me.File = ftpProps.File
            Me.extFileInfo = ftpProps.extFileInfo
            Me.Folder = ftpProps.Folder
            Me.Passive = ftpProps.Passive
            Me.[ReadOnly] = ftpProps.[ReadOnly]
            Me._Credentials = ftpProps.Credentials
        End Sub
        Public Sub New(ByVal ServerURI As Uri, ByVal File As String, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean, ByVal [ReadOnly] As Boolean, ByVal extFileInfo As ExtFileInfo)
            Me._ServerUri = ServerURI
            If String.IsNullOrEmpty(Folder) Then
                Folder = GetFile()
                If GetDirectory() = "ftp:/" Or GetDirectory() = "https:/" Or GetDirectory() = "http:/" Then
                    Folder = ""
                Else
                    Me._ServerUri = New Uri(GetDirectory)
                End If
            End If
            Me.Folder = Folder
            Me.File = File
            Me._Credentials = Credentials
            Me.Passive = Passive
            Me.[ReadOnly] = [ReadOnly]
            Me.extFileInfo = extFileInfo
        End Sub
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Filled by LoadUri. GetThumbsOfFTPProps skips a location whose extFileInfo is set and not
        ''' Normal.
        ''' </summary>
        Public extFileInfo As ExtFileInfo
        Public Folder As String
        ''' <summary>
        ''' imgWidth and imgHeight are written by GetThumbsOfFTPProps from the image it downloaded
        ''' to build a thumbnail.
        ''' </summary>
        Public imgWidth As Long
        Public imgHeight As Long
        ''' <summary>
        ''' Backing field of Credentials. Reading it directly can give Nothing, while the property
        ''' never does.
        ''' </summary>
        Public _Credentials As System.Net.NetworkCredential
        Public Passive As Boolean
        Public [ReadOnly] As Boolean
        Public isInitialized As Boolean
        ''' <summary>
        ''' The getter creates an empty NetworkCredential on first read. Callers that unpack
        ''' FTPProps therefore pass an empty user and password instead of Nothing, and the WebDAV
        ''' branches can read UserName and Password safely.
        ''' </summary>
        Public Property Credentials As System.Net.NetworkCredential
            Get
                If Me._Credentials Is Nothing Then Me._Credentials = New System.Net.NetworkCredential
                Return Me._Credentials
            End Get
            Set(value As System.Net.NetworkCredential)
                Me._Credentials = value
            End Set
        End Property


        Public Function GetDirectory() As String
            Dim tmp As String = Me.FullUri.ToString
            If tmp.Length > 1 Then
                Dim iLast As Integer
                iLast = tmp.LastIndexOf("/")
                ' Drops characters from the end while the string ends in a slash, so a folder URI
                ' with a trailing slash still splits at its real last segment.
                Do Until iLast <> tmp.Length - 1
                    tmp = tmp.Substring(0, tmp.Length - 1)
                    iLast = tmp.LastIndexOf("/")
                Loop
                Return tmp.Substring(0, iLast)
            Else
                Return Nothing
            End If
        End Function
        Public Function GetFile() As String
            Dim tmp As String = Me.FullUri.ToString
            If tmp.Length > 1 Then
                Dim iLast As Integer
                iLast = tmp.LastIndexOf("/")
                Do Until iLast <> tmp.Length - 1
                    tmp = tmp.Substring(0, tmp.Length - 1)
                    iLast = tmp.LastIndexOf("/")
                Loop
                Return tmp.Substring(iLast + 1, tmp.Length - iLast - 1)
            Else
                Return Nothing
            End If
        End Function
        Private _File As String
        ''' <summary>
        ''' The setter keeps only the text after the last slash, so "sub/a.jpg" is stored as
        ''' "a.jpg". The value must not be Nothing, because LastIndexOf is called on it.
        ''' </summary>
        Public Property File As String
            Get
                Return Me._File
            End Get
            Set(ByVal value As String)
                Dim i As Integer = value.LastIndexOf("/"c)
                If i <> -1 Then
                    value = value.Substring(i + 1)
                End If
                Me._File = value
            End Set
        End Property
        Public ReadOnly Property FullUri As Uri
            Get
                If Not Me.ServerUri Is Nothing Then
                    If Not String.IsNullOrEmpty(Me.Folder) Then
                        Return CreateNewURI(Me._ServerUri, If(String.IsNullOrEmpty(Me.Folder), "", "/") & Me.Folder & If(String.IsNullOrEmpty(Me.File), "", "/") & Me.File)
                    Else
                        Return CreateNewURI(Me._ServerUri, Me.File)
                    End If
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Private _ServerUri As Uri
        ''' <summary>
        ''' The setter accepts only ftp, http and https, so a URI with another scheme never becomes
        ''' ServerUri through this path. The constructors write the field directly and skip this
        ''' check.
        ''' </summary>
        Public Property ServerUri As Uri
            Get
                Return Me._ServerUri
            End Get
            Set(ByVal value As Uri)
                If value.Scheme <> Uri.UriSchemeFtp AndAlso value.Scheme <> Uri.UriSchemeHttp AndAlso value.Scheme <> Uri.UriSchemeHttps Then
                    Throw New ApplicationException("Wrong Scheme (not URISchemeFtp)")
                End If
                Me._ServerUri = value
            End Set
        End Property
        ''' <summary>
        ''' Loads the URI; for a file, the file name goes to File and the last directory to Folder
        ''' </summary>
        Public Sub LoadUri(ByVal Uri As Uri)
            Me.File = ""
            Me.Folder = ""
            ' Clearing Folder and File first makes FullUri equal to the given Uri, which
            ' FileExistsExt then looks up in a listing.
            Me.ServerUri = Uri
            Me.extFileInfo = FileExistsExt(Me)
            If Not Me.extFileInfo Is Nothing Then
                If Me.extFileInfo.FileType = ExtFileInfo.ExtFileType.Normal Then
                    Dim tmp As String
                    tmp = Me.GetFile
                    Me.ServerUri = New Uri(Me.GetDirectory)
                    Dim tmp2 As String = Me.GetFile
                    If Not String.IsNullOrEmpty(tmp2) Then
                        Me.ServerUri = New Uri(Me.GetDirectory)
                        Me.Folder = tmp2
                    End If
                    Me.File = tmp

                End If
            Else
                ' FileExistsExt also returns Nothing when the listing fails, so a server error
                ' ends up here as well.
                Throw New ApplicationException("URI " & Uri.ToString & " could not be loaded because it does not exist!")
            End If
        End Sub
        ''' <summary>
        ''' Lists the folder or file at FullUri and returns True as soon as one name has a picture
        ''' extension. A listing that throws, or comes back empty, counts as no pictures.
        ''' </summary>
        Public Function hasPictureFiles() As Boolean
            Dim filenames() As String
            Try
                filenames = ListDirectory(Me)
            Catch
                filenames = Nothing
            End Try
            If Not filenames Is Nothing Then
                For Each filename As String In filenames
                    Try
                        Dim Extension As String = Path.GetExtension(filename)
                        ' A bare "." would be found inside any extension list, so names ending in
                        ' a dot are skipped. Any exception raised while examining a single name
                        ' only skips that name.
                        If Not String.IsNullOrEmpty(Extension) AndAlso Extension <> "." Then
                            ' The extension is searched for as a substring of the joined list, and
                            ' the test ignores case, so ".JPG" matches too. The raw
                            ' extension joins the list only while ShowRaw is set. When nothing
                            ' matches, the function returns its default value, False.
                            If (".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(clsGrafics.ShowRaw, clsGrafics.RawExtension, "") & ".").IndexOf(Extension, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                Return True
                            End If
                        End If
                    Catch
                    End Try
                Next
            End If
        End Function
    End Class
    ''' <summary>
    ''' Uses NewFileName when given, otherwise the File of ftpProps, as the remote name.
    ''' </summary>
    Public Overloads Shared Function UploadFile(ByVal FileName As String, ByVal ftpProps As FTPProps, Optional ByVal recursive As Boolean = True, Optional ByVal NewFileName As String = "", Optional ByVal blnAsync As Boolean = False) As Boolean

        Return clsFTPWebDav.UploadFile(FileName, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, recursive, If(NewFileName = "", ftpProps.File, NewFileName), blnAsync)
    End Function
    ''' <summary>
    ''' FileName is a local path. A file is sent to Folder/NewFileName under ServerURI. Anything
    ''' else is treated as a local folder: a remote folder of the same name is created and, when
    ''' recursive is set, its files and subfolders are uploaded into it.
    ''' </summary>
    Public Overloads Shared Function UploadFile(ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean, Optional ByVal recursive As Boolean = True, Optional ByVal NewFileName As String = "", Optional ByVal blnAsync As Boolean = False) As Boolean
        gStatus = "clsFTPWebDav.UploadFile Start:" & FileName
        If String.IsNullOrEmpty(NewFileName) Then NewFileName = Path.GetFileName(FileName)
        ' A '#' in a URI starts a fragment, so it would cut the remote path short. It is replaced
        ' with '_' in the target name.
        NewFileName = NewFileName.Replace("#"c, "_"c)
        If File.Exists(FileName) Then
            Dim createDirPath As Uri = CreateNewURI(ServerURI, "/" & Folder)
            ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & NewFileName)
            ' For WebDAV only status 200 or 201 counts as success. The local path is passed both
            ' as source and as third argument, and blnAsync is passed through.
            If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
                WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
                WebDavClient.BasePath = createDirPath.LocalPath
                WebDavClient.Pass = Credentials.Password
                WebDavClient.User = Credentials.UserName
                gStatus = "clsFTPWebDav.UploadFile Upload WebDavClient"
                WebDavClient.Upload(FileName, NewFileName, FileName, blnAsync)
                If WebDavClient.statusCode <> HttpStatusCode.OK _
                   AndAlso WebDavClient.statusCode <> HttpStatusCode.Created _
                     Then Return False
                Return True

            End If
            Dim request As FtpWebRequest
            Dim response As FtpWebResponse = Nothing
            ' Schemes other than ftp, http or https stop here with an exception.
            If ServerURI.Scheme <> Uri.UriSchemeFtp Then
                Throw New ApplicationException("Wrong Scheme!")
            End If
            request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
            request.UsePassive = Passive
            request.Credentials = Credentials
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.KeepAlive = KeepAlive
            ' The whole local file is read into memory and written in one call, so its length must
            ' fit in an Integer. Only the first iLen bytes of the buffer are sent.
            Using reqStream As Stream = request.GetRequestStream()
                Using fs As New StreamReader(FileName)
                    Dim iLen As Integer = CInt(fs.BaseStream.Length)
                    Dim buffer(iLen) As Byte
                    fs.BaseStream.Read(buffer, 0, iLen)
                    reqStream.Write(buffer, 0, iLen)
                    fs.Close()
                End Using
            End Using
            ' The request stream has been closed before GetResponse runs, which reads the FTP
            ' reply sent after the transfer. ClosingData (226) returns True. Any other reply shows
            ' a message box and the function returns False. Exceptions from GetResponse reach the
            ' caller after the response is closed.
            Try
                response = CType(request.GetResponse, FtpWebResponse)
                gStatus = "clsFTPWebDav.UploadFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

                If response.StatusCode = FtpStatusCode.ClosingData Then Return True
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            Finally
                If Not response Is Nothing Then
                    response.Close()
                End If
            End Try
        Else
            ' Directory branch. The new remote folder takes the local folder's name inside
            ' ServerURI/Folder, and each child then uses that name as its Folder relative to the
            ' new ServerURI. Example: C:\x\trip with Folder "pics" creates pics/trip, and
            ' C:\x\trip\a.jpg goes to pics/trip/a.jpg.
            ServerURI = CreateNewURI(ServerURI, "/" & Folder)
            clsFTPWebDav.MakeDir(ServerURI, Path.GetFileName(FileName), Credentials, Passive)
            If recursive Then
                For Each subdir As String In Directory.GetFiles(FileName)
                    ' The recursive calls pass neither NewFileName nor blnAsync, so children keep
                    ' their own names (with '#' replaced) and upload synchronously.
                    clsFTPWebDav.UploadFile(subdir, ServerURI, Path.GetFileName(FileName), Credentials, Passive, recursive)
                Next
                For Each subdir As String In Directory.GetDirectories(FileName)
                    clsFTPWebDav.UploadFile(subdir, ServerURI, Path.GetFileName(FileName), Credentials, Passive, recursive)
                Next
            End If
        End If
    End Function
    ''' <summary>
    ''' Uses the File, Folder and connection settings of ftpProps as the target.
    ''' </summary>
    Public Overloads Shared Function UploadImage(ByVal img As Image, ByVal ftpProps As FTPProps) As Boolean
        Return UploadImage(img, ftpProps.File, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive)
    End Function
    ''' <summary>
    ''' Sends an in-memory image to Folder/FileName. WebDAV goes through the client's UploadImage,
    ''' FTP through an upload of the bytes from clsGrafics.ImageToByte. Schemes other than ftp, http
    ''' and https throw.
    ''' </summary>
    Public Overloads Shared Function UploadImage(ByVal img As Image, ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As Boolean
        gStatus = "clsFTPWebDav.UploadFile Start"
        Dim createDirPath As Uri
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        createDirPath = CreateNewURI(ServerURI, "/" & Folder)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & FileName)

        If ServerURI.Scheme <> Uri.UriSchemeFtp Then
            If ServerURI.Scheme = Uri.UriSchemeHttp OrElse ServerURI.Scheme = Uri.UriSchemeHttps Then
                WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
                WebDavClient.BasePath = createDirPath.LocalPath
                WebDavClient.Pass = Credentials.Password
                WebDavClient.User = Credentials.UserName
                WebDavClient.UploadImage(img, FileName)
                ' 200 or 201 counts as success, as in UploadFile.
                Return WebDavClient.statusCode = HttpStatusCode.OK OrElse WebDavClient.statusCode = HttpStatusCode.Created
            End If
            Throw New ApplicationException("Wrong Scheme!")
        End If
        request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.KeepAlive = KeepAlive
        Using reqStream As Stream = request.GetRequestStream()
            ' Unlike UploadFile, the bytes are produced in memory, so no local file is involved.
            Dim b As Byte() = clsGrafics.ImageToByte(img)
            Dim iLen As Integer = b.Length

            reqStream.Write(b, 0, iLen)
        End Using
        Try
            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.UploadFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            ' FTP success is ClosingData (226). Any other reply shows a message box and returns
            ' False.
            If response.StatusCode = FtpStatusCode.ClosingData Then Return True
            MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
        Finally
            If Not response Is Nothing Then
                response.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes the File of ftpProps inside its Folder.
    ''' </summary>
    Public Overloads Shared Function DeleteFile(ByVal ftpProps As FTPProps) As Boolean
        With ftpProps
            Return clsFTPWebDav.DeleteFile(.File, .ServerUri, .Folder, .Credentials, .Passive)
        End With
    End Function
    ''' <summary>
    ''' WebDAV deletes FileName relative to BasePath ServerURI/Folder. FTP sends DELE to the full
    ''' file URI.
    ''' </summary>
    Public Overloads Shared Function DeleteFile(ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As Boolean
        gStatus = "clsFTPWebDav.DeleteFile Start"
        Dim createDirPath As Uri
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        createDirPath = CreateNewURI(ServerURI, "/" & Folder)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & FileName)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            WebDavClient.Delete(FileName)
            ' WebDAV success is 200 or 204. Any other status returns False.
            If WebDavClient.statusCode <> HttpStatusCode.OK AndAlso _
                WebDavClient.statusCode <> HttpStatusCode.NoContent _
                    Then Return False
            Return True
        End If
        request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.DeleteFile
        request.KeepAlive = KeepAlive
        Try
            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.DeleteFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            ' FTP success is FileActionOK (250). Unlike the upload methods, any other reply raises
            ' an ApplicationException carrying the server's messages instead of showing a message
            ' box.
            If response.StatusCode = FtpStatusCode.FileActionOK Then Return True
            Throw New ApplicationException(response.ExitMessage & vbCrLf & response.StatusDescription)
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a clone, so the caller's props stay unchanged. It lists the target path and returns
    ''' the parsed line whose Name equals the chosen name exactly and case-sensitively. It returns
    ''' Nothing on no match, on an empty or Nothing listing, and on any exception.
    ''' </summary>
    Public Shared Function FileExistsExt(ByVal ftpProps As FTPProps, Optional ByVal file As String = "") As ExtFileInfo
        ftpProps = ftpProps.Clone
        ' The name to look up is, in order: the explicit file, then props.File, then props.Folder.
        ' A Folder name is moved into File so that the listing targets ServerUri/name. With all
        ' three empty, the name is the last segment of ServerUri and the server URI itself is
        ' listed.
        If String.IsNullOrEmpty(file) Then
            file = ftpProps.File
            If String.IsNullOrEmpty(file) Then
                file = ftpProps.Folder
                ftpProps.Folder = ""
                If String.IsNullOrEmpty(file) Then
                    file = ftpProps.GetFile
                Else
                    ftpProps.File = file
                End If
            End If
        Else
            ftpProps.File = file
        End If
        Try
            Dim arrDetails As String() = ListDirectoryDetails(ftpProps)
            If Not arrDetails Is Nothing Then
                ' The line whose Name equals file exactly is returned, also when it is the only
                ' one, so the lone entry of a listed folder is not taken for the folder itself.
                If arrDetails.Length = 1 Then
                    Dim oneExtFileInfo As New ExtFileInfo(arrDetails(0))
                    If oneExtFileInfo.Name = file Then Return oneExtFileInfo
                    Return Nothing
                ElseIf arrDetails.Length = 0 Then
                    Return Nothing
                Else
                    Dim tmpExtFileInfo As ExtFileInfo
                    For Each strDetail As String In arrDetails
                        tmpExtFileInfo = New ExtFileInfo(strDetail)
                        If tmpExtFileInfo.Name = file Then Return tmpExtFileInfo
                    Next
                    ' Several lines with none matching is logged before Nothing is returned.
                    gLog.WriteEntry("Multiple files found for " & ftpProps.FullUri.ToString)
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists ServerUri/Folder/file on a clone and looks for file among the returned names by exact
    ''' match. With no file name, any non-Nothing listing counts as existing. An empty folder lists
    ''' as Nothing and so reports False, and so does a listing error.
    ''' </summary>
    Public Shared Function FileExists(ByVal ftpProps As FTPProps, Optional ByVal file As String = "") As Boolean
        ftpProps = ftpProps.Clone
        If String.IsNullOrEmpty(file) Then
            file = ftpProps.File
        Else
            ftpProps.File = file
        End If
        Try
            Dim strDirinfo As String() = ListDirectory(ftpProps)
            If Not strDirinfo Is Nothing Then
                ' Array.IndexOf compares whole strings, so the name must appear exactly as the
                ' server returns it.
                If Not String.IsNullOrEmpty(file) AndAlso Array.IndexOf(strDirinfo, file) <> -1 Then
                    Return True
                ElseIf file = "" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates Folder under ServerUri. The File of ftpProps is not used.
    ''' </summary>
    Public Overloads Shared Function MakeDir(ByVal ftpProps As FTPProps) As Boolean
        With ftpProps
            Return MakeDir(.ServerUri, .Folder, .Credentials, .Passive)
        End With
    End Function
    ''' <summary>
    ''' Returns a clone that names a location not yet on the server. If the original does not exist,
    ''' the clone is returned unchanged. Otherwise ".~BAK" and a counter starting at 0 are appended
    ''' to the file name, the Folder, or the whole URI, and the counter is raised until FileExists
    ''' reports nothing there.
    ''' </summary>
    Public Shared Function GetFTPBackPath(ByVal ftpProps As FTPProps) As FTPProps
        ftpProps = ftpProps.Clone
        Dim i As Integer
        If FileExists(ftpProps, "") Then
            If Not String.IsNullOrEmpty(ftpProps.File) Then
                ' Loops while the candidate exists. Example: with "a.jpg" and "a.jpg.~BAK0"
                ' present, the loop ends at i = 1 and returns "a.jpg.~BAK1".
                Do Until Not FileExists(ftpProps, ftpProps.File & ".~BAK" & i)
                    i += 1
                Loop
                ' tmpFTP is the same object as the clone, not a further copy.
                Dim tmpFTP = ftpProps
                tmpFTP.File = tmpFTP.File & ".~BAK" & i
                Return tmpFTP
            Else
                Dim tmpFolder As String
                tmpFolder = ftpProps.Folder

                If Not String.IsNullOrEmpty(tmpFolder) Then
                    ftpProps.Folder = tmpFolder & ".~BAK" & i
                    ' Folder candidates are tested with FileExists and no file name. A backup
                    ' folder that exists but is empty lists as Nothing and so counts as free.
                    Do While FileExists(ftpProps, "")
                        i += 1
                        ftpProps.Folder = tmpFolder & ".~BAK" & i
                    Loop
                    Return ftpProps
                Else
                    tmpFolder = ftpProps.FullUri.ToString
                    ftpProps.ServerUri = New Uri(tmpFolder & ".~BAK" & i)
                    Do While FileExists(ftpProps, "")
                        i += 1
                        ftpProps.ServerUri = New Uri(tmpFolder & ".~BAK" & i)
                    Loop
                    Return ftpProps
                End If
            End If
        Else
            Return ftpProps
        End If
    End Function
    Public Overloads Shared Function MakeDir(ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As Boolean
        gStatus = "clsFTPWebDav.DeleteFile Start"

        Dim tmpFTPProps As New FTPProps(ServerURI, "", Folder, Credentials, Passive, False, Nothing)
        ' ServerURI is replaced by the parent so that the WebDAV client gets the parent as
        ' BasePath and the new name as argument.
        ServerURI = New Uri(tmpFTPProps.GetDirectory)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ServerURI.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' WebDAV counts only 201 Created as success. An existing folder or any other status
            ' returns False.
            Return WebDavClient.CreateDir(tmpFTPProps.GetFile) = 201
        End If

        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        request = CType(WebRequest.Create(tmpFTPProps.FullUri), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials

        request.Method = WebRequestMethods.Ftp.MakeDirectory
        request.KeepAlive = KeepAlive
        Try
            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.DeleteFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            ' FTP success is PathnameCreated (257). Other replies show a message box and return
            ' False.
            If response.StatusCode = FtpStatusCode.PathnameCreated Then Return True
            MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            Return False
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    ''' <summary>
    ''' Renames the File of ftpProps, or its Folder when File is empty, to NewName within the same
    ''' parent.
    ''' </summary>
    Public Overloads Shared Function RenameFile(ByVal ftpProps As FTPProps, ByVal NewName As String) As Boolean
        With ftpProps
            Return RenameFile(NewName, .File, .ServerUri, .Folder, .Credentials, .Passive)
        End With
    End Function
    ''' <summary>
    ''' Only the last segment of NewFTPProps is used as the new name, so the move stays inside the
    ''' current parent. A pair whose parents and servers both differ is rejected.
    ''' </summary>
    Public Overloads Shared Function RenameFile(ByVal ftpProps As FTPProps, ByVal NewFTPProps As FTPProps) As Boolean
        If ftpProps.GetDirectory = NewFTPProps.GetDirectory OrElse ftpProps.ServerUri = NewFTPProps.ServerUri Then
            With ftpProps
                Return RenameFile(NewFTPProps.GetFile, .File, .ServerUri, .Folder, .Credentials, .Passive)
            End With
        Else
            Throw New ApplicationException("Files must be in the same folder!")
        End If
    End Function
    Public Overloads Shared Function RenameFile(ByVal NewName As String, ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As Boolean
        gStatus = "clsFTPWebDav.DeleteFile Start"
        Dim createDirPath As Uri
        createDirPath = New Uri(New FTPProps(ServerURI, FileName, Folder, Credentials, Passive, False, Nothing).GetDirectory)
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        Dim tmpFTPProps As FTPProps
        tmpFTPProps = New FTPProps(ServerURI, FileName, Folder, Credentials, Passive, False, Nothing)
        ' With an empty FileName the target is the folder itself, so folders can be renamed
        ' through the same call.
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(FileName), "", "/") & FileName)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' The WebDAV destination is the full parent URI plus the new name, and 200, 201 or 204
            ' counts as success. FTP's RenameTo below takes the bare name.
            NewName = tmpFTPProps.GetDirectory & "/" & NewName
            Dim moveStatus As Integer = WebDavClient.Move(tmpFTPProps.GetFile, NewName, Nothing, True)
            Return moveStatus = 200 OrElse moveStatus = 201 OrElse moveStatus = 204
        End If
        request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive

        request.Credentials = Credentials
        ' FTP takes the bare new name. The server resolves it against the directory of the current
        ' item.
        request.RenameTo = NewName
        request.Method = WebRequestMethods.Ftp.Rename
        request.KeepAlive = KeepAlive
        Try
            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.DeleteFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            If response.StatusCode = FtpStatusCode.FileActionOK Then Return True
            MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            Return False
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    ''' <summary>
    ''' Removes the Folder of ftpProps under its ServerUri.
    ''' </summary>
    Public Overloads Shared Function RemoveDirectory(ByVal ftpProps As FTPProps, Optional ByVal Recursive As Boolean = True) As Boolean
        With ftpProps
            Return RemoveDirectory(.ServerUri, .Folder, .Credentials, .Passive, Recursive)
        End With
    End Function
    ''' <summary>
    ''' With recursive set, the folder's contents are removed first: files through DeleteFile and
    ''' every other entry through a nested call. The folder itself is removed last. A DeleteFile
    ''' exception is not caught here, so it stops the removal and reaches the caller.
    ''' </summary>
    Public Overloads Shared Function RemoveDirectory(ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean, Optional ByVal recursive As Boolean = True) As Boolean
        gStatus = "clsFTPWebDav.DeleteFile Start"
        If recursive Then
            Dim aDir() As String = ListDirectoryDetails(ServerURI, Folder, "", Credentials, Passive)
            If Not aDir Is Nothing Then

                For Each sDir As String In aDir
                    Dim tmpFileExt As ExtFileInfo
                    tmpFileExt = New ExtFileInfo(sDir)
                    ' Skips the "." and ".." entries some FTP listings include, which would
                    ' otherwise recurse into the folder itself or its parent.
                    If tmpFileExt.Name <> "." AndAlso tmpFileExt.Name <> ".." Then
                        If tmpFileExt.FileType = ExtFileInfo.ExtFileType.Normal Then
                            DeleteFile(tmpFileExt.Name, ServerURI, Folder, Credentials, Passive)
                        Else
                            ' Any entry type other than Normal is treated as a folder. The nested
                            ' call uses ServerURI/Folder as its base, so its Folder is just the
                            ' child's name.
                            RemoveDirectory(CreateNewURI(ServerURI, Folder), tmpFileExt.Name, Credentials, Passive, recursive)
                        End If
                    End If
                Next
            End If
        End If


        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        Dim tmpFTPProps As FTPProps
        ' As in MakeDir, the props split the folder into parent (WebDAV BasePath) and last segment
        ' (the name to delete).
        tmpFTPProps = New FTPProps(ServerURI, "", Folder, Credentials, Passive, False, Nothing)
        Dim createDirPath As Uri = New Uri(tmpFTPProps.GetDirectory)

        ServerURI = CreateNewURI(ServerURI, "/" & Folder)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            WebDavClient.Delete(tmpFTPProps.GetFile)
            ' WebDAV success here is 200 or 204.
            Return WebDavClient.statusCode = HttpStatusCode.OK OrElse WebDavClient.statusCode = HttpStatusCode.NoContent
        End If

        ' FTP sends RMD to ServerURI/Folder. Success is FileActionOK (250); other replies show a
        ' message box and return False.
        request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive

        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.RemoveDirectory
        request.KeepAlive = KeepAlive
        Try
            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.DeleteFile ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            If response.StatusCode = FtpStatusCode.FileActionOK Then Return True
            MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            Return False
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists ServerUri/Folder/File of ftpProps.
    ''' </summary>
    Public Overloads Shared Function ListDirectory(ByVal ftpProps As FTPProps) As String()
        Return ListDirectory(ftpProps.ServerUri, ftpProps.Folder, ftpProps.File, ftpProps.Credentials, ftpProps.Passive)
    End Function

    ''' <summary>
    ''' Returns bare entry names, or Nothing for an empty listing, a reply other than OpeningData,
    ''' or any error, so callers cannot tell a failure from an empty folder. WebDAV lists BasePath
    ''' ServerURI/Folder through List(False).
    ''' </summary>
    Public Overloads Shared Function ListDirectory(ByVal ServerURI As Uri, ByVal Folder As String, ByVal File As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As String()
        gStatus = "clsFTPWebDav.ListDirectoryShort Start"
        Dim createDirPath As Uri
        createDirPath = CreateNewURI(ServerURI, "/" & Folder)
        ' With an empty Folder the result is "/" & File, so the file sits directly under the
        ' server path.
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(Folder), "", "/") & File)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            Return WebDavClient.List(False)
        End If
        Dim strDir As String
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing
        request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.UseBinary = True
        request.KeepAlive = KeepAlive
        ' FTP listings give up after 5 seconds, and the timeout ends in the Catch below as
        ' Nothing.
        request.Timeout = 5000
        Try

            response = CType(request.GetResponse, FtpWebResponse)
            gStatus = "clsFTPWebDav.ListDirectoryShort ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            If response.StatusCode = FtpStatusCode.OpeningData Then

                Dim reader As New System.IO.StreamReader(response.GetResponseStream)
                Try
                    strDir = reader.ReadToEnd
                Finally
                    reader.Close()
                End Try


                ' Removes only the final line ending, then splits on a single delimiter character.
                ' Example: "a.jpg\r\nb.jpg\r\n" loses its last CRLF, then all LFs, then splits on
                ' CR into {"a.jpg", "b.jpg"}. A listing that uses LF only, such as "a\nb\n",
                ' splits on LF.
                If Not String.IsNullOrEmpty(strDir) Then
                    Dim crlf As String
                    crlf = (ChrW(13) & ChrW(10))
                    Dim i As Integer
                    i = strDir.LastIndexOf(crlf)
                    Dim ArrayDir As String()
                    ' i > 0 also rejects a line ending at position 0, which falls through to the
                    ' LF and CR checks.
                    If i > 0 Then
                        strDir = strDir.Remove(i, 2)
                        strDir = strDir.Replace(vbLf, "")
                        crlf = Chr(13)

                    Else
                        crlf = Chr(10)
                        i = strDir.LastIndexOf(crlf)
                        If i > 0 Then
                            strDir = strDir.Remove(i, 1)
                        Else
                            crlf = Chr(13)
                            i = strDir.LastIndexOf(crlf)
                            If i > 0 Then
                                strDir = strDir.Remove(i, 1)
                            Else
                                ' A listing with no line ending at all, such as a single name,
                                ' raises here. The Catch turns it into Nothing.
                                Throw New ApplicationException("No Delitmiter found!")
                            End If
                        End If
                    End If
                    ArrayDir = strDir.Split(CChar(crlf))
                    Return ArrayDir
                Else
                    Return Nothing
                End If
            Else
                gLog.WriteEntry(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return Nothing
            End If
        Catch
            ' Every exception, including the timeout and the missing-delimiter case, becomes
            ' Nothing.
            Return Nothing
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists ServerUri/Folder/File of ftpProps in detailed form.
    ''' </summary>
    Public Overloads Shared Function ListDirectoryDetails(ByVal ftpProps As FTPProps) As String()
        Return ListDirectoryDetails(ftpProps.ServerUri, ftpProps.Folder, ftpProps.File, ftpProps.Credentials, ftpProps.Passive)
    End Function

    ''' <summary>
    ''' Returns raw detail lines for ExtFileInfo to parse. Unlike ListDirectory, errors are not
    ''' caught and reach the caller, and a reply other than OpeningData shows a message box and
    ''' returns Nothing.
    ''' </summary>
    Public Overloads Shared Function ListDirectoryDetails(ByVal ServerURI As Uri, ByVal Folder As String, ByVal File As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As String()
        gStatus = "clsFTPWebDav.ListDirectoryDetails Start"
        Dim createDirPath As Uri
        If Not String.IsNullOrEmpty(Folder) OrElse Not String.IsNullOrEmpty(File) Then
            createDirPath = CreateNewURI(ServerURI, "/" & Folder)
            ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(Folder), "", "/") & File)

        Else
            ' With no Folder and no File, ServerURI is split into parent (WebDAV BasePath) and
            ' last segment. FTP still lists ServerURI as given. A root path "/" is used as
            ' BasePath directly.
            If Not String.IsNullOrEmpty(ServerURI.LocalPath) AndAlso ServerURI.LocalPath.Length <> 1 Then

                Dim tmpftpProps As New FTPProps(ServerURI, "", "", Nothing, False, False, Nothing)
                File = tmpftpProps.GetFile
                createDirPath = New Uri(tmpftpProps.GetDirectory)
            Else
                createDirPath = ServerURI
            End If
        End If
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' The result is assigned to the function name, so the status line after both branches
            ' still runs before returning.
            ListDirectoryDetails = WebDavClient.ListDetails(False)
        Else
            Dim strDetails As String
            Dim request As FtpWebRequest
            Dim response As FtpWebResponse = Nothing
            gStatus = "clsFTPWebDav.ListDirectoryDetails CreateFTPWebRequest"
            request = CType(WebRequest.Create(ServerURI), FtpWebRequest)
            request.UsePassive = Passive

            request.Credentials = Credentials
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            request.UseBinary = True
            request.KeepAlive = KeepAlive
            Try
                ' Detailed listings get 30 seconds, against 5 for ListDirectory.
                request.Timeout = 30000

                gStatus = "clsFTPWebDav.ListDirectoryDetails GetResponse"
                response = CType(request.GetResponse, FtpWebResponse)
                gStatus = "clsFTPWebDav.ListDirectoryDetails ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)
                If response.StatusCode = FtpStatusCode.OpeningData Then
                    Dim reader As StreamReader
                    gStatus = "clsFTPWebDav.ListDirectoryDetails GetResponseStream"
                    reader = New System.IO.StreamReader(response.GetResponseStream)
                    gStatus = "clsFTPWebDav.ListDirectoryDetails ReadToEnd"
                    strDetails = reader.ReadToEnd

                    ' Removes the final line ending the same way as ListDirectory, then splits on
                    ' the first character of the detected delimiter.
                    If Not String.IsNullOrEmpty(strDetails) Then
                        Dim crlf As String
                        crlf = (ChrW(13) & ChrW(10))
                        Dim i As Integer
                        i = strDetails.LastIndexOf(crlf)
                        Dim ArrayDetails As String()
                        If i > 0 Then
                            strDetails = strDetails.Remove(i, 2)
                        Else
                            crlf = (ChrW(10))
                            i = strDetails.LastIndexOf(crlf)
                            If i > 0 Then
                                strDetails = strDetails.Remove(i, 1)
                            Else
                                crlf = (ChrW(13))
                                i = strDetails.LastIndexOf(crlf)

                                If i > 0 Then
                                    strDetails = strDetails.Remove(i, 1)
                                Else
                                    Throw New ApplicationException("No Delitmiter found!")
                                End If
                            End If
                        End If
                        reader.Close()
                        ArrayDetails = strDetails.Split(CChar(crlf))
                        ListDirectoryDetails = ArrayDetails
                    Else
                        ListDirectoryDetails = Nothing
                    End If
                Else
                    ' A reply other than OpeningData shows a message box and returns Nothing. A
                    ' missing delimiter throws out of the method.
                    MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                    ListDirectoryDetails = Nothing
                End If
            Finally
                If Not response Is Nothing Then response.Close()
            End Try
        End If
        gStatus = "clsFTPWebDav.ListDirectoryDetails Finished"
    End Function
    ''' <summary>
    ''' Wraps the source as FTPProps, which takes the last segment of ServerURI as folder when
    ''' Folder is empty.
    ''' </summary>
    Public Shared Function Download(ByVal DestFile As String, ByVal SourceFile As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As Boolean

        Return Download(DestFile, New FTPProps(ServerURI, SourceFile, Folder, Credentials, Passive, False, Nothing))

    End Function
    ''' <summary>
    ''' Recreates the remote folder locally as Path/last segment, downloading each file and, with
    ''' Recursive set, each subfolder. The props must name a folder (empty File), otherwise the call
    ''' throws.
    ''' </summary>
    Public Shared Function DownloadDirectory(ByVal Path As String, ByVal FTPProps As FTPProps, Optional ByVal Recursive As Boolean = True) As Boolean
        If Not String.IsNullOrEmpty(FTPProps.File) Then Throw New ApplicationException("FTPProps is not a directory!")
        Dim newPath As String = IO.Path.Combine(Path, FTPProps.GetFile)
        Directory.CreateDirectory(newPath)
        Dim aDir() As String
        Try
            aDir = ListDirectoryDetails(FTPProps)
        Catch
            aDir = Nothing
        End Try
        If Not aDir Is Nothing Then
            ' The progress bar counts listing lines, including skipped ones.
            gStatusProgressbar.Maximum = aDir.Length
            gStatusProgressbar.Value = 0
            gStatusProgressbar.Visible = True
            For Each sDir As String In aDir
                If gStatusProgressbar.Value < gStatusProgressbar.Maximum Then gStatusProgressbar.Value += 1
                ' For WebDAV lines the name ends at the ChrW(8) separator. FTP lines have none and
                ' are shown whole.
                SetStatusLabel(GetLang("Downloading", "lade", "general") & " " & sDir.Split(ChrW(8))(0))
                If Not RegExThumb.Match(sDir).Success Then
                    Dim tmpFileExt As ExtFileInfo
                    tmpFileExt = New ExtFileInfo(sDir)
                    If Not IsInsideFolder(newPath, IO.Path.Combine(newPath, tmpFileExt.Name)) Then
                        gLog.WriteEntry("Skipped entry outside of " & newPath & ": " & tmpFileExt.Name)
                    ElseIf tmpFileExt.FileType = ExtFileInfo.ExtFileType.Normal Then
                        ' A file that fails stops the folder's download, so a move keeps the remote folder.
                        If Not Download(IO.Path.Combine(newPath, tmpFileExt.Name), tmpFileExt.Name, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive) Then Throw New WebException("Download failed!")
                    ElseIf Recursive Then
                        ' Folders whose names start with "." are not entered, which also covers
                        ' "." and ".." entries. The child is reached by folding Folder into
                        ' ServerUri and using the child's name as the new Folder.
                        If tmpFileExt.Name.Substring(0, 1) <> "." Then
                            Dim tmpFTPProps = FTPProps.Clone
                            tmpFTPProps.ServerUri = CreateNewURI(tmpFTPProps.ServerUri, tmpFTPProps.Folder)
                            tmpFTPProps.Folder = tmpFileExt.Name
                            DownloadDirectory(newPath, tmpFTPProps, Recursive)
                        End If
                    End If

                End If
            Next
            gStatusProgressbar.Visible = False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Example: folder "C:\dl\pics" gives root "C:\dl\pics\", so "C:\dl\pics\a.jpg" passes while
    ''' "C:\dl\pics2\a.jpg" and a name that resolves through ".." to "C:\dl\x" fail. The comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal folder As String, ByVal target As String) As Boolean
        ' Exactly one separator is put on the end, so a sibling that only shares the prefix cannot
        ' pass, and the folder itself does not count as inside it.
        Dim root As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(target).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Writes the remote file to DestFile. WebDAV counts only 200 as success. FTP streams the file
    ''' in 2048-byte chunks, and an error thrown by GetResponse reaches the caller.
    ''' </summary>
    Public Shared Function Download(ByVal DestFile As String, ByVal FTPProps As FTPProps) As Boolean
        Dim createDirPath As New Uri(FTPProps.GetDirectory)
        Dim request As FtpWebRequest
        Dim oReadStream As FileStream = Nothing
        Dim uriProvider As Uri = FTPProps.FullUri
        If uriProvider.Scheme = Uri.UriSchemeHttps OrElse uriProvider.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = uriProvider.Scheme & Uri.SchemeDelimiter & uriProvider.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.Pass = FTPProps.Credentials.Password
            WebDavClient.User = FTPProps.Credentials.UserName
            ' The client gets the parent as BasePath and the file's last segment as name.
            WebDavClient.Download(FTPProps.GetFile, DestFile)
            Return WebDavClient.statusCode = HttpStatusCode.OK
        End If
        request = CType(WebRequest.Create(FTPProps.FullUri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.DownloadFile
        request.UseBinary = True
        request.Credentials = FTPProps.Credentials
        request.UsePassive = FTPProps.Passive
        request.KeepAlive = KeepAlive
        Dim oFTPResp As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)

        Try
            ' OpeningData (150) or DataAlreadyOpen (125) means data follows. Other replies show a
            ' message box and return False.
            If oFTPResp.StatusCode = FtpStatusCode.OpeningData OrElse oFTPResp.StatusCode = FtpStatusCode.DataAlreadyOpen Then
                Dim fileLength As Long


                Dim FTPStream As Stream = oFTPResp.GetResponseStream
                fileLength = oFTPResp.ContentLength
                Dim bufferLen As Integer = 2048
                Dim buffer(bufferLen - 1) As Byte
                Dim bytesRead As Int32
                Try
                    bytesRead = FTPStream.Read(buffer, 0, bufferLen)
                    ' The local file is created after the first read, also when that read returns
                    ' 0, so an empty remote file yields an empty local file. FileMode.Create
                    ' overwrites an existing one.
                    oReadStream = New FileStream(DestFile, FileMode.Create)
                    While bytesRead > 0
                        oReadStream.Write(buffer, 0, bytesRead)
                        bytesRead = FTPStream.Read(buffer, 0, bufferLen)
                    End While
                Finally
                    FTPStream.Close()
                    FTPStream.Dispose()
                    FTPStream = Nothing
                    If oReadStream IsNot Nothing Then
                        oReadStream.Close()
                        oReadStream.Dispose()
                        oReadStream = Nothing
                    End If
                End Try
                Return True
            Else
                MsgBox(oFTPResp.ExitMessage & vbCrLf & oFTPResp.StatusDescription)
                Return False
            End If
        Finally
            If Not oFTPResp Is Nothing Then oFTPResp.Close()
        End Try
    End Function
    ''' <summary>
    ''' A source with a File copies that one file into the destination's folder under the same name,
    ''' and a source without one is passed to CopyDir. Two WebDAV locations on one host use a
    ''' server-side copy. Every other pair is streamed through a download request and an upload
    ''' request.
    ''' </summary>
    Public Shared Function Copy(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps, Optional ByVal recursive As Boolean = True) As Boolean
        gStatus = "clsFTPWebDav.Copy Start"
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then
            ' The destination is cloned before its File is set, so the caller's destination props
            ' are left as they were.
            DestFTPProps = DestFTPProps.Clone
            DestFTPProps.File = SourceFTPProps.File
        Else
            Return CopyDir(SourceFTPProps, DestFTPProps, recursive)
        End If
        Dim createDirPath As New Uri(SourceFTPProps.GetDirectory)
        Dim requestSource As WebRequest
        Dim requestDest As WebRequest
        Dim uriProvider As Uri = SourceFTPProps.FullUri

        Dim response As WebResponse = Nothing
        ' The server-side copy counts only 201 Created as success.
        If uriProvider.Scheme = Uri.UriSchemeHttps OrElse uriProvider.Scheme = Uri.UriSchemeHttp Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If DestFTPProps.ServerUri.Host = SourceFTPProps.ServerUri.Host Then
                    WebDavClient.Server = uriProvider.Scheme & Uri.SchemeDelimiter & uriProvider.Host
                    WebDavClient.BasePath = createDirPath.LocalPath
                    WebDavClient.User = SourceFTPProps.Credentials.UserName
                    WebDavClient.Pass = SourceFTPProps.Credentials.Password
                    WebDavClient.Copy(SourceFTPProps.GetFile, DestFTPProps.FullUri.ToString, Nothing, True, False)
                    Return WebDavClient.statusCode = HttpStatusCode.Created
                End If
            End If
        End If

        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeFtp Then
            Dim requestWebFTP As FtpWebRequest
            requestWebFTP = CType(WebRequest.Create(SourceFTPProps.FullUri), FtpWebRequest)

            requestWebFTP.Method = WebRequestMethods.Ftp.DownloadFile
            requestWebFTP.UseBinary = True
            requestWebFTP.UsePassive = SourceFTPProps.Passive
            requestWebFTP.Credentials = SourceFTPProps.Credentials
            requestWebFTP.KeepAlive = KeepAlive
            ' The source download reuses its connection when the destination is on the same host.
            If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                requestWebFTP.KeepAlive = True
            End If
            requestSource = requestWebFTP
        ElseIf SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            Dim Data As Object = Nothing
            WebDavClient.Server = SourceFTPProps.ServerUri.Scheme & Uri.SchemeDelimiter & SourceFTPProps.ServerUri.Host
            WebDavClient.BasePath = New Uri(SourceFTPProps.GetDirectory).LocalPath
            WebDavClient.User = SourceFTPProps.Credentials.UserName
            WebDavClient.Pass = SourceFTPProps.Credentials.Password
            ' The WebDAV source is read with a GET request built by the shared client, which first
            ' gets the source's server, parent path and credentials.
            requestSource = WebDavClient.HTTPRequest(SourceFTPProps.FullUri, "GET".ToString, Nothing, Nothing, Nothing, Nothing, Data, "image/jpeg", False, Nothing)
        Else
            Throw New ApplicationException("Wrong Scheme!")
        End If
        If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeFtp Then
            Dim requestWebFTP As FtpWebRequest
            requestWebFTP = CType(WebRequest.Create(DestFTPProps.FullUri), FtpWebRequest)
            requestWebFTP.UsePassive = DestFTPProps.Passive
            requestWebFTP.Credentials = DestFTPProps.Credentials
            requestWebFTP.Method = WebRequestMethods.Ftp.UploadFile
            requestWebFTP.KeepAlive = KeepAlive

            requestDest = requestWebFTP
        Else
            Dim DataDest As Object = Nothing
            WebDavClient.Server = DestFTPProps.ServerUri.Scheme & Uri.SchemeDelimiter & DestFTPProps.ServerUri.Host
            WebDavClient.BasePath = New Uri(DestFTPProps.GetDirectory).LocalPath
            WebDavClient.User = DestFTPProps.Credentials.UserName
            WebDavClient.Pass = DestFTPProps.Credentials.Password
            ' A destination that is not ftp is written with a PUT request built by the same
            ' client, which is first switched to the destination's server, parent path and
            ' credentials.
            requestDest = WebDavClient.HTTPRequest(DestFTPProps.FullUri, "PUT".ToString, Nothing, Nothing, Nothing, Nothing, DataDest, "image/jpeg", False, Nothing)
        End If

        Try

            response = requestSource.GetResponse
            ' AndAlso binds tighter than OrElse, so this accepts an FTP response with OpeningData
            ' or any HTTP response.
            If TypeOf response Is FtpWebResponse AndAlso CType(response, FtpWebResponse).StatusCode = FtpStatusCode.OpeningData OrElse TypeOf response Is HttpWebResponse Then

                Dim fileLength As Long

                Try
                    Using FTPStream As Stream = response.GetResponseStream()
                        fileLength = response.ContentLength
                        Dim bufferLen As Integer = 2048
                        Dim buffer(bufferLen - 1) As Byte
                        Dim bytesRead As Int32
                        bytesRead = FTPStream.Read(buffer, 0, bufferLen)
                        ' The destination's request stream is opened only after the first chunk
                        ' has been read from the source.
                        Using oReadStream As Stream = requestDest.GetRequestStream()
                            While bytesRead > 0
                                oReadStream.Write(buffer, 0, bytesRead)
                                bytesRead = FTPStream.Read(buffer, 0, bufferLen)
                            End While
                            FTPStream.Close()
                        End Using
                    End Using
                Finally
                    response.Close()
                    response = Nothing
                End Try

                Dim ftpResp As WebResponse = Nothing
                Try
                    If TypeOf requestDest Is FtpWebRequest Then
                        CType(requestDest, FtpWebRequest).ReadWriteTimeout = 60000
                    End If
                    ' The destination's reply is read after its request stream is closed. FTP
                    ' ClosingData and HTTP 200, 201 or 204 return True straight away.
                    ftpResp = requestDest.GetResponse()

                    If TypeOf ftpResp Is FtpWebResponse Then
                        With CType(ftpResp, FtpWebResponse)
                            gStatus = "clsFTPWebDav.Copy ExitMessage:" & .ExitMessage & " StatusDescription:" & .StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), .StatusCode)

                            If .StatusCode = FtpStatusCode.ClosingData Then Return True
                            MsgBox(.ExitMessage & vbCrLf & .StatusDescription)
                        End With
                    ElseIf TypeOf ftpResp Is HttpWebResponse Then
                        With CType(ftpResp, HttpWebResponse)
                            gStatus = "clsFTPWebDav.Copy ExitMessage: StatusDescription:" & .StatusDescription & " StatusCode" & [Enum].GetName(GetType(HttpStatusCode), .StatusCode)

                            If .StatusCode = HttpStatusCode.OK OrElse .StatusCode = HttpStatusCode.Created OrElse .StatusCode = HttpStatusCode.NoContent Then
                                Return True
                            Else
                                MsgBox(.StatusDescription)
                            End If
                        End With
                    End If
                Finally
                    If Not ftpResp Is Nothing Then
                        ftpResp.Close()
                        ftpResp = Nothing
                    End If
                End Try
                Return True
            ElseIf TypeOf response Is FtpWebResponse Then
                With CType(response, FtpWebResponse)
                    MsgBox(.ExitMessage & vbCrLf & .StatusDescription)
                    Return False
                End With
            ElseIf TypeOf response Is HttpWebResponse Then
                With CType(response, HttpWebResponse)
                    MsgBox(CType(.StatusCode, String) & vbCrLf & .StatusDescription)
                    Return False
                End With
            End If
        Finally
            If Not response Is Nothing Then response.Close()
        End Try

    End Function
    Public Shared Function CopyDir(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps, Optional ByVal recursive As Boolean = True) As Boolean
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then Throw New ApplicationException("Source is no directory")
        ' The destination's full URI becomes the server of the new props, so the copied folder is
        ' placed inside it.
        Dim tmpFTPProps As New FTPProps(DestFTPProps.FullUri, "", If(Not String.IsNullOrEmpty(SourceFTPProps.Folder), SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive, False, Nothing)
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                    WebDavClient.Server = SourceFTPProps.ServerUri.Scheme & Uri.SchemeDelimiter & SourceFTPProps.ServerUri.Host
                    WebDavClient.BasePath = New Uri(SourceFTPProps.GetDirectory).LocalPath
                    WebDavClient.User = SourceFTPProps.Credentials.UserName
                    WebDavClient.Pass = SourceFTPProps.Credentials.Password
                    ' Two WebDAV locations on one host are copied in one server call, with 201 as
                    ' the only success.
                    Return WebDavClient.Copy(SourceFTPProps.GetFile, tmpFTPProps.FullUri.ToString, Nothing, True, False) = 201
                End If
            End If
        End If

        ' Otherwise the folder is created and its listing walked, so files go through Copy and
        ' subfolders through a nested CopyDir.
        MakeDir(tmpFTPProps)
        Dim aDir() As String = ListDirectoryDetails(SourceFTPProps)
        If aDir Is Nothing Then Return True
        For Each sDir As String In aDir
            Dim tmpFileExt = New ExtFileInfo(sDir)
            If tmpFileExt.FileType = ExtFileInfo.ExtFileType.Normal Then
                ' This sets File on the caller's own source props, not a clone. After the loop it
                ' holds the name of the last file copied.
                SourceFTPProps.File = tmpFileExt.Name
                Copy(SourceFTPProps, tmpFTPProps)
            ElseIf tmpFileExt.FileType = ExtFileInfo.ExtFileType.HiddenDirectory OrElse tmpFileExt.FileType = ExtFileInfo.ExtFileType.Directory Then
                Dim SourceFTPPropsDir As FTPProps
                SourceFTPPropsDir = SourceFTPProps.Clone
                ' The nested source folds the current Folder into ServerUri and uses the child's
                ' name as Folder, with an empty File so CopyDir accepts it.
                SourceFTPPropsDir.ServerUri = CreateNewURI(SourceFTPProps.ServerUri, "/" & SourceFTPProps.Folder)
                SourceFTPPropsDir.Folder = tmpFileExt.Name
                SourceFTPPropsDir.File = ""
                If recursive Then CopyDir(SourceFTPPropsDir, tmpFTPProps, recursive)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds the props from the explicit values and discards the byte count.
    ''' </summary>
    Public Overloads Shared Function DownloadImage(ByVal SourceFile As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As NetworkCredential, ByVal Passive As Boolean) As System.Drawing.Image

        Dim tmpFTPProps As New FTPProps(ServerURI, SourceFile, Folder, Credentials, Passive, False, Nothing)
        Dim length As Long = 0
        Return DownloadImage(tmpFTPProps, length)
    End Function
    ''' <summary>
    ''' Returns the remote file decoded as an Image, or Nothing when the FTP transfer delivers no
    ''' bytes or the reply is neither OpeningData nor DataAlreadyOpen. length receives the number of
    ''' bytes read over FTP and is not set on the WebDAV path.
    ''' </summary>
    Public Overloads Shared Function DownloadImage(ByVal FTPProps As FTPProps, Optional ByRef length As Long = 0) As System.Drawing.Image
        Dim createDirPath As New Uri(FTPProps.GetDirectory)
        Dim request As FtpWebRequest
        Dim uriProvider As Uri = FTPProps.FullUri
        If uriProvider.Scheme = Uri.UriSchemeHttps OrElse uriProvider.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = uriProvider.Scheme & Uri.SchemeDelimiter & uriProvider.Host
            WebDavClient.BasePath = createDirPath.LocalPath
            WebDavClient.Pass = FTPProps.Credentials.Password
            WebDavClient.User = FTPProps.Credentials.UserName
            ' For WebDAV, the image comes straight from the client's DownloadImage.
            Return WebDavClient.DownloadImage(FTPProps.GetFile)
        End If
        Dim oMemoryStream As New MemoryStream
        request = CType(WebRequest.Create(FTPProps.FullUri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.DownloadFile
        request.UseBinary = True
        request.UsePassive = FTPProps.Passive
        request.Credentials = FTPProps.Credentials
        request.KeepAlive = KeepAlive
        Dim oFTPResp As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)

        Try
            If oFTPResp.StatusCode = FtpStatusCode.OpeningData OrElse oFTPResp.StatusCode = FtpStatusCode.DataAlreadyOpen Then
                Dim FTPStream As Stream = oFTPResp.GetResponseStream()
                Try
                    Dim fileLength As Long = oFTPResp.ContentLength
                    Dim bufferLen As Integer = 2048
                    Dim buffer(bufferLen - 1) As Byte
                    Dim bytesRead As Int32 = FTPStream.Read(buffer, 0, bufferLen)
                    ' DataRead records whether the first read returned anything, which separates
                    ' an empty file from a decodable one.
                    Dim DataRead As Boolean = bytesRead > 0
                    While bytesRead > 0
                        oMemoryStream.Write(buffer, 0, bytesRead)
                        bytesRead = FTPStream.Read(buffer, 0, bufferLen)
                    End While
                    If DataRead Then
                        ' The image decodes from a copy read from its start, which stays open for the image's lifetime.
                        DownloadImage = Image.FromStream(New MemoryStream(oMemoryStream.ToArray))
                        length = oMemoryStream.Length
                        Exit Function
                    Else
                        Return Nothing

                    End If
                Finally
                    FTPStream.Close()
                End Try
            Else
                ' A reply other than OpeningData or DataAlreadyOpen is logged and returns Nothing, without a message
                ' box.
                gLog.WriteEntry(oFTPResp.ExitMessage & vbCrLf & oFTPResp.StatusDescription)
                Return Nothing
            End If
        Finally
            If Not oFTPResp Is Nothing Then
                oFTPResp.Close()
            End If
            oMemoryStream.Close()
        End Try
    End Function
    ''' <summary>
    ''' Gets or builds a thumbnail for one file: stored thumbnail, then a larger stored one, then a
    ''' raw-file thumbnail or a scale of the full image. A thumbnail built here is uploaded back.
    ''' ThumbLarge and ThumbSmall come back through ByRef. Most errors are logged rather than
    ''' thrown.
    ''' </summary>
    Public Overloads Shared Sub GetThumbsOfFTPProps(ByVal FTPProps As FTPProps, ByRef ThumbLarge As System.Drawing.Image, ByRef ThumbSmall As System.Drawing.Image, Optional ByVal update As Boolean = False)
        ' A Static local of a Shared method is one object for all callers. With an initial count
        ' of 1, only one call at a time runs the body.
        Static ThreadGetThumbsOfFTPProps As New Semaphore(1, 10)
        ' Only a caller that got the slot gives it back.
        Dim Entered As Boolean = False
        Try
            ' Waits up to 100 seconds for the slot. A caller that times out gets an exception.
            Entered = ThreadGetThumbsOfFTPProps.WaitOne(100000)
            If Entered Then

                gStatus = "clsFTPWebDav.GetThumbsOfFTPProps Start"
                ' Returns without work for an empty File or for an entry known not to be a normal
                ' file.
                If String.IsNullOrEmpty(FTPProps.File) OrElse (FTPProps.extFileInfo IsNot Nothing AndAlso FTPProps.extFileInfo.FileType <> ExtFileInfo.ExtFileType.Normal) Then Exit Sub
                Dim img As Image = Nothing
                Dim ThumbFileName As String
                ThumbFileName = GetThumbFileName(FTPProps)
                Try
                    ' With update set, the stored thumbnail is ignored and the thumbnail is
                    ' rebuilt and uploaded again.
                    If Not update Then
                        Try
                            gStatus = "clsFTPWebDav.GetThumbsOfFTPProps Download Thumb " & ThumbFileName
                            ThumbLarge = DownloadImage(ThumbFileName, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)
                        Catch ex As Exception
                            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                            gStatus = "clsFTPWebDav.GetThumbsOfFTPProps DownloadThumb Error! " & ex.Message
                        End Try
                    End If
                    If ThumbLarge Is Nothing Then
                        Dim tmpFile As String = FTPProps.File
                        Dim tmpStr As String()
                        ' Example with ThumbSize 200: ThumbFileName "a_Thumb200.jpg" gives the
                        ' pattern "a_Thumb*.jpg". The names returned are checked again with Like,
                        ' and the first one whose number is at least ThumbSize is downloaded.
                        tmpStr = ListDirectory(FTPProps.ServerUri, FTPProps.Folder, ThumbFileName.Substring(0, ThumbFileName.IndexOf("_Thumb") + 6) & "*.jpg", FTPProps.Credentials, FTPProps.Passive)
                        For Each File As String In If(tmpStr, New String() {})
                            If File Like ThumbFileName.Substring(0, ThumbFileName.IndexOf("_Thumb") + 6) & "*.jpg" Then
                                Dim i As New Integer
                                i = File.IndexOf("_Thumb")
                                If i > -1 Then
                                    i += 6
                                    Dim k As New Integer
                                    k = File.IndexOf(".jpg", StringComparison.CurrentCultureIgnoreCase)
                                    ' The digits between "_Thumb" and ".jpg" give the stored size,
                                    ' so "a_Thumb400.jpg" gives 400. A name without digits there
                                    ' makes CInt throw, which the outer Catch handles.
                                    Dim j As Integer = CInt(File.Substring(i, k - i))
                                    If j >= clsGrafics.ThumbSize Then
                                        Try
                                            gStatus = "clsFTPWebDav.GetThumbsOfFTPProps Download Thumb " & ThumbFileName
                                            ThumbLarge = DownloadImage(File, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)
                                            Exit For
                                        Catch ex As Exception
                                            gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                                            gStatus = "clsFTPWebDav.GetThumbsOfFTPProps DownloadThumb Error! " & ex.Message
                                            Exit For
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                        ' A raw file is downloaded to a temporary file, a thumbnail is taken from
                        ' it, and the temporary file is deleted. The extension is lowercased
                        ' before being compared to RawExtension.
                        If ThumbLarge Is Nothing AndAlso Path.GetExtension(tmpFile).ToLower = clsGrafics.RawExtension Then
                            Dim tmpThumbPath As String = ""
                            Dim tmp As String = getTmpFile(tmpFile, ".jpg", "", False)
                            Try
                                Download(tmp, tmpFile, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)
                                ThumbLarge = clsGrafics.GetImageRawThumb(tmp, tmpThumbPath, clsGrafics.ThumbSize)
                                File.Delete(tmp)
                            Catch ex As Exception
                                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                            End Try

                        Else
                            Try
                                If ThumbLarge Is Nothing Then
                                    ' A larger stored thumbnail found above is scaled down,
                                    ' otherwise the full image is downloaded.
                                    img = DownloadImage(FTPProps, 0)
                                Else
                                    img = ThumbLarge
                                End If
                                ' If the download gave Nothing, reading Height throws, the error
                                ' is logged, and ThumbLarge stays Nothing.
                                FTPProps.imgHeight = img.Height
                                FTPProps.imgWidth = img.Width
                                If clsGrafics.ThumbsFast Then
                                    ThumbLarge = clsGrafics.GetThumbFastFromImg(clsGrafics.ThumbSize, img, False)
                                Else
                                    ThumbLarge = clsGrafics.GetThumb(clsGrafics.ThumbSize, img, False)
                                End If

                            Catch ex As Exception
                                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "", False))
                            End Try
                        End If
                        ' The result is stored under ThumbFileName so the next call finds it
                        ' directly. An upload failure is only logged.
                        If Not ThumbLarge Is Nothing Then
                            gStatus = "clsFTPWebDav.GetThumbsOfFTPProps UploadImageThumb"
                            Try
                                UploadImage(ThumbLarge, ThumbFileName, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)
                            Catch ex As Exception
                                gLog.WriteException(ex, TraceEventType.Error, clsErrorHandling.MakeErrText(ex, "clsFTPWebDav.GetThumbsOfFTPProps", False))
                                gStatus = "clsFTPWebDav.GetThumbsOfFTPProps UploadImageError: " & ex.Message
                            End Try
                        End If
                    End If
                    If ThumbLarge Is Nothing Then
                        ThumbSmall = Nothing
                    Else
                        ' A 32-pixel small thumbnail is built only when the caller passed none.
                        If ThumbSmall Is Nothing Then
                            If clsGrafics.ThumbsFast AndAlso clsExif.ContainsProperties(ThumbLarge) Then
                                ThumbSmall = clsGrafics.GetThumbFastFromImg(32, ThumbLarge, False)
                            Else
                                ThumbSmall = clsGrafics.GetThumb(32, ThumbLarge, False)
                            End If
                        End If
                        ' A large thumbnail that is not square is rebuilt at ThumbSize with the
                        ' same helpers.
                        If ThumbLarge.Width <> ThumbLarge.Height Then
                            If clsGrafics.ThumbsFast AndAlso clsExif.ContainsProperties(ThumbLarge) Then
                                ThumbLarge = clsGrafics.GetThumbFastFromImg(clsGrafics.ThumbSize, ThumbLarge, False)
                            Else
                                ThumbLarge = clsGrafics.GetThumb(clsGrafics.ThumbSize, ThumbLarge, False)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    clsErrorHandling.HandleError(ex, "clsFTPWebDav.GetThumbsOfFTPProps")
                End Try
            Else
                ' Thrown when the slot was not free within the wait. Since Entered stays False,
                ' the Finally does not release.
                Throw New ApplicationException("GetThumbsOfFTPProps Timeout!")
            End If
        Finally
            If Entered Then ThreadGetThumbsOfFTPProps.Release()
        End Try
    End Sub
    ''' <summary>
    ''' Example with ThumbSize 200: File "IMG_1.jpg" gives "IMG_1_Thumb200.jpg". A URI that
    ''' RegExThumb already matches keeps its File, so a thumbnail is its own thumbnail name.
    ''' </summary>
    Public Shared Function GetThumbFileName(ByVal ftpProps As FTPProps) As String
        If Not RegExThumb.Match(ftpProps.FullUri.ToString).Success Then
            Return Path.GetFileNameWithoutExtension(ftpProps.File) & "_Thumb" & CType(clsGrafics.ThumbSize, String) & ".jpg"
        Else
            Return ftpProps.File
        End If
    End Function
    ''' <summary>
    ''' Appends a local file's bytes to the remote file at FullUri with FTP APPE. There is no WebDAV
    ''' branch, so the URI must use ftp.
    ''' </summary>
    Public Shared Function AppendFileOnServer(ByVal fileName As String, ByVal ftpProps As FTPProps) As Boolean
        gStatus = "clsFTPWebDav.AppendFileOnServer Start"
        ' WebRequest.Create returns an FtpWebRequest only for ftp URIs, so for other schemes the
        ' CType fails here.
        Dim request As FtpWebRequest = CType(WebRequest.Create(ftpProps.FullUri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.AppendFile
        Dim contents As Byte()

        Using fs As StreamReader = New StreamReader(fileName)
            ' The file's bytes are sent as they are, so ContentLength is the file size on disk.
            contents = New BinaryReader(fs.BaseStream).ReadBytes(CInt(fs.BaseStream.Length))
            fs.Close()
        End Using

        ' ContentLength is set before the request stream is opened, as FtpWebRequest requires for
        ' an upload size.
        request.ContentLength = contents.Length
        request.Credentials = ftpProps.Credentials
        request.UsePassive = ftpProps.Passive
        request.KeepAlive = KeepAlive

        Dim requestStream As Stream = request.GetRequestStream
        Try
            requestStream.Write(contents, 0, contents.Length)
        Finally
            requestStream.Close()
        End Try


        ' The request stream is closed before the reply is read, which marks the end of the
        ' appended data.
        Dim response As FtpWebResponse = CType(request.GetResponse, FtpWebResponse)
        Try
            gStatus = "clsFTPWebDav.AppendFileOnServer ExitMessage:" & response.ExitMessage & " StatusDescription:" & response.StatusDescription & " StatusCode" & [Enum].GetName(GetType(FtpStatusCode), response.StatusCode)

            ' Success is ClosingData (226), as for an upload, or FileActionOK (250).
            If response.StatusCode = FtpStatusCode.ClosingData OrElse response.StatusCode = FtpStatusCode.FileActionOK Then Return True
            MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            Return False
        Finally
            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    ''' <summary>
    ''' Builds a Size x Size collage of up to Number random picture thumbnails from the folder on
    ''' the background image, in a square grid with a Border offset. It returns Nothing when the
    ''' folder has no picture files.
    ''' </summary>
    Public Shared Function GetPictureFolderImage(ByVal Size As Integer, ByVal FTPProps As FTPProps, ByVal BackImage As Image, ByVal Number As Integer, ByVal Border As Integer) As System.Drawing.Image
        gStatus = "clsFTPWebDav.GetPictureFolderImage Start"
        Dim tmpImage As Image
        Dim thumbImages(Number - 1) As Image
        Dim GridW As Integer, tmpNumber As Integer
        Dim Extensions As String
        Extensions = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(clsGrafics.ShowRaw, clsGrafics.RawExtension, "")
        Dim i As Integer, j As Integer
        ' The background is scaled to Size first, so the thumbnails are drawn on that scaled copy.
        Dim returnImage As Image = clsGrafics.GetThumb(Size, BackImage, False)

        Dim DirList As String() = ListDirectory(FTPProps)

        Dim iFound() As Integer
        Dim pfiles As Collections.Specialized.StringCollection = clsGrafics.GetPictureFiles(DirList, Extensions)
        ' The extension list here has no trailing "." and is handed to clsGrafics.GetPictureFiles
        ' for filtering.
        If pfiles Is Nothing OrElse pfiles.Count <= 0 Then Return Nothing

        If pfiles.Count < Number Then
            Number = pfiles.Count
        End If
        GridW = CInt(Int(Math.Sqrt(Number) + 0.99))  'Ergibt 9 bei 9 64 bei 64 usw

        ' The count is rounded up to a full square. Example: Number 9 with 5 pictures gives Number
        ' 5, then GridW = Int(2.236 + 0.99) = 3, then Number 9.
        Number = CInt(Math.Pow(GridW, 2))
        ReDim iFound(Number)
        ReDim thumbImages(Number - 1)

        ' Cell size after the border share. Example: Size 300, GridW 3, Border 3 and Number 9 give
        ' 100 - (18 \ 9) = 98 pixels.
        Dim tmpSize As Integer = (Size \ GridW) - ((2 * GridW * Border) \ Number)

        gStatus = "clsFTPWebDav.GetPictureFolderImage Found PicFiles: " & pfiles.Count
        ' The loop stops when every cell is filled, every file is used, or after Count * 10 draws,
        ' so repeated random hits cannot loop forever.
        While i < Number AndAlso i < pfiles.Count
            j += 1
            If j > pfiles.Count * 10 Then
                Exit While
            End If

            ' Rnd(1) gives a value in [0, 1), so iRND ranges from 1 to Count.
            Dim iRND As Integer = CInt(Int((Rnd(1) * pfiles.Count))) + 1
            gStatus = "clsFTPWebDav.GetPictureFolderImage RANDOMIZING iRND = " & iRND

            Dim File As String = pfiles(iRND - 1)
            If Array.IndexOf(iFound, iRND) = -1 Then
                gStatus = "clsFTPWebDav.GetPictureFolderImage Found Picture " & File
                ' Indices are stored 1-based, so the zeros that fill a fresh iFound never
                ' match a drawn index. Storing iRND - 1 instead would make the first file look
                ' taken from the start.
                iFound(i) = iRND
                Dim tmpImg As Image = Nothing
                tmpImage = Nothing
                Dim tmpFtpProp As FTPProps = FTPProps.Clone
                tmpFtpProp.extFileInfo = Nothing
                tmpFtpProp.File = File
                GetThumbsOfFTPProps(tmpFtpProp, tmpImage, tmpImg)
                thumbImages(i) = tmpImage
                i += 1
            Else
                gStatus = "clsFTPWebDav.GetPictureFolderImage File is already Selected " & File
            End If
        End While
        Dim k As Integer = GridW - 1
        Dim l As Integer = GridW - 1
        gStatus = "clsFTPWebDav.GetPictureFolderImage Draw Images"

        ' Draws onto BackImage scaled to Size, which is also the return value. A BackImage already
        ' Size x Size is itself changed.
        Using g As Graphics = Graphics.FromImage(returnImage)
            tmpNumber = 0
            Dim K0 As Integer
            Dim L0 As Integer
            Dim iNumber As Integer
            For K0 = 0 To k
                For L0 = 0 To l
                    ' K0 is the column and L0 the row, and iNumber = K0 * GridW + L0, so the
                    ' thumbnails fill the grid column by column.
                    iNumber = (K0 * GridW) + L0

                    If Not thumbImages(iNumber) Is Nothing AndAlso iNumber < Number Then
                        g.DrawImage(thumbImages(iNumber), K0 * tmpSize + Border, L0 * tmpSize + Border, tmpSize, tmpSize)

                        ' Each thumbnail is disposed once it is drawn. Cells without a picture
                        ' keep what the background already shows.
                        thumbImages(iNumber).Dispose()
                        thumbImages(iNumber) = Nothing

                    End If
                Next
            Next
        End Using


        Return returnImage
    End Function
    ''' <summary>
    ''' Drops one trailing slash, so "a//" becomes "a/". Strings shorter than two characters, such
    ''' as "/", are returned unchanged.
    ''' </summary>
    Public Shared Function RemoveLastSlash(ByVal s As String) As String
        If s.Length < 2 Then Return s
        If s.Substring(s.Length - 1) = "/" Then
            s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function
    ''' <summary>
    ''' One parsed listing line. FTP gives a Unix-style line with permissions, link count, owner,
    ''' group, size, date and name. WebDAV gives the name, a ChrW(8) character and an XML fragment
    ''' of DAV properties.
    ''' </summary>
    Class ExtFileInfo
        Public Permission As String
        ''' <summary>
        ''' FTP listing lines give Directory or Normal by their permissions, other entries the number
        ''' parsed after them. Directory2 never survives parsing.
        ''' </summary>
        Enum ExtFileType
            undefined = 0
            Normal = 1
            File = Normal
            HiddenDirectory = 2
            Navigator = 3
            Directory = 4
            Directory2 = 5
        End Enum
        ''' <summary>
        ''' For FTP lines this comes from the first character of the permissions or from the link
        ''' count. For WebDAV lines it comes from resourcetype.
        ''' </summary>
        Public FileType As ExtFileType
        Public Owner As String
        ''' <summary>
        ''' After FTP parsing this holds the text of the number first read as size, not a file
        ''' extension.
        ''' </summary>
        Public Ext As String
        Public Size As Long
        Public [Date] As Date
        Public Name As String
        ''' <summary>
        ''' The parsed WebDAV property document. It stays Nothing for FTP lines.
        ''' </summary>
        Public WebDavXML As Xml.XmlDocument
        Public Sub New()

        End Sub
        ''' <summary>
        ''' The input chooses the branch: no ChrW(8) and at least one space gives FTP parsing, and a
        ''' ChrW(8) gives WebDAV parsing. A line with neither leaves every field at its default.
        ''' </summary>
        Public Sub New(ByVal ExtFileInfo As String)
            Dim regNumber As Regex = New Regex("\b\d+\b")
            Dim intDay As Integer
            Dim strMonth As String
            Dim strTime As String = Nothing
            Dim intYear As Integer
            Dim iL As Integer
            Dim iLs As Integer
            ' ChrW(8), the backspace character, separates the name from the XML in WebDAV entries.
            iL = ExtFileInfo.IndexOf(ChrW(8))
            iLs = ExtFileInfo.IndexOf(" "c)


            ' The FTP line is consumed from the left. Each field found is cut off, and the
            ' remainder is matched again for the next field.
            If iL = -1 AndAlso iLs <> -1 Then
                Permission = ExtFileInfo.Substring(0, iLs)
                ExtFileInfo = ExtFileInfo.Substring(iLs + 1)


                Dim eM As System.Text.RegularExpressions.Match = regNumber.Match(ExtFileInfo)
                If eM.Success Then
                    ' The first number after the permissions is the link count. A permission
                    ' starting with "d" gives Directory and one starting with "-" gives Normal;
                    ' otherwise the number is taken as the file type. Directory2 is folded into
                    ' Directory, so callers test only one directory value.
                    FileType = If(Permission.StartsWith("d"), ExtFileType.Directory, If(Permission.StartsWith("-"), ExtFileType.Normal, CType(CInt(eM.Value), ExtFileType)))
                    If FileType = ExtFileType.Directory2 Then
                        FileType = ExtFileType.Directory
                    End If
                    ExtFileInfo = ExtFileInfo.Substring(eM.Index + eM.Length + 1)
                Else
                    Throw New ApplicationException("FileType not found2!")

                End If
                ' The next whole number is taken as size and removed with the character after it.
                ' Example: "1000 1000 1234 ..." with a numeric owner first gives Size 1000 here,
                ' which the check below corrects.
                eM = regNumber.Match(ExtFileInfo)
                If eM.Success Then
                    Me.Size = CLng(eM.Value)
                    ExtFileInfo = ExtFileInfo.Substring(0, eM.Index) & ExtFileInfo.Substring(eM.Index + eM.Length + 1)
                Else
                    Throw New ApplicationException("Size not found2!")

                End If
                ' Owner is the next token, then Ext the token after it, which is the group for an
                ' ordinary line.
                ExtFileInfo = Trim(ExtFileInfo)
                iLs = ExtFileInfo.IndexOf(" "c)
                Owner = ExtFileInfo.Substring(0, iLs)
                ExtFileInfo = ExtFileInfo.Substring(iLs + 1)
                ExtFileInfo = Trim(ExtFileInfo)
                iLs = ExtFileInfo.IndexOf(" "c)
                Ext = ExtFileInfo.Substring(0, iLs)
                Try
                    Dim e As String = CStr(Me.Size)
                    ' When the group token is a positive number, it was the real size, so the
                    ' earlier match was the owner. Example: owner and group "1000" with size
                    ' "1234" end as Size 1234 and Ext "1000". Otherwise Ext receives the size
                    ' text.
                    If Val(Ext) > 0 AndAlso CInt(Ext) > 0 Then
                        Me.Size = CInt(Ext)
                    End If
                    Ext = e
                Catch

                End Try
                ExtFileInfo = ExtFileInfo.Substring(iLs + 1)
                ' The month is the first three-character run of non-digits between word
                ' boundaries.
                Dim regMonth As Regex = New Regex("\b\D{3}\b")
                eM = regMonth.Match(ExtFileInfo)

                If eM.Success Then
                    strMonth = eM.Value
                    ExtFileInfo = ExtFileInfo.Substring(eM.Index + eM.Length + 1)
                Else
                    Throw New ApplicationException(" Month not found2!")

                End If

                ' The day is one or two digits, and the day token and the space after it are cut
                ' off.
                Dim regDay As Regex = New Regex("\b\d{1,2}\b")
                eM = regDay.Match(ExtFileInfo)
                If eM.Success Then
                    intDay = CInt(eM.Value)
                    ExtFileInfo = ExtFileInfo.Substring(eM.Index + eM.Length + 1)

                Else
                    Throw New ApplicationException(" Day not found2!")

                End If
                ' A four-digit year is cut from the front of the remainder. Without one, an hh:mm
                ' time is taken and the current year is used.
                Dim regYear As Regex = New Regex("\b\d{4}\b")
                eM = regYear.Match(ExtFileInfo)

                If eM.Success Then
                    intYear = CInt(eM.Value)
                    ExtFileInfo = ExtFileInfo.Substring(0 + eM.Length + 1)

                Else
                    Dim regTime As Regex = New Regex("\b\d\d\:\d\d\b")
                    eM = regTime.Match(ExtFileInfo)
                    If eM.Success Then
                        strTime = eM.Value
                        intYear = Now.Year
                        ExtFileInfo = ExtFileInfo.Substring(eM.Index + eM.Length + 1)
                    Else
                        Throw New ApplicationException("Year and Time not found2!")

                    End If
                End If
                ' The date is built from month, day, year and optional time as text and parsed
                ' with CDate.
                Me.Date = CDate(strMonth & " " & intDay & " " & intYear & If(Not String.IsNullOrEmpty(strTime), " " & strTime, ""))

                ' The rest of the line is the name, so names containing spaces are kept whole.
                Name = Trim(ExtFileInfo)
            ElseIf iL <> -1 Then

                ' The XML after the separator is wrapped in a root element, and its properties are
                ' looked up as children of that root in the DAV: namespace under the prefix "d".
                Dim xmlDoc As XmlDocument = New XmlDocument()
                Dim declaration As XmlDeclaration
                declaration = xmlDoc.CreateXmlDeclaration("1.0", Nothing, "yes")
                xmlDoc.InsertBefore(declaration, xmlDoc.DocumentElement)
                Dim nsmgr As New Xml.XmlNamespaceManager(xmlDoc.NameTable)
                nsmgr.AddNamespace("d", "DAV:")
                Dim root As XmlElement = xmlDoc.CreateElement("root")
                xmlDoc.AppendChild(root)
                root.InnerXml = ExtFileInfo.Substring(iL + 1)
                Dim node As XmlNode = root.SelectSingleNode("d:resourcetype", nsmgr)

                ' A resourcetype whose XML contains "d:collection" makes a folder. A fragment with
                ' no resourcetype leaves node as Nothing, and the call throws.
                If node.InnerXml.IndexOf("d:collection") <> -1 Then
                    FileType = ExtFileType.Directory
                Else
                    FileType = ExtFileType.Normal
                    Try
                        node = root.SelectSingleNode("d:getcontentlength", nsmgr)
                        Size = CLng(node.InnerText)
                    Catch

                    End Try

                End If

                ' A missing or unparsable getlastmodified leaves the default Date value. A missing
                ' getcontentlength leaves Size at 0.
                Dim dateLastModified As Date
                Try
                    node = root.SelectSingleNode("d:getlastmodified", nsmgr)
                    dateLastModified = CDate(node.InnerText)
                Catch

                End Try
                Me.Date = dateLastModified
                ' The name is the text before the separator with slashes trimmed from both ends,
                ' so "/dav/pics/" becomes "dav/pics".
                Name = ExtFileInfo.Substring(0, iL).Trim("/"c)
                WebDavXML = xmlDoc
            End If

        End Sub

    End Class

End Class
