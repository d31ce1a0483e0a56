' Copies, lists, renames and deletes files and folders on FTP servers through FtpWebRequest, and
' on http/https WebDAV servers through one shared WebDAVClient, picking the path by the URI
' scheme. Callers describe a remote target with an FTPProps (server URI, folder, file,
' credentials, passive flag). Most operations have an FTPProps overload that unpacks it into a
' parameter overload, and that overload builds the target URI with CreateNewURI. Listings come
' back as raw lines that ExtFileInfo parses into type, size, date and name; FileExistsExt,
' RemoveDirectory, DownloadDirectory and CopyDir walk those parsed entries. Each WebDAV branch
' sets the shared client's Server, BasePath, User and Pass right before its call, because the
' client keeps them between calls. The thumbnail helpers combine download, list and upload to
' fetch, build and store thumbnails next to the pictures.
Imports System.Net
Imports System.IO
Imports System
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.IO.Path
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Diagnostics.CodeAnalysis
Imports System.Xml

Imports LibBrabeTro.clsErrorHandling
Imports LibBrabeTro.clsStatusbar

Public Class clsFTPWebDav
    ''' <summary>
    ''' Prefix for the progress texts written to gStatus, so each message names this class.
    ''' </summary>
    Const className As String = "clsFTPWebDav"
    ''' <summary>
    ''' One client shared by every method and caller here. Each WebDAV branch first overwrites
    ''' Server, BasePath, User and Pass, and those values stay on the client after the call, so a
    ''' new WebDAV call must set all four itself before using it.
    ''' </summary>
    Public Shared ReadOnly WebDavClient As New WebDAVClient
    ''' <summary>
    ''' Shared flag, False until set, copied into the KeepAlive property of the FTP requests built
    ''' in this class.
    ''' </summary>
    Private Shared _KeepAlive As Boolean

    Public Shared Property KeepAlive() As Boolean
        Get
            Return _KeepAlive
        End Get
        Set(ByVal value As Boolean)
            _KeepAlive = value
        End Set
    End Property

    ''' <summary>
    ''' Appends path to the path of OldUri
    ''' </summary>
    ''' <param name="OldUri"></param>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateNewURI(ByVal OldUri As Uri, ByVal path As String) As Uri
        ' An empty or Nothing path returns OldUri itself, so callers may pass an empty file or
        ' folder without getting a trailing slash.
        If String.IsNullOrEmpty(path) Then
            Return OldUri
        End If
        ' Collapses doubled slashes in the relative part before joining, e.g. "a//b.jpg" becomes
        ' "a/b.jpg".
        path = path.Replace("//", "/")
        Dim newPath As String = If(OldUri.PathAndQuery = "/", "", OldUri.PathAndQuery) & If(path.Substring(0, 1) = "/", "", "/") & path
        ' A second pass removes the doubled slash that appears when the old path already ends in
        ' one, e.g. "/base/" & "/x" = "/base//x" becomes "/base/x".
        newPath = newPath.Replace("//", "/")
        ' Because newPath starts with "/", the Uri constructor replaces the whole path of OldUri
        ' and keeps its scheme, host and port.
        Return New Uri(OldUri, newPath)
    End Function


    ''' <summary>
    ''' One remote location: a server URI plus an optional Folder and File that FullUri joins.
    ''' GetDirectory and GetFile split a full URI back at its last slash.
    ''' </summary>
    Public Class FTPProps
        ''' <summary>
        ''' Listing entry of the target when known. LoadUri fills it, and GetThumbsOfFTPProps skips
        ''' targets whose entry is not a normal file.
        ''' </summary>
        Public extFileInfo As clsFTPWebDav.ExtFileInfo
        Public Folder As String
        ''' <summary>
        ''' Pixel size of the picture, written by GetThumbsOfFTPProps when it decodes an image for
        ''' this target.
        ''' </summary>
        Public imgWidth, imgHeight As Long
        ''' <summary>
        ''' Backing field of Credentials. Reading it directly can give Nothing, where the
        ''' Credentials property would create an empty credential instead.
        ''' </summary>
        Public _Credentials As System.Net.NetworkCredential
        ''' <summary>
        ''' Copied into UsePassive of every FTP request built from these props.
        ''' </summary>
        Public Passive As Boolean
        Public [ReadOnly] As Boolean
        Public isInitialized As Boolean

        ''' <summary>
        ''' MemberwiseClone copies field values only, so the clone shares the same NetworkCredential
        ''' and ExtFileInfo objects with the original. Setting File, Folder or ServerUri on the
        ''' clone replaces its own references and leaves the original unchanged.
        ''' </summary>
        Public Function Clone() As clsFTPWebDav.FTPProps
            Return CType(Me.MemberwiseClone(), clsFTPWebDav.FTPProps)
        End Function

        ''' <summary>
        ''' Copies server URI, file, folder, flags, credentials and extFileInfo. _ServerUri is
        ''' written directly, so no scheme check runs, and imgWidth, imgHeight and isInitialized
        ''' keep their defaults. Reading ftpProps.Credentials creates an empty credential on the
        ''' source when it had none.
        ''' </summary>
        Public Sub New(ByVal ftpProps As clsFTPWebDav.FTPProps)
            Me._ServerUri = ftpProps.ServerUri
            Me.File = ftpProps.File
            Me.extFileInfo = ftpProps.extFileInfo
            Me.Folder = ftpProps.Folder
            Me.Passive = ftpProps.Passive
            Me.ReadOnly = ftpProps.ReadOnly
            Me._Credentials = ftpProps.Credentials
        End Sub

        ''' <summary>
        ''' Builds props from parts. When Folder is empty, the last segment of ServerURI is moved
        ''' into Folder, so "server/folder" URIs and separate server and folder arguments end up in
        ''' the same shape.
        ''' </summary>
        Public Sub New(ByVal ServerURI As Uri, ByVal File As String _
                       , ByVal Folder As String, ByVal Credentials As System.Net.NetworkCredential _
                       , ByVal Passive As Boolean, ByVal [ReadOnly] As Boolean _
                       , ByVal extFileInfo As clsFTPWebDav.ExtFileInfo)
            _ServerUri = ServerURI
            ' At this point Folder and File are still unset, so FullUri equals the server URI and
            ' GetFile returns its last segment.
            If String.IsNullOrEmpty(Folder) Then
                Folder = Me.GetFile

                If Me.GetDirectory = "ftp:/" Or Me.GetDirectory = "https:/" Or Me.GetDirectory = "http:/" Then
                    Folder = ""
                Else
                    _ServerUri = New Uri(Me.GetDirectory)
                End If
            End If
            Me.Folder = Folder

            ' File must not be Nothing, since its setter calls LastIndexOf on the value. The
            ' setter also drops any path before the last slash.
            Me.File = File
            Me._Credentials = Credentials
            Me.Passive = Passive
            Me.ReadOnly = [ReadOnly]
            Me.extFileInfo = extFileInfo

        End Sub


        ''' <summary>
        ''' Leaves every field at its default. FullUri stays Nothing until ServerUri is set, and
        ''' Credentials creates an empty credential on first read.
        ''' </summary>
        Public Sub New()


        End Sub
        ''' <summary>
        ''' DirectoryName without last Slash
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>if a FTPFileName ftp://abc/xy/bla.de is present then the Directory ftp//abc/xy is returned</remarks>
        Public Function GetDirectory() As String
            If Me.FullUri.ToString.Length > 1 Then
                Dim path As String = Me.FullUri.ToString
                Dim i As Integer = path.LastIndexOf("/")
                ' Each pass removes a final slash and looks again, so several trailing slashes are
                ' all dropped.
                While i = (path.Length - 1)
                    path = path.Substring(0, path.Length - 1)
                    i = path.LastIndexOf("/")
                End While
                Return path.Substring(0, i)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Mirror of GetDirectory: the text after the last slash once trailing slashes are gone.
        ''' </summary>
        Public Function GetFile() As String
            If Me.FullUri.ToString.Length > 1 Then
                Dim path As String = Me.FullUri.ToString
                Dim i As Integer = path.LastIndexOf("/")
                While i = (path.Length - 1)
                    path = path.Substring(0, path.Length - 1)
                    i = path.LastIndexOf("/")
                End While

                Return path.Substring(i + 1, path.Length - i - 1)
            End If
            Return Nothing
        End Function

        Public Property Credentials() As System.Net.NetworkCredential
            Get
                ' Creates an empty credential on first read, so callers can read UserName and
                ' Password without a Nothing check.
                If Me._Credentials Is Nothing Then
                    Me._Credentials = New System.Net.NetworkCredential
                End If
                Return Me._Credentials
            End Get
            Set(ByVal value As System.Net.NetworkCredential)
                Me._Credentials = value
            End Set
        End Property

        Private _File As String

        Public Property File() As String
            Get
                Return Me._File

            End Get
            Set(ByVal Value As String)
                ' Keeps only the last path segment, e.g. "a/b/c.jpg" is stored as "c.jpg"; a value
                ' without a slash is stored unchanged.
                Dim idx As Integer = Value.LastIndexOf("/"c)
                If Not idx = -1 Then
                    Value = Value.Substring(idx + 1)
                End If
                Me._File = Value
            End Set
        End Property

        Public ReadOnly Property FullUri() As Uri
            Get
                Dim ret As Uri
                If Not Me.ServerUri Is Nothing Then
                    If Not String.IsNullOrEmpty(Me.Folder) Then
                        ret = CreateNewURI(Me._ServerUri, _
                                    If(String.IsNullOrEmpty(Me.Folder), "", "/") & Me.Folder & _
                                    If(String.IsNullOrEmpty(Me.File), "", "/") & Me.File)
                    Else
                        ret = CreateNewURI(Me._ServerUri, Me.File)
                    End If
                Else
                    Return Nothing
                End If
                Return ret
            End Get
        End Property

        Private _ServerUri As Uri

        Public Property ServerUri() As Uri
            Get
                Return Me._ServerUri
            End Get
            Set(ByVal value As Uri)
                ' Accepts only ftp, http and https, the schemes the operations here branch on. A
                ' Nothing value throws when its Scheme is read. The constructors write _ServerUri
                ' directly and skip this check.
                If Not value.Scheme = Uri.UriSchemeFtp AndAlso Not value.Scheme = Uri.UriSchemeHttp AndAlso Not value.Scheme = Uri.UriSchemeHttps Then
                    Throw New ApplicationException("Wrong Scheme (not URISchemeFtp)")
                End If

                Me._ServerUri = value

            End Set
        End Property
        ''' <summary>
        ''' Loads a full URI and splits it into ServerUri, Folder and File. The target must exist on
        ''' the server; otherwise an ApplicationException is thrown. Only the Normal file type is
        ''' split; directories keep the whole URI as ServerUri with empty Folder and File.
        ''' </summary>
        Public Sub LoadUri(ByVal Uri As Uri)
            Me.File = ""
            Me.Folder = ""
            Me.ServerUri = Uri

            ' With File and Folder cleared, FileExistsExt matches the last segment of the URI
            ' against the listing of the URI itself.
            Me.extFileInfo = FileExistsExt(Me)
            If Not Me.extFileInfo Is Nothing Then
                ' Only a normal file is split. A directory entry leaves the whole URI in
                ' ServerUri.
                If Me.extFileInfo.FileType = clsFTPWebDav.ExtFileInfo.ExtFileType.Normal Then

                    Dim File As String = Me.GetFile
                    Me.ServerUri = New Uri(Me.GetDirectory)
                    Dim Folder As String = Me.GetFile

                    ' Folder is taken only when the parent has a last segment to give.
                    If Not String.IsNullOrEmpty(Folder) Then
                        Me.ServerUri = New Uri(Me.GetDirectory)
                        Me.Folder = Folder
                    End If
                    Me.File = File
                End If
            Else
                ' A Nothing result covers both a missing target and any listing error, because
                ' FileExistsExt returns Nothing on exceptions.
                Throw New ApplicationException("URI " & Uri.ToString & " could not be loaded because it does not exist!")
            End If
        End Sub

        ''' <summary>
        ''' Tells whether any name in the listing of these props has a known picture extension. A
        ''' failed listing counts as having no pictures, and when nothing matches the function
        ''' returns its default, False.
        ''' </summary>
        Public Function hasPictureFiles() As Boolean
            Dim filenames() As String
            Try
                filenames = ListDirectory(Me)
            Catch
                filenames = Nothing
            End Try
            If Not filenames Is Nothing Then
                Dim tmp As String
                Dim Ext As String

                ' The RAW extension from clsGrafics is added only when ShowRaw is set, so RAW
                ' files count as pictures only then.
                Dim AllowedExtensions As String = ".jpg.jpe.tif.bmp.pcx.jpeg.tiff.png.gif.wmf.ppm" & If(clsGrafics.ShowRaw, clsGrafics.RawExtension, "") & "."

                For Each tmp In filenames
                    Try
                        ' GetExtension keeps the leading dot, e.g. ".JPG", and the
                        ' case-insensitive search below still finds it in the list.
                        Ext = Path.GetExtension(tmp)
                        If Not String.IsNullOrEmpty(Ext) Then
                            If Not Ext = "." Then
                                ' The extension is found by IndexOf in the joined string, an
                                ' ordinal search that ignores case.
                                If AllowedExtensions.IndexOf(Ext, StringComparison.OrdinalIgnoreCase) <> -1 Then
                                    Return True
                                End If
                            End If
                        End If

                    Catch
                    End Try
                Next
            End If


        End Function
    End Class

    ''' <summary>
    ''' One entry of a directory listing, built either from an FTP LIST line or from a WebDAV line
    ''' of the form name, Chr(8), property XML.
    ''' </summary>
    Public Class ExtFileInfo
        'String Permissions, string FileType,string Owner, Int64 Size,Date Date, String Name
        Enum ExtFileType
            ''' <summary>
            ''' Default value. An entry built from text that has neither Chr(8) nor a space keeps
            ''' it, because no branch of the parser runs.
            ''' </summary>
            undefined = 0
            Normal = 1
            HiddenDirectory = 2
            Navigator = 3
            Directory = 4
            ''' <summary>
            ''' The FTP parser maps this value to Directory, so parsed entries never hold it.
            ''' </summary>
            Directory2 = 5
        End Enum
        ''' <summary>
        ''' First field of an FTP LIST line, e.g. "drwxr-xr-x". Not set for WebDAV entries.
        ''' </summary>
        Public Permission As String
        Public FileType As ExtFileType
        Public Owner As String
        Public Ext As String
        Public Size As Int64
        Public [Date] As Date
        Public Name As String
        ''' <summary>
        ''' The XML document built for a WebDAV entry; Nothing for FTP entries.
        ''' </summary>
        Public WebDavXML As XmlDocument

        Public Sub New()


        End Sub
        ''' <summary>
        ''' Parses one listing line. FTP lines are consumed field by field: each step cuts the
        ''' matched part off newInfo, and each regex searches the remaining text. A missing link
        ''' count, size, month, day or year/time raises an ApplicationException.
        ''' </summary>
        Public Sub New(ByVal ExtFileInfo As String)


            'Examples:

            ' drwxrwxrwx   1 owner   group         0 Apr 03 20:36 sun
            '-rwxrwxrwx   1 noone   nogroup 322 Aug 19 1996 message.txt
            'Match example: drwxr-xr-x    1 ftp      ftp            0 Jan 26 18:31 xoo
            Dim RegexScheme1 As New Regex("\b\d+\b")


            Dim newInfo As String
            Dim Folder As String = Nothing
            Dim day, Year As Integer

            ' Chr(8) marks the WebDAV format: the name comes before it and the property XML after
            ' it.
            Dim idxChr8 As Integer = ExtFileInfo.IndexOf(Chr(8)) 'End of Info
            Dim idxSpace As Integer = ExtFileInfo.IndexOf(" "c)

            ' The FTP branch needs a space, which ends the permission field, and no Chr(8).
            If idxChr8 = -1 AndAlso Not idxSpace = -1 Then

                ' Example: "-rwxrwxrwx   1 noone   nogroup 322 Aug 19 1996 message.txt" gives
                ' Permission "-rwxrwxrwx".
                Me.Permission = ExtFileInfo.Substring(0, idxSpace)

                'FileType
                newInfo = ExtFileInfo.Substring(idxSpace + 1)
                Dim MT As Match = RegexScheme1.Match(newInfo)
                If MT.Success Then
                    ' The first standalone number after the permissions is the link count. A
                    ' permission starting with "d" gives Directory and one starting with "-"
                    ' gives Normal. Otherwise the number is cast to ExtFileType, a value of 5
                    ' is folded into Directory, and values outside the enum are kept as plain
                    ' numbers.
                    If Me.Permission.StartsWith("d", StringComparison.Ordinal) Then
                        Me.FileType = ExtFileType.Directory
                    ElseIf Me.Permission.StartsWith("-", StringComparison.Ordinal) Then
                        Me.FileType = ExtFileType.Normal
                    Else
                        ' A number outside the enum is stored as that number, so such an entry
                        ' equals none of the named types.
                        Me.FileType = CInt(MT.Value)
                        If Me.FileType = ExtFileType.Directory2 Then Me.FileType = ExtFileType.Directory
                    End If

                    ' Cuts off the link count and one following character. In the example newInfo
                    ' becomes "noone   nogroup 322 Aug 19 1996 message.txt".
                    newInfo = newInfo.Substring(MT.Index + MT.Length + 1)
                Else
                    Throw New ApplicationException("FileType not found2!")
                End If

                'Size
                MT = RegexScheme1.Match(newInfo)
                If MT.Success Then
                    Me.Size = MT.Value
                    ' Removes the size and one following character while keeping the text before
                    ' it, giving "noone   nogroup Aug 19 1996 message.txt".
                    newInfo = newInfo.Substring(0, MT.Index) & newInfo.Substring(MT.Index + MT.Length + 1)
                Else
                    Throw New ApplicationException("Size not found2!")
                End If

                newInfo = Trim(newInfo)
                idxSpace = newInfo.IndexOf(" "c)
                'Owner
                Me.Owner = newInfo.Substring(0, idxSpace)
                newInfo = newInfo.Substring(idxSpace + 1)

                newInfo = Trim(newInfo)
                idxSpace = newInfo.IndexOf(" "c)
                ' The next word, "nogroup" in the example, is read into Ext first.
                Me.Ext = newInfo.Substring(0, idxSpace)
                Dim tmp As String
                Try
                    ' If that word is a positive number it replaces Size. Ext then receives the
                    ' text of Size as it was before. In the example Val("nogroup") is 0, so Size
                    ' stays 322 and Ext becomes "322". Conversion errors are ignored.
                    tmp = Me.Size
                    If Val(Me.Ext) > 0 Then
                        If CInt(Me.Ext) > 0 Then Me.Size = CInt(Me.Ext)
                    End If
                    Me.Ext = tmp
                Catch
                End Try

                newInfo = newInfo.Substring(idxSpace + 1)

                'Month 1 - 3 Letters
                Dim RegexMonth As New Regex("\b\D{3}\b")
                ' Month is the first run of exactly three non-digits between word boundaries,
                ' "Aug" here. The cut then leaves "19 1996 message.txt".
                MT = RegexMonth.Match(newInfo)
                Dim Month As String
                If MT.Success Then
                    Month = MT.Value
                    newInfo = newInfo.Substring(MT.Index + MT.Length + 1)
                Else
                    Throw New ApplicationException(" Month not found2!")
                End If
                'Day 1 - 2 Nums

                Dim RegexDay As New Regex("\b\d{1,2}\b")
                ' Day is a one- or two-digit number, 19 here, leaving "1996 message.txt".
                MT = RegexDay.Match(newInfo)
                If MT.Success Then
                    day = MT.Value
                    newInfo = newInfo.Substring(MT.Index + MT.Length + 1)
                Else
                    Throw New ApplicationException(" Day not found2!")
                End If
                'Year or Time
                Dim RegexScheme2 As New Regex("\b\d{4}\b")

                ' A four-digit year is expected at the very start of the remaining text, since the
                ' cut below counts from position 0. The example leaves "message.txt".
                MT = RegexScheme2.Match(newInfo)
                If MT.Success Then
                    Year = MT.Value
                    newInfo = newInfo.Substring(0 + MT.Length + 1)
                Else
                    ' Recent files show a time instead of a year, e.g. "Apr 03 20:36 sun". The
                    ' time is kept in Folder and the current year is used.
                    Dim RegexScheme3 As New Regex("\b\d\d\:\d\d\b")
                    MT = RegexScheme3.Match(newInfo)
                    If MT.Success Then
                        Folder = MT.Value
                        Year = Now.Year
                        newInfo = newInfo.Substring(MT.Index + MT.Length + 1)
                    Else
                        Throw New ApplicationException("Year and Time not found2!")
                    End If
                End If

                ' Builds "Aug 19 1996", or "Apr 3 <current year> 20:36" for the time form, and
                ' converts it to Date through the implicit string-to-Date conversion. Text it
                ' cannot read raises InvalidCastException.
                Me.Date = Month & " " & day & " " & Year & If(String.IsNullOrEmpty(Folder), "", " " & Folder)

                'NAME
                Me.Name = Trim(newInfo)
            ElseIf Not idxChr8 = -1 Then 'WebDav
                'get XML Document
                Dim xmlDoc As New XmlDocument
                Dim XmlElt As XmlElement
                Dim XmlNode2 As XmlNode
                Dim xmlnsManager As XmlNamespaceManager

                'Create the XML Declaration, and append it to XML document
                Dim xmldecl As XmlDeclaration
                ' The declaration is inserted before a document element that does not exist yet,
                ' so it ends up as the first node of the document.
                xmldecl = xmlDoc.CreateXmlDeclaration("1.0", Nothing, "yes")
                xmlDoc.InsertBefore(xmldecl, xmlDoc.DocumentElement)
                ' The prefix d is mapped to the "DAV:" namespace so the d:... queries below find
                ' DAV properties.
                xmlnsManager = New Xml.XmlNamespaceManager(xmlDoc.NameTable)
                xmlnsManager.AddNamespace("d", "DAV:")

                'Create the root element
                XmlElt = xmlDoc.CreateElement("root")
                ' The fragment after Chr(8) may hold several sibling property elements, so it is
                ' parsed as the InnerXml of a synthetic root element.
                xmlDoc.AppendChild(XmlElt)
                XmlElt.InnerXml = ExtFileInfo.Substring(idxChr8 + 1)

                'FileType
                XmlNode2 = XmlElt.SelectSingleNode("d:resourcetype", xmlnsManager)
                ' A resourcetype whose inner XML contains the literal text "d:collection" marks a
                ' folder; anything else counts as a normal file.
                If XmlNode2.InnerXml.IndexOf("d:collection") <> -1 Then
                    Me.FileType = ExtFileType.Directory
                Else
                    Me.FileType = ExtFileType.Normal
                    'Size
                    Try
                        ' A missing or unreadable content length is ignored and Size stays 0.
                        XmlNode2 = XmlElt.SelectSingleNode("d:getcontentlength", xmlnsManager)
                        Me.Size = XmlNode2.InnerText

                    Catch
                    End Try

                End If

                'Date
                Dim Dat As Date
                ' A missing or unparsable last-modified value is ignored, and Dat keeps the
                ' default Date value.
                Try
                    XmlNode2 = XmlElt.SelectSingleNode("d:getlastmodified", xmlnsManager)

                    Dat = XmlNode2.InnerText

                Catch
                End Try
                Me.Date = Dat


                'NAME
                Me.Name = ExtFileInfo.Substring(0, idxChr8).Trim("/"c)
                ' The whole property document is kept for later use.
                Me.WebDavXML = xmlDoc
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Uploads a File to the Server 
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="ftpProps"></param>
    ''' <param name="recursive"></param>
    ''' <param name="NewFileName"></param>
    ''' <returns></returns>
    ''' <remarks>if recursive = true directories are supported</remarks>
    Public Shared Function UploadFile(ByVal FileName As String, ByVal ftpProps As clsFTPWebDav.FTPProps _
                                      , Optional ByVal recursive As Boolean = True _
                                      , Optional ByVal NewFileName As String = "" _
                                      , Optional ByVal blnAsync As Boolean = False) As Boolean
        ' The remote name is NewFileName when given, otherwise the File of the props.
        Return UploadFile(FileName, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive, recursive, If(NewFileName = "", ftpProps.File, NewFileName), blnAsync)

    End Function


    ''' <summary>
    ''' Uploads a File to the Server 
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <param name="recursive"></param>
    ''' <param name="NewFileName"></param>
    ''' <returns></returns>
    ''' <remarks>if recursive = true directories are supported</remarks>
    Public Shared Function UploadFile(ByVal FileName As String, _
                                      ByVal ServerURI As Uri, _
                                      ByVal Folder As String, _
                                      ByVal Credentials As System.Net.NetworkCredential, _
                                      ByVal Passive As Boolean, _
                                      Optional ByVal recursive As Boolean = True, _
                                      Optional ByVal NewFileName As String = "" _
                                      , Optional ByVal blnAsync As Boolean = False) As Boolean
        ' Progress text is written to gStatus.
        gStatus = className & ".UploadFile Start:" & FileName
        ' The default remote name is the local file name, e.g. "C:\p\a#1.jpg" gives "a#1.jpg".
        If String.IsNullOrEmpty(NewFileName) Then
            NewFileName = Path.GetFileName(FileName)
        End If
        ' "#" becomes "_" ("a_1.jpg"), since a # in the URI would start a fragment.
        NewFileName = NewFileName.Replace("#"c, "_"c)
        ' An existing file is uploaded. Any other path is handled as a local directory: a matching
        ' remote folder is created and filled.
        If System.IO.File.Exists(FileName) Then


            Dim ftporiguri As Uri = CreateNewURI(ServerURI, "/" & Folder)
            ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & NewFileName)

            If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
                ' The shared WebDAV client is pointed at the target folder; the upload call itself
                ' gets only the file name.
                WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
                WebDavClient.BasePath = ftporiguri.LocalPath
                WebDavClient.Pass = Credentials.Password
                WebDavClient.User = Credentials.UserName
                gStatus = className & ".UploadFile Upload WebDavClient"
                WebDavClient.Upload(FileName, NewFileName, FileName, blnAsync)

                ' Both 200 OK and 201 Created count as success; any other status returns False.
                If Not WebDavClient.statusCode = HttpStatusCode.OK AndAlso Not WebDavClient.statusCode = HttpStatusCode.Created Then
                    Return False
                Else
                    Return True
                End If

            Else
                Dim response As FtpWebResponse = Nothing
                ' Schemes other than ftp, http and https are rejected here.
                If ServerURI.Scheme = Uri.UriSchemeFtp Then
                Else
                    Throw New ApplicationException("Wrong Scheme!")
                End If
                Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)
                request.UsePassive = Passive
                request.Credentials = Credentials


                request.Method = WebRequestMethods.Ftp.UploadFile
                request.KeepAlive = KeepAlive

                ' The whole local file is read into one buffer sized from the stream length and
                ' written to the FTP data stream in one call.
                Using strm As Stream = request.GetRequestStream()

                    Using fs As New StreamReader(FileName)
                        Dim bytesLength As System.Int32 = CInt(fs.BaseStream.Length)
                        Dim Buffer() As Byte = New Byte(bytesLength) {}
                        fs.BaseStream.Read(Buffer, 0, bytesLength)
                        strm.Write(Buffer, 0, bytesLength)
                        fs.Close()
                    End Using

                End Using

                Try
                    response = CType(request.GetResponse(), FtpWebResponse)
                    gStatus = className & ".UploadFile " & _
                    " ExitMessage:" & response.ExitMessage & _
                    " StatusDescription:" & response.StatusDescription & _
                    " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

                    ' ClosingData (226) means the server accepted the data. Any other status shows
                    ' a message box, and the function then returns its default, False.
                    If response.StatusCode = FtpStatusCode.ClosingData Then
                        Return True
                    Else
                        MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                    End If

                Finally
                    If Not response Is Nothing Then response.Close()
                End Try
            End If
        Else

            'mkdir
            ServerURI = CreateNewURI(ServerURI, "/" & Folder)

            MakeDir(ServerURI, Path.GetFileName(FileName), Credentials, Passive)


            If recursive Then
                Dim s As String

                For Each s In System.IO.Directory.GetFiles(FileName)

                    UploadFile(s, ServerURI, Path.GetFileName(FileName), Credentials, Passive, recursive)
                Next

                For Each s In System.IO.Directory.GetDirectories(FileName)
                    UploadFile(s, ServerURI, Path.GetFileName(FileName), Credentials, Passive, recursive)
                Next
            End If

        End If


    End Function


    ''' <summary>
    ''' Uploads a Image to the Server
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="ftpProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UploadImage(ByVal img As System.Drawing.Image, ByVal ftpProps As clsFTPWebDav.FTPProps _
                                      ) As Boolean
        ' The remote name is ftpProps.File.
        Return UploadImage(img, ftpProps.File, ftpProps.ServerUri, ftpProps.Folder, ftpProps.Credentials, ftpProps.Passive)


    End Function

    ''' <summary>
    ''' Uploads a Image to the Server
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="FileName"></param>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UploadImage(ByVal img As System.Drawing.Image, ByVal FileName As String, ByVal ServerURI As Uri, ByVal Folder As String, ByVal Credentials As System.Net.NetworkCredential, ByVal Passive As Boolean) As Boolean
        gStatus = className & ".UploadFile Start"

        Dim response As FtpWebResponse = Nothing

        ' The folder URI becomes the WebDAV BasePath, and the full URI is the FTP target.
        Dim ftporiguri As Uri = CreateNewURI(ServerURI, "/" & Folder)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & FileName)

        ' FTP falls through to the request below. http and https upload through the shared client,
        ' and any other scheme throws.
        If ServerURI.Scheme = Uri.UriSchemeFtp Then
        Else
            If ServerURI.Scheme = Uri.UriSchemeHttp OrElse ServerURI.Scheme = Uri.UriSchemeHttps Then
                WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
                WebDavClient.BasePath = ftporiguri.LocalPath
                WebDavClient.Pass = Credentials.Password
                WebDavClient.User = Credentials.UserName
                WebDavClient.UploadImage(img, FileName)

                ' Both 200 OK and 201 Created count as success, as in UploadFile.
                Return WebDavClient.statusCode = HttpStatusCode.OK OrElse WebDavClient.statusCode = HttpStatusCode.Created
            Else
                Throw New ApplicationException("Wrong Scheme!")
            End If
        End If

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.KeepAlive = KeepAlive

        Using strm As Stream = request.GetRequestStream()
            ' clsGrafics.ImageToByte gives the image bytes, which are written in one call.
            Dim b() As Byte = clsGrafics.ImageToByte(img)
            Dim count As Integer = b.Length

            strm.Write(b, 0, count)

        End Using

        Try
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".UploadFile " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            ' ClosingData (226) is success. Otherwise a message box is shown, and the function
            ' returns its default, False.
            If response.StatusCode = FtpStatusCode.ClosingData Then
                Return True

            Else
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            End If

        Finally
            If Not response Is Nothing Then response.Close()
        End Try


    End Function

    ''' <summary>
    ''' Deletes a file from FTP-Server
    ''' </summary>
    ''' <param name="ftpProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteFile(ByVal ftpProps As clsFTPWebDav.FTPProps) As Boolean
        With ftpProps
            ' Deletes the File named by the props inside their Folder.
            Return DeleteFile(.File, .ServerUri, .Folder, .Credentials, .Passive)
        End With

    End Function
    ''' <summary>
    ''' Deletes a file from FTP-Server
    ''' </summary>
    ''' <param name="FileName"></param>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteFile(ByVal FileName As String, _
                                      ByVal ServerURI As Uri, _
                                      ByVal Folder As String, _
                                      ByVal Credentials As System.Net.NetworkCredential, _
                                      ByVal Passive As Boolean _
                                      ) As Boolean
        gStatus = className & ".DeleteFile Start"

        Dim response As FtpWebResponse = Nothing

        ' The folder path is the WebDAV BasePath, and the bare file name is passed to Delete.
        Dim ftporiguri As Uri = CreateNewURI(ServerURI, "/" & Folder)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & "/" & FileName)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            WebDavClient.Delete(FileName)
            ' 200 OK and 204 No Content count as success.
            If Not WebDavClient.statusCode = HttpStatusCode.OK AndAlso Not WebDavClient.statusCode = HttpStatusCode.NoContent Then
                Return False

            Else
                Return True
            End If
        End If

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        ' A FileActionOK reply (250) is success.
        request.Method = WebRequestMethods.Ftp.DeleteFile
        request.KeepAlive = KeepAlive

        Try
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".DeleteFile " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            If response.StatusCode = FtpStatusCode.FileActionOK Then
                Return True
            Else
                ' Unlike upload, any other FTP status raises an ApplicationException carrying the
                ' server's message.
                Throw New ApplicationException(response.ExitMessage & vbCrLf & response.StatusDescription)
            End If
        Finally
            If Not response Is Nothing Then response.Close()
        End Try


    End Function

    ''' <summary>
    ''' Determines whether a file exists on the server and gets the extFileInfo(file Properties)
    ''' </summary>
    ''' <param name="ftpProps">properties to define the file to check existance</param>
    ''' <returns>extFileInfo (infos eg: FileSize, Modifictaion Date) of first file found (if a file was found), Nothing if no file found</returns>
    ''' <remarks></remarks>
    Public Shared Function FileExistsExt(ByVal ftpProps As clsFTPWebDav.FTPProps, Optional ByVal file As String = "") As clsFTPWebDav.ExtFileInfo
        ' Works on a clone, so the caller's props are never changed.
        ftpProps = ftpProps.Clone

        ' The name to look for is the explicit file, else File, else Folder. A Folder name is
        ' moved into File with Folder cleared, so the folder is listed as an item of its parent
        ' URI. With neither set, the last segment of the full URI is used and the props stay as
        ' they are.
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
        ' Any error in listing or parsing returns Nothing, the same as "not found".
        Try
            Dim arr() As String = ListDirectoryDetails(ftpProps)

            If Not arr Is Nothing Then
                ' A single line is returned only when its name matches, so the lone entry of
                ' a listed folder is not taken for the folder itself.
                If arr.Length = 1 Then
                    Dim oneInfo As ExtFileInfo = New ExtFileInfo(arr(0))
                    If oneInfo.Name = file Then Return oneInfo
                    Return Nothing
                ElseIf arr.Length = 0 Then
                    Return Nothing
                Else

                    ' A line is parsed only until the first one whose name matches; a line that
                    ' fails to parse ends the search through the Catch below.
                    Dim s As String
                    Dim exInfo As ExtFileInfo
                    For Each s In arr
                        exInfo = New ExtFileInfo(s)
                        If exInfo.Name = file Then
                            Return exInfo
                        End If
                    Next


                    ' Several entries and no matching name are logged and reported as not found.
                    ClsGlobal.gLog.WriteEntry("Multiple files found for " & ftpProps.FullUri.ToString)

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
    ''' Determines whether a file exists on the server
    ''' </summary>
    ''' <param name="ftpProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FileExists(ByVal ftpProps As clsFTPWebDav.FTPProps, Optional ByVal file As String = "") As Boolean
        ' Works on a clone, so the caller's props stay unchanged.
        ftpProps = ftpProps.Clone
        If String.IsNullOrEmpty(file) Then
            file = ftpProps.File
            If String.IsNullOrEmpty(file) Then

            End If
        Else
            ftpProps.File = file
        End If
        Try
            ' Uses the short NLST listing, so the check compares bare names only.
            Dim arr() As String = ListDirectory(ftpProps)

            If Not arr Is Nothing Then
                ' A given name must appear exactly, with the same case, in the listing.
                If Not String.IsNullOrEmpty(file) AndAlso Array.IndexOf(Of String)(arr, file) <> -1 Then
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
            ' Listing errors count as "does not exist".
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Create a New Directory on the FTP-Server
    ''' </summary>
    ''' <param name="ftpProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MakeDir(ByVal ftpProps As clsFTPWebDav.FTPProps) As Boolean
        With ftpProps
            ' Only ServerUri and Folder are used, so File is ignored and the folder is created
            ' under the server URI.
            Return MakeDir(.ServerUri, .Folder, .Credentials, .Passive)
        End With

    End Function


    ''' <summary>
    ''' determines if FileName exists and if then FileName.~BAK(Int32) and returns a ftpProps with a filename that not exists
    ''' </summary>
    ''' <param name="ftpProps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFTPBackPath(ByVal ftpProps As clsFTPWebDav.FTPProps) As clsFTPWebDav.FTPProps
        ' i starts at 0, so the first candidate suffix is ".~BAK0".
        Dim i As Int32
        Dim r As String
        ' A clone is changed and returned; the caller's props stay as they were.
        ftpProps = ftpProps.Clone

        If FileExists(ftpProps) Then
            If Not String.IsNullOrEmpty(ftpProps.File) Then
                ' Example: File "a.txt" exists and "a.txt.~BAK0" exists but "a.txt.~BAK1" does
                ' not, so File becomes "a.txt.~BAK1".
                While FileExists(ftpProps, ftpProps.File & ".~BAK" & i)
                    i += 1
                End While
                With ftpProps
                    .File = .File & ".~BAK" & i
                    Return ftpProps
                End With
            Else
                ' Without a File, the Folder gets the suffix instead, e.g. "pics" becomes
                ' "pics.~BAK0", and is retried until FileExists fails.
                r = ftpProps.Folder
                If Not String.IsNullOrEmpty(r) Then
                    ftpProps.Folder = r & ".~BAK" & i
                    While FileExists(ftpProps)
                        i += 1
                        ftpProps.Folder = r & ".~BAK" & i
                    End While
                    Return ftpProps
                Else
                    ' With neither set, the suffix is appended to the whole URI text and the
                    ' result becomes the new ServerUri.
                    r = ftpProps.FullUri.ToString
                    ftpProps.ServerUri = New Uri(r & ".~BAK" & i)
                    While FileExists(ftpProps)
                        i += 1
                        ftpProps.ServerUri = New Uri(r & ".~BAK" & i)
                    End While
                    Return ftpProps
                End If

            End If
        Else
            ' A target that does not exist is returned as it is.
            Return ftpProps
        End If
    End Function

    ''' <summary>
    ''' Create a New Directory on the FTP-Server
    ''' </summary>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns></returns>
    ''' <remarks>used  to create missing sub-directory on FTPServer for upload files eg: Upload("test.txt","/test/")</remarks>
    Public Shared Function MakeDir(ByVal ServerURI As Uri, _
                                   ByVal Folder As String, _
                                   ByVal Credentials As System.Net.NetworkCredential, _
                                   ByVal Passive As Boolean _
                                   ) As Boolean
        gStatus = className & ".DeleteFile Start"

        Dim response As FtpWebResponse = Nothing
        'create new URI for FTP
        Dim newProps As New FTPProps(ServerURI, "", Folder, Credentials, Passive, False, Nothing)
        ServerURI = New Uri(newProps.GetDirectory)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ServerURI.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' CreateDir gets only the new folder's name, and only 201 Created counts as success.
            Return WebDavClient.CreateDir(newProps.GetFile) = HttpStatusCode.Created

        End If

        'Create NewFTP request
        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(newProps.FullUri), FtpWebRequest)
        ' The FTP request goes to the full URI of the new folder.
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.MakeDirectory
        request.KeepAlive = KeepAlive

        Try
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".DeleteFile " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            ' PathnameCreated (257) is success. Anything else shows a message box and returns
            ' False.
            If response.StatusCode = FtpStatusCode.PathnameCreated Then
                Return True
            Else
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return False
            End If

        Finally
            If Not response Is Nothing Then response.Close()
        End Try


    End Function

    Public Shared Function RenameFile(ByVal ftpProps As clsFTPWebDav.FTPProps _
                                      , ByVal NewName As String) As Boolean
        With ftpProps
            ' Renames the File of the props to NewName in the same folder.
            Return RenameFile(NewName, .File, .ServerUri, .Folder, .Credentials, .Passive)
        End With

    End Function

    Public Shared Function RenameFile(ByVal ftpProps As clsFTPWebDav.FTPProps _
                                      , ByVal NewFTPProps As clsFTPWebDav.FTPProps) As Boolean
        ' Both props must share the same parent directory or the same server URI; otherwise an
        ' ApplicationException is thrown. The new name is the last segment of NewFTPProps.
        If ftpProps.GetDirectory = NewFTPProps.GetDirectory Or ftpProps.ServerUri = NewFTPProps.ServerUri Then
            With ftpProps
                Return RenameFile(NewFTPProps.GetFile, .File, .ServerUri, .Folder, .Credentials, .Passive)
            End With
        Else
            Throw New ApplicationException("Files must be in the same folder!")
        End If


    End Function

    ''' <summary>
    ''' Renames FileName inside Folder to NewName. WebDAV gets a full destination URI, and FTP gets
    ''' NewName unchanged in RenameTo.
    ''' </summary>
    Public Shared Function RenameFile(ByVal NewName As String _
                                       , ByVal FileName As String _
                                       , ByVal ServerURI As Uri _
                                       , ByVal Folder As String _
                                       , ByVal Credentials As System.Net.NetworkCredential _
                                       , ByVal Passive As Boolean _
                                       ) As Boolean
        gStatus = className & ".DeleteFile Start"

        Dim response As FtpWebResponse = Nothing

        ' Parent of the file: its local path becomes the WebDAV BasePath.
        Dim ftporiguri As New Uri(New FTPProps(ServerURI, FileName, Folder, Credentials, Passive, False, Nothing).GetDirectory)


        Dim fileProps As New FTPProps(ServerURI, FileName, Folder, Credentials, Passive, False, Nothing)


        ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(FileName), "", "/" & FileName))

        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' The WebDAV destination is the full parent URI plus the new name; 200 OK,
            ' 201 Created and 204 No Content count as success.
            NewName = fileProps.GetDirectory & "/" & NewName
            ' The WebDAV source is the bare file name relative to BasePath. The move result is
            ' read as an HTTP status code.
            Dim moveStatus As HttpStatusCode = CType(WebDavClient.Move(fileProps.GetFile, NewName, Nothing, True), HttpStatusCode)
            Return moveStatus = HttpStatusCode.OK OrElse moveStatus = HttpStatusCode.Created OrElse moveStatus = HttpStatusCode.NoContent

        End If


        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        ' NewName is passed as given, so its meaning (bare name or path) is left to the FTP
        ' server.
        request.RenameTo = NewName
        request.Method = WebRequestMethods.Ftp.Rename
        request.KeepAlive = KeepAlive

        Try
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".DeleteFile " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            ' FileActionOK (250) is success. Any other status shows a message box and returns
            ' False.
            If response.StatusCode = FtpStatusCode.FileActionOK Then
                Return True
            Else
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return False
            End If

        Finally
            If Not response Is Nothing Then response.Close()
        End Try


    End Function

    Public Shared Function RemoveDirectory(ByVal ftpProps As clsFTPWebDav.FTPProps _
                                              , Optional ByVal Recursive As Boolean = True) As Boolean
        With ftpProps
            ' Removes the Folder of the props under their server URI.
            Return RemoveDirectory(.ServerUri, .Folder, .Credentials, .Passive, Recursive)
        End With

    End Function

    Public Shared Function RemoveDirectory(ByVal ServerURI As Uri _
                                              , ByVal Folder As String _
                                              , ByVal Credentials As System.Net.NetworkCredential _
                                              , ByVal Passive As Boolean _
                                              , Optional ByVal recursive As Boolean = True _
                                              ) As Boolean
        gStatus = className & ".DeleteFile Start"

        ' With recursive set, the folder's contents are deleted first.
        If recursive Then
            Dim tmpArr() As String = ListDirectoryDetails(ServerURI, Folder, "", Credentials, Passive)
            If Not tmpArr Is Nothing Then
                Dim exInfo As ExtFileInfo
                Dim s As String
                For Each s In tmpArr
                    exInfo = New ExtFileInfo(s)
                    ' The "." and ".." entries are skipped so the walk never climbs to the parent
                    ' or loops on itself.
                    If Not exInfo.Name = "." AndAlso Not exInfo.Name = ".." Then
                        ' Normal entries are deleted as files. Every other type, undefined
                        ' included, is removed as a subfolder. Results of these inner calls are
                        ' not checked.
                        If exInfo.FileType = ExtFileInfo.ExtFileType.Normal Then
                            DeleteFile(exInfo.Name, ServerURI, Folder, Credentials, Passive)
                        Else
                            RemoveDirectory(CreateNewURI(ServerURI, Folder), exInfo.Name, Credentials, Passive, recursive)
                        End If
                    End If


                Next
            End If

        End If

        Dim response As FtpWebResponse = Nothing
        ' dirProps splits the folder URI: its parent path is the WebDAV BasePath, and its last
        ' segment is the name to delete.
        Dim dirProps As New FTPProps(ServerURI, "", Folder, Credentials, Passive, False, Nothing)
        Dim ftporiguri As New Uri(dirProps.GetDirectory)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            WebDavClient.Delete(dirProps.GetFile)
            ' 200 OK and 204 No Content count as success.
            Return WebDavClient.statusCode = HttpStatusCode.OK OrElse WebDavClient.statusCode = HttpStatusCode.NoContent
        End If

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)

        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.RemoveDirectory
        request.KeepAlive = KeepAlive

        Try
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".DeleteFile " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            ' FileActionOK (250) is success. Any other status shows a message box and returns
            ' False.
            If response.StatusCode = FtpStatusCode.FileActionOK Then
                Return True
            Else
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return False
            End If
        Finally
            If Not response Is Nothing Then response.Close()
        End Try


    End Function

    Public Shared Function ListDirectory(ByVal ftpProps As clsFTPWebDav.FTPProps) As String()

        ' File is passed too, so props that name a file list just that path.
        Return ListDirectory(ftpProps.ServerUri, ftpProps.Folder, ftpProps.File _
                             , ftpProps.Credentials, ftpProps.Passive)

    End Function

    ''' <summary>
    ''' List files and directory of a FTP-Server
    ''' </summary>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="File"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns>returns a array of filenames and folders</returns>
    ''' <remarks>eg: Dir /test1 /test2 will list test1 and test2 as file and directorys</remarks>
    Public Shared Function ListDirectory(ByVal ServerURI As Uri _
                                         , ByVal Folder As String _
                                         , ByVal File As String _
                                         , ByVal Credentials As System.Net.NetworkCredential _
                                         , ByVal Passive As Boolean) As String()
        gStatus = className & ".ListDirectoryShort Start"

        Dim response As FtpWebResponse = Nothing

        Dim ftporiguri As Uri = CreateNewURI(ServerURI, "/" & Folder)
        ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(Folder), "", "/") & File)
        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' WebDAV lists the folder set as BasePath; File is not used in this branch.
            Return WebDavClient.List(False)
        End If

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)

        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.UseBinary = True
        request.KeepAlive = KeepAlive
        ' The short listing waits at most 5 seconds for the server.
        request.Timeout = 5000
        Try
            Dim data As String

            ' Any failure inside, including a listing with no line break, returns Nothing instead
            ' of throwing.
            Try
                response = CType(request.GetResponse(), FtpWebResponse)
                gStatus = className & ".ListDirectoryShort " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)
                ' OpeningData (150) means listing data follows. Any other status is logged and
                ' returns Nothing.
                If response.StatusCode = FtpStatusCode.OpeningData Then
                    Dim reader As StreamReader = New StreamReader(response.GetResponseStream)

                    Try
                        data = reader.ReadToEnd()
                    Finally
                        reader.Close()
                    End Try
                    ' An empty listing returns Nothing, not an empty array.
                    If String.IsNullOrEmpty(data) Then
                        Return Nothing
                    Else
                        'find out the delimiter
                        Dim delim As String = vbCrLf
                        ' Example: "a.jpg\r\nb.jpg\r\n" drops its last CRLF, then every LF,
                        ' leaving "a.jpg\rb.jpg", which is split on CR into "a.jpg" and "b.jpg".
                        Dim posi As Integer = data.LastIndexOf(delim)

                        If posi > 0 Then
                            data = data.Remove(posi, 2)
                            data = data.Replace(vbLf, "")
                            delim = vbCr
                        Else
                            ' For LF-only listings the last LF is removed and the text is split on
                            ' LF.
                            delim = vbLf
                            posi = data.LastIndexOf(delim)
                            If posi > 0 Then
                                data = data.Remove(posi, 1)
                            Else
                                ' CR-only listings are handled the same way. A listing with no
                                ' break at all, such as a single name without a newline, throws
                                ' and so returns Nothing.
                                delim = vbCr
                                posi = data.LastIndexOf(delim)
                                If posi > 0 Then
                                    data = data.Remove(posi, 1)
                                Else
                                    Throw New ApplicationException("No Delitmiter found!")
                                End If
                            End If
                        End If

                        ' Splits on the chosen single-character delimiter.
                        Return data.Split(CChar(delim))
                    End If

                Else
                    gLog.WriteEntry(response.ExitMessage & vbCrLf & response.StatusDescription)
                    Return Nothing
                End If


            Catch ex As Exception
                Return Nothing
            End Try
        Finally
            ' The response is closed on every path, including early returns.
            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    Public Shared Function ListDirectoryDetails _
        (ByVal ftpProps As clsFTPWebDav.FTPProps) As String()

        ' Passes File too, so props that name a file list only that entry.
        Return ListDirectoryDetails(ftpProps.ServerUri, ftpProps.Folder _
                                    , ftpProps.File, ftpProps.Credentials, ftpProps.Passive)

    End Function


    ''' <summary>
    ''' List information about a FTPDirectory
    ''' </summary>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="File"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns>Returns a array of directory and file Information</returns>
    ''' <remarks>if Folder and File are empty, the path of ServerURI is split into directory and file</remarks>
    Public Shared Function ListDirectoryDetails(ByVal ServerURI As Uri _
                                                , ByVal Folder As String _
                                                , ByVal File As String _
                                                , ByVal Credentials As System.Net.NetworkCredential _
                                                , ByVal Passive As Boolean _
                                                ) As String()
        gStatus = className & ".ListDirectoryDetails Start"

        Dim response As FtpWebResponse = Nothing
        Dim ftporiguri As Uri
        Dim resultstr As String
        ' With a Folder or File, the target is built as in ListDirectory, and the folder URI
        ' becomes the WebDAV BasePath.
        If Not String.IsNullOrEmpty(Folder) OrElse Not String.IsNullOrEmpty(File) Then
            ftporiguri = CreateNewURI(ServerURI, "/" & Folder)
            ServerURI = CreateNewURI(ServerURI, "/" & Folder & If(String.IsNullOrEmpty(Folder), "", "/") & File)
        Else
            If Not String.IsNullOrEmpty(ServerURI.LocalPath) AndAlso Not ServerURI.LocalPath.Length = 1 Then

                Dim uriProps As New FTPProps(ServerURI, "", "", Nothing, False, False, Nothing)

                File = uriProps.GetFile
                ftporiguri = New Uri(uriProps.GetDirectory)
            Else
                ftporiguri = ServerURI
            End If


        End If

        If ServerURI.Scheme = Uri.UriSchemeHttps OrElse ServerURI.Scheme = Uri.UriSchemeHttp Then

            WebDavClient.Server = ServerURI.Scheme & Uri.SchemeDelimiter & ServerURI.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.User = Credentials.UserName
            WebDavClient.Pass = Credentials.Password
            ' WebDAV returns lines of the form name, Chr(8), property XML, which ExtFileInfo
            ' parses.
            Return WebDavClient.ListDetails(False)
        End If
        gStatus = className & ".ListDirectoryDetails CreateFTPWebRequest"
        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ServerURI), FtpWebRequest)
        request.UsePassive = Passive
        request.Credentials = Credentials
        request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
        request.UseBinary = True
        request.KeepAlive = KeepAlive
        Try
            ' The detailed listing waits up to 30 seconds.
            request.Timeout = 30000
            gStatus = className & ".ListDirectoryDetails GetResponse"
            response = CType(request.GetResponse(), FtpWebResponse)
            gStatus = className & ".ListDirectoryDetails " & _
                            " ExitMessage:" & response.ExitMessage & _
                            " StatusDescription:" & response.StatusDescription & _
                            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)
            If response.StatusCode = FtpStatusCode.OpeningData Then
                gStatus = className & ".ListDirectoryDetails GetResponseStream"
                Dim reader As StreamReader = New StreamReader(response.GetResponseStream)
                gStatus = className & ".ListDirectoryDetails ReadToEnd"
                resultstr = reader.ReadToEnd()
                ' Only the last delimiter, normally a trailing line break, is removed before the
                ' split.
                If Not String.IsNullOrEmpty(resultstr) Then
                    'find out the delimiter
                    Dim delim As String = vbCrLf
                    Dim idx As Integer = resultstr.LastIndexOf(delim)

                    If idx > 0 Then
                        resultstr = resultstr.Remove(idx, 2)
                    Else
                        delim = vbLf
                        idx = resultstr.LastIndexOf(delim)
                        If idx > 0 Then

                            resultstr = resultstr.Remove(idx, 1)
                        Else
                            delim = vbCr

                            idx = resultstr.LastIndexOf(delim)
                            If idx > 0 Then

                                resultstr = resultstr.Remove(idx, 1)
                            Else
                                Throw New ApplicationException("No Delitmiter found!")
                            End If
                        End If
                    End If

                    reader.Close()
                    ' CChar keeps the first character of the delimiter string.
                    Dim a As String() = resultstr.Split(CChar(delim))
                    Return a

                Else
                    ' An empty listing returns Nothing.
                    Return Nothing
                End If
            Else
                ' Any status other than OpeningData shows a message box and ends with the
                ' function's default, Nothing. Exceptions are not caught here and go to the
                ' caller.
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
            End If


        Finally
            If Not response Is Nothing Then response.Close()
        End Try
        gStatus = className & ".ListDirectoryDetails Finished"
    End Function

    ''' <summary>
    ''' Download FileName of ftpPros into DestFile
    ''' </summary>
    ''' <param name="DestFile"></param>
    ''' <param name="SourceFile"></param>
    ''' <param name="ServerURI"></param>
    ''' <param name="Folder"></param>
    ''' <param name="Credentials"></param>
    ''' <param name="Passive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Download(ByVal DestFile As String, ByVal SourceFile As String _
                                    , ByVal ServerURI As Uri, ByVal Folder As String _
                                    , ByVal Credentials As System.Net.NetworkCredential _
                                    , ByVal Passive As Boolean) As Boolean

        ' Wraps the parts in an FTPProps and downloads SourceFile into DestFile.
        Return Download(DestFile, New FTPProps(ServerURI, SourceFile, Folder, Credentials, Passive, False, Nothing))

    End Function

    ''' <summary>
    ''' Mirrors a remote folder into a new local folder under Path. Remote names are kept only when
    ''' they stay inside that local folder.
    ''' </summary>
    Public Shared Function DownloadDirectory(ByVal Path As String _
                                               , ByVal FTPProps As FTPProps _
                                               , Optional ByVal Recursive As Boolean = True) As Boolean
        ' The props must name a folder, not a file.
        If Not String.IsNullOrEmpty(FTPProps.File) Then
            Throw New ApplicationException("FTPProps is not a directory!")

        Else
            Dim tmparr() As String
            Dim NewPath As String = System.IO.Path.Combine(Path, FTPProps.GetFile)
            System.IO.Directory.CreateDirectory(NewPath)
            Try
                ' A failed listing is treated as empty: the local folder exists but stays empty.
                tmparr = ListDirectoryDetails(FTPProps)
            Catch
                tmparr = Nothing
            End Try

            If Not tmparr Is Nothing Then
                ' The shared progress bar counts listing lines, and the increment is capped at its
                ' maximum.
                ClsGlobal.gStatusProgressbar.Maximum = tmparr.Length
                ClsGlobal.gStatusProgressbar.Value = 0
                ClsGlobal.gStatusProgressbar.Visible = True
                Dim s As String
                Dim exInfo As ExtFileInfo
                Dim newFTPProps As FTPProps
                For Each s In tmparr
                    If ClsGlobal.gStatusProgressbar.Value < ClsGlobal.gStatusProgressbar.Maximum Then
                        ClsGlobal.gStatusProgressbar.Value += 1
                    End If
                    ' The label shows the text before Chr(8): the bare name for WebDAV lines, the
                    ' whole line for FTP lines.
                    ClsGlobal.SetStatusLabel(ClsGlobal.GetLang("Downloading", "lade", "general") & " " & s.Split(CChar(Chr(8)))(0))

                    ' Lines that match the global thumbnail pattern are neither parsed nor
                    ' downloaded.
                    If Not ClsGlobal.RegExThumb.Match(s).Success Then ' skip all Thumb Files
                        exInfo = New ExtFileInfo(s)


                        If exInfo.FileType = ExtFileInfo.ExtFileType.Normal Then

                            Dim localFile As String = System.IO.Path.Combine(NewPath, exInfo.Name)
                            ' A name such as "..\x" resolves outside NewPath and is skipped.
                            If IsInsideFolder(NewPath, localFile) Then
                                Download(localFile, exInfo.Name _
                                                                 , FTPProps.ServerUri, FTPProps.Folder _
                                                                 , FTPProps.Credentials _
                                                                 , FTPProps.Passive)
                            End If
                        ElseIf Recursive AndAlso Not exInfo.Name.Substring(0, 1) = "." _
                            AndAlso IsInsideFolder(NewPath, System.IO.Path.Combine(NewPath, exInfo.Name)) Then
                            ' The child props point at parent/Folder with the subfolder as Folder,
                            ' and the local subfolder is created under NewPath by the recursive
                            ' call.
                            newFTPProps = FTPProps.Clone
                            newFTPProps.ServerUri = CreateNewURI(newFTPProps.ServerUri, newFTPProps.Folder)
                            newFTPProps.Folder = exInfo.Name

                            ' Names starting with "." are not descended into, which also leaves
                            ' out "." and "..".
                            DownloadDirectory(NewPath, newFTPProps, Recursive)

                        End If

                    End If
                Next
                ' The bar is hidden after a completed loop; an exception inside the loop leaves it
                ' visible.
                ClsGlobal.gStatusProgressbar.Visible = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Tells whether candidate resolves to a path below baseFolder.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        ' The base gets exactly one trailing separator, so "C:\dl\pics" does not accept
        ' "C:\dl\pics2\x". Example: candidate "C:\dl\pics\..\x" resolves to "C:\dl\x" and is
        ' rejected.
        Dim basePath As String = System.IO.Path.GetFullPath(baseFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim fullPath As String = System.IO.Path.GetFullPath(candidate)
        ' The comparison ignores case.
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Shared Function Download(ByVal DestFile As String, ByVal FTPProps As FTPProps) As Boolean
        ' The parent of the full URI supplies the WebDAV BasePath, and its last segment is the
        ' file to fetch.
        Dim ftporiguri As New Uri(FTPProps.GetDirectory)
        If FTPProps.FullUri.Scheme = Uri.UriSchemeHttps OrElse FTPProps.FullUri.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = FTPProps.FullUri.Scheme & Uri.SchemeDelimiter & FTPProps.FullUri.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.Pass = FTPProps.Credentials.Password
            WebDavClient.User = FTPProps.Credentials.UserName
            WebDavClient.Download(FTPProps.GetFile, DestFile)
            ' Only 200 OK counts as success for WebDAV.
            Return WebDavClient.statusCode = HttpStatusCode.OK
        End If
        Dim Fs As FileStream = Nothing
        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(FTPProps.FullUri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.DownloadFile
        request.UseBinary = True
        request.Credentials = FTPProps.Credentials
        request.UsePassive = FTPProps.Passive
        request.KeepAlive = KeepAlive

        ' GetResponse is outside the Try, so connection or login errors reach the caller directly.
        Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)

        Try
            If response.StatusCode = FtpStatusCode.OpeningData Then
                Dim responseStream As Stream = response.GetResponseStream()

                Dim totalLength As Long = response.ContentLength

                Dim bufferLength As Integer = 2048

                Dim buffer(bufferLength - 1) As Byte

                Try
                    Dim sizeRead As Integer = responseStream.Read(buffer, 0, bufferLength)
                    ' The local file is created or truncated after the first read, so an empty
                    ' download still leaves an empty file.
                    Fs = New FileStream(DestFile, FileMode.Create)

                    ' Data is copied in 2048-byte chunks until Read returns 0.
                    While sizeRead > 0

                        Fs.Write(buffer, 0, sizeRead)

                        sizeRead = responseStream.Read(buffer, 0, bufferLength)
                    End While
                Finally
                    ' Both streams are closed even when a read or write fails.
                    responseStream.Close()
                    responseStream.Dispose()
                    responseStream = Nothing
                    If Not Fs Is Nothing Then
                        Fs.Close()
                        Fs.Dispose()
                        Fs = Nothing
                    End If
                End Try
                ' True only means the data stream was copied to the end; no closing status is
                ' checked.
                Return True
            Else
                ' Any status other than OpeningData shows a message box and returns False.
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return False
            End If
        Finally


            If Not response Is Nothing Then response.Close()
        End Try
    End Function
    ''' <summary>
    ''' Copy an File (non-directory) from Source to Destination or Appends a directory if a file is present 
    ''' </summary>
    ''' <param name="SourceFTPProps"></param>
    ''' <param name="DestFTPProps"></param>
    ''' <param name="recursive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Copy(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps _
                                , Optional ByVal recursive As Boolean = True) As Boolean

        ' Copies one file into the destination folder under the same name. Props without a File
        ' are handed to CopyDir.
        gStatus = className & ".Copy Start"

        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then
            ' The destination is cloned before File is set, so the caller's props stay unchanged.
            DestFTPProps = DestFTPProps.Clone
            DestFTPProps.File = SourceFTPProps.File
        Else
            Return CopyDir(SourceFTPProps, DestFTPProps, recursive)
        End If

        Dim ftporiguri As New Uri(SourceFTPProps.GetDirectory)
        If SourceFTPProps.FullUri.Scheme = Uri.UriSchemeHttps OrElse SourceFTPProps.FullUri.Scheme = Uri.UriSchemeHttp Then
            If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                ' When both sides are WebDAV on the same host, the server copies the file itself,
                ' and only 201 Created counts as success.
                If DestFTPProps.ServerUri.Host = SourceFTPProps.ServerUri.Host Then
                    WebDavClient.Server = SourceFTPProps.FullUri.Scheme & Uri.SchemeDelimiter & SourceFTPProps.FullUri.Host
                    WebDavClient.BasePath = ftporiguri.LocalPath
                    WebDavClient.User = SourceFTPProps.Credentials.UserName
                    WebDavClient.Pass = SourceFTPProps.Credentials.Password
                    ' The destination is the full URI text of the cloned destination props.
                    WebDavClient.Copy(SourceFTPProps.GetFile, DestFTPProps.FullUri.ToString, Nothing, True, False)
                    Return WebDavClient.statusCode = HttpStatusCode.Created
                End If
            End If
        End If
        Dim sourceRequest As WebRequest
        Dim destRequest As WebRequest
        Dim Response As WebResponse = Nothing
        ' Otherwise the file is streamed: a download request on the source and an upload request
        ' on the destination.
        If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeFtp Then
            Dim request1 As FtpWebRequest = CType(FtpWebRequest.Create(SourceFTPProps.FullUri), FtpWebRequest)
            With request1
                .Method = WebRequestMethods.Ftp.DownloadFile
                .UseBinary = True
                .UsePassive = SourceFTPProps.Passive
                .Credentials = SourceFTPProps.Credentials
                .KeepAlive = KeepAlive
                ' For the same host on both sides, the FTP connection is kept open.
                If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then 'keep ftp connection alive
                    .KeepAlive = True
                End If

            End With
            sourceRequest = request1
        ElseIf SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
            Dim h As Object = Nothing
            With SourceFTPProps
                WebDavClient.Server = .ServerUri.Scheme & Uri.SchemeDelimiter & .ServerUri.Host
                WebDavClient.BasePath = New Uri(.GetDirectory).LocalPath
                WebDavClient.User = .Credentials.UserName
                WebDavClient.Pass = .Credentials.Password
                Dim u As Uri = .FullUri
                Dim m As String = WebRequestMethods.Http.Get.ToString
                ' WebDAV sources are read with a GET request built by the shared client, with
                ' content type "image/jpeg".
                sourceRequest = WebDavClient.HTTPRequest(u, m, Nothing, Nothing, Nothing, Nothing, h, "image/jpeg", False, Nothing)
            End With
        Else
            Throw New ApplicationException("Wrong Scheme!")
        End If
        ' Only ftp gets an FTP upload; any other destination scheme gets a PUT request from the
        ' shared client.
        If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeFtp Then
            Dim request2 As FtpWebRequest = CType(FtpWebRequest.Create(DestFTPProps.FullUri), FtpWebRequest)
            With request2
                destRequest = request2
                .UsePassive = DestFTPProps.Passive
                destRequest.Credentials = DestFTPProps.Credentials
                destRequest.Method = WebRequestMethods.Ftp.UploadFile
                request2.KeepAlive = KeepAlive
            End With
        Else
            Dim h As Object = Nothing
            With DestFTPProps
                WebDavClient.Server = .ServerUri.Scheme & Uri.SchemeDelimiter & .ServerUri.Host
                WebDavClient.BasePath = New Uri(.GetDirectory).LocalPath
                WebDavClient.User = .Credentials.UserName
                WebDavClient.Pass = .Credentials.Password
                Dim u As Uri = .FullUri
                Dim m As String = WebRequestMethods.Http.Put.ToString
                destRequest = WebDavClient.HTTPRequest(u, m, Nothing, Nothing, Nothing, Nothing, h, "image/jpeg", False, Nothing)
            End With
        End If


        Try
            Response = sourceRequest.GetResponse()


            ' AndAlso binds tighter than OrElse, so this reads as (FTP response with OpeningData)
            ' OrElse any HTTP response.
            If TypeOf Response Is FtpWebResponse AndAlso CType(Response, FtpWebResponse).StatusCode = FtpStatusCode.OpeningData OrElse TypeOf Response Is HttpWebResponse Then
                Try
                    Using responseStream As Stream = Response.GetResponseStream()

                        Dim totalLength As Long = Response.ContentLength

                        Dim bufferLength As Integer = 2048

                        Dim buffer(bufferLength - 1) As Byte

                        ' The first chunk is read before the destination stream is opened, and
                        ' each later chunk is written as it arrives.
                        Dim sizeRead As Integer = responseStream.Read(buffer, 0, bufferLength)

                        Using requestStream As Stream = destRequest.GetRequestStream()
                            While sizeRead > 0

                                requestStream.Write(buffer, 0, sizeRead)

                                sizeRead = responseStream.Read(buffer, 0, bufferLength)
                            End While

                            responseStream.Close()
                        End Using

                    End Using
                Finally
                    ' The source response is closed and set to Nothing here, so the outer Finally
                    ' does not close it again.
                    Response.Close()
                    Response = Nothing

                End Try
                Dim re As WebResponse = Nothing

                Try
                    ' The FTP upload gets up to 60 seconds to finish reading and writing.
                    If TypeOf destRequest Is System.Net.FtpWebRequest Then DirectCast(destRequest, FtpWebRequest).ReadWriteTimeout = 60000

                    re = destRequest.GetResponse()
                    If TypeOf re Is FtpWebResponse Then


                        Dim Re2 As FtpWebResponse = re
                        gStatus = className & ".Copy " & _
                        " ExitMessage:" & Re2.ExitMessage & _
                        " StatusDescription:" & Re2.StatusDescription & _
                        " StatusCode" & System.Enum.GetName(Re2.StatusCode.GetType, Re2.StatusCode)
                        ' For an FTP destination, ClosingData (226) is success; any other status
                        ' shows a message box.
                        If Re2.StatusCode = FtpStatusCode.ClosingData Then
                            Return True

                        Else
                            MsgBox(Re2.ExitMessage & vbCrLf & Re2.StatusDescription)

                        End If
                    ElseIf TypeOf re Is HttpWebResponse Then

                        Dim Re2 As HttpWebResponse = re
                        gStatus = className & ".Copy " & _
                                                            " ExitMessage:" & _
                                                            " StatusDescription:" & Re2.StatusDescription & _
                                                            " StatusCode" & System.Enum.GetName(Re2.StatusCode.GetType, Re2.StatusCode)
                        ' For an HTTP destination, 200 OK and 201 Created are success; any other
                        ' status shows its description in a message box.
                        If Re2.StatusCode = HttpStatusCode.OK OrElse Re2.StatusCode = HttpStatusCode.Created Then
                            Return True
                        Else
                            MsgBox(Re2.StatusDescription)
                        End If


                    End If

                Finally
                    If Not re Is Nothing Then re.Close()
                    re = Nothing
                End Try
                Return True

            ElseIf TypeOf Response Is FtpWebResponse Then
                ' An FTP source that does not open data shows its message and returns False.
                Dim res As FtpWebResponse = Response

                MsgBox(res.ExitMessage & vbCrLf & res.StatusDescription)
                Return False
            ElseIf TypeOf Response Is HttpWebResponse Then
                Dim res As HttpWebResponse = Response
                MsgBox(res.StatusCode & vbCrLf & res.StatusDescription)
                Return False
            End If

        Finally

            ' Closes the source response if the inner block did not already close it.
            If Not Response Is Nothing Then
                Response.Close()


            End If

        End Try
    End Function

    ''' <summary>
    ''' Copies a source folder, and with recursive set its subfolders, into a new folder of the same
    ''' name under the destination.
    ''' </summary>
    Public Shared Function CopyDir(ByVal SourceFTPProps As FTPProps, ByVal DestFTPProps As FTPProps _
                                   , Optional ByVal recursive As Boolean = True) As Boolean
        ' The source must name a folder; a source with a File set throws.
        If Not String.IsNullOrEmpty(SourceFTPProps.File) Then
            Throw New ApplicationException("Source is no directory")
        Else
            Dim NewFTPProps As New FTPProps(DestFTPProps.FullUri, "", If(Not String.IsNullOrEmpty(SourceFTPProps.Folder), SourceFTPProps.Folder, SourceFTPProps.GetFile), DestFTPProps.Credentials, DestFTPProps.Passive, False, Nothing)
            If SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse SourceFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                If DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttp OrElse DestFTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                    If SourceFTPProps.ServerUri.Host = DestFTPProps.ServerUri.Host Then
                        WebDavClient.Server = SourceFTPProps.ServerUri.Scheme & Uri.SchemeDelimiter & SourceFTPProps.ServerUri.Host
                        WebDavClient.BasePath = New Uri(SourceFTPProps.GetDirectory).LocalPath
                        WebDavClient.User = SourceFTPProps.Credentials.UserName
                        WebDavClient.Pass = SourceFTPProps.Credentials.Password
                        ' Same-host WebDAV copies are done by the server, and only 201 Created
                        ' counts as success.
                        Return WebDavClient.Copy(SourceFTPProps.GetFile, NewFTPProps.FullUri.ToString, Nothing, True, False) = HttpStatusCode.Created
                    End If
                End If
            End If

            ' The result of MakeDir is not checked, so the copy continues into a folder that
            ' already exists.
            MakeDir(NewFTPProps)
            Dim tmparr() As String = ListDirectoryDetails(SourceFTPProps)
            ' A source with no listing counts as copied.
            If tmparr Is Nothing Then Return True
            Dim s As String
            Dim exInfo As ExtFileInfo
            Dim subFTPProps As FTPProps
            For Each s In tmparr
                exInfo = New ExtFileInfo(s)
                If exInfo.FileType = ExtFileInfo.ExtFileType.Normal Then

                    ' Each file name is written into the caller's SourceFTPProps before Copy, so
                    ' after the loop that object holds the last file name.
                    SourceFTPProps.File = exInfo.Name
                    Copy(SourceFTPProps, NewFTPProps)


                ElseIf exInfo.FileType = ExtFileInfo.ExtFileType.HiddenDirectory OrElse _
                    exInfo.FileType = ExtFileInfo.ExtFileType.Directory Then
                    subFTPProps = SourceFTPProps.Clone
                    subFTPProps.File = ""
                    subFTPProps.ServerUri = CreateNewURI(SourceFTPProps.ServerUri, "/" & SourceFTPProps.Folder)
                    subFTPProps.Folder = exInfo.Name


                    If recursive Then CopyDir(subFTPProps, NewFTPProps, recursive)

                End If
            Next
            Return True

        End If

    End Function


    Public Shared Function DownloadImage( _
                           ByVal SourceFile As String, _
                           ByVal ServerURI As Uri, _
                           ByVal Folder As String, _
                           ByVal Credentials As System.Net.NetworkCredential, _
                           ByVal Passive As Boolean _
                               ) As Image
        ' Wraps the parts in an FTPProps and downloads the image.
        Return DownloadImage(New FTPProps(ServerURI, SourceFile, Folder, Credentials, Passive, False, Nothing))
    End Function


    ''' <summary>
    ''' Downloads Image of FTPProps
    ''' </summary>
    ''' <param name="FTPProps"></param>
    ''' <returns>The Downloaded Image Or Nothing</returns>
    ''' <remarks></remarks>
    Public Shared Function DownloadImage( _
                           ByVal FTPProps As FTPProps, _
                           Optional ByRef length As Long = 0 _
                               ) As Image
        ' The parent of the full URI supplies the WebDAV BasePath, and its last segment names the
        ' image.
        Dim ftporiguri As New Uri(FTPProps.GetDirectory)

        If FTPProps.FullUri.Scheme = Uri.UriSchemeHttps OrElse FTPProps.FullUri.Scheme = Uri.UriSchemeHttp Then
            WebDavClient.Server = FTPProps.FullUri.Scheme & Uri.SchemeDelimiter & FTPProps.FullUri.Host
            WebDavClient.BasePath = ftporiguri.LocalPath
            WebDavClient.Pass = FTPProps.Credentials.Password
            WebDavClient.User = FTPProps.Credentials.UserName
            Return WebDavClient.DownloadImage(FTPProps.GetFile)
        Else

            ' FTP data is collected in memory before the image is decoded.
            Dim Fs As New MemoryStream
            Dim request As FtpWebRequest = CType(FtpWebRequest.Create(FTPProps.FullUri), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.DownloadFile
            request.UseBinary = True
            request.UsePassive = FTPProps.Passive
            request.Credentials = FTPProps.Credentials
            request.KeepAlive = KeepAlive

            Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)

            Try
                If response.StatusCode = FtpStatusCode.OpeningData Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    Try

                        Dim totalLength As Long = response.ContentLength

                        Dim bufferLength As Integer = 2048

                        Dim buffer(bufferLength - 1) As Byte

                        Dim sizeRead As Integer = responseStream.Read(buffer, 0, bufferLength)
                        ' A transfer that delivers no bytes returns Nothing instead of trying to
                        ' decode an empty stream.
                        Dim haveData As Boolean = sizeRead > 0

                        While sizeRead > 0

                            Fs.Write(buffer, 0, sizeRead)

                            sizeRead = responseStream.Read(buffer, 0, bufferLength)
                        End While

                        If haveData Then
                            ' The image decodes from a copy read from its start, which stays open for the image's lifetime.
                            DownloadImage = Bitmap.FromStream(New MemoryStream(Fs.ToArray))
                            ' The ByRef length receives the number of bytes downloaded. It is set
                            ' only on this FTP path.
                            length = Fs.Length
                        Else
                            DownloadImage = Nothing
                        End If

                    Finally
                        responseStream.Close()
                    End Try

                Else
                    ' Any status other than OpeningData is logged and returns Nothing.
                    gLog.WriteEntry(response.ExitMessage & vbCrLf & response.StatusDescription)
                    DownloadImage = Nothing
                End If
            Finally


                If Not response Is Nothing Then response.Close()
                ' The collecting stream is closed here, which is why the image was decoded from
                ' its own copy.
                Fs.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Fills ThumbLarge with a thumbnail of FTPProps.File and ThumbSmall with a 32-pixel version.
    ''' It first tries the stored thumbnail, then a larger stored one, then builds one from the RAW
    ''' file or the picture, and uploads a newly made thumbnail under the standard name.
    ''' </summary>
    Public Shared Sub GetThumbsOfFTPProps(ByVal FTPProps As FTPProps, ByRef ThumbLarge As Image, ByRef ThumbSmall As Image _
                                          , Optional ByVal update As Boolean = False)
        ' A static local of a Shared method is one object for the whole process. An initial count
        ' of 1 lets only one caller in at a time, and the others wait.
        Static ae As New Semaphore(1, 10)

        ' A caller that waits longer than 100 seconds gets an ApplicationException.
        If ae.WaitOne(100000) Then
            Try
                gStatus = className & ".GetThumbsOfFTPProps Start"

                ' Props without a File leave both ByRef images untouched.
                If String.IsNullOrEmpty(FTPProps.File) Then
                Else
                    ' Entries known to be folders or other non-normal types are skipped. Props
                    ' without extFileInfo are processed.
                    If Not FTPProps.extFileInfo Is Nothing AndAlso Not FTPProps.extFileInfo.FileType = ExtFileInfo.ExtFileType.Normal Then
                    Else
                        Dim img As Image = Nothing
                        ' Standard thumbnail name, e.g. "beach_Thumb150.jpg" for "beach.jpg" when
                        ' ThumbSize is 150.
                        Dim fi As String = GetThumbFileName(FTPProps)
                        Try
                            ' With update set, the stored thumbnail is not fetched, so a fresh one
                            ' is built and uploaded over it.
                            If Not update Then
                                Try
                                    gStatus = className & ".GetThumbsOfFTPProps Download Thumb " & fi
                                    ThumbLarge = DownloadImage(fi, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)

                                Catch ex As Exception
                                    gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "", False))
                                    gStatus = className & ".GetThumbsOfFTPProps DownloadThumb Error! " & ex.Message
                                End Try
                            End If


                            If ThumbLarge Is Nothing Then
                                Dim s As String = FTPProps.File
                                ' Lists the stored thumbnails of any size for this picture, with
                                ' the pattern "beach_Thumb*.jpg" in the example.
                                Dim arr() As String = ListDirectory(FTPProps.ServerUri _
                                                                    , FTPProps.Folder, fi.Substring(0, _
                                          fi.IndexOf("_Thumb") + 6) & "*.jpg", FTPProps.Credentials, FTPProps.Passive)
                                ' No listing is treated as an empty one.
                                If arr Is Nothing Then arr = New String() {}
                                For Each itm As String In arr
                                    If itm Like fi.Substring(0, _
                                          fi.IndexOf("_Thumb") + 6) & "*.jpg" Then
                                        Dim i As Integer = itm.IndexOf("_Thumb")
                                        If Not i = -1 Then
                                            i += 6
                                            Dim ii As Integer = itm.IndexOf(".jpg", StringComparison.CurrentCultureIgnoreCase)
                                            ' The size is the number between "_Thumb" and ".jpg":
                                            ' "beach_Thumb300.jpg" gives 300.
                                            Dim t As Integer = CInt(itm.Substring(i, ii - i))

                                            ' The first stored thumbnail at least ThumbSize wide
                                            ' is downloaded, and the search stops there.
                                            If t >= clsGrafics.ThumbSize Then
                                                Try
                                                    gStatus = className & ".GetThumbsOfFTPProps Download Thumb " & fi
                                                    ThumbLarge = DownloadImage(itm, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)

                                                Catch ex As Exception
                                                    gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "", False))
                                                    gStatus = className & ".GetThumbsOfFTPProps DownloadThumb Error! " & ex.Message
                                                End Try
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next

                                ' If nothing was found and the picture is a RAW file, its
                                ' thumbnail is read from a local temporary copy.
                                If ThumbLarge Is Nothing AndAlso Path.GetExtension(s).ToLower = clsGrafics.RawExtension Then

                                    Dim strWidthHeight As String = ""
                                    Dim tmpFile As String = getTmpFile(s, ".jpg", "", False)
                                    Try
                                        Download(tmpFile, s, FTPProps.ServerUri _
                                                 , FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)

                                        ThumbLarge = clsGrafics.GetImageRawThumb(tmpFile, strWidthHeight, clsGrafics.ThumbSize)
                                        ' The temporary copy is deleted after use; an error skips
                                        ' the delete and is only logged.
                                        System.IO.File.Delete(tmpFile)
                                    Catch ex As Exception
                                        gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "", False))
                                    End Try


                                Else


                                    Try
                                        ' Otherwise the larger stored thumbnail is used when one
                                        ' was found, else the full picture is downloaded.
                                        If ThumbLarge Is Nothing Then
                                            img = DownloadImage(FTPProps)
                                        Else
                                            img = ThumbLarge
                                        End If

                                        ' The image size of the props is recorded from the image
                                        ' that gets scaled.
                                        FTPProps.imgHeight = img.Height
                                        FTPProps.imgWidth = img.Width
                                        ' ThumbsFast selects the faster thumbnail routine of
                                        ' clsGrafics.
                                        If clsGrafics.ThumbsFast Then
                                            ThumbLarge = clsGrafics.GetThumbFastFromImg(clsGrafics.ThumbSize, img, False)

                                        Else
                                            ThumbLarge = clsGrafics.GetThumb(clsGrafics.ThumbSize, img, False)
                                        End If
                                    Catch ex As Exception
                                        gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, "", False))
                                    End Try


                                End If

                                If Not ThumbLarge Is Nothing Then
                                    gStatus = className & ".GetThumbsOfFTPProps UploadImageThumb"
                                    Try
                                        ' The new thumbnail is stored under the standard name, so
                                        ' the next call finds it directly. Upload errors are only
                                        ' logged.
                                        UploadImage(ThumbLarge, fi, FTPProps.ServerUri, FTPProps.Folder, FTPProps.Credentials, FTPProps.Passive)

                                    Catch ex As Exception
                                        gLog.WriteException(ex, TraceEventType.Error, MakeErrText(ex, className & ".GetThumbsOfFTPProps", False))
                                        gStatus = className & ".GetThumbsOfFTPProps UploadImageError: " & ex.Message


                                    End Try
                                End If
                            End If

                            ' With no large thumbnail, the small one is cleared too.
                            If ThumbLarge Is Nothing Then
                                ThumbSmall = Nothing
                            Else
                                ' A small thumbnail passed in by the caller is kept; only a
                                ' missing one is built.
                                If ThumbSmall Is Nothing Then

                                    If clsGrafics.ThumbsFast AndAlso clsExif.ContainsProperties(ThumbLarge) Then
                                        ThumbSmall = clsGrafics.GetThumbFastFromImg(32, ThumbLarge, False)
                                    Else
                                        ThumbSmall = clsGrafics.GetThumb(32, ThumbLarge, False)
                                    End If

                                End If
                            End If
                            ' A large thumbnail whose width and height differ is run through the
                            ' thumbnail routine again at ThumbSize.
                            If Not ThumbLarge Is Nothing AndAlso Not ThumbLarge.Width = ThumbLarge.Height Then

                                If clsGrafics.ThumbsFast AndAlso clsExif.ContainsProperties(ThumbLarge) Then
                                    ThumbLarge = clsGrafics.GetThumbFastFromImg(clsGrafics.ThumbSize, ThumbLarge, False)
                                Else
                                    ThumbLarge = clsGrafics.GetThumb(clsGrafics.ThumbSize, ThumbLarge, False)
                                End If
                            End If

                        Catch ex As Exception
                            ' Any other error is passed to the shared error handler and not
                            ' rethrown.
                            clsErrorHandling.HandleError(ex, className & ".GetThumbsOfFTPProps")
                        End Try
                    End If
                End If
            Finally
                ' The semaphore is released on every path once it has been taken.
                ae.Release()
            End Try
        Else
            Throw New ApplicationException("GetThumbsOfFTPProps Timeout!")
        End If
    End Sub

    Public Shared Function GetThumbFileName(ByVal ftpProps As clsFTPWebDav.FTPProps) As String
        ' A path that already matches the thumbnail pattern is its own thumbnail, so File is
        ' returned unchanged.
        If Not ClsGlobal.RegExThumb.Match(ftpProps.FullUri.ToString).Success Then
            ' Example: "beach.jpg" with ThumbSize 150 gives "beach_Thumb150.jpg".
            Return Path.GetFileNameWithoutExtension(ftpProps.File) & "_Thumb" & clsGrafics.ThumbSize & ".jpg"
        Else
            Return ftpProps.File
        End If
    End Function

    ''' <summary>
    ''' Appends the bytes of a local file to the remote file of the props. FTP only: an http target
    ''' gives a request that the cast to FtpWebRequest rejects.
    ''' </summary>
    Public Shared Function AppendFileOnServer(ByVal fileName As String, ByVal ftpProps As clsFTPWebDav.FTPProps) As Boolean
        gStatus = className & ".AppendFileOnServer Start"

        Dim request As FtpWebRequest = CType(FtpWebRequest.Create(ftpProps.FullUri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.AppendFile

        ' The file's bytes are sent as they are; the byte count sent is the file size.
        Dim reader As StreamReader = New StreamReader(fileName)
        Dim fileContents As Byte() = New BinaryReader(reader.BaseStream).ReadBytes(CInt(reader.BaseStream.Length))
        reader.Close()

        ' The content length is set to the number of bytes read.
        request.ContentLength = fileContents.Length

        request.Credentials = ftpProps.Credentials
        request.UsePassive = ftpProps.Passive

        request.KeepAlive = KeepAlive

        Dim requestStream As Stream = request.GetRequestStream()
        Try
            requestStream.Write(fileContents, 0, fileContents.Length)
        Finally
            requestStream.Close()
        End Try

        ' GetResponse is outside the Try, so a failed append reaches the caller as an exception.
        Dim response As FtpWebResponse = CType(request.GetResponse(), FtpWebResponse)
        Try
            gStatus = className & ".AppendFileOnServer " & _
            " ExitMessage:" & response.ExitMessage & _
            " StatusDescription:" & response.StatusDescription & _
            " StatusCode" & System.Enum.GetName(response.StatusCode.GetType, response.StatusCode)

            ' ClosingData (226), as for an upload, or FileActionOK (250) counts as success here.
            If response.StatusCode = FtpStatusCode.ClosingData OrElse response.StatusCode = FtpStatusCode.FileActionOK Then
                Return True
            Else
                MsgBox(response.ExitMessage & vbCrLf & response.StatusDescription)
                Return False
            End If
        Finally
            If Not response Is Nothing Then response.Close()
        End Try

    End Function


    ''' <summary>
    ''' Draws thumbnails of randomly chosen pictures of a folder onto a background image
    ''' </summary>
    ''' <param name="BackImage"></param>
    ''' <param name="Number">Number of Images that should be maximum displayed </param>
    ''' <returns>The image with the background and Pictures inside</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPictureFolderImage(ByVal Size As Integer _
                                        , ByVal FTPProps As FTPProps _
                                        , ByVal BackImage As Image _
                                        , ByVal Number As Integer, ByVal Border As Integer) As Image
        ' Picks up to Number random pictures of the folder and draws their thumbnails in a square
        ' grid on a copy of BackImage scaled to Size. Returns Nothing when the folder has no
        ' pictures.
        gStatus = className & ".GetPictureFolderImage Start"
        Dim returnImg As Image
        Dim Index As Integer
        ' Picture extensions handed to clsGrafics.GetPictureFiles; the RAW extension is included
        ' only when ShowRaw is set.
        Dim extent As String = ".jpg" & ".jpe" & ".tif" & ".bmp" & ".pcx" & ".jpeg" & ".tiff" & ".png" & ".gif" & ".wmf" & ".ppm" & If(clsGrafics.ShowRaw, clsGrafics.RawExtension, "")
        Dim len As Integer
        Dim j As Integer
        ' The thumbnail array is sized from Number as passed in, before it is rounded up to a
        ' square below.
        Dim thumbImg(Number - 1) As Image
        ' The background is scaled to Size first, and the thumbnails are drawn onto that copy.
        returnImg = clsGrafics.GetThumb(Size, BackImage, False)
        Dim PictureFiles As String()
        Dim Cols As Specialized.StringCollection
        Dim Rnd1 As Integer
        PictureFiles = ListDirectory(FTPProps)
        Cols = clsGrafics.GetPictureFiles(PictureFiles, extent)

        If Cols IsNot Nothing AndAlso Cols.Count > 0 Then
            ' Number is capped at the number of pictures found.
            If Cols.Count < Number Then
                Number = Cols.Count
            End If

            ' Side of the grid: the square root rounded up, e.g. 5 gives Int(2.236 + 0.99) = 3. An
            ' exact square such as 4 stays 2.
            len = CInt(Int(Math.Sqrt(Number) + 0.99))
            ' Number becomes the full grid count, 9 in the example, but at most thumbImg.Length
            ' pictures are fetched.
            Number = CInt(Math.Pow(len, 2))

            ' Picked indexes are stored 1-based, because the array starts filled with zeros and 0
            ' must never match a real pick.
            Dim RNDArr(Number) As Integer
            Dim RndString As String
            ' Cell size: Size \ len minus a border share. Example: Size 300, len 3, Border 5,
            ' Number 9 gives 100 - (30 \ 9) = 97, so cells start at 5, 102 and 199.
            Dim divider As Integer = Size \ len - ((2 * len * Border) \ Number)
            gStatus = className & ".GetPictureFolderImage Found PicFiles: " & Cols.Count
            ' The loop ends once every picture is picked, every slot of thumbImg is filled
            ' or the attempt limit hits.
            While Index < Number AndAlso Index < Cols.Count AndAlso Index < thumbImg.Length
                j += 1
                ' Stops after ten tries per picture, so repeated picks of already chosen pictures
                ' cannot loop forever.
                If j > Cols.Count * 10 Then
                    Exit While
                End If
                ' Rnd(1) is in [0, 1), so Rnd1 lies between 1 and Cols.Count.
                Rnd1 = CInt(Int(Rnd(1) * Cols.Count)) + 1
                gStatus = className & ".GetPictureFolderImage RANDOMIZING iRND = " & Rnd1
                RndString = Cols.Item(Rnd1 - 1)
                ' A picture already chosen is skipped, and another random try follows.
                If Array.IndexOf(Of Integer)(RNDArr, Rnd1) = -1 Then
                    gStatus = className & ".GetPictureFolderImage Found Picture " & RndString
                    RNDArr(Index) = Rnd1
                    Dim Img As System.Drawing.Image = Nothing
                    Dim thumb As System.Drawing.Image = Nothing
                    thumb = Nothing
                    ' A clone with extFileInfo cleared is used, so GetThumbsOfFTPProps does not
                    ' skip the picture because of folder info inherited from FTPProps.
                    Dim tmp As clsFTPWebDav.FTPProps = FTPProps.Clone
                    tmp.extFileInfo = Nothing
                    tmp.File = RndString
                    GetThumbsOfFTPProps(tmp, Img, thumb)

                    ' Only the large thumbnail is kept; it may be Nothing, and such a cell stays
                    ' empty.
                    thumbImg(Index) = Img

                    Index += 1
                Else
                    gStatus = className & ".GetPictureFolderImage File is already Selected " & RndString
                End If

            End While

            Dim xNbPictures As Integer = len - 1
            Dim yNbPictures As Integer = len - 1
            Dim j2 As Integer
            gStatus = className & ".GetPictureFolderImage Draw Images"
            Using g As Graphics = Graphics.FromImage(returnImg)
                For j = 0 To xNbPictures
                    For j2 = 0 To yNbPictures
                        ' Cells are filled column by column: index j * len + j2 puts the first len
                        ' pictures in column 0.
                        Dim i As Integer = j * len + j2
                        If i < Number AndAlso i < thumbImg.Length AndAlso Not thumbImg(i) Is Nothing Then
                            g.DrawImage(thumbImg(i), j * divider + Border, j2 * divider + Border, divider, divider)
                            ' Each thumbnail is disposed after it is drawn, because only the
                            ' combined image is returned.
                            thumbImg(i).Dispose()
                            thumbImg(i) = Nothing
                        End If


                    Next
                Next
            End Using
            ' The scaled copy of BackImage is drawn on and returned.
            Return returnImg
        End If

        ' No pictures found gives Nothing rather than the bare background.
        Return Nothing
    End Function


    Public Shared Function RemoveLastSlash(ByVal s As String) As String
        ' Strings shorter than two characters, such as "/" alone, are returned unchanged.
        If Not s.Length < 2 Then
            If s.Substring(s.Length - 1) = "/" Then s = s.Remove(s.Length - 1, 1)
        End If
        Return s
    End Function


End Class
