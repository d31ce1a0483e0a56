Imports System.Runtime.InteropServices

''' <summary>
''' The few operating system calls the program makes. On Windows they go to user32 and kernel32;
''' elsewhere (Mono) they are carried out with the means of WinForms and the desktop.
''' </summary>
Public Class clsApi
    Public Const WM_VSCROLL As Integer = &H115
    Public Const SB_LINEUP As Integer = 0
    Public Const SB_LINEDOWN As Integer = 1

    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Private Shared Function NativeSendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll")> _
    Private Shared Function SetThreadExecutionState(ByVal esFlags As Integer) As Integer
    End Function

    Private Shared ReadOnly Property IsWindows() As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    ''' <summary>
    ''' Sends a window message. Without user32 only WM_VSCROLL with SB_LINEUP or SB_LINEDOWN is
    ''' carried out: a TreeView or ListView scrolls one line, as during a drag.
    ''' </summary>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        If IsWindows Then Return NativeSendMessage(hWnd, wMsg, New IntPtr(wParam), New IntPtr(lParam)).ToInt32
        Dim c As Control = Control.FromHandle(hWnd)
        If wMsg <> WM_VSCROLL OrElse c Is Nothing Then Return 0
        If TypeOf c Is TreeView Then
            Dim tv As TreeView = CType(c, TreeView)
            If tv.TopNode Is Nothing Then Return 0
            Dim n As TreeNode = If(wParam = SB_LINEUP, tv.TopNode.PrevVisibleNode, tv.TopNode.NextVisibleNode)
            If n IsNot Nothing Then tv.TopNode = n
        ElseIf TypeOf c Is ListView Then
            Dim lv As ListView = CType(c, ListView)
            Dim count As Integer = If(lv.VirtualMode, lv.VirtualListSize, lv.Items.Count)
            If count = 0 Then Return 0
            ' The first or last item still in view, then the one beyond it is scrolled into view.
            Dim i As Integer = If(wParam = SB_LINEUP, 0, count - 1)
            Dim dir As Integer = If(wParam = SB_LINEUP, 1, -1)
            Do While i >= 0 AndAlso i < count AndAlso Not lv.ClientRectangle.IntersectsWith(lv.Items(i).Bounds)
                i += dir
            Loop
            i -= dir
            If i >= 0 AndAlso i < count Then lv.EnsureVisible(i)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' True on a 64-bit operating system.
    ''' </summary>
    Public Shared Function Is64Bit() As Boolean
        Return Environment.Is64BitOperatingSystem
    End Function

    ''' <summary>
    ''' Tells the system the user is present, so neither the screen saver nor sleep starts, e.g.
    ''' during a slide show.
    ''' </summary>
    Public Shared Sub ResetIdle()
        Try
            If IsWindows Then
                SetThreadExecutionState(&H1 Or &H2) ' ES_SYSTEM_REQUIRED Or ES_DISPLAY_REQUIRED
            Else
                Process.Start(New ProcessStartInfo("xdg-screensaver", "reset") With {.UseShellExecute = False})?.Dispose()
            End If
        Catch ex As Exception
            ClsGlobal.gStatus = "clsApi.ResetIdle " & ex.Message
        End Try
    End Sub
End Class
