Imports System.Net.Sockets
Imports System.Threading

''' <summary>   クライアント１台分の通信クラス </summary>
''' <remarks>受信は専用スレッドで行い、受け取ったメッセージは frmMain のキューに渡す</remarks>
Public Class ClientHandler

    Private _socket As Socket
    Private _stream As NetworkStream
    Private _owner As frmMain
    ''' <summary>
    ''' Holds 0 until the first Unload call swaps in 1, so any later call returns at once.
    ''' </summary>
    Private _isUnload As Integer = 0

    Public Sub New(ByVal socket As Socket, ByVal owner As frmMain)
        _socket = socket
        _owner = owner
        ' The True argument gives the stream ownership of the socket, so closing _stream in Unload
        ' also closes the socket.
        _stream = New NetworkStream(socket, True)
        ClientHandle = socket.Handle
    End Sub

    ''' <summary>   クライアントID（ソケットのハンドル） </summary>
    Public ReadOnly Property ClientHandle As IntPtr

    ''' <summary>   プレイヤー名（MEGINITで設定） </summary>
    Public Property Name As String = String.Empty

    ''' <summary>   ゲーム卓Index </summary>
    Public Property GameIndex As Integer = 0

    ''' <summary>   受信スレッドの開始 </summary>
    Public Sub StartRead()
        Dim threadRead As New Thread(AddressOf ReadLoop)
        ' A background thread does not keep the process alive after the main form has closed.
        threadRead.IsBackground = True
        threadRead.Start()
    End Sub

    ''' <summary>   受信ループ（先頭4Byteがデータ長、続いてUTF-16の本文） </summary>
    Private Sub ReadLoop()
        Try
            Do
                Dim size As Byte() = ReadBytes(4)
                If size Is Nothing Then Exit Do
                ' BitConverter reads the prefix in machine byte order. A prefix of 10 reads 10
                ' bytes, which is five UTF-16 characters. A prefix of 0 yields an empty message.
                Dim body As Byte() = ReadBytes(BitConverter.ToInt32(size, 0))
                If body Is Nothing Then Exit Do
                _owner.AddMessage(Me, Text.Encoding.Unicode.GetString(body))
            Loop
        Catch ex As Exception
            ' 切断・受信エラー
        End Try
        ' Reached after a clean close and after any exception alike, so the owner removes this
        ' client either way.
        _owner.DeleteClient(Me, False)
    End Sub

    ''' <summary>   指定Byte数を読み切る。相手が閉じたらNothing </summary>
    Private Function ReadBytes(ByVal count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim pos As Integer = 0
        Do While pos < count
            ' Read can return fewer bytes than requested, so the loop keeps reading at pos until
            ' count bytes have arrived.
            Dim n As Integer = _stream.Read(buf, pos, count - pos)
            If n <= 0 Then Return Nothing
            pos += n
        Loop
        Return buf
    End Function

    ''' <summary>   送信（データ長付きのデータをそのまま書き込む） </summary>
    Public Sub WriteString(ByVal data As Byte())
        _stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>   切断（受信スレッドはこれで終了する） </summary>
    Public Sub Unload()
        If Interlocked.Exchange(_isUnload, 1) = 1 Then Exit Sub
        Try
            ' Shutdown ends the Read that is blocked in ReadLoop, which then reaches DeleteClient.
            _socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        Try
            _stream.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
