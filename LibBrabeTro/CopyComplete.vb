' Callback signature taking an HTTP status code and an untyped state object.
Imports System.Net

Public Delegate Sub CopyCompleteDel(ByVal statusCode As HttpStatusCode, ByVal state As Object)
