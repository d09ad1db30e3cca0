Partial Public Class clsGame
    Private _sendDataFunc As New SendDataDelegate(AddressOf SendData)
    Private _sendDataMultiFunc As New SendDataMultiDelegate(AddressOf SendData)
    Private _playCardFunc As New PlayCardDelegate(AddressOf PlayCard)
    Private _dlgSendData As frmMain.SendDataSDelegate
    Private _dlgSendDataMulti As frmMain.SendDataSMultiDelegate
    Private _gameIndex As Integer
    ''' <summary>
    ''' Four seats, indices 0 to 3, are filled before the game starts. AddSitDown scans them from
    ''' the last seat down, and DeleteSeat sets a seat back to Nothing.
    ''' </summary>
    Private _sitDown(3) As clsPlayerData
    ''' <summary>
    ''' The game starts in GamePhase.Start. Most public methods branch on whether the phase is still
    ''' Start: before that they use _sitDown, after it they use _player.
    ''' </summary>
    Private _gamePhase As GamePhase = GamePhase.Start
    Private _threadGame As Threading.Thread

#Region "設定"
    Private _isSeatMove As Boolean
    Private _isSupplyChange As Boolean
    Private _isUseFan As Boolean
    Private _isUseFanInGame As Boolean
    Private _isSeatOrderFix As Boolean
    Private _firstHand As FirstHandType = FirstHandType.Randam
    Private _supplyUse As New List(Of clsCard.CardNo)
    Private _supplyIgnore As New List(Of clsCard.CardNo)
    ''' <summary>
    ''' There is one slot per CardSets enum value. The constructor starts every slot of _supplyMin
    ''' at 0 and every slot of _supplyMax at 10, and SetSupplySetting keeps 0 &lt;= min &lt;= max
    ''' &lt;= 10 for each slot.
    ''' </summary>
    Private _supplyMin(System.Enum.GetValues(GetType(clsCard.CardSets)).Length - 1) As Integer
    Private _supplyMax(System.Enum.GetValues(GetType(clsCard.CardSets)).Length - 1) As Integer
    Private _supplyColony As Integer = 0
    Private _supplyPotionCost As Integer = 1
    Private _supplyBane As clsCard.CardNo = clsCard.CardNo.None
    Private _supplyShelter As Integer = 0
    ''' <summary>
    ''' Both this array and _supplyPreset hold 13 card numbers, indices 0 to 12. SetPreset copies
    ''' this array into _supplyPreset when it gets the vertical-tab name.
    ''' </summary>
    Private _supplyPrev(12) As clsCard.CardNo
    Private _supplyPresetName As String = String.Empty
    Private _supplyPreset(12) As clsCard.CardNo

#End Region

#Region "サプライ"
    Private _supply() As clsSupplyData
    Private _supplyBlackMarket As New List(Of clsCard.CardNo)
    Private _supplyBlackMarketNow As New List(Of clsCard.CardNo)
    Private _supplyPrize As List(Of clsCard.CardNo)
    Private _isUseShelter As Boolean = False

#End Region

#Region "プレイ中変数"
    Private _player As New List(Of clsPlayerData)
    Private _turn As Integer
    Private _nextBuyCard As Integer
    Private _bmList As String = String.Empty
    ''' <summary>
    ''' Because the field is ThreadStatic, each thread keeps its own copy. CurrentTurnPhase
    ''' therefore returns the value set on the calling thread, not one shared across threads.
    ''' </summary>
    <ThreadStatic()> _
    Private Shared _phase As TurnPhase
    Private _trash As New List(Of clsCardCount)

#End Region

#Region "プレイ同時進行変数"
    Private _startTime As DateTime
    Private _CntAction As Integer
    Private _CntCoinPlus As Integer
    Private _CntCoinMinus As Integer
    Private ReadOnly Property CoinCount() As Integer
        Get
            ' Minus coins can exceed plus coins. In that case the count is clamped, so plus 3 and
            ' minus 5 give 0 rather than -2.
            Dim c As Integer = _CntCoinPlus - _CntCoinMinus
            If c < 0 Then c = 0
            Return c
        End Get
    End Property
    Private _CntPotion As Integer
    Private _CntBuy As Integer
    ''' <summary>
    ''' The value starts at -1 rather than 0.
    ''' </summary>
    Private _CntTRToken As Integer = -1

