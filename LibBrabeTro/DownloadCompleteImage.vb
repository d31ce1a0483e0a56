' Callback signature passing an HTTP status code together with a System.Drawing image.
Imports System.Net
Imports System.Drawing

Public Delegate Sub DownloadCompleteImageDel(ByVal statusCode As HttpStatusCode, ByVal Image As Image)
