' Stands in for the TKMP mail library (namespace TKMP.Net): the POP3 members that Form1 calls,
' handing the work to MailKit's POP3 client.

Namespace TKMP.Net

    ''' <summary>The user ID and password that PopClient logs on with.</summary>
    Public Class BasicPopLogon
        Friend ReadOnly UserId As String
        Friend ReadOnly Password As String

        Public Sub New(ByVal userId As String, ByVal password As String)
            Me.UserId = userId
            Me.Password = password
        End Sub
    End Class

    ''' <summary>One POP3 session. Deletions take effect when Close ends it.</summary>
    Public Class PopClient
        Private ReadOnly myLogon As BasicPopLogon
        Private ReadOnly myHostAddress As IPAddress
        Private ReadOnly myPort As Integer
        Private ReadOnly myPop As New Pop3Client()
        Private myMailDatas As MailData() = New MailData() {}

        ''' <summary>Kept for the caller; the session stays open until Close either way.</summary>
        Public Property KeepAlive As Boolean

        Public Sub New(ByVal logon As BasicPopLogon, ByVal hostAddress As IPAddress, ByVal port As Integer)
            myLogon = logon
            myHostAddress = hostAddress
            myPort = port
        End Sub

        ''' <summary>Connects and logs on; False when either fails.</summary>
        Public Function Connect() As Boolean
            Try
                myPop.Connect(myHostAddress.ToString(), myPort, SecureSocketOptions.None)
                myPop.Authenticate(myLogon.UserId, myLogon.Password)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse
                                       TypeOf ex Is ProtocolException OrElse TypeOf ex Is CommandException OrElse
                                       TypeOf ex Is AuthenticationException
                Return False
            End Try
            ReDim myMailDatas(myPop.Count - 1)
            For i As Integer = 0 To myMailDatas.Length - 1
                myMailDatas(i) = New MailData(myPop, i)
            Next
            Return True
        End Function

        ''' <summary>One MailData per message on the server, in the server's order.</summary>
        Public ReadOnly Property MailDatas As MailData()
            Get
                Return myMailDatas
            End Get
        End Property

        Public Sub Close()
            If myPop.IsConnected Then myPop.Disconnect(True)
            myPop.Dispose()
        End Sub
    End Class

    ''' <summary>One message on the POP3 server, downloaded on demand.</summary>
    Public Class MailData
        Private ReadOnly myPop As Pop3Client
        Private ReadOnly myIndex As Integer

        Public ReadOnly Property HeaderStream As Stream
        ''' <summary>The whole message; Nothing until ReadBody.</summary>
        Public ReadOnly Property DataStream As Stream

        Friend Sub New(ByVal pop As Pop3Client, ByVal index As Integer)
            myPop = pop
            myIndex = index
        End Sub

        Public Function ReadHeader() As Boolean
            _HeaderStream = Download(True)
            Return HeaderStream IsNot Nothing
        End Function

        Public Function ReadBody() As Boolean
            _DataStream = Download(False)
            Return DataStream IsNot Nothing
        End Function

        Public Sub Delete()
            myPop.DeleteMessage(myIndex)
        End Sub

        Private Function Download(ByVal headersOnly As Boolean) As Stream
            Dim copy As New MemoryStream()
            Try
                Using source As Stream = myPop.GetStream(myIndex, headersOnly)
                    source.CopyTo(copy)
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ProtocolException OrElse
                                       TypeOf ex Is CommandException OrElse TypeOf ex Is ServiceNotConnectedException
                Return Nothing
            End Try
            copy.Position = 0
            Return copy
        End Function
    End Class

End Namespace
