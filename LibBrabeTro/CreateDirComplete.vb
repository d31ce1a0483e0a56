' Callback signature whose only argument is an HTTP status code.
Imports System.Net

Public Delegate Sub CreateDirCompleteDel(ByVal statusCode As HttpStatusCode)
