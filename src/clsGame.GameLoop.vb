' Runs one game on its own thread and answers clients' seat and phase requests. GameStart launches
' GameLoop, which holds _lockGame for the whole game. GameLoop builds the player list and the
' supply, deals starting decks, and cycles the turn phases until PhaseCleanUp returns False. It
' then broadcasts the results and writes the log. ChangeSeat, IsPlayer and GetGamePhase take the
' same lock, so they never run while the game thread holds it. MakeSupply fills _supply (basic
' piles, ten kingdom piles under per-set limits or from a preset, then extra piles) and records
' the kingdom in _supplyPrev in the preset's layout.
Partial Public Class clsGame
    'Game終了後にGame Listを更新するため、readonlyからはずした

    Sub ChangeSeat(ByVal cl As Integer, ByVal seat As Integer)
        ' The client number is turned into the same handle type stored in ClientHandle,
        ' ClientHandleSelect and _possessionCL, so the comparisons below work on handles.
        Dim clHandle As IntPtr = CType(cl, IntPtr)

        Dim i As Integer
        SyncLock _lockGame
            ' GameLoop sets _turn to -1 after the game ends, so seat changes are ignored from then
            ' on.
            If _turn < 0 Then Exit Sub
            '自分がplayingの時
            If _possessionCL = clHandle Then
                ' The client owning the current turn may look at only two seats: the seat whose
                ' turn it is, or the previous player's seat. Any other seat is refused with a chat
                ' message.
                Dim prevIndex As Integer = GetPrevIndex(_turn)
                '変更先が手番の席か自分の前の人の席であればOK それ以外は拒否
                If seat <> _turn AndAlso seat <> prevIndex Then
                    SendData("MEGCHAT" & vbTab & "●ゲーム中のプレイヤーは席を変更できません", cl, -1)
                Else
                    ' Only one of the two allowed seats is marked with this client's handle at a
                    ' time. Choosing one clears the mark on the other. Asking for the seat already
                    ' marked returns without resending anything.
                    If seat = _turn Then
                        '自分が既にplaying時に要求された場合は、処理拒否
                        If _player(_turn).ClientHandleSelect = clHandle Then
                            Exit Sub
                        Else
                            _player(prevIndex).ClientHandleSelect = IntPtr.Zero
                        End If
                    Else
                        '自分が既に選択済みの席を要求された場合は、処理拒否
                        If _player(seat).ClientHandleSelect = clHandle Then
                            Exit Sub
                        Else
                            _player(_turn).ClientHandleSelect = IntPtr.Zero
                        End If
                    End If
                    ' The click-me indicator points at the seat _return is waiting on, or -1 when
                    ' the client has just moved onto that seat.
                    If seat <> _return.GetWaitPlayerIdx Then
                        SendShowClickMe(_return.GetWaitPlayerIdx)
                    Else
                        SendShowClickMe(-1)
                    End If

                    Dim p As clsPlayerData

                    p = _player(seat)
                    SendData("MEGINDX" & vbTab & seat.ToString, cl, -1)

                    ' The selection is recorded before the views are sent, so IsPlayer already
                    ' counts this client by the time the data arrives.
                    p.ClientHandleSelect = clHandle

                    p.SendHandCards(cl)
                    p.SendAsideCard(cl)
                    p.SendNativeVillageMat(cl)
                    p.SendSubInformation(cl)
                    p.SendDiscardTop(cl)

                    ' Replays the last message stored for this seat, so the client's screen
                    ' matches the seat's current prompt.
                    SendData(p.PrevSendData, cl, -1)

                End If
            Else
                '変更希望を出した人物が、既にplayingである場合
                If _player.Exists(Function(pd As clsPlayerData) pd.ClientHandle = clHandle OrElse pd.ClientHandleSelect = clHandle) Then
                    SendData("MEGCHAT" & vbTab & "●ゲーム中のプレイヤーは席を変更できません", cl, -1)
                Else
                    ' Spectator moves are allowed only when _isSeatMove is set.
                    If _isSeatMove = False Then
                        SendData("MEGCHAT" & vbTab & "●観戦者の席変更は禁止されています", cl, -1)
                    Else
                        ' Walks every seat, so joining one seat also removes the spectator from
                        ' any seat it viewed before. Only one seat keeps this client as a viewer.
                        For i = 0 To _player.Count - 1
                            With _player(i)

                                If i = seat Then
                                    ' When AddViewClient returns False and RemoveViewClient
                                    ' returns True, the request acts as a toggle. The client stops
                                    ' viewing, gets index -1, and receives an empty hand message
                                    ' in place of hand cards.
                                    If .AddViewClient(clHandle) Then
                                        SendData("MEGINDX" & vbTab & seat.ToString, cl, -1)
                                        .SendHandCards(cl)
                                        .SendAsideCard(cl)
                                        .SendNativeVillageMat(cl)
                                        .SendSubInformation(cl)
                                        .SendDiscardTop(cl)
                                        SendData(.PrevSendData, cl, -1)
                                    Else
                                        If .RemoveViewClient(clHandle) Then
                                            'キャンセルの場合
                                            SendData("MEGINDX" & vbTab & "-1", cl, -1)
                                            .SendAsideCard(cl)
                                            .SendNativeVillageMat(cl)
                                            .SendSubInformation(cl)
                                            SendData("MEGHNSE" & vbTab, cl, -1)

                                        End If
                                    End If
                                Else
                                    '変更先の席でない時
                                    If .RemoveViewClient(clHandle) Then
                                        '前に観戦していた席だった場合
                                        .SendAsideCard(cl)
                                        ' Leaving a seat resends only that seat's visible areas
                                        ' (aside card, mat, sub information), not its hand.
                                        .SendNativeVillageMat(cl)
                                        .SendSubInformation(cl)
                                    End If
                                End If
                            End With
                        Next
                    End If
                End If
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Sends the call sound to target -1, the same target used for the game start and end messages.
    ''' </summary>
    Sub CallSound()
        SendSound(clsSound.SoundType._Call, -1)
    End Sub
    ''' <summary>
    ''' Before seating is settled (Start phase), a seat in _sitDown counts. After that, seat holders
    ''' and clients selecting a seat in _player both count. Nothing slots in _sitDown are skipped.
    ''' </summary>
    Function IsPlayer(ByVal cl As IntPtr) As Boolean
        SyncLock _lockGame
            If _gamePhase <> clsGame.GamePhase.Start Then
                For Each p As clsPlayerData In _player
                    If p.ClientHandle = cl OrElse p.ClientHandleSelect = cl Then Return True
                Next
            Else
                For i As Integer = 0 To _sitDown.Count - 1
                    If _sitDown(i) Is Nothing Then Continue For
                    If _sitDown(i).ClientHandle = cl Then Return True
                Next
            End If
        End SyncLock

        Return False
    End Function
    ''' <summary>
    ''' Returns the phase enum as an Integer under the lock, so the read never interleaves with a
    ''' phase change made while the game thread holds _lockGame.
    ''' </summary>
    Function GetGamePhase() As Integer
        SyncLock _lockGame
            Return _gamePhase
        End SyncLock
    End Function
    ''' <summary>ゲームの状態と情報を送信する</summary>
    Sub SendGameDescription()
        ' The message carries the game index and phase number separated by tabs, then a vertical
        ' tab before the board text. It goes through _dlgSendData with -1 for every target
        ' argument and does not take the lock.
        _dlgSendData("MEGGMPH" & vbTab & _gameIndex.ToString & vbTab & CInt(_gamePhase).ToString & vbVerticalTab & BoardDescription, -1, -1, -1)
    End Sub
    ''' <summary>
    ''' Returns as soon as the thread starts; the game itself runs inside GameLoop.
    ''' </summary>
    Private Sub GameStart()
        _threadGame = New Threading.Thread(AddressOf GameLoop)
        _threadGame.Start()

    End Sub
    ''' <summary>
    ''' The lock is taken with Monitor.Enter instead of SyncLock, so it is held across the whole
    ''' turn loop and the end-of-game sequence below.
    ''' </summary>
    Private Sub GameLoop()

        Dim p As clsPlayerData
        Dim prevP As clsPlayerData

        Threading.Monitor.Enter(_lockGame)

        ' The fan-card option is copied once, so later changes to _isUseFan do not alter the card
        ' pool MakeSupply draws from for this game.
        _isUseFanInGame = _isUseFan

        _trash.Clear()
        SendTrashCards(-1)

        _coppersmithCount = 0

        ' Cost reductions are cleared at both start and end, so none carry over between games.
        clsCard.ClearDecreaseCostAll()
        _gamePhase = clsGame.GamePhase.Game

        ' _turn becomes non-negative here, which lets ChangeSeat work during the game.
        _turn = 0
        ' The player list must exist before MakeSupply, because MakeSupply gives Baker coin tokens
        ' to each entry of _player.
        MakePlayerList()

        ' MakeSupply sets _isUseShelter, so it must run before InitGame, which reads that flag for
        ' the starting decks.
        MakeSupply()

        'プレイヤーのカードセットアップ
        For Each p In _player
            p.InitGame(_firstHand, _isUseShelter)
        Next

        SendData("MEGCHAT" & vbTab & "● <-- ゲーム開始 -->" & If(_isUseShelter, "　　初期デッキは避難所です", String.Empty), -1, -1)

        SendSound(clsSound.SoundType.Start, -1)

        SendGamePhase(-1)
        ' SendIndex is called only to move everyone to their fixed position.
        SendIndex()           '純粋に全員が定位置に行くためだけの制御
        _playView.Clear()

        _startTime = Now

        Try
            ' Each pass through the loop is one player's turn. The loop ends only when
            ' PhaseCleanUp returns False.
            Do While True
                'ターン開始
                PhaseStartTurn()
                'アクション
                PhaseAction()
                PhaseTreasure()
                '購入
                PhaseBuy()
                'ターン終了後の処理と、手札のディスカードを行う
                If PhaseCleanUp() = False Then Exit Do
            Loop
            'ターンループ終了

            clsCard.ClearDecreaseCostAll()
            SendData("MEGCHAT" & vbTab & "● <-- ゲーム終了 -->", -1, -1)

            ' PhaseGameEndPrev runs while the phase is still Game, and only then is GameEnd set
            ' and broadcast.
            PhaseGameEndPrev()
            _gamePhase = GamePhase.GameEnd

            SendEndGame()

            ' Setting _turn to -1 stops ChangeSeat from acting on the finished game.
            _turn = -1
            SendPlayerList(-1)

            For Each prevP In _player
                prevP.SendDiscardTop(-1)
                prevP.SendPlayerInfo(-1)
            Next

            SendGamePhase(-1)

            SendSound(clsSound.SoundType._End, -1)

            'ファイルへの書き込みを行う
            WriteLog()

        Catch ignore As Threading.ThreadAbortException
        End Try

        ' Any exception thrown while releasing the lock is discarded.
        Try
            Threading.Monitor.Exit(_lockGame)
        Catch ignore As Exception
        End Try
    End Sub
    ''' <summary>ゲームIndexかゲームメンバーが設定された後に実行可能</summary>
    Private Sub MakePlayerList()
        Dim i As Integer

        ' Unless the seat order is fixed, _sitDown is reordered by sorting the keys from
        ' MakeRandomArray, with _sitDown moving in step with them.
        If _isSeatOrderFix = False Then
            Dim data() As Double = MakeRandomArray(_sitDown.Count)
            Array.Sort(data, _sitDown)
        End If

        ' Empty seats are skipped, and each new player gets _player.Count as its index, so indices
        ' stay compact. For example, seats [A, Nothing, B] give A index 0 and B index 1.
        _player.Clear()

        For i = 0 To _sitDown.Count - 1
            If _sitDown(i) Is Nothing Then Continue For
            '新しいオブジェクトを追加
            _player.Add(New clsPlayerData(_sitDown(i).Name, _sitDown(i).ClientHandle, _sendDataFunc, _rnd, _player.Count, _playCardFunc, _sendDataMultiFunc))
        Next

        SendPlayerList(-1)
    End Sub
    ''' <summary>ゲーム中で使用するサプライを設定</summary>
    ''' <remarks>InGamePlayerListが設定された後に実行出来る</remarks>
    Private Sub MakeSupply()
        Dim i As Integer
        Dim extraSlot As Integer
        Dim hasPotion As Boolean = False
        Dim hasTournament As Boolean = False
        Dim hasBlackMarket As Boolean = False

        ' These resets mark "no shelters", an empty black-market text and, with _CntTRToken at -1,
        ' no Trade Route tokens. They are changed below only when the chosen cards call for it.
        _isUseShelter = False
        _bmList = String.Empty
        _CntTRToken = -1

        _supply = Nothing
        ' The array is oversized here. Slots 0-6 hold basic cards, 7-16 the kingdom, fixed special
        ' piles follow up to 23, and extras start at 24. A later ReDim Preserve trims it.
        ReDim _supply(System.Enum.GetValues(GetType(clsSupplyData.SupplyIndex)).Length + 10)

        _supplyBlackMarket.Clear()

        '初期配置
        _supply(clsSupplyData.SupplyIndex.Curse) = New clsSupplyData(clsCard.CardNo.Curse, GetInitSupplyCount(clsCard.CardNo.Curse))

        _supply(clsSupplyData.SupplyIndex.Copper) = New clsSupplyData(clsCard.CardNo.Copper, GetInitSupplyCount(clsCard.CardNo.Copper))
        _supply(clsSupplyData.SupplyIndex.Silver) = New clsSupplyData(clsCard.CardNo.Silver, GetInitSupplyCount(clsCard.CardNo.Silver))
        _supply(clsSupplyData.SupplyIndex.Gold) = New clsSupplyData(clsCard.CardNo.Gold, GetInitSupplyCount(clsCard.CardNo.Gold))

        _supply(clsSupplyData.SupplyIndex.Estate) = New clsSupplyData(clsCard.CardNo.Estate, GetInitSupplyCount(clsCard.CardNo.Estate))
        _supply(clsSupplyData.SupplyIndex.Duchy) = New clsSupplyData(clsCard.CardNo.Duchy, GetInitSupplyCount(clsCard.CardNo.Duchy))
        _supply(clsSupplyData.SupplyIndex.Province) = New clsSupplyData(clsCard.CardNo.Province, GetInitSupplyCount(clsCard.CardNo.Province))

        Dim cards As New List(Of clsCard.CardNo)

        Dim kingdomNo() As clsCard.CardNo = clsCard.GetAllKingdomNo(_isUseFanInGame)
        ' The bane is reset so a previous game's Young Witch bane does not carry over.
        clsCard.SetBaneNo(clsCard.CardNo.None)

        If String.IsNullOrEmpty(_supplyPresetName) Then
            '■kingdom 10種
            Dim kingdomPos As Integer = 0

            ' kingdomNo is reordered by these keys, and the scans below walk it in that order from
            ' kingdomPos.
            Dim sortKeys() As Double = MakeRandomArray(kingdomNo.Count)
            ' counter and isBelowMin are indexed by the CardSets value, as are _supplyMin and
            ' _supplyMax.
            Dim counter(System.Enum.GetValues(GetType(clsCard.CardSets)).Length) As Integer

            Dim isBelowMin(System.Enum.GetValues(GetType(clsCard.CardSets)).Length) As Boolean

            ' Only sets from index 2 upward can ever be demanded. With all counters at 0, a set
            ' starts below its minimum exactly when its _supplyMin is positive.
            For i = 2 To System.Enum.GetValues(GetType(clsCard.CardSets)).Length - 1
                isBelowMin(i) = counter(i) < _supplyMin(i)
            Next
            Array.Sort(sortKeys, kingdomNo)

            ' With potion cost setting 0, the last two kingdom slots are restricted by potion
            ' costs (see the loop below).
            Dim blackPotion As Boolean = (_supplyPotionCost = 0)
            Dim demandCardSet As Integer

            ' demandCardSet is the lowest set still under its minimum, or -1 when every minimum is
            ' met.
            demandCardSet = Array.IndexOf(isBelowMin, True)

            Dim kingdomCard As clsCard.CardNo

            For i = 0 To 9
                ' Cards from _supplyUse fill the first slots unchanged, but they still count
                ' toward the set counters.
                If i < _supplyUse.Count Then
                    kingdomCard = _supplyUse(i)
                Else
                    ' While a set is under its minimum, the scan skips ignored cards, cards
                    ' already on the board and cards of other sets. This scan does not wrap.
                    If demandCardSet >= 0 Then
                        '最小枚数に達していないセットから選ぶ
                        Do While _supplyIgnore.Contains(kingdomNo(kingdomPos)) OrElse Array.Exists(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = kingdomNo(kingdomPos)) OrElse clsCard.Sets(kingdomNo(kingdomPos)) <> demandCardSet
                            kingdomPos += 1
                        Loop
                    Else
                        ' Normal pick: skip ignored cards, cards already placed, and cards whose
                        ' set has reached its maximum. The scan wraps to 0 when kingdomPos reaches
                        ' Count-1.
                        Do
                            If _supplyIgnore.Contains(kingdomNo(kingdomPos)) OrElse Array.Exists(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = kingdomNo(kingdomPos)) OrElse counter(clsCard.Sets(kingdomNo(kingdomPos))) = _supplyMax(clsCard.Sets(kingdomNo(kingdomPos))) Then
                                kingdomPos += 1
                                If kingdomNo.Count - 1 <= kingdomPos Then kingdomPos = 0
                                Continue Do
                            End If
                            ' From slot 8 on, a card passes only if its potion need matches
                            ' hasPotion. With a potion card already chosen, only potion cards
                            ' pass; otherwise only non-potion ones. A wrap without a match drops
                            ' the restriction.
                            If blackPotion = False OrElse i < 8 Then Exit Do
                            If hasPotion Then
                                If clsCard.Potion(kingdomNo(kingdomPos)) > 0 Then Exit Do
                            ElseIf clsCard.Potion(kingdomNo(kingdomPos)) = 0 Then
                                Exit Do
                            End If
                            kingdomPos += 1
                            If kingdomNo.Count - 1 <= kingdomPos Then
                                kingdomPos = 0
                                blackPotion = False
                            End If
                        Loop
                    End If
                    ' kingdomPos moves past the chosen card, so the next slot's scan starts after
                    ' it.
                    kingdomCard = kingdomNo(kingdomPos)
                    kingdomPos += 1
                End If

                counter(clsCard.Sets(kingdomCard)) += 1

                If clsCard.Potion(kingdomCard) > 0 Then
                    hasPotion = True
                End If

                cards.Add(kingdomCard)
                _supply(7 + i) = New clsSupplyData(kingdomCard, GetInitSupplyCount(kingdomCard))

                ' Example: if a set's minimum is 2, its second card makes isBelowMin False, and
                ' the demand moves to the next set under its minimum, or to -1.
                isBelowMin(clsCard.Sets(kingdomCard)) = counter(clsCard.Sets(kingdomCard)) < _supplyMin(clsCard.Sets(kingdomCard))

                ' When the demanded set changes, the scan restarts at 0, because the previous scan
                ' skipped cards of the newly demanded set. Once the demand reaches -1, kingdomPos
                ' is left where it was.
                If demandCardSet >= 0 Then
                    Dim newDemandSet As Integer = Array.IndexOf(isBelowMin, True)
                    If newDemandSet >= 0 AndAlso demandCardSet <> newDemandSet Then kingdomPos = 0
                    demandCardSet = newDemandSet
                End If
            Next

            '■Colony/Platinum
            Dim hasColony As Boolean = False
            ' _supplyColony: 0 uses one random kingdom card (e.g. NextDouble 0.37 × 10 cards gives
            ' index 3) and adds Colony if that card is Prosperity. 1 adds it if any kingdom card
            ' is Prosperity, 2 adds it with 50% chance, 3 always, 4 never.
            Select Case _supplyColony
                Case 0
                    Dim colonyIndex As Integer = CInt(Fix(_rnd.NextDouble() * cards.Count))
                    hasColony = (clsCard.Sets(cards(colonyIndex)) = clsCard.CardSets.Prosperity)
                Case 1
                    hasColony = cards.Exists(Function(c) clsCard.Sets(c) = clsCard.CardSets.Prosperity)
                Case 2
                    hasColony = (_rnd.NextDouble() * 2 < 1)
                Case 3
                    hasColony = True
                Case 4
                    hasColony = False
            End Select

            If hasColony Then
                _supply(clsSupplyData.SupplyIndex.Platinum) = New clsSupplyData(clsCard.CardNo.Platinum, GetInitSupplyCount(clsCard.CardNo.Platinum))

                _supply(clsSupplyData.SupplyIndex.Colony) = New clsSupplyData(clsCard.CardNo.Colony, GetInitSupplyCount(clsCard.CardNo.Colony))

            End If

            '■避難所
            Select Case _supplyShelter
                ' Same five-way rule as Colony, applied to Dark Ages cards to decide shelter
                ' starting decks.
                Case 0
                    Dim shelterIndex As Integer = CInt(Fix(_rnd.NextDouble() * cards.Count))
                    _isUseShelter = (clsCard.Sets(cards(shelterIndex)) = clsCard.CardSets.DarkAges)
                Case 1
                    _isUseShelter = cards.Exists(Function(c) clsCard.Sets(c) = clsCard.CardSets.DarkAges)
                Case 2
                    _isUseShelter = (_rnd.NextDouble() * 2 < 1)
                Case 3
                    _isUseShelter = True
                Case 4
                    _isUseShelter = False
            End Select

            If cards.Contains(clsCard.CardNo.BlackMarket) Then
                hasBlackMarket = True
                MakeBlackMarketSupply(kingdomNo, cards, hasPotion)
            End If

            '■YoungWitchの災いカード
            If cards.Contains(clsCard.CardNo.YoungWitch) Then
                ' A configured bane that is already a kingdom card is moved to the bane slot. Its
                ' kingdom slot gets a replacement found with the same demand or maximum rules as
                ' the main loop.
                Dim bane As clsCard.CardNo = _supplyBane
                If bane <> clsCard.CardNo.None Then
                    Dim index As Integer
                    index = Array.FindIndex(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = bane)
                    If index >= 0 Then
                        '災いカードが既にKingdomにあるので、別のカードと入れ替える
                        Do While _supplyIgnore.Contains(kingdomNo(kingdomPos)) OrElse Array.Exists(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = kingdomNo(kingdomPos)) OrElse If(demandCardSet < 0, counter(clsCard.Sets(kingdomNo(kingdomPos))) = _supplyMax(clsCard.Sets(kingdomNo(kingdomPos))), clsCard.Sets(kingdomNo(kingdomPos)) <> demandCardSet)
                            kingdomPos += 1
                        Loop
                        Dim replaceCard As clsCard.CardNo = kingdomNo(kingdomPos)
                        ' A replacement card taken from the black-market deck is removed there,
                        ' and the deck is rebuilt so it contains no card that is also on the
                        ' board.
                        If _supplyBlackMarket.Remove(replaceCard) Then
                            MakeBlackMarketSupply(kingdomNo, cards, hasPotion)
                        End If
                        cards.Add(replaceCard)
                        _supply(index) = Nothing
                        _supply(index) = New clsSupplyData(replaceCard, GetInitSupplyCount(replaceCard))
                    End If
                    cards.Add(bane)
                Else
                    'コスト2-3のカードを探す
                    Dim savedKingdomPos As Integer = kingdomPos
                    ' Searches forward from the current position for an unused, non-ignored card
                    ' costing 2 or 3 with no potion, whose set is below its maximum. Reaching
                    ' Count-1 ends the search with bane still None.
                    kingdomPos -= 1
                    Do
                        kingdomPos += 1
                        If kingdomNo.Count - 1 <= kingdomPos Then Exit Do
                        If cards.Contains(kingdomNo(kingdomPos)) Then Continue Do
                        If _supplyIgnore.Contains(kingdomNo(kingdomPos)) Then Continue Do
                        If clsCard.Coin_Original(kingdomNo(kingdomPos)) > 3 OrElse clsCard.Coin_Original(kingdomNo(kingdomPos)) < 2 Then Continue Do
                        If clsCard.Potion(kingdomNo(kingdomPos)) > 0 Then Continue Do
                        If Array.Exists(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = kingdomNo(kingdomPos)) Then Continue Do
                        If counter(clsCard.Sets(kingdomNo(kingdomPos))) <> _supplyMax(clsCard.Sets(kingdomNo(kingdomPos))) Then
                            bane = kingdomNo(kingdomPos)
                            Exit Do
                        End If
                    Loop

                    ' If none is found, the first kingdom slot costing 2-3 without potion becomes
                    ' the bane, and a newly scanned card takes over its kingdom slot.
                    If bane = clsCard.CardNo.None Then
                        '見つからない時はKingdomのコスト2-3のカードを災いカードにし、別のカードと入れ替える
                        kingdomPos = savedKingdomPos
                        Do While _supplyIgnore.Contains(kingdomNo(kingdomPos)) OrElse Array.Exists(_supply, Function(sd As clsSupplyData) sd IsNot Nothing AndAlso sd.No = kingdomNo(kingdomPos)) OrElse counter(clsCard.Sets(kingdomNo(kingdomPos))) = _supplyMax(clsCard.Sets(kingdomNo(kingdomPos)))
                            kingdomPos += 1
                        Loop

                        Dim newCard As clsCard.CardNo = kingdomNo(kingdomPos)

                        If _supplyBlackMarket.Remove(newCard) Then
                            MakeBlackMarketSupply(kingdomNo, cards, hasPotion)
                        End If

                        For i2 As Integer = 7 To 16
                            If 2 <= _supply(i2).Coin AndAlso _supply(i2).Coin <= 3 AndAlso _supply(i2).Potion = 0 Then
                                bane = _supply(i2).No
                                cards.Add(newCard)
                                _supply(i2) = Nothing
                                _supply(i2) = New clsSupplyData(newCard, GetInitSupplyCount(newCard))
                                Exit For
                            End If
                        Next
                    Else
                        cards.Add(bane)
                    End If
                End If

                ' Rebuilds the black-market deck if the bane was in it, so the bane pile and the
                ' deck never share a card.
                If _supplyBlackMarket.Remove(bane) Then
                    MakeBlackMarketSupply(kingdomNo, cards, hasPotion) 'YoungWitchでblackmarketから抜け落ちたので、もう一度作り直し
                End If

                clsCard.SetBaneNo(bane)
                _supply(clsSupplyData.SupplyIndex.Bane) = New clsSupplyData(bane, GetInitSupplyCount(bane))
            End If

        Else
            ' Preset layout: entries 0-9 are the kingdom, 10 the bane, and 11 and 12 act as Colony
            ' and shelter flags when not None. This matches what is written to _supplyPrev at the
            ' end.
            For i = 0 To 9
                _supply(i + 7) = New clsSupplyData(_supplyPreset(i), GetInitSupplyCount(_supplyPreset(i)))
                cards.Add(_supplyPreset(i))
                If clsCard.Potion(_supplyPreset(i)) > 0 Then hasPotion = True
            Next
            If cards.Contains(clsCard.CardNo.BlackMarket) Then
                hasBlackMarket = True
                MakeBlackMarketSupply(kingdomNo, cards, hasPotion)
            End If
            If cards.Contains(clsCard.CardNo.YoungWitch) Then
                ' The preset bane is removed from the black-market deck, but the deck is not
                ' rebuilt here.
                _supply(clsSupplyData.SupplyIndex.Bane) = New clsSupplyData(_supplyPreset(10), GetInitSupplyCount(_supplyPreset(10)))
                _supplyBlackMarket.Remove(_supplyPreset(10))
                cards.Add(_supplyPreset(10))
                Call clsCard.SetBaneNo(_supplyPreset(10))
            End If
            If _supplyPreset(11) <> clsCard.CardNo.None Then
                _supply(clsSupplyData.SupplyIndex.Platinum) = New clsSupplyData(clsCard.CardNo.Platinum, GetInitSupplyCount(clsCard.CardNo.Platinum))
                _supply(clsSupplyData.SupplyIndex.Colony) = New clsSupplyData(clsCard.CardNo.Colony, GetInitSupplyCount(clsCard.CardNo.Colony))
            End If
            _isUseShelter = (_supplyPreset(12) <> clsCard.CardNo.None)
        End If

        ' Covers Black Market entering only as a replacement or bane card, when the branches above
        ' did not build its deck.
        If hasBlackMarket = False AndAlso cards.Contains(clsCard.CardNo.BlackMarket) Then
            hasBlackMarket = True
            MakeBlackMarketSupply(kingdomNo, cards, hasPotion)
        End If

        '■特殊-Tournament
        If cards.Contains(clsCard.CardNo.Tournament) Then
            ' The Prize pile gets a fresh list of the five prizes each game.
            hasTournament = True
            _supply(clsSupplyData.SupplyIndex.Prize) = New clsSupplyData(clsCard.CardNo.Prize, GetInitSupplyCount(clsCard.CardNo.Prize))

            _supplyPrize = New List(Of clsCard.CardNo)
            _supplyPrize.Add(clsCard.CardNo.BagOfGold)
            _supplyPrize.Add(clsCard.CardNo.Diadem)
            _supplyPrize.Add(clsCard.CardNo.Followers)
            _supplyPrize.Add(clsCard.CardNo.Princess)
            _supplyPrize.Add(clsCard.CardNo.TrustySteed)
        End If

        ' A Potion pile is added if any board card, bane included, has a potion cost.
        If cards.Exists(AddressOf HasPotionCost) Then
            _supply(clsSupplyData.SupplyIndex.Potion) = New clsSupplyData(clsCard.CardNo.Potion, GetInitSupplyCount(clsCard.CardNo.Potion))
        End If

        ' Any looter on the board adds a Ruins pile. Fifty cards, ten of each of five kinds, are
        ' reordered by random keys, and the first GetInitSupplyCount(Ruins) of them are stacked.
        If cards.Exists(AddressOf IsLooterNo) = True Then
            '■特殊-Ruins
            _supply(clsSupplyData.SupplyIndex.Ruins) = New clsSupplyData(clsCard.CardNo.Ruins, 50)

            Dim sortKeys() As Double

            Dim RuinsCards(49) As clsCard.CardNo
            For i = 0 To 9
                RuinsCards(i + 0) = clsCard.CardNo.AbandonedMine
                RuinsCards(i + 10) = clsCard.CardNo.RuinedLibrary
                RuinsCards(i + 20) = clsCard.CardNo.RuinedMarket
                RuinsCards(i + 30) = clsCard.CardNo.RuinedVillage
                RuinsCards(i + 40) = clsCard.CardNo.Survivors

            Next
            sortKeys = MakeRandomArray(RuinsCards.Count)
            Array.Sort(sortKeys, RuinsCards)

            For i = 1 To GetInitSupplyCount(clsCard.CardNo.Ruins)
                _supply(clsSupplyData.SupplyIndex.Ruins).AddRuinsCard(RuinsCards(i - 1))
            Next
        End If
        ' Extra piles start right after the fixed slot 23, and extraSlot ends one past the last one
        ' used.
        extraSlot = 24 '増加します
        ' Each extra pile takes the next free slot from 24, so up to four extra piles occupy 24-27
        ' in this order, with no gaps.
        If cards.Contains(clsCard.CardNo.Hermit) Then
            _supply(extraSlot) = New clsSupplyData(clsCard.CardNo.Supply_Madman, GetInitSupplyCount(clsCard.CardNo.Supply_Madman))
            extraSlot += 1
        End If
        If cards.Contains(clsCard.CardNo.Urchin) Then
            _supply(extraSlot) = New clsSupplyData(clsCard.CardNo.Supply_Mercenary, GetInitSupplyCount(clsCard.CardNo.Supply_Mercenary))
            extraSlot += 1
        End If
        If cards.Contains(clsCard.CardNo.Pillage) OrElse cards.Contains(clsCard.CardNo.BanditCamp) OrElse cards.Contains(clsCard.CardNo.Marauder) Then
            _supply(extraSlot) = New clsSupplyData(clsCard.CardNo.Supply_Spoils, GetInitSupplyCount(clsCard.CardNo.Supply_Spoils))
            extraSlot += 1
        End If
        If cards.Contains(clsCard.CardNo.EnterPrise_Barracks) Then
            _supply(extraSlot) = New clsSupplyData(clsCard.CardNo.Supply_Conscripts, GetInitSupplyCount(clsCard.CardNo.Supply_Conscripts))
            extraSlot += 1
        End If

        If hasBlackMarket = True Then
            ' The black-market pile's count is the number of cards left in _supplyBlackMarket
            ' after all rebuilds.
            _supply(clsSupplyData.SupplyIndex.BlackMarket) = New clsSupplyData(clsCard.CardNo.BlackMarketDeck, _supplyBlackMarket.Count)
        End If
        ' Trims the array to slots 0 to extraSlot-1. Slots 0 to 23 are fixed, so with no extra piles
        ' extraSlot stays 24 and 24 slots remain.
        ReDim Preserve _supply(extraSlot - 1)

        '■Knightsはシャッフルした騎士を積む
        For i = 7 To 16
            ' A Knights pile is stacked with the ten named knights in an order from random keys.
            If _supply(i).Card.No = clsCard.CardNo.Knights Then
                Dim knights() As clsCard.CardNo = {clsCard.CardNo.DameAnna, clsCard.CardNo.DameJosephine, clsCard.CardNo.DameMolly, clsCard.CardNo.DameNatalie, clsCard.CardNo.DameSylvia, clsCard.CardNo.SirBailey, clsCard.CardNo.SirDestry, clsCard.CardNo.SirMartin, clsCard.CardNo.SirMichael, clsCard.CardNo.SirVander}

                Dim sortKeys() As Double
                sortKeys = MakeRandomArray(knights.Count)
                Array.Sort(sortKeys, knights)

                For Each knight As clsCard.CardNo In knights
                    _supply(i).AddRuinsCard(knight)
                Next
            End If
        Next
        '■Kingdom10種をソート
        Array.Sort(_supply, 7, 10)

        If cards.Contains(clsCard.CardNo.TradeRoute) Then
            For Each s As clsSupplyData In _supply
                If s Is Nothing Then Continue For
                If clsCard.IsType(s.Card.No, clsCard.CardType.Victory) Then s.IsTRToken = True
            Next
            ' Victory piles get the Trade Route token flag, and _CntTRToken moves from -1 to 0,
            ' marking Trade Route as in use.
            _CntTRToken = 0
        End If

        ' Baker gives every player one coin token before play starts.
        If cards.Contains(clsCard.CardNo.Baker) Then
            For Each p As clsPlayerData In _player
                p(clsPlayerData.TokenType.Coin) = 1
            Next
        End If
        ' Supply card numbers and counts are sent only after sorting, so clients see the kingdom
        ' in sorted order.
        SendSupplyNo(-1)
        SendSupplyCount(-1)

        For i = 7 To 16
            _supplyPrev(i - 7) = _supply(i).No
        Next

        ' Slot 10 records the bane, slot 11 Colony or None, and slot 12 Hovel or None, standing
        ' for shelters.
        _supplyPrev(10) = If(_supply(clsSupplyData.SupplyIndex.Bane) Is Nothing, clsCard.CardNo.None, _supply(clsSupplyData.SupplyIndex.Bane).No)
        _supplyPrev(11) = If(_supply(clsSupplyData.SupplyIndex.Colony) Is Nothing, clsCard.CardNo.None, clsCard.CardNo.Colony)
        _supplyPrev(12) = If(_isUseShelter = False, clsCard.CardNo.None, clsCard.CardNo.Hovel)

        If hasTournament = True Then
            SendPrizeSupply(-1)
        End If
        If hasBlackMarket = True Then
            SendBMSupply(-1)
        End If
    End Sub

End Class
