' Reader and writer of the Windows shortcut file format (.lnk, "Shell Link Binary File Format"),
' in place of the Windows shell's IShellLink COM object, which Mono does not have. Written from its
' callers: BrabeTro frmMain.RegisterSendTO and clsCreateDesktopLink write a link (Path, IconPath,
' WorkingDirectory, Save); PictureListView ucPictureListview reads a link's target (IsShellLink).
' A written link holds the header, a LinkInfo block with the target as local base path (ANSI and
' Unicode) and the working folder and icon location as Unicode strings; it carries no item ID list.
' Reading takes the target from the LinkInfo block, or else from the relative path string.
Public Class ShellLink
    Private Const HeaderSize As Integer = &H4C
    Private Shared ReadOnly LinkCLSID As Byte() = {&H1, &H14, &H2, 0, 0, 0, 0, 0, &HC0, 0, 0, 0, 0, 0, 0, &H46}
    Private Const HasLinkTargetIDList As Integer = &H1
    Private Const HasLinkInfo As Integer = &H2
    Private Const HasName As Integer = &H4
    Private Const HasRelativePath As Integer = &H8
    Private Const HasWorkingDir As Integer = &H10
    Private Const HasIconLocation As Integer = &H40
    Private Const IsUnicode As Integer = &H80

    ''' <summary>The link's target.</summary>
    Public Path As String = ""
    ''' <summary>The file that holds the link's icon (index 0).</summary>
    Public IconPath As String = ""
    ''' <summary>The folder the target starts in.</summary>
    Public WorkingDirectory As String = ""

    ''' <summary>Writes the link to LinkFile, replacing an existing file.</summary>
    Public Sub Save(ByVal LinkFile As String)
        Dim Flags As Integer = HasLinkInfo Or IsUnicode
        If WorkingDirectory <> "" Then Flags = Flags Or HasWorkingDir
        If IconPath <> "" Then Flags = Flags Or HasIconLocation
        Using w As New BinaryWriter(File.Create(LinkFile), Encoding.Unicode)
            w.Write(HeaderSize)
            w.Write(LinkCLSID)
            w.Write(Flags)
            w.Write(0) ' file attributes
            w.Write(New Byte(23) {}) ' creation, access and write time
            w.Write(0) ' file size
            w.Write(0) ' icon index
            w.Write(1) ' show command: normal window
            w.Write(New Byte(11) {}) ' hot key and reserved fields
            ' LinkInfo: header of 0x24 bytes, volume ID, ANSI base path, suffix, Unicode base path, suffix.
            Dim Volume As Byte() = {&H11, 0, 0, 0, 3, 0, 0, 0, 0, 0, 0, 0, &H10, 0, 0, 0, 0}
            Dim Ansi As Byte() = Encoding.Default.GetBytes(Path & ChrW(0))
            Dim Uni As Byte() = Encoding.Unicode.GetBytes(Path & ChrW(0))
            Dim oVolume As Integer = &H24
            Dim oAnsi As Integer = oVolume + Volume.Length
            Dim oSuffix As Integer = oAnsi + Ansi.Length
            Dim oUni As Integer = oSuffix + 1
            Dim oUniSuffix As Integer = oUni + Uni.Length
            w.Write(oUniSuffix + 2)
            w.Write(&H24)
            w.Write(1) ' VolumeIDAndLocalBasePath
            w.Write(oVolume)
            w.Write(oAnsi)
            w.Write(0)
            w.Write(oSuffix)
            w.Write(oUni)
            w.Write(oUniSuffix)
            w.Write(Volume)
            w.Write(Ansi)
            w.Write(CByte(0))
            w.Write(Uni)
            w.Write(CShort(0))
            If WorkingDirectory <> "" Then WriteString(w, WorkingDirectory)
            If IconPath <> "" Then WriteString(w, IconPath)
            w.Write(0) ' terminal block
        End Using
    End Sub

    Private Shared Sub WriteString(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CShort(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>
    ''' True when LinkFile is a shortcut file; Target then holds the path it points to ("" when the
    ''' link names none).
    ''' </summary>
    Public Shared Function IsShellLink(ByVal LinkFile As String, ByRef Target As String) As Boolean
        Target = ""
        Dim b As Byte()
        Try
            b = File.ReadAllBytes(LinkFile)
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
        If b.Length < HeaderSize OrElse BitConverter.ToInt32(b, 0) <> HeaderSize Then Return False
        For i As Integer = 0 To 15
            If b(4 + i) <> LinkCLSID(i) Then Return False
        Next
        Dim Flags As Integer = BitConverter.ToInt32(b, 20)
        Dim pos As Integer = HeaderSize
        If (Flags And HasLinkTargetIDList) <> 0 Then pos += 2 + BitConverter.ToUInt16(b, pos)
        If (Flags And HasLinkInfo) <> 0 Then
            Dim li As Integer = pos
            Dim liHeader As Integer = BitConverter.ToInt32(b, li + 4)
            If (BitConverter.ToInt32(b, li + 8) And 1) <> 0 Then
                If liHeader >= &H24 AndAlso BitConverter.ToInt32(b, li + 28) <> 0 Then
                    Target = ReadZ(b, li + BitConverter.ToInt32(b, li + 28), True) & ReadZ(b, li + BitConverter.ToInt32(b, li + 32), True)
                Else
                    Target = ReadZ(b, li + BitConverter.ToInt32(b, li + 16), False) & ReadZ(b, li + BitConverter.ToInt32(b, li + 24), False)
                End If
            End If
            pos += BitConverter.ToInt32(b, li)
        End If
        If Target = "" AndAlso (Flags And HasRelativePath) <> 0 Then
            Dim CharSize As Integer = If((Flags And IsUnicode) <> 0, 2, 1)
            If (Flags And HasName) <> 0 Then pos += 2 + CharSize * BitConverter.ToUInt16(b, pos)
            Dim n As Integer = BitConverter.ToUInt16(b, pos)
            Dim Relative As String = If(CharSize = 2, Encoding.Unicode.GetString(b, pos + 2, 2 * n), Encoding.Default.GetString(b, pos + 2, n))
            Target = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(LinkFile)), Relative))
        End If
        Return True
    End Function

    ''' <summary>A zero-terminated string at pos, UTF-16 or ANSI.</summary>
    Private Shared Function ReadZ(ByVal b As Byte(), ByVal pos As Integer, ByVal blnUnicode As Boolean) As String
        Dim e As Integer = pos
        If blnUnicode Then
            Do While e + 1 < b.Length AndAlso (b(e) <> 0 OrElse b(e + 1) <> 0)
                e += 2
            Loop
            Return Encoding.Unicode.GetString(b, pos, e - pos)
        End If
        Do While e < b.Length AndAlso b(e) <> 0
            e += 1
        Loop
        Return Encoding.Default.GetString(b, pos, e - pos)
    End Function
End Class
