' Form1 and the mail servers are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts Form1 as the program does and reaches the mailbox it uses.
''' </summary>
Module PhoneDriver

    ''' <summary>The data folder next to the program, where Form1 reads and writes its files.</summary>
    Public ReadOnly DataPath As String = Path.Combine(Path.GetDirectoryName(GetType(Form1).Assembly.Location), "data")

    ''' <summary>Shows a new Form1, so that Form1_Load runs on the data files.</summary>
    Public Function Start() As Form1
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Starts Form1 on other lines for one data file, then puts the file back.</summary>
    Public Function StartWith(ByVal fileName As String, ByVal lines As String()) As Form1
        Dim dataFile As String = Path.Combine(DataPath, fileName)
        Dim shipped As String() = File.ReadAllLines(dataFile)
        File.WriteAllLines(dataFile, lines)
        Try
            Return Start()
        Finally
            File.WriteAllLines(dataFile, shipped)
        End Try
    End Function

    ''' <summary>Closes every message box that shows while the returned timer runs.</summary>
    Public Function CloseMessageBoxes() As Timer
        Dim closer As New Timer() With {.Interval = 200}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Form1).ToArray()
                                        box.Close()
                                    Next
                                End Sub
        closer.Start()
        Return closer
    End Function

    ''' <summary>Handles the form's events until done gives True or the seconds are over.</summary>
    Public Function WaitFor(ByVal done As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If done() Then Return True
            Threading.Thread.Sleep(20)
        Loop While DateTime.Now < deadline
        Return False
    End Function

    ''' <summary>Calls a protected On... method, as Windows Forms does for input and timer ticks.</summary>
    Public Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub

    ''' <summary>Counts the mail waiting for the phone's user of data\Setting.txt; empty deletes it.</summary>
    Public Function MailboxCount(Optional ByVal empty As Boolean = False) As Integer
        Using pop As New Pop3Client()
            pop.Connect("localhost", 110, SecureSocketOptions.None)
            pop.Authenticate("phone", "phone-pass")
            Dim count As Integer = pop.Count
            If empty AndAlso count > 0 Then pop.DeleteMessages(0, count)
            pop.Disconnect(True)
            Return count
        End Using
    End Function

    ''' <summary>Sends a mail to the phone from another address and waits until it is delivered.</summary>
    Public Sub SendToPhone(ByVal subject As String, ByVal body As String, Optional ByVal attachment As String = Nothing)
        Dim waiting As Integer = MailboxCount()
        Using message As New Net.Mail.MailMessage("""Teacher"" <teacher@localhost>", "phone@localhost", subject, body)
            If attachment IsNot Nothing Then message.Attachments.Add(New Net.Mail.Attachment(attachment))
            Using smtp As New Net.Mail.SmtpClient("localhost", 25)
                smtp.Send(message)
            End Using
        End Using
        Assert.True(WaitFor(Function() MailboxCount() > waiting, 20))
    End Sub

End Module
