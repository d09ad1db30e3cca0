' Covers game setup and the turn cycle of the game: supply pile sizes, the black market list,
' start-of-game validation, reset, and the start-of-turn, action, treasure and buy phases. Each
' interactive phase sends a prompt with SendDataSelect, then spins on _return.GetReturn until an
' answer arrives, and loops until it runs out of resources or the player cancels. The phases share
' the counters _CntAction, _CntBuy, _CntCoinPlus, _CntCoinMinus and _CntPotion, which
' PhaseStartTurn resets from the player's Next values and the later phases consume. PhaseTreasure
' can leave a reserved supply index in _nextBuyCard, and PhaseBuy uses it as its first purchase
' instead of prompting.
Option Explicit On

Partial Public Class clsGame

#Region "メンバー変数"

#End Region

#Region "ゲームの準備"
    ''' <summary>
    ''' サプライに置くカード枚数を返す
    ''' </summary>
    ''' <param name="no">カードNo</param>
    <DebuggerHidden()>
    Private Function GetInitSupplyCount(ByVal no As clsCard.CardNo) As Integer
        ' A one-player game is sized as if four players were present. For example, 1 player gives
        ' cnt = 4 and 30 Curses; 3 players give cnt = 3 and 20 Curses.
        Dim cnt As Integer = If(_player.Count = 1, 4, _player.Count)

        ' Explicit card numbers are matched first. Anything not listed falls through to the
        ' Victory, Rats and default rules below.
        Select Case no
            Case clsCard.CardNo.Prize
                Return 5
            Case clsCard.CardNo.Copper
                ' Copper shrinks by 7 per player, so 2 players leave 46 and 4 players leave 32.
                Return 60 - (_player.Count * 7)
            Case clsCard.CardNo.Silver
                Return (5 * 8)
            Case clsCard.CardNo.Gold
                Return (5 * 6)
            Case clsCard.CardNo.Potion
                Return (4 * 4)
            Case clsCard.CardNo.Platinum
                Return (2 * 6)
            Case clsCard.CardNo.Curse
                Return ((cnt - 1) * 10)
            Case clsCard.CardNo.Ruins
                Return ((cnt - 1) * 10)
            Case clsCard.CardNo.Supply_Madman
                Return 10
            Case clsCard.CardNo.Supply_Mercenary
                Return 10
            Case clsCard.CardNo.Supply_Spoils
                Return 15
            Case clsCard.CardNo.Supply_Conscripts
                Return 10
        End Select
        ' Every Victory card not matched above gets 8 with exactly two players and 12 otherwise,
        ' including single-player games.
        If clsCard.IsType(no, clsCard.CardType.Victory) Then
            If _player.Count = 2 Then
                Return 8
            Else
                Return 12
            End If
        End If
        If no = clsCard.CardNo.Rats Then
            Return 20
        End If
        ' Every other card, including kingdom cards, gets a pile of 10.
        Return 10
    End Function
    ''' <summary>
    ''' 暗黒市場のカード一覧作成
    ''' </summary>
    ''' <param name="use">除外するカード</param>
    Private Sub MakeBlackMarketSupply(ByVal nos() As clsCard.CardNo, ByVal use As List(Of clsCard.CardNo), ByVal isPotion As Boolean)
        ' Walks nos in the given order, so the caller decides which cards win the 15 slots. The
        ' caller's use list is grown as cards are taken, which also stops a card that appears
        ' twice in nos from being added twice.
        For i As Integer = 0 To nos.Count - 1
            If _supplyIgnore.Contains(nos(i)) Then
                Continue For
            End If
            If use.Contains(nos(i)) Then
                Continue For
            End If
            ' Potion-costing cards are accepted only when isPotion is set; otherwise any card
            ' whose Potion cost is above zero is skipped.
            If isPotion Then
                '指定カードの時ポーション付きも含む
            ElseIf clsCard.Potion(nos(i)) > 0 Then
                Continue For
            End If
            If nos(i) = clsCard.CardNo.Knights Then
                Dim knights() As clsCard.CardNo = {clsCard.CardNo.DameAnna, clsCard.CardNo.DameJosephine, clsCard.CardNo.DameMolly, clsCard.CardNo.DameNatalie, clsCard.CardNo.DameSylvia, clsCard.CardNo.SirBailey, clsCard.CardNo.SirDestry, clsCard.CardNo.SirMartin, clsCard.CardNo.SirMichael, clsCard.CardNo.SirVander}
                ' Array.Sort reorders knights by the random keys, so knights(0) is a uniformly
                ' random knight. That one knight stands in for the Knights entry.
                Dim ran() As Double = MakeRandomArray(knights.Count)
                Array.Sort(ran, knights)
                _supplyBlackMarket.Add(knights(0))
                knights = Nothing
                ran = Nothing
            Else
                _supplyBlackMarket.Add(nos(i))
            End If
            ' The list is capped at 15 entries; the check runs after each add.
            If _supplyBlackMarket.Count >= 15 Then
                Exit For
            End If
            use.Add(nos(i))
        Next

        'ソートした配列の作成
        Dim sortedNos As New List(Of clsCard.CardNo)
        sortedNos.AddRange(_supplyBlackMarket)
        sortedNos.Sort()
        ' VB array bounds make fields one longer than the list. Slot 0 holds the message tag and
        ' slots 1..n hold the sorted card numbers as integers. For example, cards 12 and 3 are
        ' joined as tag, 3, 12 separated by tabs.
        Dim fields(sortedNos.Count) As String
        For i As Integer = 0 To sortedNos.Count - 1
            fields(i + 1) = CInt(sortedNos(i)).ToString
        Next
        fields(0) = "MEFSPBM"
        _bmList = Join(fields, vbTab)

        sortedNos.Clear()
        sortedNos = Nothing
    End Sub

