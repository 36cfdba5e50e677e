Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' The stand-in IMAP server of stubs/imapserver.sh, user alice.
''' </summary>
Public Class Dovecot
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own temp directory, named from the first eight hex digits of a new
    ''' GUID, so the files of two runs never mix.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "imaphelper-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' The script path is built from the test assembly's folder: one level up, then into stubs.
    ''' </summary>
    Private ReadOnly _script As String = Path.Combine(Path.GetDirectoryName(GetType(Dovecot).Assembly.Location), "..", "stubs", "imapserver.sh")

    Public Sub New()
        ' The script gets the directory as its one argument and must print nothing but the port;
        ' CInt throws on any other trimmed output.
        Port = CInt(Bash(_script & " " & Dir))
    End Sub

    Private Shared Function Bash(ByVal args As String) As String
        Dim info As New ProcessStartInfo("bash", args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim p As Process = Process.Start(info)
        ' Standard output is read to the end before WaitForExit, so a script that prints a lot
        ' cannot fill the pipe and stall while the test waits for it to exit.
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    Public Sub NewMail()
        Dim maildir As String = Path.Combine(Dir, "mail/alice/Maildir/")
        Dim name As String = Guid.NewGuid().ToString("N")
        ' The message is written under tmp and then moved into new, so a reader of new only ever
        ' finds whole files.
        File.WriteAllText(maildir & "tmp/" & name, "Subject: test" & vbCrLf & vbCrLf & "hello" & vbCrLf)
        File.Move(maildir & "tmp/" & name, maildir & "new/" & name)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The stop argument tells the script to stop the server it started for this directory.
        Bash(_script & " " & Dir & " stop")
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test but shares one Dovecot fixture, so every test gets a
''' fresh client, line list and counters against the same server.
''' </summary>
Public Class ImapClientTests
    Implements IClassFixture(Of Dovecot)

    Private ReadOnly _server As Dovecot
    Private ReadOnly _client As ImapClient
    ''' <summary>
    ''' GotMessage fires on the session thread while Count reads on the test thread, hence the lock
    ''' on both sides.
    ''' </summary>
    Private ReadOnly _lines As New List(Of String)
    Private _notices As Integer = 0
    Private _ended As Exception

    Public Sub New(ByVal server As Dovecot)
        _server = server
        _client = New ImapClient("127.0.0.1", server.Port, 8)
        AddHandler _client.GotMessage, Sub(line)
                                           SyncLock _lines
                                               _lines.Add(line)
                                           End SyncLock
                                       End Sub
        ' Interlocked because the session thread increments while the test thread polls the value.
        AddHandler _client.NotifyMail, Sub() Interlocked.Increment(_notices)
    End Sub

    ''' <summary>
    ''' Connect blocks for the whole session, so it runs on its own thread, and the exception that
    ''' ends it is kept in _ended.
    ''' </summary>
    Private Function Session(ByVal password As String) As Thread
        Dim t As New Thread(Sub()
                                Try
                                    _client.Connect("alice", password)
                                Catch ex As Exception
                                    _ended = ex
                                End Try
                            End Sub)
        t.Start()
        Return t
    End Function

    Private Function Count(ByVal text As String) As Integer
        SyncLock _lines
            Return _lines.FindAll(Function(l) l.Contains(text)).Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 50 ms and fails the test if done is still false after 20 seconds.
    ''' </summary>
    Private Shared Sub Until(ByVal done As Func(Of Boolean))
        Dim ends As DateTime = DateTime.Now.AddSeconds(20)
        Do Until done()
            Assert.True(DateTime.Now < ends, "timed out")
            Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub NotifiesOnceIdleIsAcceptedAndOnEachNewMessage()
        Dim t As Thread = Session("alicepw")
        Until(Function() _notices = 1)
        Assert.True(_client.SocketStatus())
        _server.NewMail()
        ' A new message arrives as EXISTS during the same IDLE, so the notice count rises without
        ' a second "+ idling".
        Until(Function() _notices = 2)
        Assert.Equal(1, Count("+ idling"))

        ' Closing the socket breaks the blocked read, so Connect throws and its thread ends.
        _client.Disconnect()
        Assert.True(t.Join(5000))
        Assert.NotNull(_ended)
        Assert.False(_client.SocketStatus())
    End Sub

    <Fact>
    Public Sub ARejectedLoginEndsTheSession()
        Assert.True(Session("wrong").Join(5000))
        Assert.Contains("LOGIN", _ended.Message)
        ' The session ends at LOGIN before IDLE is ever accepted, so no notice is raised.
        Assert.Equal(0, _notices)
    End Sub

    <Fact>
    Public Sub APasswordOutsideAsciiLogsIn()
        ' Dovecot looks at its password file again at most once a second.
        Dim passwd As String = Path.Combine(_server.Dir, "passwd")
        File.WriteAllText(passwd, "alice:{PLAIN}alicepwé" & vbLf)
        Thread.Sleep(1100)
        Try
            Session("alicepwé")
            Until(Function() _notices = 1)
            _client.Disconnect()
        Finally
            ' The old password is restored so later tests can still log in with alicepw.
            File.WriteAllText(passwd, "alice:{PLAIN}alicepw" & vbLf)
            Thread.Sleep(1100)
        End Try
    End Sub

    <Fact>
    Public Sub ResetIdleAndSendRunBetweenTwoIdles()
        Session("alicepw")
        Until(Function() _notices = 1)
        _client.ResetIdle()
        ' DONE ends the IDLE, and the Connect loop then starts a second one.
        Until(Function() Count("+ idling") = 2)
        _client.Send("NOOP")
        Until(Function() Count("OK NOOP completed") = 1 AndAlso Count("+ idling") = 3)
        _client.Send("BOGUS")
        ' Run's result is ignored for pending commands, so a BAD reply does not end the session.
        Until(Function() Count(" BAD ") = 1 AndAlso Count("+ idling") = 4)
        ' Three IDLEs have ended and the fourth is still open, hence the one added.
        Assert.Equal(4, Count("OK Idle completed") + 1)
        ' Only the first accepted IDLE raises NotifyMail.
        Assert.Equal(1, _notices)
        _client.Disconnect()
    End Sub

    <Fact>
    Public Sub AServerThatSaysNothingForTheTimeoutEndsTheSessionWithATimeout()
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        ' The listener never accepts or writes, so the greeting read waits out the one-minute
        ' timeout.
        Dim client As New ImapClient("127.0.0.1", CType(silent.LocalEndpoint, IPEndPoint).Port, 1)
        Dim started As DateTime = DateTime.Now
        Assert.Throws(Of TimeoutException)(Sub() client.Connect("alice", "alicepw"))
        ' 59 rather than 60 seconds allows for clock rounding.
        Assert.True(DateTime.Now - started >= TimeSpan.FromSeconds(59))
        silent.Stop()
    End Sub

    <Fact>
    Public Sub ListsTheConnectionsOfTheMachine()
        Assert.True(ConnectionsEnumerator.EnsureConnMgrReady())
        Assert.Contains("lo", ConnectionsEnumerator.GetAvailableConnections())
    End Sub

    <Fact>
    Public Sub NativeFuncsResolveHostsAndFindFolders()
        Dim errorText As New StringBuilder()
        Assert.Equal(0, NativeFuncs.ensureconnected(errorText, "http://localhost", False, 0))
        ' The .invalid top-level domain never resolves, so this call must fail and write error
        ' text.
        Assert.Equal(-1, NativeFuncs.ensureconnected(errorText, "http://no-such-host.invalid", False, 0))
        Assert.NotEqual("", errorText.ToString())
        Dim folder As New StringBuilder(260)
        Assert.True(NativeFuncs.SHGetSpecialFolderPath(IntPtr.Zero, folder, NativeFuncs.CSIDL.CSIDL_PERSONAL, False))
        Assert.Equal(Environment.GetEnvironmentVariable("HOME") & "/Documents", folder.ToString())
    End Sub
End Class
