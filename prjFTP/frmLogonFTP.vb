' Shows a logon dialog for an FTP or WebDAV server and writes the address and credentials back
' into the caller's FTPProps only after a live connection test succeeds. Login fills the fields
' from FTPProps and then shows the dialog modally in a loop. Typing in the server box parses the
' text into serverUri, checks its scheme against the WebDAV checkbox, and loads a stored user name
' and decrypted password for that host. CheckOK keeps OK enabled only while user name, password
' and a valid serverUri are all present. After each OK, writable mode uploads and then deletes a
' test file, while read-only mode only lists the directory.
Imports System.Security.Cryptography
Imports System.Net
Imports System.IO
Imports System.Text
Imports LibBrabeTro

Public Class frmLogonFTP
    Implements IFrmLang

    Public Const className As String = "frmLogonFTP"
    ''' <summary>
    ''' Set only by txtServer_TextChanged. It is Nothing when the text fails to parse or its scheme
    ''' does not match chkWebDav.
    ''' </summary>
    Public serverUri As Uri = Nothing
    Public Address As String = "ftp://"
    Public saveAddress As String = ""
    Public UserName As String = Nothing
    Public Password As String = Nothing
    Public Changed As Boolean = False
    ''' <summary>
    ''' Prefix stripped when building saveAddress. chkWebDav_CheckedChanged switches it.
    ''' </summary>
    Public Protokoll As String = "ftp://"


    ''' <summary>
    ''' Returns OK only when the connection test succeeds. After a cancel the loop ends and
    ''' execution falls off the end, giving the default DialogResult value.
    ''' </summary>
    Function Login(ByRef FTPProps As clsFTPWebDav.FTPProps) As DialogResult


        ClsGlobal.gStatus = "frmLogonFTP.Login Start"
        Changed = False
        Initlang()

        Dim oldPwd As String = Nothing
        Dim oldUsername As String = Nothing

        Try
            ' ServerUri may be Nothing, and the empty Catch then leaves WebDAV unchecked. Checking
            ' the box fires chkWebDav_CheckedChanged, but the server text set below replaces what
            ' that handler writes.
            If FTPProps.ServerUri.Scheme = Uri.UriSchemeHttps Then
                Me.chkWebDav.Checked = True
            End If
        Catch
        End Try

        Dim res As DialogResult
        Do
            ' Refilled on every pass, so a retry shows the FTPProps values again. Setting
            ' txtServer afterwards fires txtServer_TextChanged, which can replace these two boxes
            ' with non-empty stored settings for that host.
            Me.txtUserName.Text = If(FTPProps.Credentials IsNot Nothing AndAlso Not String.IsNullOrEmpty(FTPProps.Credentials.UserName), FTPProps.Credentials.UserName, Nothing)
            Me.txtPassword.Text = If(FTPProps.Credentials IsNot Nothing AndAlso Not String.IsNullOrEmpty(FTPProps.Credentials.Password), FTPProps.Credentials.Password, Nothing)
            Me.txtServer.Text = If(FTPProps.ServerUri IsNot Nothing, FTPProps.ServerUri.ToString(), "ftp://")

            res = Me.ShowDialog
            If res = DialogResult.OK Then
                UserName = Me.txtUserName.Text
                Password = Me.txtPassword.Text
                ' Written back as soon as OK is pressed, before any connection test.
                FTPProps.ServerUri = serverUri
                'OK
            Else
                UserName = ""
                Password = ""
            End If

            ' A cancel has just cleared both values, so no test runs and the loop condition ends
            ' the loop.
            If Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password) Then
                Dim FtpWorks As Boolean
                Dim NWC As New System.Net.NetworkCredential(UserName, Password)
                If Not chkReadOnly.Checked Then
                    Try
                        ' Created next to the executable the first time and reused on later
                        ' logons.
                        Dim testFilename As String = "FTPTestXYZ.txt"
                        Dim testFilenameFull As String = Path.Combine(My.Application.Info.DirectoryPath, testFilename)
                        If Not File.Exists(testFilenameFull) Then
                            Using newstream As StreamWriter = New StreamWriter(testFilenameFull)
                                newstream.WriteLine("Test 1234")
                                newstream.Close()
                            End Using
                        End If

                        ClsGlobal.gStatus = "frmLogonFTP.Login Uploading Testfile"
                        ' The passive flag comes from the checkbox. The file is then deleted by
                        ' name from the same location, so success needs both write and delete
                        ' rights.
                        FtpWorks = clsFTPWebDav.UploadFile(testFilenameFull, serverUri, "", NWC, chkPassive.Checked, True, "", False)
                        If FtpWorks Then
                            ClsGlobal.gStatus = "frmLogonFTP.Login Upload successfull Deleting"
                            FtpWorks = clsFTPWebDav.DeleteFile(testFilename, serverUri, "", NWC, chkPassive.Checked)
                        Else
                            ClsGlobal.gStatus = "frmLogonFTP.Login Upload Failed!"
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        FtpWorks = False
                    End Try
                Else
                    Try
                        ' Counts as working whenever a listing object comes back at all, even an
                        ' empty one.
                        FtpWorks = clsFTPWebDav.ListDirectory(serverUri, "", "", NWC, chkPassive.Checked) IsNot Nothing
                    Catch ex As Exception
                        MsgBox(ex.Message)
                        FtpWorks = False
                    End Try
                End If
                ' Settings reach FTPProps only on this path, after a successful test.
                If FtpWorks Then
                    With FTPProps
                        .Credentials.UserName = UserName
                        .Credentials.Password = Password
                        .ServerUri = serverUri
                        .Passive = chkPassive.Checked
                        .ReadOnly = chkReadOnly.Checked
                    End With
                    Return DialogResult.OK
                Else
                    ' Clearing both keeps the loop condition false, so the dialog is shown again.
                    oldPwd = Password
                    oldUsername = UserName
                    Password = ""
                    UserName = ""
                    MsgBox(ClsGlobal.GetLang("ErrorTestConnection", "Es gab einen Fehler! Bitte überprüfen Sie ihre Angaben!", Me))
                End If
            End If

        Loop Until res = DialogResult.Cancel OrElse (Not String.IsNullOrEmpty(UserName) AndAlso Not String.IsNullOrEmpty(Password))
    End Function

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub txtPasswordUsername_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged, txtUserName.TextChanged
        CheckOK()
    End Sub
    ''' <summary>
    ''' Runs on every change to the user name and password boxes and after each server-text change.
    ''' </summary>
    Private Sub CheckOK()
        If Me.txtPassword.Text.Length > 0 AndAlso Me.txtUserName.Text.Length > 0 AndAlso serverUri IsNot Nothing Then
            Me.OK.Enabled = True
        Else
            Me.OK.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Encrypts the ASCII bytes of s with RC2 using a fixed key and IV and returns the result as
    ''' Base64. DecryptString reverses this. Non-ASCII characters do not survive ASCII encoding.
    ''' </summary>
    Private Function EncryptString(s As String) As String
        Dim encryptor As ICryptoTransform
        Dim Key As Byte() = Nothing
        Dim IV As Byte() = Nothing
        Dim msEncrypt As MemoryStream
        Dim csEncrypt As CryptoStream

        Dim Rc2CryptoProvider As RC2CryptoServiceProvider = New RC2CryptoServiceProvider()
        Console.WriteLine("Effective key size is {0} bits.", Rc2CryptoProvider.EffectiveKeySize)
        Key = System.Text.Encoding.ASCII.GetBytes("934thWeiur29§%:;")
        IV = System.Text.Encoding.ASCII.GetBytes("/%~sdF23")
        Rc2CryptoProvider.Key = Key
        Rc2CryptoProvider.IV = IV
        encryptor = Rc2CryptoProvider.CreateEncryptor(Key, IV)

        ' Create the streams used for encryption.
        msEncrypt = New MemoryStream()
        csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
        Dim data As Byte() = System.Text.Encoding.ASCII.GetBytes(s)
        csEncrypt.Write(data, 0, data.Length)
        ' Writes the padded final block. Without it the last partial block would be missing from
        ' msEncrypt.
        csEncrypt.FlushFinalBlock()
        Dim bytes As Byte() = Nothing
        bytes = msEncrypt.ToArray()
        Return Convert.ToBase64String(bytes)
    End Function

    Private Function DecryptString(s As String) As String
        Dim Rc2CryptoProvider As RC2CryptoServiceProvider = New RC2CryptoServiceProvider()
        Dim response As StringBuilder
        Dim Key As Byte() = Nothing
        Dim IV As Byte() = Nothing
        Dim msDecrypt As MemoryStream
        Dim csDecrypt As CryptoStream
        Dim pos As Integer = 0
        Dim decryptor As ICryptoTransform

        Console.WriteLine("Effective key size is {0} bits.", Rc2CryptoProvider.EffectiveKeySize)
        Key = System.Text.Encoding.ASCII.GetBytes("934thWeiur29§%:;")
        IV = System.Text.Encoding.ASCII.GetBytes("/%~sdF23")
        Rc2CryptoProvider.Key = Key
        Rc2CryptoProvider.IV = IV
        decryptor = Rc2CryptoProvider.CreateDecryptor(Key, IV)
        ' Create the streams used for decryption.
        msDecrypt = New MemoryStream(Convert.FromBase64String(s))
        csDecrypt = New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)

        ' Reads one byte at a time and maps each byte to a character, matching the ASCII bytes
        ' EncryptString encrypted. ReadByte returns -1 at the end of the stream.
        response = New StringBuilder()
        Do
            pos = csDecrypt.ReadByte()
            If (pos <> -1) Then
                response.Append(ChrW(pos))
            End If
        Loop While (pos <> -1)

        Return response.ToString

    End Function

    Private Sub txtServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServer.TextChanged
        Address = txtServer.Text

        If Not String.IsNullOrEmpty(Address) Then
            Try
                ' An unparsable address throws, and the Catch clears serverUri so OK stays
                ' disabled.
                Me.serverUri = New Uri(clsFTPWebDav.RemoveLastSlash(Address))
            Catch
                Me.serverUri = Nothing
                Me.saveAddress = Nothing
            End Try

            If Me.serverUri IsNot Nothing AndAlso _
                ((Not chkWebDav.Checked AndAlso Me.serverUri.Scheme <> Uri.UriSchemeFtp) OrElse _
                    (chkWebDav.Checked AndAlso (Me.serverUri.Scheme <> Uri.UriSchemeHttps AndAlso Me.serverUri.Scheme <> Uri.UriSchemeHttp))) Then
                Me.serverUri = Nothing
                Me.saveAddress = Nothing
            ElseIf Me.serverUri IsNot Nothing Then
                ' Replace("/", "") removes every slash, not only those of the prefix.
                saveAddress = Address.Replace(Protokoll, "").Replace("/", "")

                ' Looks up stored values under saveAddress. A password that fails to decrypt is
                ' shown as an error and treated as empty.
                UserName = ClsGlobal.GetSetting("PhotoPrinter", saveAddress, "UserName", "", "")
                Password = ClsGlobal.GetSetting("PhotoPrinter", saveAddress, "Password", "", "")
                If Not String.IsNullOrEmpty(Password) Then
                    Try
                        Password = DecryptString(Password)
                    Catch ex As Exception
                        Password = ""
                        MsgBox(ex.Message)
                    End Try
                End If
                ' Only non-empty stored values overwrite the boxes, so text the user has already
                ' typed is kept otherwise.
                If Not String.IsNullOrEmpty(Password) Then
                    txtPassword.Text = Password
                End If
                If Not String.IsNullOrEmpty(UserName) Then
                    txtUserName.Text = UserName
                End If
            End If
            ' Skipped when the box is empty, which leaves serverUri and the OK state as they were.
            CheckOK()
        End If
    End Sub

    Sub Initlang(Optional ByVal Language As String = "") Implements IFrmLang.Initlang
        ClsGlobal.InitLang(Me, 0, "")
    End Sub

    Private Sub chkWebDav_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkWebDav.CheckedChanged
        If chkWebDav.Checked Then
            ' The prefix is https, although the server check also accepts http while WebDAV is
            ' checked.
            Protokoll = "https://"
        Else
            Protokoll = "ftp://"
        End If
        ' Replacing the address fires txtServer_TextChanged, so serverUri is re-evaluated against
        ' the new mode.
        txtServer.Text = Protokoll
    End Sub
End Class