#Region "ゲーム開始OK確認 IsGameStart"
    ''' <summary>
    ''' カードセット別最低・最大使用数を満たしているかを確認
    ''' </summary>
    ''' <returns>Trueならゲームスタートを許可</returns>
    Private Function IsStartOK(ByVal cl As ClientHandler) As Boolean
        ' Starts from every kingdom card, with the fan flag passed through, and removes the
        ' ignored cards. The remaining list is the pool that every count below is measured
        ' against.
        Dim list As List(Of clsCard.CardNo) = clsCard.GetAllKingdomNo(_isUseFan).ToList
        Dim msg As String = "MEGCHAT" & vbTab & "●ゲームを開始できません （"

        ' Each failed check sends a chat line addressed with the requesting client's handle and
        ' stops at the first failure.
        If _supplyUse.Count > 10 Then
            SendData(msg & "指定カード数が10種類より多く選択されています）", cl.ClientHandle, -1)
            Return False
        End If
        For Each no As clsCard.CardNo In _supplyIgnore
            list.Remove(no)
        Next
        '除外したカード数が多くて選択できるカードが10種類に足りない
        If list.Count < 10 Then
            SendData(msg & "除外カード数が多すぎて使用可能カード数が足りません）", cl.ClientHandle, -1)
            Return False
        End If
        Dim total_min As Integer = 0
        Dim CntNonSelect As Integer = 0
        ' Iterates card-set enum values from 2 to the last one, casting each index to CardSets.
        ' This relies on the enum values being contiguous, and _supplyMin and _supplyMax are
        ' indexed by the same integer.
        For sets As Integer = 2 To [Enum].GetValues(GetType(clsCard.CardSets)).Length - 1
            Dim selectedSets As clsCard.CardSets = CType(sets, clsCard.CardSets)
            total_min += _supplyMin(sets)

            '選択したカードセットで除外されていないカード
            Dim notIgnoreSetsCnt As Integer = list.FindAll(Function(no)
                                                               Return clsCard.Sets(no) = selectedSets
                                                           End Function).Count
            ' CntNonSelect adds up how many cards each set can really contribute: the smaller of
            ' the available count and the set's maximum. For example, max 3 with 4 available adds
            ' 3, and max 5 with 2 available adds 2.
            If notIgnoreSetsCnt < _supplyMax(sets) Then
                '除外されているカードはあと何枚選択できる？
                CntNonSelect += notIgnoreSetsCnt
            Else
                CntNonSelect += _supplyMax(sets)
            End If

            '選択したカードセットで除外されていないカードが少ない
            Dim setMinCnt As Integer = list.FindAll(Function(no)
                                                        Return clsCard.Sets(no) = selectedSets
                                                    End Function).Count
            ' Fails when a set's minimum cannot be met because too many of its cards are excluded.
            If setMinCnt < _supplyMin(sets) Then
                SendData(msg & clsCard.SetsName(selectedSets) & "の除外カード数が多すぎて" & clsCard.SetsName(selectedSets) & "の最低使用種類数に足りません）", cl.ClientHandle, -1)
                Return False
            End If

            '選択したカードセットで指定したカードの数
            Dim selectSetsCnt As Integer = _supplyUse.FindAll(Function(no)
                                                                  Return clsCard.Sets(no) = selectedSets
                                                              End Function).Count
            ' Fails when more cards of one set were explicitly chosen than that set's maximum
            ' allows.
            If selectSetsCnt > _supplyMax(sets) Then
                SendData(msg & clsCard.SetsName(selectedSets) & "の指定カード数が多すぎて" & clsCard.SetsName(selectedSets) & "の最大使用種類数超えています）", cl.ClientHandle, -1)
                Return False
            End If
        Next
        '各カードセットの最低使用枚数の合計が最大使用可能数を上回っている
        If total_min > 10 Then
            SendData(msg & "各セットの最低使用種類合計が10種類を超えています）", cl.ClientHandle, -1)
            Return False
        End If
        '現在開始可能な状態で「１１種類以上使える」かどうか
        '１１種類以上使える→ゲームに使える除外していないカードがある場合
        If CntNonSelect < 10 Then
            SendData(msg & "各セットの最多使用種類合計が10種類に足りていません）", cl.ClientHandle, -1)
            Return False
        End If

        '魔女娘を選択した場合
        If list.Contains(clsCard.CardNo.YoungWitch) Then
            'まず、11種以上使用可能か
            If list.Count < 11 Then
                SendData(msg & "除外カード数が多すぎて使用可能カード数が足りません）", cl.ClientHandle, -1)
                Return False
            End If
            '使用可能な３コスト以下の災いはいるか
            If Not list.Exists(Function(no)
                                   Return IsCostUnder4NoPotion(no)
                               End Function) Then
                SendData(msg & "魔女娘選択時の災いカード（コスト３以下）がありません）", cl.ClientHandle, -1)
                Return False
            End If
            '最多使用カードは11種類以上可能か
            If CntNonSelect < 11 Then
                SendData(msg & "各セットの最多使用種類合計が11種類に足りていません）", cl.ClientHandle, -1)
                Return False
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' ゲームを開始できるかを確認
    ''' </summary>
    Private Function IsGameStart() As Boolean
        ' Empty seats are ignored, so a table with no seated players counts as ready.
        For i As Integer = 0 To _sitDown.Count - 1
            If _sitDown(i) Is Nothing Then
                Continue For
            End If
            If Not _sitDown(i).IsGameOK Then
                Return False
            End If
        Next
        Return True
    End Function
#End Region

#Region "リセット"
    ''' <summary>
    ''' 全員のリセット確認
    ''' </summary>
    Private Function IsReset() As Boolean
        ' Outside the Start phase only the players in the game are polled. In the Start phase,
        ' occupied seats are polled instead, and seats with an empty name are ignored. With nobody
        ' to poll the result is True.
        If _gamePhase <> GamePhase.Start Then
            Return Not _player.Exists(Function(p)
                                          Return Not p.IsResetOK
                                      End Function)

        Else
            For i As Integer = 0 To _sitDown.Count - 1
                If _sitDown(i) Is Nothing Then
                    Continue For
                End If
                If String.IsNullOrEmpty(_sitDown(i).Name) Then
                    Continue For
                End If
                If Not _sitDown(i).IsResetOK Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    Private Sub ResetGame()
        ' Only a running game thread is stopped and announced. Resetting an idle table skips the
        ' chat message.
        If _threadGame IsNot Nothing Then
            _threadGame.Abort()
            _threadGame = Nothing
            SendData("MEGCHAT" & vbTab & "●ゲームがリセットされました", -1, -1)
        End If

        _gamePhase = GamePhase.Start

        For Each p As clsPlayerData In _player
            p.Dispose()
        Next
        _player.Clear()
        ' Seats are disposed and then replaced by a fresh four-element array (indices 0 to 3), so
        ' all seating is lost.
        For i As Integer = 0 To _sitDown.Count - 1
            If _sitDown(i) Is Nothing Then
                Continue For
            End If
            _sitDown(i).Dispose()
        Next
        _sitDown = Nothing
        ReDim _sitDown(3)
        If _supplyBlackMarket IsNot Nothing Then
            _supplyBlackMarket.Clear()
        End If
        If _supplyBlackMarketNow IsNot Nothing Then
            _supplyBlackMarketNow.Clear()
        End If
        If _supplyPrize IsNot Nothing Then
            _supplyPrize.Clear()
        End If


        ' The reset phase, player list and index are broadcast to every client before the
        ' server-side card state is cleared.
        SendGamePhase(-1)
        SendPlayerList(-1)
        '現在のプレイヤーを送る
        SendData("MEGTESE", -1, -1)
        SendData("MEGINDX" & vbTab & "-1", -1, -1)
        _trash.Clear()
        _bmList = String.Empty
        ' Clears card-wide state that persists across games on clsCard, namely the not-buyable
        ' marks and every cost reduction, so the next game does not inherit them.
        clsCard.ClearNotBuy()
        _possessionCL = IntPtr.Zero
        clsCard.ClearDecreaseCostAll()

        ' Each pile is disposed and its slot nulled before the array itself is dropped. After
        ' this, _supply is Nothing until setup runs again.
        If _supply IsNot Nothing Then
            For i As Integer = 0 To _supply.Count - 1
                If _supply(i) Is Nothing Then
                    Continue For
                End If
                _supply(i).Dispose()
                _supply(i) = Nothing
            Next
        End If
        _supply = Nothing
    End Sub
