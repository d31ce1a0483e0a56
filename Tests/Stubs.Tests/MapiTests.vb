''' <summary>clsMapi and clsSimpleMapi on the stand-in mail client (stubs/Mapi32), which writes each
''' message into the folder BRABETRO_MAPI_OUTBOX.</summary>
Public Class MapiTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own outbox, and the environment variable set below points the mail
    ''' client at it.
    ''' </summary>
    Private ReadOnly outbox As String = Path.Combine(Path.GetTempPath, "mapi-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly picture As String

    Public Sub New()
        Directory.CreateDirectory(outbox)
        ' The attachment name holds a space and non-ASCII letters; Mail reads the output as UTF-8
        ' so the path can be compared exactly.
        picture = Path.Combine(outbox, "Bild äö.jpg")
        File.WriteAllText(picture, "jpg")
        Environment.SetEnvironmentVariable("BRABETRO_MAPI_OUTBOX", outbox)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The answer variable is cleared as well, since one test sets it to cancel.
        Environment.SetEnvironmentVariable("BRABETRO_MAPI_OUTBOX", Nothing)
        Environment.SetEnvironmentVariable("BRABETRO_MAPI_ANSWER", Nothing)
        Directory.Delete(outbox, True)
    End Sub

    Private Function Mail() As String()
        ' Single fails unless exactly one mail file was written.
        Return File.ReadAllLines(Directory.GetFiles(outbox, "mail-*.txt").Single, Text.Encoding.UTF8)
    End Function

    <Fact>
    Public Sub Mapi_SendMail_HandsSubjectRecipientsAndAttachmentsToClient()
        ' The Nothing entry adds no attachment line. The two To addresses are split at the
        ' semicolon, and each gets an SMTP: prefix, as does the Cc address.
        Dim ret As Integer = clsMapi.SendMail({picture, Nothing}, "1 Bilder", "Hallo", "a@example.org;b@example.org", "c@example.org")
        Assert.Equal(CInt(clsMapi.MapiErrors.SUCCESS_SUCCESS), ret)
        Assert.Equal({"Subject: 1 Bilder", "Body: Hallo", "To: SMTP:a@example.org", "To: SMTP:b@example.org", "Cc: SMTP:c@example.org", "Attachment: " & picture}, Mail())
    End Sub

    <Fact>
    Public Sub SimpleMapi_SendMail_AsFrmSendPicturesCallsIt()
        Dim plain As String = Path.Combine(outbox, "plain.jpg")
        File.WriteAllText(plain, "jpg")
        ' A Nothing body is written as an empty Body line.
        Assert.Equal(0, clsSimpleMapi.SendMail({plain}, "1 Pictures", Nothing, Nothing, ""))
        Assert.Equal({"Subject: 1 Pictures", "Body: ", "Attachment: " & plain}, Mail())
    End Sub

    <Fact>
    Public Sub SendMail_UserAbortsInClient_ReturnsUserAbort()
        Environment.SetEnvironmentVariable("BRABETRO_MAPI_ANSWER", "cancel")
        Assert.Equal(CInt(clsMapi.MapiErrors.MAPI_USER_ABORT), clsMapi.SendMail({picture}, "s", "", "", ""))
        ' A cancelled send writes no mail file.
        Assert.Empty(Directory.GetFiles(outbox, "mail-*.txt"))
    End Sub
End Class
