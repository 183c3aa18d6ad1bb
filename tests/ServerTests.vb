Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Runs Form1 as the program does, once for all tests, as the port is fixed.
Public Class ServerFixture
    ''' <summary>
    ''' Assigned on the UI thread once Form1 is built and read from the test threads, so it stays
    ''' Nothing until then; hence the null-conditional check in the constructor's wait.
    ''' </summary>
    Public Form As Form1

    Public Sub New()
        ' Windows Forms then throws where the server changes the list off the form's own thread.
        Control.CheckForIllegalCrossThreadCalls = True
        ' Form1 is created on this thread and its message loop runs here, so the form belongs to
        ' this thread and not to the test thread.
        Dim ui As New Thread(Sub()
                                 Form = New Form1()
                                 Application.Run(Form)
                             End Sub)
        ' As a background thread, the message loop does not keep the test process alive once the
        ' tests finish.
        ui.IsBackground = True
        ' Windows Forms needs a single-threaded apartment, and it must be set before Start.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Mono lists TIME-WAIT sockets of an earlier run as listeners too, so Form1's list is awaited first.
        Assert.True(WaitFor(Function() Form?.ClientAccesses IsNot Nothing AndAlso IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Any(Function(ep) ep.Port = 9053)), "Form1 does not listen on 9053")
    End Sub

    Public Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        ' Polling every 50 ms for 10 seconds gives roughly 200 tries before giving up.
        Dim deadline = DateTime.Now.AddSeconds(10)
        Do
            Try
                If condition() Then Return True
            Catch ex As Exception
                ' The server's threads change the list while it is read.
            End Try
            Thread.Sleep(50)
        Loop While DateTime.Now < deadline
        ' Callers pass this result to Assert.True, so a timeout fails the test with their message.
        Return False
    End Function
End Class

Public Class ChatTests
    Implements IClassFixture(Of ServerFixture)

    Private Const Connected As String = "クライアントが接続しました"
    Private ReadOnly Form As Form1

    Public Sub New(server As ServerFixture)
        Form = server.Form
        ' Each test gets a new instance sharing this fixture, so waiting for an empty list lets
        ' the exact counts of 1 and 2 in the tests hold.
        Assert.True(ServerFixture.WaitFor(Function() Form.ClientAccesses.Count = 0), "clients of an earlier test are still listed")
    End Sub

    <Fact>
    Public Sub TwoClientsSeeEachOthersTextAndTheirOwn()
        ' The list box keeps entries from earlier tests, so only entries added beyond this count
        ' are taken as the two new connections.
        Dim before = ListItems().FindAll(Function(item) item = Connected).Count
        Using a As New TcpClient("127.0.0.1", 9053), b As New TcpClient("127.0.0.1", 9053)
            Assert.True(ServerFixture.WaitFor(Function() ListItems().FindAll(Function(item) item = Connected).Count = before + 2), "connections not logged")
            SendAndExpect(a, "A: こんにちは", a, b)
            SendAndExpect(b, "B: hello", a, b)
            SendAndExpect(a, "A: again", a, b)
        End Using
    End Sub

    <Fact>
    Public Sub OthersGoOnWhenAClientLeaves()
        Using a As New TcpClient("127.0.0.1", 9053)
            Using b As New TcpClient("127.0.0.1", 9053)
                Assert.True(ServerFixture.WaitFor(Function() Form.ClientAccesses.Count = 2))
            End Using
            Assert.True(ServerFixture.WaitFor(Function() Form.ClientAccesses.Count = 1), "the client that left is still listed")
            SendAndExpect(a, "A: still here", a)
            Using c As New TcpClient("127.0.0.1", 9053)
                Assert.True(ServerFixture.WaitFor(Function() Form.ClientAccesses.Count = 2))
                SendAndExpect(a, "A: hello C", a, c)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OthersGoOnWhenAClientDropsItsConnection()
        Using a As New TcpClient("127.0.0.1", 9053)
            Using b As New TcpClient("127.0.0.1", 9053)
                Assert.True(ServerFixture.WaitFor(Function() Form.ClientAccesses.Count = 2))
                ' B's thread sleeps after relaying, so it is still listed when A's next text is written to it.
                SendAndExpect(b, "B: bye", a, b)
                ' A linger time of zero makes the disposal below reset the connection instead of
                ' closing it gracefully.
                b.Client.LingerState = New LingerOption(True, 0)
            End Using
            ' The server still writes this text to B's dropped socket, and A must get it all the
            ' same.
            SendAndExpect(a, "A: after B", a)
            SendAndExpect(a, "A: still here", a)
        End Using
    End Sub

    ''' <summary>
    ''' Encoding.Unicode is UTF-16 little-endian, so "B: hello" (8 characters) is sent as 16 bytes.
    ''' </summary>
    Private Sub SendAndExpect(sender As TcpClient, text As String, ParamArray receivers() As TcpClient)
        Dim data = Encoding.Unicode.GetBytes(text)
        sender.GetStream().Write(data, 0, data.Length)
        Assert.True(ServerFixture.WaitFor(Function() ListItems().Contains(text)), "not shown: " & text)
        For Each receiver In receivers
            Assert.True(Receives(receiver, text), "not relayed: " & text)
        Next
    End Sub

    Private Function ListItems() As List(Of String)
        ' Single throws unless the form has exactly one ListBox among its direct controls.
        Dim list = Form.Controls.OfType(Of ListBox)().Single()
        Return list.Items.Cast(Of String)().ToList()
    End Function

    ' Reads as many bytes as the text has and checks that they are the text.
    Private Shared Function Receives(client As TcpClient, text As String) As Boolean
        Dim stream = client.GetStream()
        Dim got As New List(Of Byte)
        ' A VB array bound is inclusive, so this buffer holds 1,048,577 bytes.
        Dim buffer(1 << 20) As Byte
        ' When this times out, Read throws rather than returning, so the test fails with an
        ' exception instead of returning False.
        stream.ReadTimeout = 10000
        Do
            Dim count = stream.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return False
            got.AddRange(buffer.Take(count))
        Loop Until got.Count >= Encoding.Unicode.GetByteCount(text)
        Return Encoding.Unicode.GetString(got.ToArray()) = text
    End Function
End Class
