' Stands in for the TKMP mail library (namespace TKMP.Reader): the message reading members that
' Form1 calls, handing the parsing and decoding to MimeKit.

Namespace TKMP.Reader

    ''' <summary>A parsed message, from a header-only or a whole-message stream.</summary>
    Public Class MailReader
        Friend ReadOnly Message As MimeMessage
        Private ReadOnly myFiles As New List(Of File)

        ''' <param name="option">Form1 always passes False; the stand-in has no other use for it.</param>
        Public Sub New(ByVal stream As Stream, ByVal [option] As Boolean)
            Message = MimeMessage.Load(stream)
            For Each part As MimePart In Message.Attachments.OfType(Of MimePart)()
                myFiles.Add(New File(part))
            Next
        End Sub

        ''' <summary>The decoded text of the named header, Nothing when it is absent.</summary>
        Public ReadOnly Property HeaderCollection(ByVal name As String) As String
            Get
                Return Message.Headers(name)
            End Get
        End Property

        Public ReadOnly Property FileCount As Integer
            Get
                Return myFiles.Count
            End Get
        End Property

        Public ReadOnly Property FileCollection As IEnumerable(Of File)
            Get
                Return myFiles
            End Get
        End Property

        ''' <summary>The decoded text body.</summary>
        Public ReadOnly Property MainText As String
            Get
                Return Message.TextBody
            End Get
        End Property
    End Class

    ''' <summary>An attachment: its file name and decoded size in bytes.</summary>
    Public Class File
        Public ReadOnly Property FileName As String
        Public ReadOnly Property FileSize As Long

        Friend Sub New(ByVal part As MimePart)
            FileName = part.FileName
            Using decoded As New MemoryStream()
                part.Content.DecodeTo(decoded)
                FileSize = decoded.Length
            End Using
        End Sub
    End Class

End Namespace

Namespace TKMP.Reader.Header

    ''' <summary>The message's Date header.</summary>
    Public Class DateTime
        ''' <summary>The date in local time.</summary>
        Public ReadOnly Property Value As System.DateTime

        Public Sub New(ByVal reader As MailReader)
            Value = reader.Message.Date.LocalDateTime
        End Sub
    End Class

End Namespace