#End Region

#End Region

#Region "フェーズ"
    ''' <summary>
    ''' 乱数の配列を作成
    ''' </summary>
    ''' <param name="count">配列要素数</param>
    Private Function MakeRandomArray(ByVal count As Integer) As Double()
        ' Returns count values in [0, 1) from the shared _rnd. A count of 0 gives an empty array,
        ' because the upper bound is -1.
        Dim ar(count - 1) As Double
        For i As Integer = 0 To count - 1
            ar(i) = _rnd.NextDouble
        Next
        Return ar
    End Function

#Region "ターン開始フェーズ"
    ''' <summary>
    ''' ターン開始フェーズ
    ''' </summary>
    Private Sub PhaseStartTurn()
        ' The current player is _player(_turn). Every step below works on that one player.
        Dim pl As clsPlayerData = _player(_turn)
        SendSound(clsSound.SoundType.Turn, pl.ClientHandleSelect)

        'ターン開始時に行うカードの効果を処理
        For Each c As clsCard In pl.Plays
            ' Cards already in play that have a TurnStartInPlay effect resolve it before the
            ' counters are reset. Any bonus they record only reaches this turn if it is read
            ' below.
            If c(clsCard.ActionType.TurnStartInPlay) Then
                PlayCard(_turn, c, clsCard.ActionType.TurnStartInPlay, False, False, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
            End If
        Next

        'アクション数・購入権数・財宝数を増やす
        _CntAction = 1 + pl.NextAction
        _CntBuy = 1 + pl.NextBuy
        _CntCoinPlus = 0 + pl.NextCoin
        _CntCoinMinus = 0
        _CntPotion = 0

        'アクションを使用したカウントを初期化
        pl.UseActionCnt = 0

        'ドロー
        If pl.NextDraw > 0 Then
            pl.DrawToHands(pl.NextDraw)
        End If

        pl.ClearNext()
        pl.ClearBackInsteadDisCount()

        'プレイ中のカードを表示
        Dim sendStr As String = "MEGPLAD"
        For Each c As clsCard In pl.Plays
            ' Each card in play has its BackInsteadDisIndex reset and is added to _playView. The
            ' combined message goes out only if _playView holds anything, which can include cards
            ' added earlier.
            c.BackInsteadDisIndex = 0
            sendStr &= vbTab & c.GetSendStr
            _playView.Add(c)
        Next
        If _playView.Count > 0 Then
            SendData(sendStr, -1, -1)
        End If

        pl.DurationCards.Clear()
        pl.SendDurationCard(-1)

        '通常のターンである
        If pl.NowTurnType = clsPlayerData.TurnType.Normal Then
            ' Only normal turns advance the player's turn count, so other turn types do not.
            pl.Turn += 1
        End If

        ' Each set-aside entry creates Count new card instances in the hand. The whole aside list
        ' is cleared and re-sent afterwards.
        If pl.AsideCards.Count > 0 Then
            For Each aside As clsCardCount In pl.AsideCards
                For i As Integer = 0 To aside.Count - 1
                    Dim c As New clsCard(aside.No)
                    pl.AddHands(c)
                    ' A set-aside card is still put into the hand, but an OnlyPlayer entry skips
                    ' its FromAside effect.
                    If aside.OnlyPlayer Then
                        Continue For
                    End If
                    'カードの効果処理
                    PlayCard(_turn, c, clsCard.ActionType.FromAside, False, False, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
                Next
            Next
            pl.AsideCards.Clear()
            pl.SendAsideCard(-1)
        End If

        pl.ClearBuy()

        pl.SendPlayerInfo(-1)
        pl = Nothing

        SendPlayerList(-1)
        SendGameInfo(-1)
    End Sub
#End Region

#Region "アクションフェーズ"
    ''' <summary>
    ''' アクションフェーズ
    ''' </summary>
    Private Sub PhaseAction()
        _phase = TurnPhase.PlayAction
        Do
            Dim pl As clsPlayerData = _player(_turn)
            ' The loop ends on zero actions, on a hand with no playable Action card, or on cancel.
            ' An index of -2 just re-prompts.
            If _CntAction = 0 Then
                Exit Do
            End If

            Dim list As List(Of Integer) = GetIndexCanPlay(_player(_turn).Hands, clsCard.ActionType.Action)
            If list.Count = 0 Then
                Exit Do
            End If

            SendDataSelect("使用するアクションカードを選択してください", "使用するアクションカードを選択中", "終了", SelectPlace.Hands, _turn, False, False)

            Dim index As Integer
            ' This is a busy-wait: it polls GetReturn without pausing until the client answers.
            Do
            Loop Until _return.GetReturn(index, 0)

            Select Case index
                Case -2
                    '何も選択していない（要求自体をキャンセルした）
                Case -1
                    'キャンセルを選択した
                    SendSound(clsSound.SoundType._Next, -1)
                    Exit Do
                Case Else
                    '選択したカードを使う
                    If index >= 0 AndAlso pl.Hands.Count > index Then
                        If pl.Hands(index)(clsCard.ActionType.Action) Then
                            ' The action is spent and the card leaves the hand before PlayCard
                            ' runs, so effects that inspect the hand or action count see the
                            ' updated state.
                            _CntAction -= 1
                            SendGameInfo(-1)
                            Dim c As clsCard = pl.Hands(index)
                            pl.RemoveHands(c)
                            PlayCard(_turn, c, clsCard.ActionType.Action, False, False, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
                        End If
                    End If
            End Select
            pl = Nothing
        Loop
    End Sub
#End Region

#Region "財宝フェーズ"
    ''' <summary>
    ''' 財宝フェーズ
    ''' </summary>
    Private Sub PhaseTreasure()
        _nextBuyCard = 0
        Dim p As New clsCard(clsCard.CardNo.Peddler)

        '過剰支払いをする
        clsCard.SetDecreaseCost(_player(_turn).Plays.FindAll(AddressOf IsActionCard).Count * 2, 0, clsCard.CardType.System, TurnPhase.PlayTreasure, clsCard.CardNo.Peddler, p)

        _phase = TurnPhase.PlayTreasure
        Do
            Dim pl As clsPlayerData = _player(_turn)

            ' A player holding coin tokens is always prompted, even with no treasures in hand, so
            ' the tokens can still be spent.
            If pl(clsPlayerData.TokenType.Coin) <= 0 Then
                Dim list As List(Of Integer) = GetIndexCanPlay(pl.Hands, clsCard.ActionType.Treasure)
                If list.Count = 0 Then
                    Exit Do
                End If
            End If

            SendDataSelect("使用する財宝カードを選択してください", "使用する財宝カードを選択中", "終了", SelectPlace.Hands, _turn, True, True)

            Dim indexs As New List(Of Integer)
            Dim CommandKind As Integer = 0
            Do
            Loop Until _return.GetReturn(indexs, CommandKind)

            Select Case CommandKind
                ' Here indexs(0) is the number of tokens to spend. It must be between 1 and the
                ' number held; otherwise nothing changes and the prompt repeats.
                Case 7  'コイントークンを使用する
                    If indexs(0) > 0 AndAlso indexs(0) <= pl(clsPlayerData.TokenType.Coin) Then
                        pl(clsPlayerData.TokenType.Coin) -= indexs(0)
                        pl.SendPlayerInfo(-1)
                        _CntCoinPlus += indexs(0)
                        SendGameInfo(-1)
                        SendSound(clsSound.SoundType.TradeCoin, -1)
                    End If
                    Continue Do
                Case 3  '購入予約選択
                    ' Reserving a purchase ends the treasure phase at once. Index 0 cannot be told
                    ' apart from "nothing reserved", because PhaseBuy treats 0 as empty.
                    If indexs(0) >= 0 AndAlso indexs(0) < _supply.Count AndAlso IsCanBuy(_supply(indexs(0)), "") Then
                        _nextBuyCard = indexs(0)
                        Exit Do
                    Else
                        Continue Do
                    End If
            End Select

            Select Case indexs(0)
                ' With -2 as the first entry, the other entries are compared with card numbers
                ' (CInt(c.No)), not hand positions. So every treasure in hand whose card number
                ' was sent is played.
                Case -2    'アクションカード以外が複数選択された
                    '全て使用する
                    Dim interruptPending As Boolean = False
                    ' Each pass scans the hand from the start. Matching treasures are queued and
                    ' moved into Plays until one with IsTreasureInterrupt is found; the scan stops
                    ' there, and the cards queued so far are played as a batch.
                    Do
                        Dim playSelect As New List(Of Integer)
                        Dim sendStr As String = "MEGPLAD"
                        Dim usePos As String = "MEGHNRM" & vbTab
                        For i As Integer = 0 To pl.Hands.Count - 1
                            Dim c As clsCard = pl.Hands(i)
                            If c(clsCard.ActionType.Treasure) Then
                                If indexs.Contains(CInt(c.No)) Then
                                    ' By the pass after an interrupt, every matching treasure
                                    ' ahead of the interrupting card has already been removed. The
                                    ' first match is therefore that card, and it is played on its
                                    ' own through the normal path before the scan restarts.
                                    If interruptPending Then
                                        pl.RemoveHands(c)
                                        PlayCard(_turn, c, clsCard.ActionType.Treasure, False, False, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
                                        pl.SendPlayerInfo(-1)
                                        SendGameInfo(-1)
                                        interruptPending = False
                                        Continue Do
                                    Else
                                        '手札から使用するとプレイ中カードが増えてしまう為
                                        If IsTreasureInterrupt(c.No) Then
                                            '中断する相手である
                                            interruptPending = True
                                            Exit For
                                        End If

                                        playSelect.Add(i)
                                        c.ClearFlg()
                                        sendStr &= vbTab & c.GetSendStr
                                        pl.Plays.Add(c)
                                    End If
                                End If
                            End If
                        Next

                        ' The loop ends only when a pass queues nothing and no interrupting card
                        ' is waiting.
                        If playSelect.Count = 0 AndAlso interruptPending = False Then
                            Exit Do
                        End If
                        If playSelect.Count > 0 Then
                            '手札にあるカードを使用する時
                            'プレイ中カードに異動
                            For i As Integer = 0 To playSelect.Count - 1
                                ' playSelect holds ascending original positions, and each RemoveAt
                                ' shifts later cards down by one, hence the minus i. For example,
                                ' positions 1, 3 and 4 are removed at 1, 2 and 2. usePos still
                                ' reports the original positions, "1,3,4".
                                Dim c As clsCard = pl.Hands(playSelect(i) - i)
                                _playView.Add(c)
                                ' Batched cards were added to Plays during the scan, and PlayCard
                                ' is called with its fifth argument True. The single-card paths
                                ' pass False after removing the card from the hand.
                                PlayCard(_turn, c, clsCard.ActionType.Treasure, False, True, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
                                pl.Hands.RemoveAt(playSelect(i) - i)
                                usePos &= If(i > 0, ",", "") & playSelect(i).ToString
                            Next

                            SendData(sendStr, -1, -1)
                            '手札カードの使用位置情報を送る
                            _player(_turn).SendDataSitei(usePos, True)
                            '財宝数・プレイヤー情報をおくる
                            _player(_turn).SendPlayerInfo(-1)
                            SendGameInfo(-1)
                            SendSound(clsSound.SoundType.Coin, -1)
                        End If
                        playSelect.Clear()
                    Loop
                Case -1
                    'キャンセルを選択した
                    SendSound(clsSound.SoundType._Next, -1)
                    Exit Do
                Case Else
                    ' A single selection is checked against the current hand and must still be a
                    ' Treasure; otherwise the prompt repeats.
                    If indexs(0) >= 0 AndAlso pl.Hands.Count > indexs(0) Then
                        If pl.Hands(indexs(0))(clsCard.ActionType.Treasure) Then
                            Dim c As clsCard = pl.Hands(indexs(0))
                            pl.RemoveHands(c)
                            PlayCard(_turn, c, clsCard.ActionType.Treasure, False, False, Nothing, GainPosition.Trash, "", False, True, False, Nothing)
                            pl.SendPlayerInfo(-1)
                            SendGameInfo(-1)
                        End If
                    End If
            End Select
            pl = Nothing
        Loop

        '過剰支払いを元に戻す
        clsCard.ClearDecreaseCost(p)
    End Sub
#End Region

#Region "購入フェーズ"
    ''' <summary>
    ''' 購入フェーズ
    ''' </summary>
    Private Sub PhaseBuy()
        Dim p As New clsCard(clsCard.CardNo.Peddler)
        Dim errMsg As String = String.Empty

        _phase = TurnPhase.Buy

        Dim pl As clsPlayerData = _player(_turn)
        '過剰支払いをする
        clsCard.SetDecreaseCost(_player(_turn).Plays.FindAll(AddressOf IsActionCard).Count * 2, 0, clsCard.CardType.System, TurnPhase.Buy, clsCard.CardNo.Peddler, p)

        Do
            Dim ret As Integer
            ' A reservation from PhaseTreasure skips both the buy-count check and the prompt, and
            ' is cleared so it is used only once.
            If _nextBuyCard = 0 Then
                If _CntBuy = 0 Then
                    Exit Do
                End If
                SendDataSelect("購入するカードを選択してください", "購入するカードを選択中", "終了", SelectPlace.Supply, _turn, False, False)
                ' errMsg is the variable passed to the previous IsCanBuy call. It is shown with
                ' the next prompt.
                SendErrPrompt(errMsg, _turn)
                Do
                Loop Until _return.GetReturn(ret, 0)
            Else
                ret = _nextBuyCard
                _nextBuyCard = 0
            End If

            Select Case ret
                Case -2
                    '何も選択していない（要求自体をキャンセルした）
                Case -1
                    'キャンセルを選択した
                    SendSound(clsSound.SoundType._Next, -1)
                    Exit Do
                Case Else
                    '購入が可能な場合
                    If ret >= 0 AndAlso ret < _supply.Count AndAlso IsCanBuy(_supply(ret), errMsg) Then
                        _CntBuy -= 1
                        ' When coins fall short, the shortfall is taken from coin tokens and all
                        ' counted coins are removed. For example, with cost 5 and CoinCount 3, 2
                        ' tokens are spent and _CntCoinPlus drops by 3.
                        If CoinCount < _supply(ret).Coin Then
                            pl(clsPlayerData.TokenType.Coin) -= _supply(ret).Coin - CoinCount
                            _CntCoinPlus -= CoinCount

                            pl.SendPlayerInfo(-1)
                        Else
                            _CntCoinPlus -= _supply(ret).Coin
                        End If
                        _CntPotion -= _supply(ret).Potion
                        SendGameInfo(-1)

                        ' A new card instance is created from the pile's number. Buy effects,
                        ' embargo tokens and the buy record all apply before GainCard puts the
                        ' card in the discard pile.
                        Dim c As New clsCard(_supply(ret).No)

                        PlayBuyAction(_turn, c, _supply(ret).EmbargoToken)
                        pl.AddBuy(c)

                        GainCard(_turn, c.No, GainPosition.Discard, Nothing, Nothing)
                    End If
            End Select
        Loop

        '過剰支払いを元に戻す
        clsCard.ClearDecreaseCost(p)
        p = Nothing
        pl = Nothing
    End Sub
#End Region

#End Region

End Class
