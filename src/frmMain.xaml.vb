Imports System.Threading
Imports System.Text
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Reflection

Partial Public Class frmMain
    Inherits Window

    ''' <summary>
    ''' Created and started on the listen thread in ServerListen, and stopped in CloseServer to
    ''' break that thread out of AcceptSocket.
    ''' </summary>
    Private Listener As TcpListener = Nothing
    Private threadServer As Thread = Nothing ' 接続待機用
    ''' <summary>
    ''' Starts as an unstarted thread so IsAlive is False until AddMessage first starts it.
    ''' MessageLoop swaps in a fresh unstarted thread when it runs dry, so at most one loop
    ''' processes messages at a time.
    ''' </summary>
    Private _threadLoop As New Thread(AddressOf MessageLoop)

    ''' <summary>
    ''' Touched by the listen thread, the message loop, the UI thread and the send paths. Adds and
    ''' removes happen under _lockClientList, and loops elsewhere iterate over ToArray snapshots.
    ''' </summary>
    Private _ClientHandlers As New List(Of ClientHandler)
    Private _lockClientList As New Object
    ''' <summary>
    ''' Queue of split messages, appended at the end and taken from index 0, so messages are handled
    ''' first in, first out. Each entry is {sender handle, command, arguments...}.
    ''' </summary>
    Private _msgStack As New List(Of String())
    Private _lockStack As New Object

    ' SendData関数の代理人を作る
    Delegate Sub SendDataSDelegate(ByVal data As String, ByVal sendCL As Integer, ByVal notSendCL As Integer, ByVal gameIndex As Integer)
    ' SendDatas関数の代理人を作る
    Delegate Sub SendDataSMultiDelegate(ByVal data As String, ByVal dataOther As String, ByVal target As List(Of IntPtr), ByVal gameIndex As Integer)

    ''' <summary>
    ''' These delegates are handed to every clsGame in the constructor, which lets the boards send
    ''' through SendData and SendDatas.
    ''' </summary>
    Private _sendDataFunc As SendDataSDelegate = AddressOf SendData
    Private _sendDataMultiFunc As SendDataSMultiDelegate = AddressOf SendDatas
    ''' <summary>
    ''' Serializes socket writes so length-prefixed frames from different threads cannot interleave
    ''' on one connection.
    ''' </summary>
    Private _lockSend As New Object

    Private _isChatOK As Boolean ' チャット許可フラグ

    Private _portNo As Integer = 0 'ポート番号
    Private _serverName As String 'サーバ名
    Private _connectMsg As String = String.Empty '接続メッセージ 
    ''' <summary>
    ''' UTF-16 uses two bytes per character for common text, and the frame length prefix counts
    ''' bytes, not characters.
    ''' </summary>
    Private _enc As Encoding = Encoding.GetEncoding("utf-16") 'エンコード方式

    'スレッド処理のためのデリゲート
    Private Delegate Sub _dlgResetList()
    Private Delegate Sub _dlgWriteLog(ByVal text As String)
    Private Delegate Sub _dlgLoopMessage()

    ''' <summary>
    ''' チャット許可プロパティ
    ''' </summary>
    Private Property IsChatOK() As Boolean
        Get
            Return _isChatOK
        End Get
        Set(value As Boolean)
            _isChatOK = value

            ' Every change is broadcast to all clients on all boards as MEGCHBN followed by True
            ' or False. This includes changes made by the radio buttons during InitServerConfig.
            SendData("MEGCHBN" & vbTab & value.ToString, -1, -1, -1)
        End Set
    End Property

    ''' <summary>   クライアントクラスIndexer(IDで取得) </summary>
    Default Friend ReadOnly Property GetClient(ByVal clHandle As Integer) As ClientHandler
        Get
            ' Compares handles as Integer and returns Nothing when no connected client matches.
            ' Callers such as SendData and MessageLoop rely on that Nothing.
            Return _ClientHandlers.Find(Function(c) CInt(c.ClientHandle) = clHandle)
        End Get
    End Property

    ''' <summary>   クライアントクラスIndexer(IDで取得) </summary>
    Default Friend ReadOnly Property GetClient(ByVal clHandle As String) As ClientHandler
        Get
            ' The string form is used with data(0), which AddMessage builds from
            ' ClientHandle.ToString, so it parses as a number.
            Return GetClient(CInt(clHandle))
        End Get
    End Property

    ''' <summary>   クライアントインスタンスから、ゲームIndexの取得 </summary>
    ''' <param name="clHandle"> ClientHandler </param>
    Private Function GetGameIndex(ByVal clHandle As String) As Integer
        ' An unknown handle yields board 0, so a message from a client removed after queuing still
        ' gets a valid index.
        Dim cl As ClientHandler = _ClientHandlers.Find(Function(c) c.ClientHandle = CInt(clHandle))
        If cl Is Nothing Then Return 0
        Return cl.GameIndex
    End Function

    ''' <summary>   クライアントインスタンスへの、ゲームIndexのセット </summary>
    ''' <param name="clHandle"> ClientHandler </param>
    ''' <param name="index">    ゲームIndex </param>
    Private Sub SetGameIndex(ByVal clHandle As String, ByVal index As Integer)
        Dim cl As ClientHandler = _ClientHandlers.Find(Function(c) c.ClientHandle = CInt(clHandle))
        If cl Is Nothing Then Exit Sub
        cl.GameIndex = index
    End Sub

    ''' <summary>   クライアントクラスを追加（Thread-Safe） </summary>
    ''' <param name="cl"> クライアントクラス </param>
    Public Sub AddClient(ByVal cl As ClientHandler)
        SyncLock (_lockClientList)
            _ClientHandlers.Add(cl)
        End SyncLock
    End Sub

    ''' <summary>   クライアントクラスの削除（Thread-Safe） </summary>
    ''' <param name="cl">       クライアントクラス </param>
    ''' <param name="isSendError">   送信エラー時の切断ならTrue、他はFalse </param>
    Public Sub DeleteClient(ByVal cl As ClientHandler, Optional ByVal isSendError As Boolean = False)

        SyncLock (_lockClientList)

            ' Removes only the first matching entry. A client that is no longer in the list is
            ' left alone, so deleting the same client twice does nothing the second time.
            For i As Integer = 0 To _ClientHandlers.Count - 1
                If _ClientHandlers(i) Is cl Then
                    _ClientHandlers.RemoveAt(i)
                    ' Clients with no name have not completed MEGINIT, so their departure is
                    ' neither logged nor announced.
                    If String.IsNullOrEmpty(cl.Name) = False Then
                        If isSendError = True Then
                            WriteLog("☆" & cl.Name & "を切断しました")
                            ' This broadcast runs while _lockClientList is held. SyncLock is
                            ' re-entrant on the same thread, so a send failure here can call
                            ' DeleteClient again without blocking.
                            SendData("MEGCHAT" & vbTab & "[送信エラーのため" & cl.Name & "を切断しました]", -1, -1, -1)
                        Else
                            WriteLog("★" & cl.Name & "が切断しました")
                            SendData("MEGCHAT" & vbTab & "[" & cl.Name & "が切断しました]", -1, -1, -1)
                        End If
                    End If

                    ' Frees the seat on the board the client was on before its handler is
                    ' unloaded.
                    _game(cl.GameIndex).DeleteSeat(cl, False, -1)
                    cl.Unload()
                    ' Also broadcasts the refreshed player list, so remaining clients see the
                    ' departure.
                    ResetClientListBox()
                    Exit For
                End If
            Next

        End SyncLock

    End Sub

    ''' <summary>   メッセージをキューに追加する（Thread-Safe） </summary>
    ''' <param name="cl">       クライアントクラス </param>
    ''' <param name="message">  メッセージ </param>
    Public Sub AddMessage(ByVal cl As ClientHandler, ByVal message As String)

        ' スタックするときは、頭にクライアントのハンドルを介加
        Dim data() As String
        ' The sender's handle is prefixed so MessageLoop knows who sent each message. For example,
        ' handle 1234 sending "DOMI_MEGCHAT\tHi\t0" becomes {"1234", "DOMI_MEGCHAT", "Hi", "0"},
        ' so payload fields cannot themselves contain tabs.
        message = cl.ClientHandle.ToString & vbTab & message
        data = message.Split(ControlChars.Tab) ' 区切り文字でスプリット

        ' スタック操作は排他制御
        SyncLock (_lockStack)
            _msgStack.Add(data)
            ' The check runs under the same lock MessageLoop holds when it decides to exit. A
            ' message added here is therefore either picked up by the running loop or starts a new
            ' one.
            If _threadLoop.IsAlive Then
                Exit Sub
            End If

            ' スレッドは複数走らさないけど、適宜起動
            _threadLoop = New Thread(AddressOf MessageLoop)
            _threadLoop.Start()
        End SyncLock

    End Sub

    ''' <summary>
    ''' サーバー起動
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ServerStart() As Boolean
        ' The listener is bound on its own thread, so bind errors are logged there and do not
        ' reach this Catch. This method returns True once that thread has started and the
        ' configuration has been applied.
        Try
            ' サーバ起動
            threadServer = New Thread(AddressOf ServerListen)
            threadServer.Start()
            ' サーバー側で設定する情報を初期化する
            InitServerConfig()
            Return True
        Catch ex As Exception
            ' 起動エラー時
            WriteLog("サーバ起動エラー:" & ex.Message)
            Listener.Stop()
            Return False
        End Try

    End Function

    ''' <summary>   基本メッセージ処理ループ </summary>
    Private Sub MessageLoop()
        Do
            Dim data() As String
            Dim gIndex As Integer

            ' スタック操作は排他制御
            SyncLock (_lockStack)
                ' Runs under _lockStack, which AddMessage also holds. Replacing _threadLoop with
                ' an unstarted thread makes IsAlive False, so the next AddMessage starts a new
                ' loop even while this one is still returning.
                If _msgStack.Count = 0 Then
                    _msgStack.Clear()
                    _threadLoop = New Thread(AddressOf MessageLoop)
                    Exit Sub
                End If
                data = _msgStack(0) ' 先頭のデータを持ってくる
                _msgStack.RemoveAt(0) ' 処理するデータを削除
            End SyncLock

            ' 不正パケットはここで吸収
            If InStr(data(1), "DOMI_") <> 1 Then
                WriteLog("始端" & Now.Second.ToString & "Byteエラー")
                SendData("MEGDIFF" & vbTab & "ドミニオン", CInt(data(0)), -1, -1)
                Continue Do
            End If

            ' 実データ開始位置をアップデート
            data(1) = Mid(data(1), 6)

            ' Read before the existence check below. For a missing client this is 0, but that
            ' client's message is skipped anyway.
            gIndex = GetGameIndex(data(0))
            ' A client removed after its message was queued gets nothing more.
            If Me(data(0)) Is Nothing Then Continue Do


            ' Cases that read arguments beyond data(1) mostly check data.Length first and silently
            ' drop short messages.
            Select Case data(1)

                Case "MEGINIT"
                    ' 初回接続
                    If data.Length < 4 Then Continue Do
                    Dim clInt As Integer = CInt(data(0))
                    ' The client's version must equal this assembly's version string exactly. On a
                    ' mismatch the client only gets the server version back and its name is never
                    ' set, so it stays out of the list and the announcements.
                    If data(3) = GetProgramVersion() Then
                        Me(data(0)).Name = data(2)
                        ResetClientListBox()
                        SendData("MEGCHBN" & vbTab & IsChatOK.ToString, clInt, -1, -1)
                        ' Sends the state of board 0 regardless of gIndex, while MEFCNGM below
                        ' reports gIndex.
                        _game(0).SendNowState(clInt)
                        WriteLog("★" & data(2) & "が接続しました")
                        SendData("MEGCHAT" & vbTab & "[" & data(2) & "が接続しました]", -1, -1, -1)
                        SendData("MEGINIT" & vbTab & "OK" & vbTab & clInt.ToString, clInt, -1, -1)
                        SendData("MEFCNGM" & vbTab & gIndex.ToString, clInt, -1, -1)
                        SendAllGamePhase(clInt)
                        If String.IsNullOrEmpty(_connectMsg) = False Then
                            SendData("MEGCHAT" & vbTab & "●" & _connectMsg, clInt, -1, -1)
                        End If
                    Else
                        SendData("MEGINIT" & vbTab & GetProgramVersion(), clInt, -1, -1)
                    End If

                Case "MEGSRECO"
                    ' 席交換
                    Dim clHdl As Integer
                    ' data(2) is the handle of the client whose place the sender takes. An unknown
                    ' handle gives Nothing, which ExchangeClient handles by rejecting the sender.
                    If data.Length < 3 OrElse Integer.TryParse(data(2), clHdl) = False Then Continue Do
                    Dim cl As ClientHandler = Me(clHdl)

                    ExchangeClient(cl, Me(CInt(data(0))))

                Case "MEGSCOCO"
                    ' 席交換完了
                    If data.Length < 3 Then Continue Do
                    SendData("MEGSCOCO" & vbTab & data(2), CInt(data(0)), -1, -1)

                Case "MEGCHAT"
                    ' チャット
                    Dim chatGameIndex As Integer
                    ' The chat is relayed only to clients on the board given in data(3). A board
                    ' number with no clients reaches nobody, and a negative number reaches every
                    ' board, because SendData filters only when gameIndex >= 0.
                    If data.Length < 4 OrElse Integer.TryParse(data(3), chatGameIndex) = False Then Continue Do
                    If IsChatOK = True Then
                        SendData("MEGCHAT" & vbTab & data(2), -1, -1, chatGameIndex)
                        WriteLog(data(2))
                    End If

                Case "MEGSITD"
                    ' 着席
                    If data.Length < 3 Then Continue Do
                    ' A fourth field marks the sender as a player; only the field's presence
                    ' matters, not its value.
                    Dim isPlayer As Boolean = data.Count = 4

                    If _game(gIndex).AddSitDown(Me(data(0)), CInt(data(2)), isPlayer) = True Then
                        SendData("MEGSITD" & vbTab & "TRUE", CInt(data(0)), -1, -1)
                    Else
                        SendData("MEGSITD" & vbTab & "FALSE", CInt(data(0)), -1, -1)
                    End If

                Case "MEGCNPL"
                    ' プレイヤー変更
                    If data.Length < 3 Then Continue Do
                    _game(gIndex).ChangeSeat(CInt(data(0)), CInt(data(2)))

                Case "MEGSTOK"
                    ' ゲーム開始OK
                    If _game(gIndex).StartOK(Me(data(0))) = True Then
                        SendData("MEGSTOK" & vbTab & "TRUE", CInt(data(0)), -1, -1)
                    Else
                        SendData("MEGSTOK" & vbTab & "FALSE", CInt(data(0)), -1, -1)
                    End If

                Case "MEGSTOR"
                    ' ゲーム設定
                    _game(gIndex).SetGameConfig(data)

                Case "MEGSTPS"
                    ' ゲーム設定値（プリセット時）
                    _game(gIndex).SetPreset(data)
                Case "MEGSTSP"
                    ' サプライセットの設定
                    _game(gIndex).SetSupplySetting(data)
                Case "MEGTESE"
                    ' 訳あり離席
                    _game(gIndex).ResetHope(data(0))
                Case "MEGAWAY"
                    ' 切断席譲渡依頼
                    _game(gIndex).AwaySeat(Me(data(0)))
                Case "MEGSELE"
                    ' アイテム選択リクエスト
                    If data.Length < 5 Then Continue Do
                    _game(gIndex).SelectReturn(CLng(data(0)), CInt(data(3)), data(4), data(2))


                Case "MEGAREVA"
                    ' アレバアクション
                    If data.Length < 5 Then Continue Do
                    _game(gIndex).SelectReturn(CLng(data(0)), CInt(data(3)), data(4), data(2))

                Case "MEGSOUD"
                    ' サウンド
                    _game(gIndex).CallSound()

                Case "MEFCNGM"
                    ' ゲーム卓の移動
                    Dim newIndex As Integer
                    ' A missing or out-of-range target leaves the client on its current board. The
                    ' MEFCNGM reply below is always sent so the client resynchronizes either way.
                    If data.Length < 3 OrElse TryGetBoardIndex(data(2), newIndex) = False Then
                        newIndex = gIndex
                    End If
                    If newIndex <> gIndex Then
                        Dim cl As ClientHandler = Me(data(0))
                        ' Seated players of the current board's game stay put and are told why.
                        If _game(gIndex).IsPlayer(cl.ClientHandle) Then
                            SendData("MEGCHAT" & vbTab & "●ゲーム中のプレイヤーはゲーム卓の移動はできません", CInt(data(0)), -1, -1)
                        Else
                            ' The old seat is freed and MEGTESE sent before the client is moved
                            ' and given the new board's state.
                            _game(gIndex).DeleteSeat(cl, False, -1)
                            SendData("MEGTESE", CInt(data(0)), -1, -1)
                            cl.GameIndex = newIndex
                            _game(newIndex).SendNowState(CInt(data(0)))
                            gIndex = newIndex
                        End If
                    End If
                    SendData("MEFCNGM" & vbTab & gIndex.ToString, CInt(data(0)), -1, -1)

                Case "MEGGMDE"
                    ' ゲーム卓の説明
                    Dim boardIndex As Integer
                    ' Only a valid board index is accepted. The new description is stored and then
                    ' sent out by that board.
                    If data.Length < 4 OrElse TryGetBoardIndex(data(2), boardIndex) = False Then
                        Continue Do
                    End If
                    _game(boardIndex).BoardDescription = data(3)
                    _game(boardIndex).SendGameDescription()

            End Select
            data = Nothing
        Loop
    End Sub

    ''' <summary>   ゲーム卓Indexの解析と範囲確認 </summary>
    Private Function TryGetBoardIndex(ByVal value As String, ByRef index As Integer) As Boolean
        ' TryParse writes index even when the range check fails, so callers must use only the
        ' return value. For example, with 3 boards "3" returns False.
        Return Integer.TryParse(value, index) AndAlso index >= 0 AndAlso index < _game.Length
    End Function

    Private Sub SendAllGamePhase(ByVal cl As Integer)
        ' Packs each board as phase and description joined by a vertical tab, with boards
        ' separated by tabs. For example, two boards give
        ' "MEGGMPA\t2\t<phase0>\v<desc0>\t<phase1>\v<desc1>".
        Dim data(_game.Count - 1) As String
        For i As Integer = 0 To _game.Count - 1
            data(i) = _game(i).GetGamePhase.ToString & vbVerticalTab & _game(i).BoardDescription
        Next
        SendData("MEGGMPA" & vbTab & _game.Count.ToString & vbTab & Join(data, vbTab), cl, -1, -1)
    End Sub

    ''' <summary>
    ''' サーバーリッスンスレッド
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ServerListen()

        Try
            ' Listens on all local interfaces at the configured port.
            Listener = New TcpListener(Net.IPAddress.Any, _portNo)
            Listener.Start()
        Catch ex As Exception
            WriteLog("★☆★サーバ起動エラー★☆★")
            WriteLog(ex.Message)
            Exit Sub
        End Try

        WriteLog("サーバ起動開始")
        Try
            Do
                Dim socket As Socket
                Dim cl As ClientHandler

                ' AcceptSocket blocks, so the loop ends only through an exception, such as a
                ' SocketException when CloseServer stops the listener or the thread abort.
                socket = Listener.AcceptSocket
                ' クライアントごとの通信クラス作成してスレッド立てる
                cl = New ClientHandler(socket, Me)
                ' The client is registered before its reads begin, so lookups by handle in
                ' MessageLoop find it as soon as its first message is queued.
                AddClient(cl)
                cl.StartRead()
            Loop
        Catch ex As ThreadAbortException
        Catch ex2 As Net.Sockets.SocketException
            '他スレッドがSocketを閉じた時
        Catch ex3 As Exception
            'その他
        End Try
    End Sub

    ''' <summary>
    ''' サーバークローズ 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseServer()
        If Not Listener Is Nothing Then
            ' リスナーを閉じる
            Listener.Stop()
            Thread.Sleep(20)
            Listener = Nothing
        End If
        If Not threadServer Is Nothing Then
            ' 要求待機スレッドが生きていればスレッドを殺す
            If threadServer.IsAlive Then threadServer.Abort()
            threadServer = Nothing
        End If
        ' Stops the message loop too, whether or not it is running.
        _threadLoop.Abort()
    End Sub


#Region "データ送信"

    ''' <summary>   アイテムの選択要求をクライアントへ送信 </summary>
    ''' <param name="data"></param>
    ''' <param name="sendCL">
    ''' 送信するプレイヤークライアントハンドル
    ''' <para>ブロードキャストなら"-1"を渡す（デフォルト）</para>
    ''' </param>
    ''' <param name="notSendCL">
    ''' 送信を回避するプレイヤークライアントハンドル
    ''' <para>選択は省略可（デフォルト）</para>
    ''' </param>
    ''' <param name="gameIndex">
    ''' 送信対象を絞るゲームIndex
    ''' <para>選択は省略可（デフォルト）</para>
    ''' </param>
    Private Sub SendData(ByVal data As String, Optional ByVal sendCL As Integer = -1, Optional ByVal notSendCL As Integer = -1, Optional ByVal gameIndex As Integer = -1)


        Dim client As ClientHandler = Nothing
        Dim dataBytes() As Byte
        Dim errorList As New List(Of ClientHandler)

        ' Each frame is a 4-byte length from BitConverter, in the machine's byte order, followed
        ' by the payload. For example, "MEGSOUD" is 7 characters, giving 14 bytes of payload and
        ' an 18-byte frame.
        dataBytes = _enc.GetBytes(data)

        'クライアントに送信できるデータ量は有限（開始～終端）
        Dim sizeBytes() As Byte = BitConverter.GetBytes(dataBytes.Count)
        ' VB array bounds are inclusive, so Count + 3 gives Count + 4 bytes.
        Dim sendBytes(dataBytes.Count + 3) As Byte
        Array.Copy(sizeBytes, sendBytes, 4)
        Array.Copy(dataBytes, 0, sendBytes, 4, dataBytes.Count)

        ' A negative sendCL broadcasts. notSendCL excludes one client only when it is above zero,
        ' and gameIndex restricts delivery to one board when it is zero or more.
        If sendCL < 0 Then

            'ブロードキャスト
            'サーバ経由の場合、基本通らない
            For Each c In _ClientHandlers.ToArray
                If notSendCL > 0 Then
                    If CInt(c.ClientHandle) = notSendCL Then
                        Continue For
                    End If
                End If
                If gameIndex >= 0 Then
                    If c.GameIndex <> gameIndex Then
                        Continue For
                    End If
                End If
                '送信処理＆エラーチェック
                Try
                    SyncLock (_lockSend)
                        c.WriteString(sendBytes)
                    End SyncLock
                Catch ex As System.Exception
                    WriteLog("☆送信エラー " & c.Name)
                    WriteLog("☆System.IO.IOException : " & ex.Message)
                    errorList.Add(c)
                End Try
            Next
            For Each c In errorList
                DeleteClient(c, True)
            Next

        Else
            ' Reached only with sendCL >= 0, so naming the same client as target and exclusion
            ' sends nothing.
            If sendCL = notSendCL Then
                Exit Sub
            End If
            ' An unknown handle sends nothing and raises no error.
            client = Me(sendCL)
            If client Is Nothing = False Then
                If gameIndex >= 0 Then
                    If client.GameIndex <> gameIndex Then
                        Exit Sub
                    End If
                End If

                '送信処理＆エラーチェック
                Try
                    SyncLock (_lockSend)
                        client.WriteString(sendBytes)
                    End SyncLock
                Catch ex As System.Exception
                    If client Is Nothing = False Then
                        WriteLog("☆送信エラー " & client.Name)
                        WriteLog("☆System.IO.IOException : " & ex.Message)
                    End If
                    ' A failed single send disconnects that client immediately, announcing it with
                    ' the send-error wording.
                    DeleteClient(client, True)
                End Try

            End If
        End If

        client = Nothing
        errorList.Clear()
        dataBytes = Nothing
        sizeBytes = Nothing
        sendBytes = Nothing

    End Sub

    ''' <summary>
    ''' アイテムの選択要求をクライアントへ送信 
    ''' </summary>
    ''' <param name="dataTarget"></param>
    ''' <param name="dataOther"></param>
    ''' <param name="target"></param>
    ''' <param name="gameIndex"></param>
    ''' <remarks>複数送信でログをひとつで済ます</remarks>
    Private Sub SendDatas(ByVal dataTarget As String, ByVal dataOther As String, ByVal target As List(Of IntPtr), ByVal gameIndex As Integer)

        ' Builds two frames: clients whose handle is in target get dataTarget, and every other
        ' client on the board gets dataOther. An empty string skips that group. For example, with
        ' target {A} and clients A, B and C on the board, A gets the first frame and B and C the
        ' second.
        Dim re As ClientHandler = Nothing
        Dim errorList As New List(Of ClientHandler)
        Dim dataBytes As Byte() = _enc.GetBytes(dataTarget)
        Dim otherBytes As Byte() = _enc.GetBytes(dataOther)

        'クライアントに送信できるデータ量は有限（開始～終端）
        Dim sizeBytes() As Byte
        Dim sendBytes(dataBytes.Count + 3) As Byte
        Dim sendBytesOther(otherBytes.Count + 3) As Byte

        sizeBytes = BitConverter.GetBytes(dataBytes.Count)
        Array.Copy(sizeBytes, sendBytes, 4)
        Array.Copy(dataBytes, 0, sendBytes, 4, dataBytes.Count)

        sizeBytes = BitConverter.GetBytes(otherBytes.Count)
        Array.Copy(sizeBytes, sendBytesOther, 4)
        Array.Copy(otherBytes, 0, sendBytesOther, 4, otherBytes.Count)

        ' The whole pass holds _lockSend. The inner SyncLocks re-enter it on the same thread
        ' without blocking.
        SyncLock (_lockSend)
            For Each c In _ClientHandlers.ToArray

                If gameIndex >= 0 Then
                    If c.GameIndex <> gameIndex Then
                        Continue For
                    End If
                End If

                If target.Exists(Function(p) p = c.ClientHandle) = True Then
                    If String.IsNullOrEmpty(dataTarget) Then
                        Continue For
                    End If
                    '送信処理＆エラーチェック
                    Try
                        SyncLock (_lockSend)
                            c.WriteString(sendBytes)
                        End SyncLock
                    Catch ex As System.Exception
                        WriteLog("☆送信エラー " & c.Name)
                        WriteLog("☆System.IO.IOException : " & ex.Message)
                        errorList.Add(c)
                    End Try
                Else
                    If String.IsNullOrEmpty(dataOther) Then
                        Continue For
                    End If
                    '送信処理＆エラーチェック
                    Try
                        SyncLock (_lockSend)
                            c.WriteString(sendBytesOther)
                        End SyncLock
                    Catch ex As System.Exception
                        WriteLog("☆送信エラー " & c.Name)
                        WriteLog("☆System.IO.IOException : " & ex.Message)
                        errorList.Add(c)
                    End Try
                End If
            Next
        End SyncLock
        ' Disconnects happen after the lock is released and after every client has been tried.
        For Each c In errorList
            DeleteClient(c, True)
        Next

        Array.Clear(dataBytes, 0, dataBytes.Count)
        Array.Clear(otherBytes, 0, otherBytes.Count)
        Array.Clear(sizeBytes, 0, sizeBytes.Count)
        Array.Clear(sendBytes, 0, sendBytes.Count)
        Array.Clear(sendBytesOther, 0, sendBytesOther.Count)

    End Sub

#End Region

    ''' <summary>   クライアントリストボックスリセット（BG更新） </summary>
    Private Sub ResetClientListBox()
        ' 直接操作できないため、UIスレッドに丸投げ
        Dispatcher.Invoke(New _dlgResetList(AddressOf ResetList))
        SendPlayerList()
    End Sub

    ''' <summary>   クライアントリストボックスリセットの実体 </summary>
    Private Sub ResetList()
        With lstConnect.Items
            .Clear()
            For Each cl In _ClientHandlers.ToArray
                ' Only clients named by MEGINIT appear, and each row's Tag carries the handle
                ' Menu_Click looks up.
                If String.IsNullOrEmpty(cl.Name) Then
                    Continue For
                End If
                .Add(New ListBoxItem With {.Content = cl.Name, .Tag = cl.ClientHandle})
            Next
        End With
    End Sub

    ''' <summary>   接続中クライアント一覧を更新する </summary>
    ''' <remarks>クライアントの添字が順位になる</remarks>
    Private Sub SendPlayerList()
        ' Header first, then one name per line in connection-list order, for example
        ' "MEGCOLS\t<プレイヤーリスト>\r\nA\r\nB".
        Dim data As String = "MEGCOLS" & vbTab & "<プレイヤーリスト>"
        For Each c In _ClientHandlers.ToArray
            If String.IsNullOrEmpty(c.Name) Then
                Continue For
            End If
            data &= vbCrLf & c.Name
        Next
        SendData(data, -1, -1, -1)
    End Sub

    ''' <summary>   ログ書き込み処理ラッパー </summary>
    ''' <param name="log">  ログ本文 </param>
    Private Sub WriteLog(ByVal log As String)
        ' Marshals to the UI thread synchronously, so any thread may log and each caller waits
        ' until the text is appended.
        Dispatcher.Invoke(New _dlgWriteLog(AddressOf TextWrite), log)
    End Sub

    ''' <summary>   ログ書き込み本処理 </summary>
    ''' <param name="log">  ログ本文 </param>
    Private Sub TextWrite(ByVal log As String)
        With txtLog
            .AppendText(log & vbCrLf)
            .ScrollToEnd()
        End With
    End Sub

    ''' <summary>   席交換処理 </summary>
    ''' <param name="oldCl">    査定元（切断予定予備） </param>
    ''' <param name="newCl">    査定先（この人を渡す） </param>
    Private Sub ExchangeClient(ByVal oldCl As ClientHandler, ByVal newCl As ClientHandler)

        Dim newHdl As Integer
        Dim gIndex As Integer
        Dim seat As Integer

        ' With no client to replace, the requester is told MEFRESE -1 and then disconnected.
        If oldCl Is Nothing Then

            SendData("MEFRESE" & vbTab & "-1" & vbTab & CInt(newCl.ClientHandle).ToString, CInt(newCl.ClientHandle), -1, -1)
            DeleteClient(newCl, True)
            Exit Sub

        End If

        gIndex = oldCl.GameIndex
        ' Starts at -1 and is passed to DeleteSeat before being reported to the new client in
        ' MEFRESE.
        seat = -1

        SyncLock (_lockClientList)

            If oldCl Is Nothing = False Then
                ' The new connection inherits the old client's name, so it appears in the list
                ' under that name.
                newCl.Name = oldCl.Name
            End If

            For i As Integer = 0 To _ClientHandlers.Count - 1
                If _ClientHandlers(i) Is oldCl Then
                    _ClientHandlers.RemoveAt(i)
                    _game(gIndex).DeleteSeat(oldCl, True, seat)
                    oldCl.Unload()
                    Exit For
                End If
            Next

            ResetClientListBox()
        End SyncLock
        oldCl = Nothing

        newHdl = CInt(newCl.ClientHandle)

        SendAllGamePhase(newHdl)

        ' The new client joins the old client's board before receiving that board's state and
        ' index.
        newCl.GameIndex = gIndex

        _game(gIndex).SendNowState(newHdl)

        SendData("MEFCNGM" & vbTab & gIndex.ToString, newHdl, -1, -1)
        SendAllGamePhase(newHdl)

        SendData("MEFRESE" & vbTab & seat.ToString & vbTab & newHdl.ToString, newHdl, -1, -1)

    End Sub

    ''' <summary>   アプリケーション終了時のイベントハンドラ </summary>
    ''' <remarks>XMLへの書き込みをここでやる</remarks>
    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        clsSettings.ReadSetting()
        clsSettings.IsChatOK = _isChatOK
        ' Only board 0's flags are saved, which matches the form because the radio buttons set
        ' every board alike.
        clsSettings.IsMoveOK = _game(0).IsSeatMove
        clsSettings.IsChangeSupply = _game(0).IsSupplyChange
        clsSettings.IsUseOriginal = _game(0).IsUseFan
        clsSettings.ConnectMessage = _connectMsg
        clsSettings.WriteSetting()

        ' ゲーム終了
        For Each g In _game
            g.EndGame()
        Next
        _game = Nothing ' 解放処理なんか信じてない
        CloseServer() ' サーバシャットダウン
    End Sub

