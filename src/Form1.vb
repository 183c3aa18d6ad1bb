' On load, a background thread accepts TCP clients on port 9053, wraps each in a ClientAccess held
' in the shared ClientAccesses list, starts its relay thread and logs the connection through
' Invoke.
Imports System.Net.Sockets
Imports System.Threading

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します

    End Sub

    Dim ListenThread As Thread
    Dim TcpCli As TcpClient
    Public ClientAccesses As ArrayList


    'フォームロード
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ListenThread = New Thread(New ThreadStart(AddressOf ListenerStart)) With {.IsBackground = True}
        ListenThread.Start()
    End Sub

    'リスナースタート
    Private Sub ListenerStart()
        Dim i As Integer
        Dim TcpLis As TcpListener

        ' The list is made before the first accept, so every client thread finds it set.
        ClientAccesses = New ArrayList
        TcpLis = New TcpListener(9053)
        TcpLis.Start()

        While True
            'クライアント接続
            TcpCli = TcpLis.AcceptTcpClient
            ' ArrayList.Add returns the new item's index, used to start that client.
            i = ClientAccesses.Add(New ClientAccess(TcpCli, Me))
            ClientAccesses(i).CAStart()
            Me.Invoke(Sub() Me.ListBox1.Items.Add("クライアントが接続しました"))
        End While

    End Sub

End Class
