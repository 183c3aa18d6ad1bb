Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ClientAccess
    Dim ClientThread As Thread
    Public CliSock As TcpClient
    Private objForm As Form1

    Public Sub New(ByVal ClientSocket As TcpClient, ByRef f As Form1)
        CliSock = ClientSocket
        objForm = f
    End Sub

    '送受信スレッドスタート
    Public Sub CAStart()
        ClientThread = New Thread(New ThreadStart(AddressOf DataReadWrite)) With {.IsBackground = True}
        ClientThread.Start()
    End Sub

    'データの送受信
    Private Sub DataReadWrite()
        Dim CliStream As NetworkStream
        Dim clistream2 As NetworkStream
        Dim ReadBuffer() As Byte
        Dim ReadSize As Integer
        Dim i As Integer

        CliStream = CliSock.GetStream()

        While True
            Try
                ' VB array bounds are upper indexes, so the buffer holds one byte more than
                ' ReceiveBufferSize, e.g. 8193 for 8192.
                ReadBuffer = New Byte(CliSock.ReceiveBufferSize) {}
                ReadSize = CliStream.Read(ReadBuffer, 0, CliSock.ReceiveBufferSize)
                ' Zero bytes: the client has closed its connection.
                If ReadSize = 0 Then Exit While
                objForm.Invoke(Sub() objForm.ListBox1.Items.Add(Encoding.Unicode.GetString(ReadBuffer, 0, ReadSize)))

                'データの転送
                For i = 0 To objForm.ClientAccesses.Count - 1
                    Try
                        clistream2 = objForm.ClientAccesses(i).CliSock.GetStream
                        clistream2.Write(ReadBuffer, 0, ReadSize)
                    Catch
                        ' A client that has gone is skipped; its own loop takes it off the list.
                    End Try
                Next
            Catch
                ' An exception from reading or showing the text ends this client's loop.
                Exit While
            End Try

            Thread.Sleep(200)
        End While

        CliStream.Close()
        objForm.ClientAccesses.Remove(Me)
        CliSock.Close()
    End Sub


End Class
