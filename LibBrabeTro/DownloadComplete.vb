' Callback signature with a single HTTP status code parameter and nothing else.
Imports System.Net

Public Delegate Sub DownloadCompleteDel(ByVal statusCode As HttpStatusCode)
