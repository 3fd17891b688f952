Imports System.IO
Imports cyteTra.DocumentManagement.Outlook
Imports MinoTia.DocumentManagement
Imports Xunit

' One class, since these tests change USERPROFILE and the console, and must not run at the same time.
Public Class OutlookMailSenderTests
    Implements IDisposable

    Private ReadOnly sender As IMailSender = New OutlookMailSender()
    Private ReadOnly oldProfile As String = Environment.GetEnvironmentVariable("USERPROFILE")
    ''' <summary>
    ''' Each test gets its own random profile folder under the temp path, and nothing creates it
    ''' until WriteSignatures runs, so the missing-folder test finds no signatures.
    ''' </summary>
    Private ReadOnly profile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly signatures As String = Path.Combine(profile, "Application Data", "Microsoft", "Signatures")

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test runs with USERPROFILE pointing
        ' at its own fresh profile; Dispose puts the old value back.
        Environment.SetEnvironmentVariable("USERPROFILE", profile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("USERPROFILE", oldProfile)
        ' The folder exists only if the test wrote signatures, so the check avoids deleting a
        ' folder that was never made.
        If Directory.Exists(profile) Then Directory.Delete(profile, True)
    End Sub

    ''' <summary>
    ''' Notes.txt sits among the signatures but is never listed, since only .htm and .html files
    ''' count as signatures.
    ''' </summary>
    Private Sub WriteSignatures()
        Directory.CreateDirectory(signatures)
        File.WriteAllText(Path.Combine(signatures, "Work.htm"),
            "<html><body class=""s"">Best" & Environment.NewLine & "regards,</body></html>")
        File.WriteAllText(Path.Combine(signatures, "Home.html"), "<body>Cheers</body>")
        File.WriteAllText(Path.Combine(signatures, "Notes.txt"), "not a signature")
    End Sub

    <Fact>
    Public Sub Identity()
        Assert.Equal("Outlook", sender.DisplayName)
        Assert.Equal("Outlook", sender.PluginName)
        Assert.Equal(New Drawing.Size(32, 32), sender.Icon.Size)
    End Sub

    <Fact>
    Public Sub GetSignatureNames_ListsHtmlSignatures()
        WriteSignatures()
        Dim names() As String = sender.GetSignatureNames(False)
        ' The names come back in no order the tests rely on, so both arrays are sorted before
        ' comparing.
        Array.Sort(names)
        Assert.Equal({"Home", "Work"}, names)
        Dim paths() As String = sender.GetSignatureNames(True)
        Array.Sort(paths)
        Assert.Equal({Path.Combine(signatures, "Home.html"), Path.Combine(signatures, "Work.htm")}, paths)
    End Sub

    <Fact>
    Public Sub GetSignatureNames_GivesNothingWithoutTheFolder()
        Assert.Null(sender.GetSignatureNames(False))
    End Sub

    <Fact>
    Public Sub AppendSignature_InsertsTheSignatureBodyBeforeTheClosingBodyTag()
        WriteSignatures()
        ' The signature's inner body text "Best", newline, "regards," is copied as it stands,
        ' class attribute dropped, and goes after a <BR> just before the message's </body>.
        Assert.Equal("<html><body>Hello<BR>Best" & Environment.NewLine & "regards,</body></html>",
            sender.AppendSignature("Work", "<html><body>Hello</body></html>"))
    End Sub

    <Fact>
    Public Sub AppendSignature_GivesNothingWhenItCannotSign()
        WriteSignatures()
        ' An empty name, an unknown name and a message with no </body> tag each give Nothing.
        Assert.Null(sender.AppendSignature("", "<body>Hello</body>"))
        Assert.Null(sender.AppendSignature("Unknown", "<body>Hello</body>"))
        Assert.Null(sender.AppendSignature("Work", "Hello"))
    End Sub

    <Fact>
    Public Sub Send_OpensADraftWithEveryField()
        Dim draft As New StringWriter()
        Dim oldOut As TextWriter = Console.Out
        ' MailItem.Display writes the draft to the console, so the console is captured to read it
        ' back.
        Console.SetOut(draft)
        Try
            ' The attachment list is split at both ';' and Chr(0), and empty entries are skipped,
            ' so three files come out.
            sender.Send(New MailMessage With {.To = "ann@example.com; bob@example.com", .CC = "cy@example.com",
                .BCC = "di@example.com", .Subject = "Report", .Message = "<body>Hi</body>",
                .Attachments = "a.txt;;b.txt" & Chr(0) & "c.txt"})
        Finally
            Console.SetOut(oldOut)
        End Try
        ' The final empty string stands for the line break after the last line that Display
        ' writes.
        Assert.Equal(String.Join(Environment.NewLine, "To: ann@example.com; bob@example.com", "CC: cy@example.com",
            "BCC: di@example.com", "Subject: Report", "Attachment: a.txt", "Attachment: b.txt", "Attachment: c.txt",
            "<body>Hi</body>", ""), draft.ToString())
    End Sub

End Class
