Imports System
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' An IMAP IDLE client. Connect logs in, selects INBOX and then idles, blocking for the whole
''' session; every server line goes out through GotMessage, and NotifyMail is raised once IDLE is
''' accepted after login and on each new-message notice (EXISTS) during IDLE.
''' </summary>
Public Class ImapClient

    Public Delegate Sub GotMessageEventHandler(ByVal Message As String)
    Public Event GotMessage As GotMessageEventHandler
    Public Delegate Sub NotifyMailEventHandler()
    Public Event NotifyMail As NotifyMailEventHandler

    Private _host As String
    Private _port As Integer
    Private _timeout As Integer
    Private _client As TcpClient
    Private _reader As StreamReader
    Private _writer As StreamWriter
    Private _tag As Integer = 0
    Private _idling As Boolean = False
    Private _notified As Boolean = False
    Private _pending As ICommand

    ''' <summary>
    ''' The timeout is in minutes: the longest wait for a server line.
    ''' </summary>
    Public Sub New(ByVal host As String, ByVal port As Integer, ByVal timeout As Integer)
        _host = host
        _port = port
        _timeout = timeout
    End Sub

    ''' <summary>
    ''' Port 993 is IMAP over TLS; other ports are plain. A rejected LOGIN or SELECT throws, no
    ''' line within the timeout throws TimeoutException, and a closed connection throws too; the
    ''' connection is closed whichever way the session ends.
    ''' </summary>
    Public Sub Connect(ByVal username As String, ByVal password As String)
        _client = New TcpClient(_host, _port)
        Try
            _client.ReceiveTimeout = _timeout * 60000
            Dim stream As Stream = _client.GetStream()
            If _port = 993 Then
                Dim ssl As New SslStream(stream)
                ssl.AuthenticateAsClient(_host)
                stream = ssl
            End If
            _reader = New StreamReader(stream, Encoding.ASCII)
            _writer = New StreamWriter(stream, New UTF8Encoding(False))
            _writer.NewLine = vbCrLf
            _writer.AutoFlush = True
            ReadLine()
            Require(New ImapCommand(Me, "LOGIN " & Quote(username) & " " & Quote(password)), "LOGIN")
            Require(New ImapCommand(Me, "SELECT INBOX"), "SELECT INBOX")
            Do
                Require(New IdleCommand(Me), "IDLE")
                Dim command As ICommand = _pending
                _pending = Nothing
                If command IsNot Nothing Then Run(command)
            Loop
        Finally
            _client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Closing the connection makes a blocked Connect end with an exception.
    ''' </summary>
    Public Sub Disconnect()
        If _client IsNot Nothing Then _client.Close()
    End Sub

    ''' <summary>
    ''' True while the connection is open and not closed by the server.
    ''' </summary>
    Public Function SocketStatus() As Boolean
        If _client Is Nothing OrElse _client.Client Is Nothing OrElse Not _client.Connected Then Return False
        Return Not (_client.Client.Poll(0, SelectMode.SelectRead) AndAlso _client.Available = 0)
    End Function

    ''' <summary>
    ''' Ends the current IDLE; the session then starts a new one.
    ''' </summary>
    Public Sub ResetIdle()
        If _idling Then
            _idling = False
            WriteLine("DONE")
        End If
    End Sub

    ''' <summary>
    ''' Issues the text as a tagged command between two IDLEs.
    ''' </summary>
    Public Sub Send(ByVal text As String)
        _pending = New ImapCommand(Me, text)
        ResetIdle()
    End Sub

    Friend Function NextTag() As String
        _tag += 1
        Return "A" & _tag.ToString()
    End Function

    Friend Sub WriteLine(ByVal line As String)
        SyncLock _writer
            _writer.WriteLine(line)
        End SyncLock
    End Sub

    Friend Sub OnIdleAccepted()
        _idling = True
        If Not _notified Then
            _notified = True
            RaiseEvent NotifyMail()
        End If
    End Sub

    Friend Sub OnNewMail()
        RaiseEvent NotifyMail()
    End Sub

    ''' <summary>
    ''' Returns the tagged reply's verdict: False for NO or BAD.
    ''' </summary>
    Private Function Run(ByVal command As ICommand) As Boolean
        command.Send()
        Dim ok As Boolean = True
        Do Until command.IsCompleted
            ok = command.Process(ReadLine())
        Loop
        Return ok
    End Function

    Private Sub Require(ByVal command As ICommand, ByVal name As String)
        If Not Run(command) Then Throw New Exception(name & " was rejected by the server")
    End Sub

    Private Function ReadLine() As String
        Dim line As String
        Try
            line = _reader.ReadLine()
        Catch ex As IOException When IsTimeout(ex)
            Throw New TimeoutException("No line from the server within " & _timeout & " minutes", ex)
        End Try
        If line Is Nothing Then Throw New IOException("The server closed the connection")
        RaiseEvent GotMessage(line)
        Return line
    End Function

    ''' <summary>
    ''' A read that timed out: TimedOut, or WouldBlock as Mono reports it.
    ''' </summary>
    Private Shared Function IsTimeout(ByVal ex As IOException) As Boolean
        Dim cause As SocketException = TryCast(ex.InnerException, SocketException)
        Return cause IsNot Nothing AndAlso (cause.SocketErrorCode = SocketError.TimedOut OrElse cause.SocketErrorCode = SocketError.WouldBlock)
    End Function

    Private Shared Function Quote(ByVal text As String) As String
        Return """" & text.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

End Class

''' <summary>
''' A tagged command. Process returns False once the tagged reply is NO or BAD.
''' </summary>
Friend Class ImapCommand
    Implements ICommand

    Protected _client As ImapClient
    Private _tag As String
    Private _text As String
    Private _completed As Boolean = False

    Public Sub New(ByVal client As ImapClient, ByVal text As String)
        _client = client
        _tag = client.NextTag()
        _text = text
    End Sub

    Public Sub Send() Implements ICommand.Send
        _client.WriteLine(_tag & " " & _text)
    End Sub

    Public Overridable Function Process(ByVal pLine As String) As Boolean Implements ICommand.Process
        If pLine.StartsWith(_tag & " ") Then
            _completed = True
            Return pLine.Substring(_tag.Length + 1).StartsWith("OK")
        End If
        Return True
    End Function

    Public ReadOnly Property IsCompleted() As Boolean Implements ICommand.IsCompleted
        Get
            Return _completed
        End Get
    End Property

End Class

''' <summary>
''' IDLE: the continuation line means it was accepted, and EXISTS means new mail.
''' </summary>
Friend Class IdleCommand
    Inherits ImapCommand

    Public Sub New(ByVal client As ImapClient)
        MyBase.New(client, "IDLE")
    End Sub

    Public Overrides Function Process(ByVal pLine As String) As Boolean
        If pLine.StartsWith("+") Then
            _client.OnIdleAccepted()
        ElseIf pLine.StartsWith("* ") AndAlso pLine.EndsWith(" EXISTS") Then
            _client.OnNewMail()
        End If
        Return MyBase.Process(pLine)
    End Function

End Class
