''' <summary>
''' Mail through the default mail client's Simple MAPI in Unicode (MAPISendMailW), so names outside the
''' ANSI code page reach the client intact. See clsSimpleMapi for the ANSI call.
''' </summary>
Public Class clsMapi
    ''' <summary>The return codes of the Simple MAPI calls.</summary>
    Public Enum MapiErrors
        SUCCESS_SUCCESS = 0
        MAPI_USER_ABORT = 1
        MAPI_E_FAILURE = 2
        MAPI_E_LOGIN_FAILURE = 3
        MAPI_E_DISK_FULL = 4
        MAPI_E_INSUFFICIENT_MEMORY = 5
        MAPI_E_ACCESS_DENIED = 6
        MAPI_E_TOO_MANY_SESSIONS = 8
        MAPI_E_TOO_MANY_FILES = 9
        MAPI_E_TOO_MANY_RECIPIENTS = 10
        MAPI_E_ATTACHMENT_NOT_FOUND = 11
        MAPI_E_ATTACHMENT_OPEN_FAILURE = 12
        MAPI_E_ATTACHMENT_WRITE_FAILURE = 13
        MAPI_E_UNKNOWN_RECIPIENT = 14
        MAPI_E_BAD_RECIPTYPE = 15
        MAPI_E_NO_MESSAGES = 16
        MAPI_E_INVALID_MESSAGE = 17
        MAPI_E_TEXT_TOO_LARGE = 18
        MAPI_E_INVALID_SESSION = 19
        MAPI_E_TYPE_NOT_SUPPORTED = 20
        MAPI_E_AMBIGUOUS_RECIPIENT = 21
        MAPI_E_MESSAGE_IN_USE = 22
        MAPI_E_NETWORK_FAILURE = 23
        MAPI_E_INVALID_EDITFIELDS = 24
        MAPI_E_INVALID_RECIPS = 25
        MAPI_E_NOT_SUPPORTED = 26
    End Enum

    ''' <summary>
    ''' Opens the mail client's compose window with the files attached; returns a MapiErrors code.
    ''' </summary>
    Public Shared Function SendMail(ByVal files As String(), ByVal subject As String, ByVal body As String, ByVal recipTo As String, ByVal recipCC As String) As Integer
        Return clsSimpleMapi.Send(files, subject, body, recipTo, recipCC, True)
    End Function
End Class
