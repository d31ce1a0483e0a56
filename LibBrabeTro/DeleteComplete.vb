' Callback signature receiving just an HTTP status code, with no state.
Imports System.Net

Public Delegate Sub DeleteCompleteDel(ByVal statusCode As HttpStatusCode)
