' Sends mail through the default mail client's Simple MAPI in ANSI or Unicode. Send turns the
' subject, body, recipients and file paths into unmanaged strings, lays the recipient and file
' structures out in unmanaged arrays, and points one MapiMessage at them. One list holds every
' block allocated along the way, and the Finally frees that list only after the MAPI call has
' returned, so the pointers stay valid while the client reads them.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Mail through the default mail client's Simple MAPI (mapi32.dll): the client's compose window opens
''' with the files attached. SendMail uses the ANSI call MAPISendMail; clsMapi.SendMail the Unicode call
''' MAPISendMailW. Both return the MAPI code, clsMapi.MapiErrors (0 = sent).
''' </summary>
Public Class clsSimpleMapi
    ''' <summary>
    ''' Combined as MAPI_LOGON_UI Or MAPI_DIALOG (1 Or 8 = 9), these let the client ask for a logon
    ''' and show its compose window instead of sending silently.
    ''' </summary>
    Const MAPI_LOGON_UI As Integer = &H1
    Const MAPI_DIALOG As Integer = &H8
    ''' <summary>
    ''' MAPI_TO and MAPI_CC are written into ulRecipClass of each recipient.
    ''' </summary>
    Const MAPI_TO As Integer = 1
    Const MAPI_CC As Integer = 2

    ' String fields are pointers, filled with ANSI or UTF-16 text: both calls share these layouts.
    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiMessage
        Public ulReserved As Integer
        Public lpszSubject As IntPtr
        Public lpszNoteText As IntPtr
        Public lpszMessageType As IntPtr
        Public lpszDateReceived As IntPtr
        Public lpszConversationID As IntPtr
        Public flFlags As Integer
        Public lpOriginator As IntPtr
        Public nRecipCount As Integer
        Public lpRecips As IntPtr
        Public nFileCount As Integer
        Public lpFiles As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiRecipDesc
        Public ulReserved As Integer
        Public ulRecipClass As Integer
        Public lpszName As IntPtr
        Public lpszAddress As IntPtr
        Public ulEIDSize As Integer
        Public lpEntryID As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MapiFileDesc
        Public ulReserved As Integer
        Public flFlags As Integer
        Public nPosition As Integer
        Public lpszPathName As IntPtr
        Public lpszFileName As IntPtr
        Public lpFileType As IntPtr
    End Structure

    <DllImport("mapi32.dll", EntryPoint:="MAPISendMail")>
    Private Shared Function MAPISendMail(ByVal lhSession As IntPtr, ByVal ulUIParam As IntPtr, ByRef lpMessage As MapiMessage, ByVal flFlags As Integer, ByVal ulReserved As Integer) As Integer
    End Function

    <DllImport("mapi32.dll", EntryPoint:="MAPISendMailW")>
    Private Shared Function MAPISendMailW(ByVal lhSession As IntPtr, ByVal ulUIParam As IntPtr, ByRef lpMessage As MapiMessage, ByVal flFlags As Integer, ByVal ulReserved As Integer) As Integer
    End Function

    ''' <summary>
    ''' Opens the mail client's compose window with the files attached (empty entries are skipped).
    ''' recipTo and recipCC may hold several addresses separated by ";".
    ''' </summary>
    Public Shared Function SendMail(ByVal files As String(), ByVal subject As String, ByVal body As String, ByVal recipTo As String, ByVal recipCC As String) As Integer
        Return Send(files, subject, body, recipTo, recipCC, False)
    End Function

    ''' <summary>
    ''' The unicode flag picks both the string encoding and the entry point; mixing them would hand
    ''' MAPI text in the wrong encoding.
    ''' </summary>
    Friend Shared Function Send(ByVal files As String(), ByVal subject As String, ByVal body As String, ByVal recipTo As String, ByVal recipCC As String, ByVal unicode As Boolean) As Integer
        Dim allocated As New List(Of IntPtr)
        ' A Nothing string becomes IntPtr.Zero and is not added to the list, so nothing is freed
        ' for it.
        Dim str As Func(Of String, IntPtr) = Function(s)
                                                 If s Is Nothing Then Return IntPtr.Zero
                                                 Dim p As IntPtr = If(unicode, Marshal.StringToHGlobalUni(s), Marshal.StringToHGlobalAnsi(s))
                                                 allocated.Add(p)
                                                 Return p
                                             End Function
        Try
            Dim recips As New List(Of MapiRecipDesc)
            ' To addresses are collected before CC addresses, so they come first in the recipient
            ' array.
            For Each entry In {New KeyValuePair(Of Integer, String)(MAPI_TO, recipTo), New KeyValuePair(Of Integer, String)(MAPI_CC, recipCC)}
                If String.IsNullOrEmpty(entry.Value) Then Continue For
                ' Each piece of the split is trimmed and blank pieces are skipped: "a@x; ;b@y"
                ' gives two recipients. The trimmed text is the display name, and the same text
                ' with "SMTP:" in front is the address.
                For Each address As String In entry.Value.Split(";"c)
                    If address.Trim = "" Then Continue For
                    recips.Add(New MapiRecipDesc With {.ulRecipClass = entry.Key, .lpszName = str(address.Trim), .lpszAddress = str("SMTP:" & address.Trim)})
                Next
            Next
            Dim attachments As New List(Of MapiFileDesc)
            If files IsNot Nothing Then
                ' A Nothing array means no attachments. Only the file name part is shown, so
                ' "C:\t\r.pdf" is listed as "r.pdf" while the full path is still what gets
                ' attached.
                For Each f As String In files
                    If String.IsNullOrEmpty(f) Then Continue For
                    ' nPosition -1: the attachment is not placed inside the text.
                    attachments.Add(New MapiFileDesc With {.nPosition = -1, .lpszPathName = str(f), .lpszFileName = str(Path.GetFileName(f))})
                Next
            End If
            ' The counts come from the same lists that ToArray copies, so each count matches the
            ' length of its array. An empty list gives a count of 0 with a Zero pointer.
            Dim msg As New MapiMessage With {.lpszSubject = str(subject), .lpszNoteText = str(body),
                .nRecipCount = recips.Count, .lpRecips = ToArray(recips, allocated),
                .nFileCount = attachments.Count, .lpFiles = ToArray(attachments, allocated)}
            If unicode Then
                Return MAPISendMailW(IntPtr.Zero, IntPtr.Zero, msg, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
            Else
                Return MAPISendMail(IntPtr.Zero, IntPtr.Zero, msg, MAPI_LOGON_UI Or MAPI_DIALOG, 0)
            End If
        Finally
            ' This also frees the arrays made by ToArray, because they were added to the same
            ' list.
            For Each p As IntPtr In allocated
                Marshal.FreeHGlobal(p)
            Next
        End Try
    End Function

    ''' <summary>The structures one after the other in unmanaged memory; Zero for none.</summary>
    Private Shared Function ToArray(Of T As Structure)(ByVal items As List(Of T), ByVal allocated As List(Of IntPtr)) As IntPtr
        ' With no items, nothing is allocated or recorded.
        If items.Count = 0 Then Return IntPtr.Zero
        Dim size As Integer = Marshal.SizeOf(GetType(T))
        ' All structures share one block. If SizeOf gives 40, two items take 80 bytes and the
        ' second is written at p + 40.
        Dim p As IntPtr = Marshal.AllocHGlobal(size * items.Count)
        allocated.Add(p)
        For i As Integer = 0 To items.Count - 1
            ' fDeleteOld is False because the block is freshly allocated and holds no earlier
            ' structure to release.
            Marshal.StructureToPtr(items(i), p + i * size, False)
        Next
        Return p
    End Function
End Class
