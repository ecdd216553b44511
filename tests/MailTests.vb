''' <summary>
''' Jobs 8 to 13, against the mail servers that start-mail-servers.sh starts. Each test begins
''' with an empty mailbox and the phone's mail menu open.
''' </summary>
Public Class MailTests
    Implements IDisposable

    Private phone As Form1

    ''' <summary>
    ''' This runs before every test: it deletes all waiting mail, starts the phone and opens the
    ''' mail menu.
    ''' </summary>
    Public Sub New()
        MailboxCount(empty:=True)
        phone = Start()
        phone.btnMail.PerformClick()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        phone.Close()
    End Sub

    ''' <summary>Writes a new mail in the editor and presses 送信.</summary>
    Private Sub Send(ByVal address As String, ByVal subject As String, ByVal body As String)
        ' Index 2 of the mail menu opens the editor; inside the editor btnMail acts as the send
        ' key.
        phone.ListBox1.SelectedIndex = 2
        phone.ComboBoxMail.Text = address
        phone.txtNewSubject.Text = subject
        phone.txtNewBody.Text = body
        phone.btnMail.PerformClick()
    End Sub

    <Fact>
    Public Sub SentMailArrivesAndIsListedNewestFirst()
        phone.ListBox1.SelectedIndex = 2
        ' The first address-book entry is chosen; Send then reopens the editor and sets the same
        ' text. Two arrivals are expected below, so this entry must also reach the phone's own
        ' mailbox.
        phone.ComboBoxMail.SelectedIndex = 0
        Send(phone.ComboBoxMail.Text, "First", "one")
        Assert.True(phone.lblMailSend.Visible)
        ' lblMailSend shows while the mail is sent and must hide again within 5 seconds.
        Assert.True(WaitFor(Function() Not phone.lblMailSend.Visible, 5))
        Send("phone@localhost", "Second", "two")
        Assert.True(WaitFor(Function() MailboxCount() = 2, 20))

        phone.ListBox1.SelectedIndex = 1
        ' The sent box lists entries newest first, numbered from 1, and opens with the newest mail
        ' selected.
        Assert.Equal({"1: Second", "2: First"}, phone.ListBox1.Items.Cast(Of String)())
        Assert.Equal("宛先:phone@localhost", phone.lblMailAddress.Text)
        Assert.Equal("two", phone.lblMailBody.Text)
        ' Substring(3) skips the three-character label before the date; the sent time must fall
        ' within the last minute.
        Assert.InRange(CDate(phone.lblMailDate.Text.Substring(3)), Now.AddMinutes(-1), Now)
        phone.ListBox1.SelectedIndex = 1
        Assert.Equal("one", phone.lblMailBody.Text)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("nobody")>
    Public Sub EmptyOrWrongAddressSendsNothingAndReturnsToTheMenu(ByVal address As String)
        ' While Send runs, the returned timer closes any message box every 200 ms; disposing it at
        ' End Using stops that.
        Using CloseMessageBoxes()
            Send(address, "Nobody", "none")
        End Using
        Assert.Equal("メール", phone.lblMailTitle.Text)
        Assert.False(phone.lblMailSend.Visible)
        Assert.Equal("", File.ReadAllText(Path.Combine(DataPath, "MailSendList.txt")))
    End Sub

    <Fact>
    Public Sub ReceivedBoxFetchesListsAndEmptiesTheMailbox()
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "note.txt")
        ' Five bytes are written, so the listing must show "(5byte)".
        File.WriteAllText(attachment, "12345")
        SendToPhone("Older", "first body")
        SendToPhone("Newer", "second body", attachment)
        ' The position is saved so the test can check that the phone is back in place after Timer3
        ' stops.
        Dim place As Drawing.Point = phone.Location

        phone.ListBox1.SelectedIndex = 0
        Assert.Equal({"1: Newer", "2: Older"}, phone.ListBox1.Items.Cast(Of String)())
        Assert.Equal("差出人:teacher@localhost", phone.lblMailAddress.Text)
        Assert.Matches("^日時:\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", phone.lblMailDate.Text)
        Assert.Contains("---添付ファイル---" & vbCrLf & "note.txt (5byte)", phone.lblMailBody.Text)
        Assert.Contains("second body", phone.lblMailBody.Text)
        phone.ListBox1.SelectedIndex = 1
        Assert.Equal("first body", phone.lblMailBody.Text.TrimEnd())
        ' Opening the received box must also delete the fetched mail from the server.
        Assert.Equal(0, MailboxCount())

        Assert.True(phone.Timer3.Enabled)
        ' Timer3 must stop within 5 seconds of the fetch.
        Assert.True(WaitFor(Function() Not phone.Timer3.Enabled, 5))
        Assert.Equal(place, phone.Location)
    End Sub

    ' Line 5 of Setting.txt is the POP host, line 13 the password.
    <Theory>
    <InlineData(5, "nohost.invalid")>
    <InlineData(13, "wrong-password")>
    Public Sub UnknownPopHostOrWrongPasswordOpensAnEmptyBox(ByVal line As Integer, ByVal value As String)
        ' This mail must stay on the server when the logon fails, so the count below is 1.
        SendToPhone("Waiting", "kept on the server")
        Dim settings As String() = File.ReadAllLines(Path.Combine(DataPath, "Setting.txt"))
        ' line is a zero-based index into the array read from Setting.txt.
        settings(line) = value
        ' The form from the constructor is closed first; StartWith restores Setting.txt once the
        ' new phone has loaded.
        phone.Close()
        phone = StartWith("Setting.txt", settings)
        phone.btnMail.PerformClick()
        phone.ListBox1.SelectedIndex = 0
        Assert.Equal("メール受信Box", phone.lblMailTitle.Text)
        Assert.Empty(phone.ListBox1.Items)
        ' With an empty list, lblButtonLeft must be hidden.
        Assert.False(phone.lblButtonLeft.Visible)
        Assert.Equal(1, MailboxCount())
    End Sub

    <Fact>
    Public Sub ReplyTakesTheSenderAndReSubject()
        SendToPhone("Question", "?")
        phone.ListBox1.SelectedIndex = 0
        ' In the received box, btnMail starts a reply to the selected mail.
        phone.btnMail.PerformClick()
        Assert.Equal("新規メール作成", phone.lblMailTitle.Text)
        Assert.Equal("teacher@localhost", phone.ComboBoxMail.Text)
        Assert.Equal("Re: Question", phone.txtNewSubject.Text)
        Assert.Equal("", phone.txtNewBody.Text)
    End Sub

    <Fact>
    Public Sub ReEditCopiesTheSentMailIntoTheEditor()
        Send("phone@localhost", "Draft", "body text")
        phone.ListBox1.SelectedIndex = 1
        ' In the sent box, btnMail copies the selected sent mail back into the editor.
        phone.btnMail.PerformClick()
        Assert.Equal("新規メール作成", phone.lblMailTitle.Text)
        Assert.Equal("phone@localhost", phone.ComboBoxMail.Text)
        Assert.Equal("Draft", phone.txtNewSubject.Text.Trim())
        Assert.Equal("body text", phone.txtNewBody.Text)
    End Sub

    <Fact>
    Public Sub BackgroundCheckStoresNewMail()
        Assert.True(phone.Timer2.Enabled)
        Assert.Equal(60000, phone.Timer2.Interval)
        SendToPhone("Meanwhile", "arrived")
        ' The one-minute Timer2 tick is raised directly, so the test does not have to wait for it.
        Raise(phone.Timer2, "OnTick", EventArgs.Empty)
        Assert.Equal(0, MailboxCount())
        ' The fetched mail is stored as subject and body joined by "#c#".
        Assert.Contains("Meanwhile#c#arrived", File.ReadAllText(Path.Combine(DataPath, "MailReceiveList.txt")))
        Assert.True(phone.Timer3.Enabled)
    End Sub

End Class
