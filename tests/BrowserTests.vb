''' <summary>
''' Jobs 1 to 7: the start, the browser keys, the drag, the power key and the mail menu.
''' </summary>
Public Class BrowserTests
    Implements IDisposable

    ''' <summary>
    ''' Each test sets this to the form it starts; xUnit makes a new instance per test and calls
    ''' Dispose after it, so every test gets a fresh phone.
    ''' </summary>
    Private phone As Form1

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The power test leaves the form already disposed, so Close runs only when the phone is
        ' still open.
        If Not phone.IsDisposed Then phone.Close()
    End Sub

    <Fact>
    Public Sub StartReadsTheDataFilesAndEmptiesTheLists()
        ' An old entry is written first, so the empty file checked below shows that starting the
        ' phone clears the sent list.
        File.WriteAllText(Path.Combine(DataPath, "MailSendList.txt"), "old#c#date#c#subject#c#body{CrLf}")
        ' More addresses than the 101 that Form1's address array is declared with.
        Dim book As String() = Enumerable.Range(1, 120).Select(Function(i) "user" & i & "@localhost").ToArray()
        ' StartWith writes the 120 addresses into Address.txt for this one start, then restores
        ' the file.
        phone = StartWith("Address.txt", book)
        Assert.Equal(File.ReadAllLines(Path.Combine(DataPath, "url.txt"))(0).Trim(), phone.txtURL.Text)
        ' All 120 entries must appear in order, including those past the 101 the address array is
        ' declared with.
        Assert.Equal(book, phone.ComboBoxMail.Items.Cast(Of String)())
        Assert.Equal("", File.ReadAllText(Path.Combine(DataPath, "MailSendList.txt")))
        Assert.Equal("", File.ReadAllText(Path.Combine(DataPath, "MailReceiveList.txt")))
        Assert.False(phone.Panel1.Visible)
    End Sub

    <Fact>
    Public Sub INetShowsTheAddressEntryAndItsKeyHidesIt()
        phone = Start()
        phone.btnNet.PerformClick()
        Assert.True(phone.txtURL.Visible)
        Assert.False(phone.WebBrowser1.Visible)
        phone.txtURL.Text = "http://localhost/other"
        phone.btnURL.PerformClick()
        Assert.False(phone.txtURL.Visible)
        Assert.True(phone.WebBrowser1.Visible)
    End Sub

    <Fact>
    Public Sub BrowserKeysAndArrowKeysRun()
        phone = Start()
        ' Each browser key is clicked once; the test passes if none of them throws.
        For Each key As Button In {phone.btnLeft, phone.btnRight, phone.btnUp, phone.btnDown, phone.btnEnter}
            key.PerformClick()
        Next
        Dim left As New PreviewKeyDownEventArgs(Keys.Left)
        ' OnPreviewKeyDown is protected, so Raise calls it by reflection; the arrow key must be
        ' marked as an input key and move focus to the matching button.
        Raise(phone.btnEnter, "OnPreviewKeyDown", left)
        Assert.True(left.IsInputKey)
        Assert.True(phone.btnLeft.Focused)
        Raise(phone.btnEnter, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Right))
        Assert.True(phone.btnRight.Focused)
        Raise(phone, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Up))
        Raise(phone, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Down))
        ' The condition never holds, so this pumps events for the full half second and its result
        ' is ignored.
        WaitFor(Function() False, 0.5)
        Assert.True(phone.btnPower.Enabled And phone.btnNet.Enabled And phone.btnMail.Enabled And phone.CheckBox1.Enabled)
    End Sub

    <Fact>
    Public Sub ScrollBarBoxTurnsTheScrollBarsOnAndOff()
        phone = Start()
        phone.CheckBox1.Checked = True
        Assert.True(phone.WebBrowser1.ScrollBarsEnabled)
        phone.CheckBox1.Checked = False
        Assert.False(phone.WebBrowser1.ScrollBarsEnabled)
    End Sub

    <Fact>
    Public Sub DragMovesThePhoneByThePointersOffset()
        phone = Start()
        ' The pointer goes down at (10,10) and moves to (40,25), so the phone should move by
        ' (30,15).
        Dim moved As New Drawing.Point(phone.Left + 30, phone.Top + 15)
        Raise(phone, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Raise(phone, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 40, 25, 0))
        Assert.Equal(moved, phone.Location)
        ' A move with no button held is not a drag, so the location must stay where the first move
        ' left it.
        Raise(phone, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 90, 90, 0))
        Assert.Equal(moved, phone.Location)
    End Sub

    <Fact>
    Public Sub PowerSwitchesThePhoneOff()
        phone = Start()
        phone.btnPower.PerformClick()
        Assert.True(phone.IsDisposed)
    End Sub

    <Fact>
    Public Sub MailMenuOpensAndBackWalksToTheBrowser()
        phone = Start()
        phone.btnMail.PerformClick()
        Assert.Equal({"メール受信Box", "メール送信Box", "新規メール作成"}, phone.ListBox1.Items.Cast(Of String)())
        phone.ListBox1.SelectedIndex = 2
        Assert.Equal("新規メール作成", phone.lblMailTitle.Text)
        ' lblButtonRight is a Label with no PerformClick, so its protected OnClick is raised
        ' directly.
        Raise(phone.lblButtonRight, "OnClick", EventArgs.Empty)
        Assert.Equal("メール", phone.lblMailTitle.Text)
        phone.btnNet.PerformClick()
        Assert.False(phone.Panel1.Visible)
        Assert.True(phone.WebBrowser1.Visible)
    End Sub

End Class
