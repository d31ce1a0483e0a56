' Stand-in for the third-party WebDAV client library (class WebDAVClient) that LibBrabeTro's clsFTPWebDav
' and its callers in prjFTP and BrabeTro use. Written from those callers only: it does the real HTTP work with
' HttpWebRequest (PROPFIND, GET, PUT, DELETE, MKCOL, MOVE, COPY) against the server in Server + BasePath,
' with Basic authentication from User and Pass.
' Return format, as the callers test it:
' - statusCode holds the HTTP status of the last call. A success answer (2xx) is reported as the code
'   the callers test for that call: 200 (OK) for Upload, UploadImage, Download, Delete and Move, 201
'   (Created) for CreateDir and Copy. A failure keeps the server's code.
' - List gives the entry names of the BasePath folder; ListDetails gives one line per entry,
'   name & ChrW(8) & the entry's DAV properties as XML with the d: prefix (d:resourcetype with
'   d:collection for folders, d:getcontentlength, d:getlastmodified). The folder itself is not listed.
' - The async flags and state objects are accepted and not used: every call completes before it returns.
Public Class WebDAVClient
    ''' <summary>"scheme://host", without a path.</summary>
    Public Server As String
    ''' <summary>The folder path on the server that names are relative to.</summary>
    Public BasePath As String
    Public User As String
    Public Pass As String
    Public statusCode As HttpStatusCode

    Private Const DAV As String = "DAV:"

    ''' <summary>
    ''' Full URI of a name relative to BasePath. A name that is already an absolute http(s) URI is used as
    ''' it is.
    ''' </summary>
    Private Function MakeUri(ByVal name As String) As Uri
        If name IsNot Nothing AndAlso (name.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse name.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            Return New Uri(name)
        End If
        Dim p As String = If(BasePath, "").Replace("\"c, "/"c).TrimEnd("/"c) & "/" & If(name, "").TrimStart("/"c)
        Dim parts As String() = p.Split("/"c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Uri.EscapeDataString(Uri.UnescapeDataString(parts(i)))
        Next
        Return New Uri(Server.TrimEnd("/"c) & String.Join("/", parts))
    End Function

    ''' <summary>
    ''' An authenticated request that has not been sent yet. The caller writes the body (PUT) and reads the
    ''' response itself. The four objects, data, async and state are not used by this stand-in.
    ''' </summary>
    Public Function HTTPRequest(ByVal uri As Uri, ByVal method As String, ByVal o1 As Object, ByVal o2 As Object, ByVal o3 As Object, ByVal o4 As Object, ByRef data As Object, ByVal contentType As String, ByVal async As Boolean, ByVal state As Object) As WebRequest
        Dim request As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
        request.Method = method
        request.AllowAutoRedirect = False
        ' Idle connections close before the server's keep-alive timeout (apache: 5 s), so none is reused stale.
        request.ServicePoint.MaxIdleTime = 2000
        If Not String.IsNullOrEmpty(contentType) AndAlso (method = "PUT" OrElse method = "PROPFIND") Then request.ContentType = contentType
        If Not String.IsNullOrEmpty(User) Then
            request.Credentials = New NetworkCredential(User, Pass)
            request.Headers(HttpRequestHeader.Authorization) = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(User & ":" & Pass))
        End If
        Return request
    End Function

    ''' <summary>Sends the request with an optional body; returns the response, also for an HTTP error.</summary>
    Private Function Send(ByVal request As HttpWebRequest, Optional ByVal body As Byte() = Nothing) As HttpWebResponse
        Dim response As HttpWebResponse
        Try
            If body IsNot Nothing Then
                request.ContentLength = body.Length
                Using s As Stream = request.GetRequestStream()
                    s.Write(body, 0, body.Length)
                End Using
            ElseIf request.Method = "PUT" Then
                request.ContentLength = 0
            End If
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            response = CType(ex.Response, HttpWebResponse)
        End Try
        statusCode = response.StatusCode
        Return response
    End Function

    ''' <summary>Runs one request without a response body and maps a 2xx answer to success.</summary>
    Private Function Execute(ByVal method As String, ByVal uri As Uri, ByVal success As HttpStatusCode, Optional ByVal body As Byte() = Nothing, Optional ByVal headers As Specialized.NameValueCollection = Nothing) As Integer
        Dim request As HttpWebRequest = CType(HTTPRequest(uri, method, Nothing, Nothing, Nothing, Nothing, Nothing, "application/octet-stream", False, Nothing), HttpWebRequest)
        If headers IsNot Nothing Then request.Headers.Add(headers)
        Using response As HttpWebResponse = Send(request, body)
        End Using
        If statusCode >= 200 AndAlso statusCode < 300 Then statusCode = success
        Return statusCode
    End Function

    Public Sub Upload(ByVal localFile As String, ByVal remoteName As String, ByVal state As Object, ByVal async As Boolean)
        Execute("PUT", MakeUri(remoteName), HttpStatusCode.OK, File.ReadAllBytes(localFile))
    End Sub

    ''' <summary>Uploads the image in its own format (JPEG when the image has no known one).</summary>
    Public Sub UploadImage(ByVal img As Drawing.Image, ByVal remoteName As String)
        Using ms As New MemoryStream
            Dim fmt As Drawing.Imaging.ImageFormat = img.RawFormat
            If fmt.Guid = Drawing.Imaging.ImageFormat.MemoryBmp.Guid Then fmt = Drawing.Imaging.ImageFormat.Jpeg
            img.Save(ms, fmt)
            Execute("PUT", MakeUri(remoteName), HttpStatusCode.OK, ms.ToArray)
        End Using
    End Sub

    Public Sub Delete(ByVal remoteName As String)
        Execute("DELETE", MakeUri(remoteName), HttpStatusCode.OK)
    End Sub

    Public Function CreateDir(ByVal name As String) As Integer
        Dim u As Uri = MakeUri(name)
        If Not u.AbsoluteUri.EndsWith("/") Then u = New Uri(u.AbsoluteUri & "/")
        Return Execute("MKCOL", u, HttpStatusCode.Created)
    End Function

    Private Function MoveOrCopy(ByVal method As String, ByVal src As String, ByVal destUri As String, ByVal overwrite As Boolean, ByVal success As HttpStatusCode) As Integer
        Dim headers As New Specialized.NameValueCollection
        headers.Add("Destination", MakeUri(destUri).AbsoluteUri)
        headers.Add("Overwrite", If(overwrite, "T", "F"))
        If method = "COPY" Then headers.Add("Depth", "infinity")
        Return Execute(method, MakeUri(src), success, Nothing, headers)
    End Function

    ''' <summary>Moves src (relative to BasePath) to destUri (a full URI, or a name relative to BasePath).</summary>
    Public Function Move(ByVal src As String, ByVal destUri As String, Optional ByVal state As Object = Nothing, Optional ByVal overwrite As Boolean = False) As Integer
        Return MoveOrCopy("MOVE", src, destUri, overwrite, HttpStatusCode.OK)
    End Function

    ''' <summary>Server-side copy of a file or a whole folder.</summary>
    Public Function Copy(ByVal src As String, ByVal destUri As String, ByVal state As Object, ByVal overwrite As Boolean, ByVal async As Boolean) As Integer
        Return MoveOrCopy("COPY", src, destUri, overwrite, HttpStatusCode.Created)
    End Function

    Private Function GetBytes(ByVal remoteName As String) As Byte()
        Dim request As HttpWebRequest = CType(HTTPRequest(MakeUri(remoteName), "GET", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing), HttpWebRequest)
        Using response As HttpWebResponse = Send(request)
            If statusCode <> HttpStatusCode.OK Then Return Nothing
            Using s As Stream = response.GetResponseStream(), ms As New MemoryStream
                s.CopyTo(ms)
                Return ms.ToArray
            End Using
        End Using
    End Function

    Public Sub Download(ByVal remoteName As String, ByVal localFile As String)
        Dim b As Byte() = GetBytes(remoteName)
        If b IsNot Nothing Then File.WriteAllBytes(localFile, b)
    End Sub

    ''' <summary>The picture, or Nothing when the server has none or it is empty.</summary>
    Public Function DownloadImage(ByVal remoteName As String) As Drawing.Image
        Dim b As Byte() = GetBytes(remoteName)
        If b Is Nothing OrElse b.Length = 0 Then Return Nothing
        ' The stream stays open for the image's lifetime, as Image.FromStream requires.
        Return Drawing.Image.FromStream(New MemoryStream(b))
    End Function

    ''' <summary>PROPFIND Depth 1 on BasePath: the responses of its entries, without the folder itself.</summary>
    Private Function PropFind() As List(Of KeyValuePair(Of String, XmlElement))
        Dim folder As Uri = MakeUri("")
        If Not folder.AbsoluteUri.EndsWith("/") Then folder = New Uri(folder.AbsoluteUri & "/")
        Dim request As HttpWebRequest = CType(HTTPRequest(folder, "PROPFIND", Nothing, Nothing, Nothing, Nothing, Nothing, "text/xml; charset=utf-8", False, Nothing), HttpWebRequest)
        request.Headers.Add("Depth", "1")
        Dim body As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?><d:propfind xmlns:d=""DAV:""><d:prop><d:resourcetype/><d:getcontentlength/><d:getlastmodified/></d:prop></d:propfind>")
        Dim doc As New XmlDocument
        Using response As HttpWebResponse = Send(request, body)
            If statusCode <> CType(207, HttpStatusCode) Then Return Nothing
            Using s As Stream = response.GetResponseStream()
                doc.Load(s)
            End Using
        End Using
        Dim nsmgr As New XmlNamespaceManager(doc.NameTable)
        nsmgr.AddNamespace("d", DAV)
        Dim folderPath As String = Uri.UnescapeDataString(folder.AbsolutePath)
        Dim result As New List(Of KeyValuePair(Of String, XmlElement))
        For Each resp As XmlElement In doc.SelectNodes("/d:multistatus/d:response", nsmgr)
            Dim href As String = resp.SelectSingleNode("d:href", nsmgr).InnerText
            Dim path As String = Uri.UnescapeDataString(New Uri(folder, href).AbsolutePath)
            If path.TrimEnd("/"c) = folderPath.TrimEnd("/"c) Then Continue For
            Dim name As String = path.Substring(path.TrimEnd("/"c).LastIndexOf("/"c) + 1)
            result.Add(New KeyValuePair(Of String, XmlElement)(name, resp))
        Next
        Return result
    End Function

    Public Function List(ByVal async As Boolean) As String()
        Dim entries As List(Of KeyValuePair(Of String, XmlElement)) = PropFind()
        If entries Is Nothing Then Return Nothing
        Return entries.ConvertAll(Function(e) e.Key.TrimEnd("/"c)).ToArray
    End Function

    Public Function ListDetails(ByVal async As Boolean) As String()
        Dim entries As List(Of KeyValuePair(Of String, XmlElement)) = PropFind()
        If entries Is Nothing Then Return Nothing
        Dim lines As New List(Of String)
        For Each e As KeyValuePair(Of String, XmlElement) In entries
            Dim nsmgr As New XmlNamespaceManager(e.Value.OwnerDocument.NameTable)
            nsmgr.AddNamespace("d", DAV)
            Dim xml As New Text.StringBuilder
            Dim isDir As Boolean = e.Value.SelectSingleNode("d:propstat/d:prop/d:resourcetype/d:collection", nsmgr) IsNot Nothing
            xml.Append("<d:resourcetype xmlns:d=""DAV:"">").Append(If(isDir, "<d:collection />", "")).Append("</d:resourcetype>")
            For Each prop As String In {"getcontentlength", "getlastmodified"}
                Dim n As XmlNode = e.Value.SelectSingleNode("d:propstat[contains(d:status,' 200 ')]/d:prop/d:" & prop, nsmgr)
                If n IsNot Nothing Then xml.Append("<d:" & prop & " xmlns:d=""DAV:"">").Append(Security.SecurityElement.Escape(n.InnerText)).Append("</d:" & prop & ">")
            Next
            lines.Add(e.Key & ChrW(8) & xml.ToString)
        Next
        Return lines.ToArray
    End Function
End Class