#Region "起動"

    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        '設定読み込み
        clsSettings.ReadSetting()

        ' Board i is created with its own index i and the two send delegates.
        ReDim _game(clsSettings.GameBoardCount - 1)
        For i As Integer = 0 To _game.Count - 1
            _game(i) = New clsGame(_sendDataFunc, _sendDataMultiFunc, i)
        Next

        ' ダイアローグにてサーバー情報設定
        If clsSettings.ServerInitOmit = False Then
            Dim dlg As New frmInit
            dlg.ShowDialog()

            _serverName = dlg.ServerName
            _portNo = dlg.PortNo
        Else
            _serverName = clsSettings.ServerName
            _portNo = clsSettings.ServerPort
        End If

        ' ポート番号が取得できない場合、強制終了
        If _portNo <= 0 Then End

        ' サーバ開始
        If ServerStart() = False Then End

    End Sub


    Private Sub frmMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' サーバー名をタイトルに表示
        Me.Title = Me.Title & " [" & _serverName & "] Ver " & GetProgramVersion()
    End Sub

    Private Function GetProgramVersion() As String
        ' This version string is shown in the title and compared exactly against the version each
        ' client sends in MEGINIT.
        Return Assembly.GetExecutingAssembly.GetName().Version.ToString
    End Function

#End Region

End Class
