' Runs a borderless, partly transparent window that holds a web browser and a small mail client,
' both driven by arrow keys and a few large buttons. Form1_Load reads the start URL, the account
' settings and the address book from text files in a data folder beside the executable. It then
' empties the two mail list files and starts a one-minute receive timer. The screen state lives in
' myMode, and btnNet_Click, btnMail_Click and ListBox1_SelectedIndexChanged move between its
' codes: "W" for the browser, "M" for the mail menu, "RM" and "SM" for the received and sent
' lists, and "NM" for composing. Received and sent messages are appended to text files as records
' of the form address#c#date#c#subject#c#body{CrLf}, and DisplayReceiveMail and DisplaySendMail
' parse those files back into shared arrays, newest first, which the list box selection then
' reads.
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing
Imports System
Imports System.Net
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Reflection


Public Class Form1

    ''' <summary>
    ''' Directory of the executing assembly, set in Form1_Load; every data file path is built from
    ''' it plus "\data\".
    ''' </summary>
    Dim myAppPath As String

    ''' <summary>
    ''' Cursor position inside the form at the last MouseDown; Form1_MouseMove moves the form by the
    ''' offset from this point, which is what lets the borderless window be dragged.
    ''' </summary>
    Dim mousePoint As Point

    ''' <summary>
    ''' Screen state code compared by several handlers: "W", "M", "RM", "SM" or "NM", so a new
    ''' screen needs its code handled in each of them.
    ''' </summary>
    Dim myMode As String
    ''' <summary>
    ''' Account values taken in order from Setting.txt; the two ports are kept as text and converted
    ''' with CInt only when a send or receive uses them.
    ''' </summary>
    Dim myMailAddress, myMailSMTP, myMailPOP, myMailSMTPPort, myMailPOPPort, myMailID, myMailPassword As String
    ''' <summary>
    ''' Holds one address book line per slot, filled in file order by Form1_Load: 101 slots (0 to
    ''' 100), grown for a longer address book.
    ''' </summary>
    Dim myMailAddressList(100) As String
    ''' <summary>
    ''' Record for the message being fetched: MailDataReadHeader resets and starts it,
    ''' MailDataReadBody appends the body, and subMailReceive writes it out if it is not blank.
    ''' </summary>
    Dim myMailTemp As String
    ''' <summary>
    ''' Raw records, one per {CrLf} marker, while a list file is parsed; slots 0 to 1000, not grown.
    ''' </summary>
    Dim myMailString(1000) As String
    ''' <summary>
    ''' Parsed fields of whichever list is shown, shared by the received and sent views; index 0 is
    ''' the newest record and each index matches the ListBox1 row of the same number.
    ''' </summary>
    Dim mySendAddress(1000) As String
    Dim mySendDate(1000) As String
    Dim mySendBody(1000) As String
    ''' <summary>
    ''' Index of the last address book entry, so an empty Address.txt gives -1.
    ''' </summary>
    Dim myMailAddressMax As Integer
    ''' <summary>
    ''' Both are set to zero in Form1_Load.
    ''' </summary>
    Dim myReceiveMax, mySendMax As Integer

    ''' <summary>
    ''' Milliseconds between background mail checks, copied into Timer2.Interval.
    ''' </summary>
    Dim myMailReceiveInterval As Integer

    ''' <summary>
    ''' State of the shake animation run by Timer3_Tick: tick counter, the position to return to,
    ''' and the offset in pixels.
    ''' </summary>
    Dim myMailFormMove, myMailFormX, myMailFormY, myMailFormMoveStep As Integer

    ''' <summary>
    ''' The browser must get focus before the keystroke is sent, or the Enter would go to the button
    ''' itself.
    ''' </summary>
    Private Sub btnEnter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnter.Click
        WebBrowser1.Focus()
        My.Computer.Keyboard.SendKeys("{ENTER}")

    End Sub

    Private Sub btnLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeft.Click

        WebBrowser1.GoBack()

    End Sub


    Private Sub btnRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRight.Click

        WebBrowser1.GoForward()

    End Sub

    ''' <summary>
    ''' Sending Tab to the browser moves focus to the next link or field on the page; btnUp_Click
    ''' sends Shift+Tab ("+" is the SendKeys prefix for Shift) to move back.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click

        WebBrowser1.Focus()
        My.Computer.Keyboard.SendKeys("{TAB}")

    End Sub

    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click

        WebBrowser1.Focus()

        'タブ(前)
        My.Computer.Keyboard.SendKeys("+{TAB}")

    End Sub

    ''' <summary>
    ''' Enables the four main controls again; used with myBtnEnabledFalse around the key handling in
    ''' Form1_PreviewKeyDown.
    ''' </summary>
    Private Sub myBtnEnabledTrue()
        btnPower.Enabled = True
        btnNet.Enabled = True
        btnMail.Enabled = True
        CheckBox1.Enabled = True
    End Sub
    Private Sub myBtnEnabledFalse()
        btnPower.Enabled = False
        btnNet.Enabled = False
        btnMail.Enabled = False
        CheckBox1.Enabled = False
    End Sub
    ''' <summary>
    ''' Maps the arrow keys onto the same actions as the on-screen buttons. Setting IsInputKey marks
    ''' the key as input so it is not used for moving focus between the form's controls. Tab is only
    ''' marked and does nothing else here. The main controls are disabled while the key is handled
    ''' and enabled again at the end.
    ''' </summary>
    Private Sub Form1_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown, btnEnter.PreviewKeyDown, btnLeft.PreviewKeyDown, btnRight.PreviewKeyDown, btnDown.PreviewKeyDown, btnUp.PreviewKeyDown, btnMail.PreviewKeyDown
        myBtnEnabledFalse()

        Select Case e.KeyCode
            Case Keys.Left
                e.IsInputKey = True
                btnLeft.Focus()
                WebBrowser1.GoBack()
            Case Keys.Right
                e.IsInputKey = True
                btnRight.Focus()
                WebBrowser1.GoForward()
            Case Keys.Up
                e.IsInputKey = True

                WebBrowser1.Focus()
                'タブ(前)
                My.Computer.Keyboard.SendKeys("+{TAB}")
            Case Keys.Down
                e.IsInputKey = True

                WebBrowser1.Focus()
                'タブ
                My.Computer.Keyboard.SendKeys("{TAB}")
            Case Keys.Tab
                e.IsInputKey = True
        End Select

        myBtnEnabledTrue()
    End Sub

    ''' <summary>
    ''' Loads all start-up data in a fixed order: start URL, account settings, address book; then
    ''' clears both mail lists and starts polling. Any of the three input files missing throws from
    ''' the StreamReader constructor.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim myStreamReader As StreamReader

        Dim myNumber As Integer
        Dim myValue As String
        Dim myStreamWriter As StreamWriter

        myReceiveMax = 0
        mySendMax = 0

        lblURL.Visible = False
        txtURL.Visible = False
        btnURL.Visible = False
        lblMailSend.Visible = False

        ' The form always starts in browser mode.
        myMode = "W"

        '外観(ボーダーを消去、任意色を透過)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ' The same color is background and transparency key, so every yellow area of the form is
        ' drawn see-through; yellow can't be used for anything that must stay visible.
        Me.BackColor = Color.Yellow
        Me.TransparencyKey = Me.BackColor

        'メール画面の非表示
        Panel1.Visible = False

        ' All data files are expected in a "data" folder next to the executable.
        myAppPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

        myStreamReader = New StreamReader(myAppPath & "\data\url.txt", System.Text.Encoding.Default)

        ' Only the first line of url.txt is used, trimmed.
        txtURL.Text = Trim(myStreamReader.ReadLine)

        myStreamReader.Close()
        myStreamReader.Dispose()

        WebBrowser1.Navigate(txtURL.Text)


        '********************************************************
        '
        '  自分のメールデータ読み込み
        '
        '********************************************************

        myStreamReader = New StreamReader(myAppPath & "\data\Setting.txt", System.Text.Encoding.Default)

        ' myNumber counts accepted lines, not file lines: empty lines and lines starting with "/"
        ' are skipped, so the file can hold comment lines. Example: lines "/note", "A", "", "B"
        ' give myMailAddress = "A" and myMailSMTP = "B". Case 7 accepts an eighth value without
        ' storing it, and accepted lines after that match no case.
        myNumber = 0
        myValue = myStreamReader.ReadLine()
        Do While Not myValue Is Nothing

            If myValue.Length > 0 Then
                If Not myValue.Substring(0, 1) = "/" Then

                    Select Case myNumber
                        Case 0 'メールアドレス
                            myMailAddress = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 1 'SMTP
                            myMailSMTP = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 2 'POP
                            myMailPOP = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 3 'SMTPポート
                            myMailSMTPPort = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 4 'POPポート
                            myMailPOPPort = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 5 'ユーザーID
                            myMailID = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 6 'パスワード
                            myMailPassword = Trim(myValue)
                            myNumber = myNumber + 1
                        Case 7
                            myNumber = myNumber + 1
                    End Select
                End If
            End If
            myValue = myStreamReader.ReadLine()
        Loop
        myStreamReader.Close()
        myStreamReader.Dispose()


        '********************************************************
        '
        '  アドレス帳読み込み
        '
        '********************************************************

        myStreamReader = New StreamReader(myAppPath & "\data\Address.txt", System.Text.Encoding.Default)

        ' Every line is kept, empty ones included, and the same text goes into the recipient
        ' drop-down. Past slot 100 the array grows by one slot per line.
        myNumber = 0
        myValue = myStreamReader.ReadLine()
        ComboBoxMail.Items.Clear()
        Do While Not myValue Is Nothing

            If myNumber > UBound(myMailAddressList) Then ReDim Preserve myMailAddressList(myNumber)
            myMailAddressList(myNumber) = myValue
            ComboBoxMail.Items.Add(myValue)

            myNumber = myNumber + 1
            myValue = myStreamReader.ReadLine()
        Loop
        myStreamReader.Close()
        myStreamReader.Dispose()
        ' Count minus one, so an empty file gives -1.
        myMailAddressMax = myNumber - 1

        ' Both list files are truncated at every start, so the sent and received lists only show
        ' mail from the current run.
        myStreamWriter = New StreamWriter(myAppPath & "\data\MailSendList.txt", False, System.Text.Encoding.Default)
        myStreamWriter.Write("")
        myStreamWriter.Close()
        myStreamWriter.Dispose()
        myStreamWriter = New StreamWriter(myAppPath & "\data\MailReceiveList.txt", False, System.Text.Encoding.Default)
        myStreamWriter.Write("")
        myStreamWriter.Close()
        myStreamWriter.Dispose()

        ' New mail is checked for in the background once a minute.
        myMailReceiveInterval = 60000
        ' Timer2_Tick calls subMailReceive on each tick, whatever screen is shown.
        Timer2.Interval = myMailReceiveInterval
        Timer2.Start()

        btnEnter.Focus()

    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged

        If CheckBox1.Checked Then
            WebBrowser1.ScrollBarsEnabled = True
        Else
            WebBrowser1.ScrollBarsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' While the left button is held, the form moves by the cursor's offset from the MouseDown
    ''' point. Example: pressed at (10,10) and now at (15,12), the form moves 5 right and 2 down,
    ''' which puts the cursor back at (10,10) inside the form.
    ''' </summary>
    Private Sub Form1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If (e.Button And Windows.Forms.MouseButtons.Left) = Windows.Forms.MouseButtons.Left Then
            Me.Left = Me.Left + (e.X - mousePoint.X)
            Me.Top = Me.Top + (e.Y - mousePoint.Y)
        End If
    End Sub

    Private Sub Form1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        mousePoint = New Point(e.X, e.Y)
    End Sub

    Private Sub btnPower_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPower.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Also bound to lblButtonRight, the "もどる" label, so it acts as the back action. From "M" it
    ''' returns to the browser. From "W" it swaps the browser for the URL entry without changing the
    ''' mode, and btnURL_Click swaps back. From a list or the compose screen it returns to the menu.
    ''' Each branch must exit, because the "M" branch sets "W" and would otherwise fall straight
    ''' into the "W" branch.
    ''' </summary>
    Private Sub btnNet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNet.Click, lblButtonRight.Click

        If myMode = "M" Then

            Panel1.Visible = False
            lblURL.Visible = False
            txtURL.Visible = False
            btnURL.Visible = False
            WebBrowser1.Visible = True
            myMode = "W"
            Exit Sub
        End If

        If myMode = "W" Then
            lblURL.Visible = True
            txtURL.Visible = True
            btnURL.Visible = True
            WebBrowser1.Visible = False
            Exit Sub
        End If

        If myMode = "RM" Or myMode = "SM" Or myMode = "NM" Then
            myMode = "M"
            DisplayMailMenu()
        End If

    End Sub

    ''' <summary>
    ''' Also bound to lblButtonLeft, whose caption DisplayReceiveMail, DisplaySendMail and
    ''' DisplayNewMail change. It opens the menu from "W", starts a reply in "RM", reopens a sent
    ''' message for editing in "SM" and sends in "NM".
    ''' </summary>
    Private Sub btnMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMail.Click, lblButtonLeft.Click

        Select Case myMode
            Case "W"
                myMode = "M"
                DisplayMailMenu()

            Case "RM"

                ' A reply needs a shown message and at least one row.
                If lblMailAddress.Text.Length = 0 Then
                    Exit Sub
                End If
                If ListBox1.Items.Count <= 0 Then
                    Exit Sub
                End If

                ' With no row selected, the first row is used; it holds the newest message.
                If ListBox1.SelectedIndex < 0 Then
                    ListBox1.SelectedIndex = 0
                End If

                ' Removes the four-character prefix "差出人:" that the received view puts before the
                ' sender address.
                ComboBoxMail.Text = lblMailAddress.Text.Substring(4, lblMailAddress.Text.Length - 4)
                ' List rows read "n: subject", so the text after the first colon is the subject.
                ' Example: row "3: Hello" gives IndexOf(":") = 1 and text " Hello", so the new
                ' subject is "Re: Hello". A colon inside the subject does not matter, because the
                ' first colon is the one after the number.
                txtNewSubject.Text = "Re:" & ListBox1.SelectedItem.ToString.Substring(ListBox1.SelectedItem.ToString.IndexOf(":") + 1, ListBox1.SelectedItem.ToString.Length - ListBox1.SelectedItem.ToString.IndexOf(":") - 1)

                myMode = "NM"
                txtNewBody.Text = ""
                DisplayNewMail()
                txtNewBody.Focus()

            Case "SM"
                If lblMailAddress.Text.Length = 0 Then
                    Exit Sub
                End If
                If ListBox1.Items.Count <= 0 Then
                    Exit Sub
                End If


                If ListBox1.SelectedIndex < 0 Then
                    ListBox1.SelectedIndex = 0
                End If

                ' The sent view's prefix "宛先:" is three characters, one less than the received
                ' view's.
                ComboBoxMail.Text = lblMailAddress.Text.Substring(3, lblMailAddress.Text.Length - 3)
                ' Re-editing keeps the subject without "Re:" (with its leading space) and copies
                ' the shown body into the editor.
                txtNewSubject.Text = ListBox1.SelectedItem.ToString.Substring(ListBox1.SelectedItem.ToString.IndexOf(":") + 1, ListBox1.SelectedItem.ToString.Length - ListBox1.SelectedItem.ToString.IndexOf(":") - 1)
                txtNewBody.Text = lblMailBody.Text
                myMode = "NM"
                DisplayNewMail()
                txtNewBody.Focus()

            Case "NM"
                ' The menu is shown next whatever subSendMail did; it reports its own errors.
                subSendMail()

                myMode = "M"
                DisplayMailMenu()
        End Select

    End Sub

    ''' <summary>
    ''' The mode stays "W"; this only hides the URL entry and loads the typed address.
    ''' </summary>
    Private Sub btnURL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnURL.Click
        lblURL.Visible = False
        txtURL.Visible = False
        btnURL.Visible = False
        WebBrowser1.Visible = True

        WebBrowser1.Navigate(txtURL.Text)
    End Sub

    ''' <summary>
    ''' Builds a message from the account settings and the compose fields and sends it through SMTP.
    ''' Only after a successful send does it show the sending label for two seconds and append a
    ''' record to MailSendList.txt.
    ''' </summary>
    Private Sub subSendMail()

        Dim myMailMessage As New System.Net.Mail.MailMessage
        Dim myMailFrom As System.Net.Mail.MailAddress
        Dim mySmtpClient As System.Net.Mail.SmtpClient
        Dim mySmtpException As System.Net.Mail.SmtpException
        Dim myStreamWriter As StreamWriter
        Dim mySendString(7) As String

        ' An empty recipient returns without a message.
        If ComboBoxMail.Text = "" Then
            Exit Sub
        End If

        'SMTPクライアントオブジェクト作成
        mySmtpClient = New System.Net.Mail.SmtpClient(myMailSMTP)
        'ポート番号
        mySmtpClient.Port = CInt(myMailSMTPPort) ' 587
        mySmtpClient.Credentials = New NetworkCredential(myMailID, myMailPassword)

        'メールフロム作成
        '（送信アドレス，送信時に表示する名前）
        myMailFrom = New System.Net.Mail.MailAddress(myMailAddress, myMailID)

        'メールの送り側を設定
        myMailMessage.From = myMailFrom

        '送信先アドレス
        Try
            ' MailAddressCollection.Add accepts a comma-separated list, and it throws
            ' FormatException for a malformed address; then nothing is sent.
            myMailMessage.To.Add(ComboBoxMail.Text)
        Catch myFormatException As FormatException
            MsgBox(myFormatException.Message)
            Exit Sub
        End Try

        '件名
        myMailMessage.Subject = txtNewSubject.Text

        '本文
        myMailMessage.Body = txtNewBody.Text

        '送信
        lblMailSend.Visible = True
        ' lblMailSend's visibility serves as the success flag: it is set before sending, and only
        ' the SmtpException handler clears it, which stops the record below from being written.
        Try
            mySmtpClient.Send(myMailMessage)
        Catch mySmtpException
            lblMailSend.Visible = False
            MsgBox(mySmtpException.Message)
        End Try

        '############################################################
        '
        ' メールを送信した痕跡を残す（そのうち功を奏すか）
        '
        '############################################################
        If lblMailSend.Visible Then
            ' Timer1_Tick hides the label after 2000 ms and stops itself.
            Timer1.Interval = 2000
            Timer1.Start()
            myStreamWriter = New StreamWriter(myAppPath & "\data\MailSendList.txt", True, System.Text.Encoding.Default)
            mySendString(0) = ComboBoxMail.Text
            mySendString(1) = "#c#"
            ' Now() is turned into text with the current culture's format, while received dates
            ' use yyyy/MM/dd HH:mm:ss.
            mySendString(2) = Now()
            mySendString(3) = "#c#"
            mySendString(4) = txtNewSubject.Text
            mySendString(5) = "#c#"
            mySendString(6) = txtNewBody.Text
            mySendString(7) = "{CrLf}"

            ' Records are split by the literal text "{CrLf}" and fields by "#c#", not by line
            ' breaks, so the body may span lines. Those two texts act as separators wherever they
            ' occur when the file is read back.
            myStreamWriter.Write(String.Concat(mySendString))

            myStreamWriter.Close()
            myStreamWriter.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Resets the panel to the three-row menu and hides the left label, so only the back action is
    ''' offered.
    ''' </summary>
    Private Sub DisplayMailMenu()
        lblMailTitle.BackColor = Color.Aquamarine

        lblURL.Visible = False
        txtURL.Visible = False
        btnURL.Visible = False

        lblNewAddress.Visible = False
        lblNewSubject.Visible = False
        lblNewBody.Visible = False
        ComboBoxMail.Visible = False
        txtNewSubject.Visible = False
        txtNewBody.Visible = False

        lblMailTitle.Text = "メール"

        ListBox1.Visible = True
        lblMailAddress.Visible = False
        lblMailDate.Visible = False
        lblMailBody.Visible = False
        lblButtonLeft.Visible = False
        lblButtonRight.Text = "もどる"

        Panel1.Visible = True

        '****************************************************
        '
        ' リストボックス
        '
        '****************************************************

        ListBox1.Items.Clear()
        ' The row order must match the indexes handled for mode "M" in
        ' ListBox1_SelectedIndexChanged.
        ListBox1.Items.Add("メール受信Box")
        ListBox1.Items.Add("メール送信Box")
        ListBox1.Items.Add("新規メール作成")

    End Sub


    ''' <summary>
    ''' Fetches new mail first, so the file is current, then parses MailReceiveList.txt into the
    ''' shared arrays and lists subjects newest first.
    ''' </summary>
    Private Sub DisplayReceiveMail()
        Dim myStreamReader As StreamReader
        Dim myMailText As String
        Dim myMailMax, myNumber As Integer

        lblMailTitle.BackColor = Color.GreenYellow

        lblNewAddress.Visible = False
        lblNewSubject.Visible = False
        lblNewBody.Visible = False
        ComboBoxMail.Visible = False
        txtNewSubject.Visible = False
        txtNewBody.Visible = False

        lblMailTitle.Text = "メール受信Box"
        ListBox1.Visible = True
        lblMailAddress.Visible = True
        lblMailDate.Visible = True
        lblMailBody.Visible = True
        lblButtonLeft.Text = "返信"
        lblButtonLeft.Visible = True
        lblButtonRight.Text = "もどる"

        Panel1.Visible = True

        '****************************************************
        '
        ' メールデータの取得
        '
        '****************************************************

        subMailReceive()

        '****************************************************
        '
        ' リストボックス
        '
        '****************************************************

        ListBox1.Items.Clear()

        myStreamReader = New StreamReader(myAppPath & "\data\MailReceiveList.txt", System.Text.Encoding.Default)

        myMailText = myStreamReader.ReadToEnd

        myStreamReader.Close()
        myStreamReader.Dispose()

        myNumber = 0
        ' The marker is 6 characters, hence the +6. The loop stops when no marker is left, or when
        ' the remaining text starts with one. Example: "R1{CrLf}R2{CrLf}" gives two records and
        ' leaves an empty string.
        Do While myMailText.IndexOf("{CrLf}") > 0

            myMailString(myNumber) = myMailText.Substring(0, myMailText.IndexOf("{CrLf}"))
            myMailText = myMailText.Substring(myMailText.IndexOf("{CrLf}") + 6, myMailText.Length - myMailText.IndexOf("{CrLf}") - 6)

            myNumber = myNumber + 1
        Loop
        ' -1 when the file held no complete record.
        myMailMax = myNumber - 1

        For myNumber2 As Integer = 0 To myMailMax
            ' Reads the records backwards so the last one appended lands at index 0. Example: with
            ' three records, row 0 takes myMailString(2).
            myMailText = myMailString(myMailMax - myNumber2)

            ' The first three "#c#" separate address, date and subject. The subject becomes row
            ' "n: subject", numbered from 1. Whatever follows is the body, with any further "#c#"
            ' removed and trimmed.
            mySendAddress(myNumber2) = myMailText.Substring(0, myMailText.IndexOf("#c#"))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            mySendDate(myNumber2) = myMailText.Substring(0, myMailText.IndexOf("#c#"))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            ListBox1.Items.Add((myNumber2 + 1).ToString & ": " & myMailText.Substring(0, myMailText.IndexOf("#c#")))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            mySendBody(myNumber2) = Trim(myMailText.Replace("#c#", ""))

        Next

        ' Shows the newest message by default; with no mail the reply label is hidden.
        If myMailMax >= 0 Then
            lblMailAddress.Text = "差出人:" & mySendAddress(0)
            lblMailDate.Text = "日時:" & mySendDate(0)
            lblMailBody.Text = mySendBody(0)
            ListBox1.Focus()
        Else
            lblButtonLeft.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Same parsing as DisplayReceiveMail, applied to MailSendList.txt without fetching, and with
    ''' sent-mail captions and prefixes.
    ''' </summary>
    Private Sub DisplaySendMail()

        Dim myStreamReader As StreamReader
        Dim myMailText As String
        Dim myMailMax, myNumber As Integer


        lblMailTitle.BackColor = Color.LightSkyBlue

        lblNewAddress.Visible = False
        lblNewSubject.Visible = False
        lblNewBody.Visible = False
        ComboBoxMail.Visible = False
        txtNewSubject.Visible = False
        txtNewBody.Visible = False

        lblMailTitle.Text = "メール送信Box"
        ListBox1.Visible = True
        lblMailAddress.Visible = True
        lblMailDate.Visible = True
        lblMailBody.Visible = True
        lblButtonLeft.Text = "再編集"
        lblButtonLeft.Visible = True
        lblButtonRight.Text = "もどる"

        Panel1.Visible = True

        '****************************************************
        '
        ' リストボックス
        '
        '****************************************************

        ListBox1.Items.Clear()

        myStreamReader = New StreamReader(myAppPath & "\data\MailSendList.txt", System.Text.Encoding.Default)

        myMailText = myStreamReader.ReadToEnd

        myStreamReader.Close()
        myStreamReader.Dispose()

        myNumber = 0
        Do While myMailText.IndexOf("{CrLf}") > 0

            myMailString(myNumber) = myMailText.Substring(0, myMailText.IndexOf("{CrLf}"))
            myMailText = myMailText.Substring(myMailText.IndexOf("{CrLf}") + 6, myMailText.Length - myMailText.IndexOf("{CrLf}") - 6)

            myNumber = myNumber + 1
        Loop
        myMailMax = myNumber - 1

        For myNumber2 As Integer = 0 To myMailMax
            myMailText = myMailString(myMailMax - myNumber2)

            mySendAddress(myNumber2) = myMailText.Substring(0, myMailText.IndexOf("#c#"))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            mySendDate(myNumber2) = myMailText.Substring(0, myMailText.IndexOf("#c#"))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            ListBox1.Items.Add((myNumber2 + 1).ToString & ": " & myMailText.Substring(0, myMailText.IndexOf("#c#")))
            myMailText = myMailText.Substring(myMailText.IndexOf("#c#") + 3, myMailText.Length - myMailText.IndexOf("#c#") - 3)

            mySendBody(myNumber2) = Trim(myMailText.Replace("#c#", ""))

        Next

        If myMailMax >= 0 Then
            lblMailAddress.Text = "宛先:" & mySendAddress(0)
            lblMailDate.Text = "日時:" & mySendDate(0)
            lblMailBody.Text = mySendBody(0)
            ListBox1.Focus()
        Else
            lblButtonLeft.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Only switches to the compose layout; callers fill or clear the recipient, subject and body
    ''' before calling it.
    ''' </summary>
    Private Sub DisplayNewMail()

        lblMailTitle.BackColor = Color.LemonChiffon
        lblNewAddress.Visible = True
        lblNewSubject.Visible = True
        lblNewBody.Visible = True
        ComboBoxMail.Visible = True
        txtNewSubject.Visible = True
        txtNewBody.Visible = True
        lblMailTitle.Text = "新規メール作成"
        ListBox1.Visible = False
        lblMailAddress.Visible = False
        lblMailDate.Visible = False
        lblMailBody.Visible = False
        lblButtonLeft.Text = "送信"
        lblButtonLeft.Visible = True
        lblButtonRight.Text = "もどる"

        Panel1.Visible = True

    End Sub

    Private Sub DisplayWebBrowser()
        Panel1.Visible = False

    End Sub

    ''' <summary>
    ''' What a selection does depends on myMode: in "M" it opens one of the three screens, and in
    ''' "SM" or "RM" it shows the selected message from the shared arrays.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

        If myMode = "M" Then
            ' An empty selection, as after the list is cleared, does nothing.
            If ListBox1.SelectedItem = Nothing Then
                Exit Sub
            End If

            ' The indexes follow the order of the rows added in DisplayMailMenu.
            Select Case ListBox1.SelectedIndex
                Case 0 '受診Box
                    DisplayReceiveMail()
                    txtNewSubject.Focus()
                    myMode = "RM"
                Case 1 '送信Box
                    DisplaySendMail()
                    txtNewSubject.Focus()
                    myMode = "SM"
                Case 2 '新規作成

                    ' A new message starts with empty fields; reply and re-edit fill them instead.
                    ComboBoxMail.Text = ""
                    txtNewSubject.Text = ""
                    txtNewBody.Text = ""
                    DisplayNewMail()
                    myMode = "NM"

            End Select
            Exit Sub
        End If

        If myMode = "SM" Then

            If ListBox1.SelectedItem = Nothing Then
                Exit Sub
            End If

            ' Rows were added in array order, so the row index is the array index.
            lblMailAddress.Text = "宛先:" & mySendAddress(ListBox1.SelectedIndex)
            lblMailDate.Text = "日時:" & mySendDate(ListBox1.SelectedIndex)
            lblMailBody.Text = mySendBody(ListBox1.SelectedIndex)

            Exit Sub
        End If

        If myMode = "RM" Then

            If ListBox1.SelectedItem = Nothing Then
                Exit Sub
            End If

            lblMailAddress.Text = "差出人:" & mySendAddress(ListBox1.SelectedIndex)
            lblMailDate.Text = "日時:" & mySendDate(ListBox1.SelectedIndex)
            lblMailBody.Text = mySendBody(ListBox1.SelectedIndex)

            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' One-shot: hides the sending label once and stops.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        lblMailSend.Visible = False
        Timer1.Stop()

    End Sub

    ''' <summary>
    ''' Appends new mail to the file in the background; an open received list shows it only after it
    ''' is opened again.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        subMailReceive()

    End Sub


    ''' <summary>
    ''' The counter modulo 8 picks one of eight positions: even steps offset the form diagonally by
    ''' myMailFormMoveStep, odd steps put it back at the saved position. The timer stops after 32
    ''' ticks, four cycles or 1.6 s at 50 ms. The last tick is 31, and 31 Mod 8 = 7, so the form
    ''' ends where it started.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick

        Select Case myMailFormMove Mod 8
            Case 0
                Me.Left = myMailFormX + myMailFormMoveStep
                Me.Top = myMailFormY - myMailFormMoveStep

            Case 1
                Me.Left = myMailFormX
                Me.Top = myMailFormY


            Case 2
                Me.Left = myMailFormX - myMailFormMoveStep
                Me.Top = myMailFormY + myMailFormMoveStep


            Case 3
                Me.Left = myMailFormX
                Me.Top = myMailFormY


            Case 4
                Me.Left = myMailFormX - myMailFormMoveStep
                Me.Top = myMailFormY - myMailFormMoveStep


            Case 5
                Me.Left = myMailFormX
                Me.Top = myMailFormY

            Case 6
                Me.Left = myMailFormX + myMailFormMoveStep
                Me.Top = myMailFormY + myMailFormMoveStep


            Case 7
                Me.Left = myMailFormX
                Me.Top = myMailFormY


        End Select

        myMailFormMove = myMailFormMove + 1

        If myMailFormMove >= 32 Then
            Timer3.Stop()
        End If

    End Sub

    ''' <summary>
    ''' Logs on to the POP server and reads each message's header and body into myMailTemp. Each
    ''' non-blank record is appended to MailReceiveList.txt and the message is deleted from the
    ''' server. The shake animation starts whenever at least one message is processed.
    ''' </summary>
    Private Sub subMailReceive()

        '自分のユーザデータを作成
        Dim logon As New TKMP.Net.BasicPopLogon(myMailID, myMailPassword)

        'サーバーのホストを取得
        Dim hostAddress As IPAddress
        Try
            ' The first resolved address is used; a resolve failure only writes to the console and
            ' returns.
            hostAddress = Dns.Resolve(myMailPOP).AddressList(0)
        Catch mySocketException As Sockets.SocketException
            Console.WriteLine("接続失敗")
            Exit Sub
        End Try

        'PopClientのインスタンスを生成
        Dim client As New TKMP.Net.PopClient(logon, hostAddress, CInt(myMailPOPPort))

        '接続開始
        If Not client.Connect Then
            Console.WriteLine("接続失敗")
            client.Close()
            client = Nothing

            Exit Sub
        End If

        Console.WriteLine("接続成功")

        ' The list is copied before the loop, and messages are deleted through client.MailDatas by
        ' the same position, myNumber.
        Dim datas As TKMP.Net.MailData() = client.MailDatas

        Dim mdArraylist As New ArrayList
        For i As Integer = 0 To datas.Length - 1

            mdArraylist.Add(datas(i))

        Next i


        'Keepaliveをtrueにすることで、接続処理が高速化されます
        client.KeepAlive = True


        Dim myNumber As Integer
        myNumber = 0

        ' With no messages on the server the loop body never runs, so the form does not shake.
        For Each md As TKMP.Net.MailData In mdArraylist

            ' The header must be read first: it replaces myMailTemp, and the body is appended
            ' after it. Without a header, myMailTemp stays empty and the body is not read.
            MailDataReadHeader(md)
            If Not myMailTemp = "" Then MailDataReadBody(md)

            If Not Trim(myMailTemp) = "" Then
                Dim mySw As StreamWriter
                'ファイルを開く
                mySw = New StreamWriter(myAppPath & "\data\MailReceiveList.txt", True, System.Text.Encoding.Default)
                mySw.Write(myMailTemp & "{CrLf}")
                mySw.Close()
                mySw.Dispose()

            End If

            ' Deletes the message just stored, by the same position. One that was not stored
            ' stays on the server.
            If Not Trim(myMailTemp) = "" Then client.MailDatas(myNumber).Delete()

            ' Counts every message, stored or not, so the position keeps matching the copied list.
            myNumber = myNumber + 1


            ' Each message restarts the animation from the form's current position.
            myMailFormX = Me.Left
            myMailFormY = Me.Top
            myMailFormMoveStep = 10

            myMailFormMove = 0
            Timer3.Interval = 50
            Timer3.Start()

        Next

        '終了
        client.Close()
        client = Nothing

    End Sub
    ''' <summary>
    ''' Sets myMailTemp to "sender#c#date#c#subject#c#", with the date as yyyy/MM/dd HH:mm:ss.
    ''' It is left empty when the header cannot be read.
    ''' </summary>
    Private Sub MailDataReadHeader(ByVal MailData As TKMP.Net.MailData)

        Dim dt As String
        Dim fr As String
        Dim subject As String
        Dim mr As TKMP.Reader.MailReader

        ' Cleared first, so a header that can't be read leaves it empty, and subMailReceive then
        ' skips the body, stores nothing and deletes nothing.
        myMailTemp = ""
        If Not (MailData.ReadHeader()) Then Exit Sub

        mr = New TKMP.Reader.MailReader(MailData.HeaderStream, False)
        'ヘッダの読み込み
        dt = New TKMP.Reader.Header.DateTime(mr).Value.ToString("yyyy/MM/dd HH:mm:ss")
        fr = mr.HeaderCollection("From")
        subject = mr.HeaderCollection("Subject")


        myMailTemp = fr
        ' For a From that begins with a quoted name, only the address is kept: "Name" <a@b>
        ' gives a@b, so that a reply can be sent to it.
        If myMailTemp.IndexOf(""""c) > -1 Then

            ' LastIndexOf returns -1 when there is no "<", and Substring(0) then keeps the whole
            ' text; either way a closing ">" is trimmed.
            myMailTemp = myMailTemp.Substring(myMailTemp.LastIndexOf("<"c) + 1)
            myMailTemp = myMailTemp.TrimEnd(">"c)
        End If

        myMailTemp = myMailTemp & "#c#"
        myMailTemp = myMailTemp & dt & "#c#"
        myMailTemp = myMailTemp & subject & "#c#"

    End Sub

    ''' <summary>
    ''' Loads the body if it is not already there, then appends it to myMailTemp. If the body can't
    ''' be read, the record keeps only the header part ending in "#c#".
    ''' </summary>
    Private Sub MailDataReadBody(ByVal MailData As TKMP.Net.MailData)
        Dim bodytext As String
        Dim opf As TKMP.Reader.File

        If MailData.DataStream Is Nothing Then
            If Not MailData.ReadBody Then Exit Sub
        End If

        Dim mr As New TKMP.Reader.MailReader(MailData.DataStream, False)
        bodytext = String.Empty

        'ファイルの表示
        If mr.FileCount <> 0 Then
            ' Attachments are listed before the main text, one line each as name, size and "byte".
            ' Example: "a.txt (120byte)".
            bodytext += "---添付ファイル---" & vbCrLf
            For Each opf In mr.FileCollection
                bodytext += (opf.FileName & " (" & opf.FileSize.ToString & "byte)" & vbCrLf)
            Next
            bodytext += "------------------" & vbCrLf
        End If

        '本文の表示
        myMailTemp += bodytext & mr.MainText

    End Sub

End Class
