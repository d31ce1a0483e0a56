' Callback signature taking a list of strings first, then the HTTP status code.
Imports System.Collections.Generic
Imports System.Net

Public Delegate Sub ListCompleteDel(ByVal files As List(Of String), ByVal statusCode As HttpStatusCode)