#End Region

#Region "プレイ中共有変数"
    ''' 画面に表示されるカード
    Private _playView As New List(Of clsCard)

#End Region

#Region "スレッド分離変数"
    Private _rnd As System.Random
    Private _prevSendAnother As String
    Private _lockGame As Object = New Object
    ''' <summary>
    ''' _return is built with the same lock object as the game, so it coordinates with the code here
    ''' that holds _lockGame.
    ''' </summary>
    Private _return As New clsReturn(_lockGame)
    Private _selIndex As Integer = 0

#End Region
    ''' <summary>
    ''' This is the client handle that is controlling a player during a Possession turn. IntPtr.Zero
    ''' means none, and DeleteSeat resets it to Zero when that client leaves.
    ''' </summary>
    Private _possessionCL As IntPtr = 0
    Public BoardDescription As String = String.Empty
    Private _coppersmithCount As Integer = 0

    Public Shared ReadOnly Property CurrentTurnPhase() As TurnPhase
        Get
            Return _phase
        End Get
    End Property

    ''' <summary>
    ''' The two frmMain send delegates and the game index are kept for later sends. The per-set
    ''' supply limits are reset to their 0..10 defaults, and the random generator is seeded.
    ''' </summary>
    Public Sub New(ByVal dlgSend As frmMain.SendDataSDelegate, ByVal dlgSendMulti As frmMain.SendDataSMultiDelegate, ByVal index As Integer)
        _dlgSendData = dlgSend
        _dlgSendDataMulti = dlgSendMulti
        _gameIndex = index
        For i As Integer = 0 To _supplyMin.Count - 1
            _supplyMin(i) = 0
            _supplyMax(i) = 10
        Next
        ' Year*Month*Day fits in an Integer. It is then integer-divided by the millisecond, using
        ' 1 when the millisecond is 0 so the division cannot fail.
        Dim seed As Integer = Now.Year * Now.Month * Now.Day
        seed = seed \ If(Now.Millisecond = 0, 1, Now.Millisecond)
        ' The product is formed in Long so that multiplying by minute, second and (index + 1)
        ' cannot overflow. Mod Integer.MaxValue brings it back into Integer range before CInt. A
        ' zero minute or second makes the seed 0.
        seed = CInt(CLng(seed) * Now.Minute * Now.Second * (index + 1) Mod Integer.MaxValue)
        _rnd = New Random(seed)
    End Sub

    ''' <summary>
    ''' The game thread is aborted only if it is still running, and the reference is always cleared.
    ''' Calling this when no thread exists does nothing.
    ''' </summary>
    Public Sub EndGame()
        If _threadGame IsNot Nothing Then
            If _threadGame.IsAlive Then
                _threadGame.Abort()
            End If
            _threadGame = Nothing
        End If
    End Sub
#Region "設定"
    Public Property IsSeatMove() As Boolean
        Get
            Return _isSeatMove
        End Get
        Set(ByVal value As Boolean)
            _isSeatMove = value
        End Set
    End Property
    Public Property IsSupplyChange() As Boolean
        Get
            Return _isSupplyChange
        End Get
        Set(ByVal value As Boolean)
            _isSupplyChange = value
            ' Changing this flag pushes the current supply settings out again with
            ' SendSupplySetting(True).
            SendSupplySetting(True)
        End Set
    End Property
    Public Property IsUseFan() As Boolean
        Get
            Return _isUseFan
        End Get
        Set(ByVal value As Boolean)
            _isUseFan = value
            ' Whenever the fan flag is set, in either direction, a bane card from a fan expansion
            ' is cleared to None before the settings are resent.
            If clsCard.IsFanExpansion(clsCard.Sets(_supplyBane)) Then _supplyBane = clsCard.CardNo.None
            SendSupplySetting(True)
        End Set
    End Property

#End Region

#Region "ゲーム開始前操作"

    ''' <summary>次に追加するプレイヤーの設定送信</summary>
    Public Sub SendNowState(Optional ByVal cl As Integer = -1)
        ' The lock is held for the whole snapshot. This keeps game state from changing partway
        ' through the resend to the client.
        Threading.Monitor.Enter(_lockGame)

        ' Board state is resent only once the game has left the Start phase. Seat order, supply
        ' settings, phase and player list after this block are sent in every phase.
        If _gamePhase <> GamePhase.Start Then
            SendSupplyNo(cl)
            ' The message is "MEGPLAD" followed by one tab-separated send string per card in
            ' _playView. It is sent only when at least one card is on view.
            Dim sendstr As String = "MEGPLAD"
            For Each Card As clsCard In _playView
                sendstr &= vbTab & Card.GetSendStr
            Next
            If _playView.Count > 0 Then SendData(sendstr, cl)
            SendSupplyCount(cl)
            For Each player As clsPlayerData In _player
                player.SendPlayerInfo(cl)
                player.SendPrevGain(cl)
                player.SendDurationCard(cl)
                player.SendIslandMat(cl)
                player.SendNativeVillageMat(cl)
                player.SendAsideCard(cl)
                player.SendPermanentCard(cl)
                player.SendSubInformation(cl)
                player.SendDiscardTop(cl)
            Next
            SendGameInfo(cl)
            ' The last stored message in _prevSendAnother is repeated so the client sees the same
            ' prompt as the others.
            SendData(_prevSendAnother, cl)

            ' The prize and black-market supplies are sent only when those supply slots exist for
            ' this game.
            If _supply(clsSupplyData.SupplyIndex.Prize) IsNot Nothing Then
                SendPrizeSupply(cl)
            End If
            If _supply(clsSupplyData.SupplyIndex.BlackMarket) IsNot Nothing Then
                SendBMSupply(cl)
            End If
            SendTrashCards(cl)
            ' At GameEndPrev, the current turn player's end-of-game cards are also sent.
            If _gamePhase = GamePhase.GameEndPrev Then
                _player(_turn).SendEndPrevCards(cl)
            End If
        End If
        SendSeatOrder(cl)
        SendSupplySetting(cl:=cl)
        SendGamePhase(cl)
        SendPlayerList(cl)
        Threading.Monitor.Exit(_lockGame)
    End Sub
    ''' <summary>プレイヤー追加</summary>
    ''' <param name="cl">追加するプレイヤー</param>
    ''' <returns>追加成功>True</returns>
    Public Function AddSitDown(ByVal cl As ClientHandler, ByVal index As Integer, Optional ByVal isExChange As Boolean = False) As Boolean
        SyncLock _lockGame
            ' index arrives as a 1-based seat number and is made 0-based below. A value of 0
            ' therefore becomes -1, which means no particular seat. newIndex starts at -2 as "no
            ' free seat found".
            Dim ihandle As Integer = CInt(cl.ClientHandle)
            index -= 1
            Dim newIndex As Integer = -2
            ' Once the game is running, a client may only take over a seat in _player whose Name
            ' is empty (a seat DeleteSeat vacated). The client must name that seat and must not
            ' already hold another one.
            If _gamePhase <> GamePhase.Start Then
                If index < 0 Then
                    SendData("MEGCHAT" & vbTab & "●（ゲーム中は席に着けません）", ihandle)
                    Return False
                End If
                For i As Integer = 0 To _player.Count - 1
                    If _player(i).ClientHandle = cl.ClientHandle Then
                        SendData("MEGCHAT" & vbTab & "●（あなたはもう" & (i + 1).ToString & "席に着いています）", ihandle)
                        Return False
                    End If
                Next
                If index < _player.Count Then
                    If String.IsNullOrEmpty(_player(index).Name) Then
                        With _player(index)
                            ' The client stops being a viewer of every player before taking the
                            ' seat.
                            For Each player As clsPlayerData In _player
                                player.RemoveViewClient(cl.ClientHandle)
                            Next
                            .Name = cl.Name
                            ' During a Possession turn, ClientHandleSelect is read first and
                            ' written back after ClientHandle is assigned, so the selecting client
                            ' stays as it was.
                            If .NowTurnType = clsPlayerData.TurnType.Possession Then
                                Dim clHandleSelect As IntPtr = .ClientHandleSelect
                                .ClientHandle = cl.ClientHandle
                                .ClientHandleSelect = clHandleSelect
                            Else
                                .ClientHandle = cl.ClientHandle
                            End If
                            ' If the next player in order is in a Possession turn, this client
                            ' becomes _possessionCL. The click-me prompt goes to that player
                            ' unless _return is already waiting on this seat.
                            Dim waitIdx = GetNextIndex(index)
                            If _player(waitIdx).NowTurnType = clsPlayerData.TurnType.Possession Then
                                _possessionCL = cl.ClientHandle
                                If _return.GetWaitPlayerIdx <> index Then
                                    SendShowClickMe(waitIdx)
                                End If
                            End If
                            ' The seat's mats, aside cards, hand, discard top and last private
                            ' message are resent to the new client, because it joined after they
                            ' were first sent.
                            .SendNativeVillageMat()
                            .SendAsideCard(ihandle)
                            .SendSubInformation(ihandle)
                            SendPlayerList()
                            SendIndex()
                            .SendHandCards(ihandle)
                            .SendDiscardTop(ihandle)
                            If Not isExChange Then
                                SendData("MEGCHAT" & vbTab & "●（" & cl.Name & "が" & index + 1 & "席に着きました）")
                            End If
                            If Not String.IsNullOrEmpty(.PrevSendData) Then SendData(.PrevSendData, ihandle)
                        End With
                        Return True
                    Else
                        SendData("MEGCHAT" & vbTab & "●（" & (index + 1).ToString & "席には" & _player(index).Name & "が着いています）", cl.ClientHandle)
                        Return False
                    End If
                Else
                    SendData("MEGCHAT" & vbTab & "●（このゲームに" & (index + 1).ToString & "席はありません）", cl.ClientHandle)
                    Return False
                End If
            End If
            ' Before the game, seats are scanned from 3 down to 0. A Nothing seat takes i unless
            ' newIndex already equals the requested seat. For example, with index 2 and seats 0 to
            ' 2 empty, i = 2 sets newIndex 2, which i = 1 and i = 0 then keep. With index -1 the
            ' lowest empty seat wins. A seat object with an empty Name takes i unconditionally.
            ' Finding the same client anywhere, or finding the requested seat taken by someone
            ' else, returns False at once.
            For i As Integer = _sitDown.Count - 1 To 0 Step -1
                If _sitDown(i) Is Nothing Then
                    If newIndex <> index Then newIndex = i
                Else
                    With _sitDown(i)
                        If String.IsNullOrEmpty(.Name) Then
                            newIndex = i
                        Else
                            If .ClientHandle = cl.ClientHandle Then
                                SendData("MEGCHAT" & vbTab & "●（あなたはもう席に着いています）", cl.ClientHandle)
                                Return False
                            End If
                            If i = index Then
                                SendData("MEGCHAT" & vbTab & "●（" & (i + 1).ToString & "席には" & .Name & "が着いています）", cl.ClientHandle)
                                Return False
                            End If
                        End If
                    End With
                End If
            Next
            If newIndex < 0 Then
                SendData("MEGCHAT" & vbTab & "●（席が空いていません）", cl.ClientHandle)
                Return False
            End If
            ' The chosen seat gets fresh player data for the client, and the new list, a chat line
            ' and the sit-down sound go out.
            _sitDown(newIndex) = New clsPlayerData(cl)
            SendPlayerList()
            SendData("MEGCHAT" & vbTab & "●（" & cl.Name & "が" & newIndex + 1 & "席に着きました）")
            SendSound(clsSound.SoundType.SitDown)
            Return True
        End SyncLock
    End Function
    Public Function StartOK(ByVal cl As ClientHandler) As Boolean
        ' A start request is accepted only before the game, and only from a seated client that
        ' passes IsStartOK. The last player to agree triggers GameStart; the others only get the
        ' OK sound.
        If _gamePhase <> GamePhase.Start Then Return False
        For i As Integer = 0 To _sitDown.Count - 1
            If _sitDown(i) IsNot Nothing Then
                If _sitDown(i).ClientHandle = cl.ClientHandle Then
                    If Not IsStartOK(cl) Then Return False
                    _sitDown(i).IsGameOK = True
                    SendPlayerList()
                    SendData("MEGCHAT" & vbTab & "★（" & cl.Name & "がゲームの開始を希望しています）")
                    If IsGameStart() Then
                        GameStart()
                    Else
                        SendSound(clsSound.SoundType.OK)
                    End If
                    Return True
                End If
            End If
        Next
        Return False
    End Function
    Public Sub ResetHope(ByVal cl As String)
        SyncLock _lockGame
            ' The handle arrives as text and is converted through Integer to IntPtr.
            Dim handle As IntPtr = CInt(cl)
            If _gamePhase <> GamePhase.Start Then
                For Each player As clsPlayerData In _player
                    ' A player who has already asked is skipped, so a repeated request is neither
                    ' announced nor counted again. Both branches stop at the first matching
                    ' player.
                    If player.ClientHandle = handle And Not player.IsResetOK Then
                        player.IsResetOK = True
                        SendData("MEGCHAT" & vbTab & "★" & player.Name & "がゲームのリセットを希望しています")
                        If IsReset() Then
                            ResetGame()
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                Next
            Else
                For i As Integer = 0 To _sitDown.Count - 1
                    If _sitDown(i) IsNot Nothing Then
                        If _sitDown(i).ClientHandle = handle Then
                            If Not _sitDown(i).IsResetOK Then
                                _sitDown(i).IsResetOK = True
                                SendData("MEGCHAT" & vbTab & "★" & _sitDown(i).Name & "がリセットを希望しています")
                                If IsReset() Then
                                    ResetGame()
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End SyncLock
    End Sub

#End Region

    Public Sub AwaySeat(ByVal cl As ClientHandler)
        SyncLock _lockGame

            ' Leaving a seat is handled here only before the game. After the seat is removed, the
            ' remaining players may now all want a reset or all be ready to start, so either
            ' action is triggered.
            If _gamePhase <> GamePhase.Start Then
                Exit Sub
            Else
                If Not IsPlayer(cl.ClientHandle) Then
                    Exit Sub
                End If
                ' DeleteSeat takes _lockGame again on the same thread. This works because Monitor
                ' locks are re-entrant.
                DeleteSeat(cl)
                If IsReset() Then
                    ResetGame()
                    Exit Sub
                Else
                    If IsGameStart() Then
                        GameStart()
                        Exit Sub
                    End If
                End If
            End If
            ' The client is told it is no longer seated, with its index sent as -1.
            SendData("MEGTESE", CInt(cl.ClientHandle))
            SendData("MEGINDX" & vbTab & "-1", CInt(cl.ClientHandle))
        End SyncLock
    End Sub
    ''' <summary>
    ''' seatIdx is set to the 0-based seat the client held during a game and stays -1 otherwise.
    ''' isExChange suppresses the player-list broadcast and the reset vote.
    ''' </summary>
    Public Sub DeleteSeat(ByVal cl As ClientHandler, Optional ByVal isExChange As Boolean = False, Optional ByRef seatIdx As Integer = -1)
        System.Threading.Monitor.Enter(_lockGame)

        '既に決まってるだとイメチェン
        If _gamePhase <> GamePhase.Start Then
            For i As Integer = 0 To _player.Count - 1
                Dim player As clsPlayerData = _player(i)
                player.RemoveViewClient(cl.ClientHandle)
                If player.ClientHandle = cl.ClientHandle Then
                    seatIdx = i
                    ' During a game the seat itself is kept, with its handle zeroed and its Name
                    ' emptied. AddSitDown recognises exactly this state as a seat that can be
                    ' taken over.
                    player.ClientHandle = IntPtr.Zero
                    player.Name = String.Empty
                    If Not isExChange Then SendPlayerList()
                    ' If the leaving client was controlling a Possession turn, every player in a
                    ' Possession turn loses its selecting client.
                    If _possessionCL = cl.ClientHandle Then
                        For Each p As clsPlayerData In _player
                            If p.NowTurnType = clsPlayerData.TurnType.Possession Then
                                p.ClientHandleSelect = IntPtr.Zero
                            End If
                        Next
                        _possessionCL = IntPtr.Zero
                    End If
                    ' At GameEnd, leaving counts as a reset vote. If that vote completes the
                    ' reset, the lock is released here because the normal Exit at the end is
                    ' skipped.
                    If Not isExChange AndAlso _gamePhase = GamePhase.GameEnd Then
                        player.IsResetOK = True
                        If IsReset() Then
                            ResetGame()
                            Try
                                System.Threading.Monitor.Exit(_lockGame)
                            Catch ex As Exception
                            End Try
                            Exit Sub
                        End If
                    End If
                    Exit For
                End If
            Next
        Else
            ' Before the game, the client's seat object is disposed and the slot emptied, which
            ' frees it for AddSitDown.
            For i As Integer = 0 To _sitDown.Count - 1
                If _sitDown(i) Is Nothing Then Continue For
                If _sitDown(i).ClientHandle <> cl.ClientHandle Then Continue For
                _sitDown(i).Dispose()
                _sitDown(i) = Nothing
                SendPlayerList()
                Exit For
            Next
        End If
        Threading.Monitor.Exit(_lockGame)
    End Sub

#Region "ゲーム開始前設定"
    Public Sub SelectReturn(ByVal cl As IntPtr, ByVal place As Integer, ByVal choice As String, ByVal selIndex As String)
        Dim pIdx As Integer = -1
        ' The answer is matched to the player whose selecting client sent it. If none matches, the
        ' loop leaves pIdx at _player.Count, and that value is passed on as is.
        For pIdx = 0 To _player.Count - 1
            If _player(pIdx).ClientHandleSelect = cl Then
                Exit For
            End If
        Next
        _return.AddReturn(choice, place, pIdx, selIndex)
    End Sub
    Public Sub SetGameConfig(ByVal data() As String)
        ' data(2) equal to 1 fixes the seat order, and data(3) is the numeric FirstHandType. The
        ' new order is then broadcast.
        _isSeatOrderFix = CInt(data(2)) = 1
        _firstHand = CType(CInt(data(3)), FirstHandType)
        SendSeatOrder()
    End Sub
    Public Sub SetSupplySetting(ByVal data() As String)
        ' data(0) is the sender's handle. Changes are refused, with the settings resent to undo
        ' the client's view, when changes are disabled, when the game is running, or when the
        ' sender is not seated.
        Dim cl As Integer = CInt(data(0))
        If Not _isSupplyChange Then
            SendData("MEGCHAT" & vbTab & "●サプライ設定の変更は禁止されています", cl)
            SendSupplySetting(True)
            Exit Sub
        End If
        If _gamePhase <> GamePhase.Start Then
            SendData("MEGCHAT" & vbTab & "●ゲーム中は変更できません", cl)
            SendSupplySetting(True)
            Exit Sub
        End If
        If Not Array.Exists(Of clsPlayerData)(_sitDown, Function(p As clsPlayerData) As Boolean
                                                            If p Is Nothing Then Return False
                                                            Return p.ClientHandle = cl
                                                        End Function) Then
            SendData("MEGCHAT" & vbTab & "●サプライ設定は席に着いているプレイヤーしか変更できません", cl)
            SendSupplySetting(True)
            Exit Sub
        End If

        Select Case data(2)
            Case "S"
                Dim Index As Integer = CInt(data(3))
                ' For "S", data(3) is the set index, data(4) is "Min" or anything else for Max,
                ' and data(5) is "Up" or anything else for down. The checks keep 0 <= min <= max
                ' <= 10. For example, with min and max both at 3, Min Up and Max down are both
                ' refused.
                If Index < 0 OrElse Index >= _supplyMin.Length OrElse Index >= _supplyMax.Length Then Exit Sub
                Select Case data(4)
                    Case "Min"
                        Select Case data(5)
                            Case "Up"
                                If _supplyMin(Index) = _supplyMax(Index) Then Exit Sub
                                If _supplyMin(Index) = 10 Then Exit Sub
                                _supplyMin(Index) += 1
                            Case Else
                                If _supplyMin(Index) = 0 Then Exit Sub
                                _supplyMin(Index) -= 1
                        End Select
                    Case Else
                        Select Case data(5)
                            Case "Up"
                                If _supplyMax(Index) = 10 Then Exit Sub
                                _supplyMax(Index) += 1
                            Case Else
                                If _supplyMin(Index) = _supplyMax(Index) Then Exit Sub
                                If _supplyMax(Index) = 0 Then Exit Sub
                                _supplyMax(Index) -= 1
                        End Select
                End Select
                SendSupplySetting()
            Case "C"
                ' Toggling a card cycles it through three states: neutral, then forced use, then
                ' ignored, then back to neutral.
                Dim c As clsCard.CardNo = CType(CInt(data(3)), clsCard.CardNo)
                If _supplyUse.Contains(c) Then
                    _supplyUse.Remove(c)
                    _supplyIgnore.Add(c)
                ElseIf _supplyIgnore.Contains(c) Then
                    _supplyIgnore.Remove(c)
                Else
                    _supplyUse.Add(c)
                End If
                SendSupplySetting()
            Case "A"
                ' For "A", every kingdom card of set data(3) is taken out of forced use. "ON"
                ' returns it to neutral, and anything else marks it ignored without adding
                ' duplicates. Fan cards are included only while fan cards are enabled.
                Dim CardNos() As clsCard.CardNo = clsCard.GetAllKingdomNo(_isUseFan)
                Dim s As clsCard.CardSets = CType(CInt(data(3)), clsCard.CardSets)
                For Each c As clsCard.CardNo In CardNos
                    If clsCard.Sets(c) = s Then
                        _supplyUse.Remove(c)
                        If data(4) = "ON" Then
                            _supplyIgnore.Remove(c)
                        Else
                            If Not _supplyIgnore.Contains(c) Then
                                _supplyIgnore.Add(c)
                            End If
                        End If
                    End If
                Next
                SendSupplySetting()
            Case "P"
                ' For "P", the colony, potion-cost, bane and shelter values are stored exactly as
                ' received, without range checks.
                _supplyColony = CInt(data(3))
                _supplyPotionCost = CInt(data(4))
                _supplyBane = CType(CInt(data(5)), clsCard.CardNo)
                _supplyShelter = CInt(data(6))
                SendSupplySetting(True)
        End Select

    End Sub
    Public Sub SetPreset(ByVal data() As String)
        ' An empty name clears the preset name but keeps the array contents. The vertical-tab name
        ' copies the previous supply. Any other name reads data(3) as comma-separated card
        ' numbers, which must supply at least 13 entries.
        _supplyPresetName = data(2)
        If String.IsNullOrEmpty(_supplyPresetName) Then
            SendSupplySetting()
            Exit Sub
        ElseIf _supplyPresetName = vbVerticalTab Then
            Array.Copy(_supplyPrev, _supplyPreset, _supplyPreset.Length)
        Else
            'プリセット
            Dim presetNos() As String = Split(data(3), ",")
            For i As Integer = 0 To _supplyPreset.Count - 1
                _supplyPreset(i) = CType(CInt(presetNos(i)), clsCard.CardNo)
            Next
        End If
        SendSupplySetting(True)
    End Sub

#End Region


End Class
