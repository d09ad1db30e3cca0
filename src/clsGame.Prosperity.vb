' Runs the special effects of one set of cards, choosing first by how the card is being used
' (played as an action, played as a treasure, bought, bought or gained while in play, or gained
' while in hand) and then by card number. Each effect changes the turn counters _CntAction,
' _CntBuy and _CntCoinPlus, the acting player's zones through the outer With block, and often
' other players' zones, then pushes the new state to clients through the Send* calls. Every player
' decision is requested with a Send* prompt and collected by an empty loop on _return.GetReturn
' until a reply in the accepted range arrives, so the thread blocks for the whole exchange. Some
' effects call PlayCard again and so re-enter this dispatch.
Option Strict On
Option Explicit On
Option Infer Off

Partial Public Class clsGame

    ''' <summary>繁栄のカード特殊効果</summary>
    Private Sub PlayCardProsperity(useIndex As Integer, playingCard As clsCard, type As clsCard.ActionType, viewCard As clsCard, targetCard As clsCard, gainPos As GainPosition)
        ' Inside this block, unqualified dotted members refer to the acting player; the nested
        ' With blocks below switch them to another player for the length of that block.
        With _player(useIndex)
            ' msg is set only when a selection is rejected and is then shown through SendErrPrompt
            ' when the same prompt is sent again after a GoTo.
            Dim msg As String = String.Empty

            Select Case type

                '以下、アクションカード
                Case clsCard.ActionType.Action
                    ' These locals are scoped to the Action case and shared by its branches, so
                    ' each branch sets whatever it reads (count, cards, members) before using it.
                    Dim i, j, index, cnt, count As Integer
                    Dim card, c1, c2 As clsCard
                    Dim cardNo As clsCard.CardNo
                    Dim cards As List(Of clsCard)
                    Dim discardCards As List(Of clsCard)
                    Dim members() As Integer
                    Dim first As Boolean

                    Select Case playingCard.No
                        ' The +1 coin and +1 victory token are granted even when the hand is empty
                        ' and nothing can be trashed.
                        Case clsCard.CardNo.Bishop 'ビショップ
                            '特殊効果
                            _CntCoinPlus += 1
                            .Token(clsPlayerData.TokenType.Victory) += 1
                            If .Hands.Count > 0 Then
                                SendGameInfo()
                                .SendPlayerInfo()
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                ' Trashing is mandatory here: the prompt has no cancel text and
                                ' the loop refuses any index below zero, so it waits until a real
                                ' hand slot comes back.
                                Do Until _return.GetReturn(index) AndAlso index >= 0 AndAlso index < .Hands.Count
                                Loop
                                c1 = .Hands(index)
                                .RemoveHands(c1)
                                TrashCard(useIndex, c1)
                                ' Integer division halves the trashed card's coin cost and rounds
                                ' down, so a card costing 5 gives 2 tokens and one costing 1 gives
                                ' none.
                                .Token(clsPlayerData.TokenType.Victory) += c1.Coin \ 2
                                .SendPlayerInfo()
                            End If
                            '対象プレイヤーは手札１枚を廃棄してもよい
                            members = GetAnotherIndex(useIndex)
                            ' Each other player in GetAnotherIndex order is flagged IsReaction
                            ' while deciding, and SendPlayerList publishes that flag before and
                            ' after; players with empty hands are skipped but still flagged and
                            ' unflagged.
                            For i = 0 To members.Count - 1
                                With _player(members(i))
                                    .IsReaction = True
                                    SendPlayerList()
                                    If .Hands.Count > 0 Then
                                        SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", SelectPlace.Hands, members(i))
                                        ' Only the upper bound is checked because a negative reply
                                        ' is the decline button; the following If treats it as
                                        ' "trash nothing".
                                        Do Until _return.GetReturn(index) AndAlso index < .Hands.Count
                                        Loop
                                        If index >= 0 Then
                                            c1 = .Hands(index)
                                            .RemoveHands(c1)
                                            TrashCard(members(i), c1)
                                        Else
                                            SendSound(clsSound.SoundType.Cancel)
                                        End If
                                    End If
                                    .IsReaction = False
                                End With
                            Next
                            SendPlayerList()

                        Case clsCard.CardNo.City 'シティ
                            ' count is the number of supply piles that IsEmptySupply accepts; the
                            ' draw and bonuses below step up at one and at two empty piles.
                            count = Array.FindAll(_supply, AddressOf IsEmptySupply).Count
                            '特殊効果
                            .DrawToHands(If(count > 0, 2, 1))
                            _CntAction += 2
                            If count > 1 Then
                                _CntBuy += 1
                                _CntCoinPlus += 1
                            End If

                        Case clsCard.CardNo.CountingHouse '勘定所
                            ' The player is offered a number from 0 to the Copper count found in
                            ' the discards, and that many Coppers move to the hand.
                            count = .Discards.FindAll(AddressOf IsCopper).Count
                            SendDataCount(playingCard, "手札に加える捨て札にある銅貨の枚数を選択してください", useIndex, _
                                          "捨て札の銅貨", clsCard.CardNo.Copper, "捨て札に " & count.ToString & " 枚あり", "", "枚を手札に加える", 0, count)
                            Do Until _return.GetReturn(i)
                            Loop
                            SendSound(clsSound.SoundType.Cancel)
                            ' The reply is clamped to the count so the Find below always succeeds;
                            ' a negative reply makes the For loop run zero times.
                            If i > count Then i = count
                            cards = New List(Of clsCard)
                            For j = 1 To i
                                ' Each pass takes the first Copper still in the discards, so the
                                ' chosen number of Coppers leaves the pile one by one.
                                card = .Discards.Find(AddressOf IsCopper)
                                .Discards.Remove(card)
                                cards.Add(card)
                            Next
                            ' AddHands is called once with the whole batch, and only when at least
                            ' one Copper moved.
                            If cards.Count > 0 Then .AddHands(cards)
                            cards.Clear()

                        Case clsCard.CardNo.Expand
                            '1枚廃棄するカードを選択し、それよりコインで3点高い場合、サプライからカードを獲得
                            If .Hands.Count > 0 Then
                                ' The trash is mandatory (no cancel text, index must be at least
                                ' zero); the gain cap is then the trashed card's coin cost plus 3
                                ' with the same potion cost, e.g. trashing a card costing 4 allows
                                ' up to 7.
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                Do Until _return.GetReturn(i) AndAlso i >= 0 AndAlso i < .Hands.Count
                                Loop
                                c1 = .Hands(i)
                                .RemoveHands(c1)
                                TrashCard(useIndex, c1)
                                ' The supply prompt is sent only when IsCanGainCost reports that
                                ' some card fits the cap, so no prompt appears when nothing can be
                                ' gained.
                                If IsCanGainCost(c1.Coin + 3, c1.Potion) = True Then
                                    cardNo = WaitSupplySelect(playingCard, useIndex, vbTab, , c1.Coin + 3, c1.Potion)
                                    GainCard(useIndex, cardNo)
                                End If
                            End If

                        Case clsCard.CardNo.Forge 'フォージ
                            '特殊効果
                            count = 0
                            ' cards collects everything trashed so the second TrashCard pass can
                            ' run after the player stops choosing.
                            cards = New List(Of clsCard)
                            Do While .Hands.Count > 0
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄終了", SelectPlace.Hands, useIndex)
                                ' A reply of -1 (the "finish" button) ends trashing; otherwise it
                                ' must name an existing hand slot.
                                Do Until _return.GetReturn(index) AndAlso index >= -1 AndAlso index < .Hands.Count
                                Loop
                                If index = -1 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                Else
                                    c1 = .Hands(index)
                                    .RemoveHands(c1)
                                    ' Each chosen card goes through TrashCard twice: here with the
                                    ' third optional argument True as it is picked, and again
                                    ' after the loop with the fourth set, so per-card trash
                                    ' handling happens in two phases.
                                    TrashCard(useIndex, c1, True)
                                    cards.Add(c1)
                                    ' count is the sum of coin costs only, with potions ignored;
                                    ' trashing cards costing 3 and 4 gives 7, and trashing nothing
                                    ' leaves 0.
                                    count += c1.Coin
                                End If
                            Loop
                            For Each c1 In cards : TrashCard(useIndex, c1, , True) : Next
                            cards.Clear()

                            If IsCanGainCost(count, 0, clsCard.CardType.System, clsCard.CardType.System, True) = True Then
                                ' The same total is passed as the cost for the supply choice; a
                                ' None reply gains nothing.
                                cardNo = WaitSupplySelect(playingCard, useIndex, vbTab, , count, , , , True)
                                If cardNo <> clsCard.CardNo.None Then GainCard(useIndex, cardNo)
                            End If

                        ' +1 buy and +2 coins are granted before the attack; the victory token for
                        ' buying while this is in play is handled in the BuyInPlay case below.
                        Case clsCard.CardNo.Goons 'ならず者
                            '特殊効果
                            _CntBuy += 1
                            _CntCoinPlus += 2
                            SendGameInfo()
                            '対象プレイヤーは手札が３枚になるまでカードを捨て札にする
                            members = GetAnotherIndex(useIndex)
                            For i = 0 To members.Count - 1
                                ' Players protected according to viewCard.IsGuard skip straight to
                                ' the NextMember label and are neither flagged nor asked.
                                If viewCard.IsGuard(members(i)) = True Then GoTo NextMember
                                With _player(members(i))
                                    If .Hands.Count > 3 Then
                                        .IsAttacked = True
                                        SendPlayerList()
                                        SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        cards = New List(Of clsCard)
                                        ' The player picks one card at a time until the hand is
                                        ' down to 3; the loop also accepts -1, which ends
                                        ' discarding early, and a player with 3 or fewer cards is
                                        ' never asked.
                                        Do
                                            SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, members(i), False, True, "")
                                            Do Until _return.GetReturn(index) AndAlso index >= -1 AndAlso index < .Hands.Count
                                            Loop
                                            If index = -1 Then Exit Do
                                            c1 = .Hands(index)
                                            .RemoveHands(c1)
                                            cards.Add(c1)
                                            SendDiscardAnime(members(i), c1.No)
                                        Loop While .Hands.Count > 3
                                        ' Chosen cards only leave the hand and show an animation
                                        ' during selection; they reach the discard pile together
                                        ' here once selection ends.
                                        For Each card In cards : DiscardCard(members(i), card) : Next
                                        .IsAttacked = False
                                    End If
                                End With
NextMember:
                            Next
                            SendPlayerList()

                        ' +1 card, +1 action, +1 buy and +2 coins, with no choices.
                        Case clsCard.CardNo.GrandMarket '大市場
                            '特殊効果
                            _CntAction += 1
                            _CntBuy += 1
                            _CntCoinPlus += 2
                            .DrawToHands()

                        Case clsCard.CardNo.KingsCourt '王の法廷
                            '効果開始
                            If .Hands.Exists(AddressOf IsActionCard) = True Then
LoopSelect:
                                SendDataSelect(playingCard, "使用するアクションカードを選択してください", "キャンセル", SelectPlace.Hands, useIndex)
                                SendErrPrompt(msg, useIndex)
                                Do Until _return.GetReturn(index) AndAlso index < .Hands.Count
                                Loop
                                If index < 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                Else
                                    c2 = .Hands(index)
                                    ' Picking a non-action card sets the error text and jumps back
                                    ' to resend the prompt with it.
                                    If c2.IsType(clsCard.CardType.Action) = False Then
                                        msg = "アクションカードを選択してください"
                                        GoTo LoopSelect
                                    Else
                                        .RemoveHands(c2)
                                        count = 0
                                        For j = 1 To 3
                                            ' The chosen card is played three times; the fourth
                                            ' argument is False only for the first play, marking
                                            ' the second and third as repeats.
                                            PlayCard(useIndex, c2, clsCard.ActionType.Action, j > 1)
                                            ' count counts the plays after which the card reported
                                            ' IsNotDurationEffect.
                                            If c2.IsNotDurationEffect = True Then
                                                count += 1
                                            End If
                                        Next
                                        ' The card keeps IsNotDurationEffect only if all three
                                        ' plays set it; two or fewer resets it.
                                        If count = 3 Then
                                            c2.IsNotDurationEffect = True
                                        Else
                                            c2.IsNotDurationEffect = False
                                        End If
                                        ' A Duration card with at most one such play marks this
                                        ' card IsMultiDuration, e.g. count 0 or 1 sets the flag
                                        ' and count 2 does not.
                                        If c2.IsType(clsCard.CardType.Duration) = True AndAlso count <= 1 Then
                                            playingCard.IsMultiDuration = True
                                        End If
                                    End If
                                End If
                            End If

                        Case clsCard.CardNo.Mint 'ミント
                            ' The chosen treasure is only revealed and stays in hand; a copy of
                            ' the same card number is gained, and a negative reply gains nothing.
                            If .Hands.Exists(AddressOf IsTreasureCard) = True Then
LoopSelect2:
                                SendDataSelect(playingCard, "公開する財宝カードを選択してください", "公開しない", SelectPlace.Hands, useIndex)
                                SendErrPrompt(msg, useIndex)
                                Do Until _return.GetReturn(index) AndAlso index < .Hands.Count
                                Loop
                                If index < 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                Else
                                    c1 = .Hands(index)
                                    ' A non-treasure pick sets the error text and jumps back to
                                    ' the prompt.
                                    If c1.IsType(clsCard.CardType.Treasure) = False Then
                                        msg = "財宝カードを選択してください"
                                        GoTo LoopSelect2
                                    Else
                                        '公開する演出
                                        SendRevealAnime(useIndex, c1.No)
                                        GainCard(useIndex, c1.No)
                                    End If
                                End If
                            End If

                        ' +2 coins and +1 victory token, with the token shown to the player at
                        ' once.
                        Case clsCard.CardNo.Monument 'モニュメント
                            '特殊効果
                            _CntCoinPlus += 2
                            .Token(clsPlayerData.TokenType.Victory) += 1
                            .SendPlayerInfo()

                        Case clsCard.CardNo.Mountebank 'ペテン師
                            _CntCoinPlus += 2
                            SendGameInfo()
                            '対象プレイヤーは「呪い」が手札にあれば、廃棄もしくは捨て札にするか選択できる
                            members = GetAnotherIndex(useIndex)
                            For i = 0 To members.Count - 1
                                If viewCard.IsGuard(members(i)) = True Then GoTo NextMember2
                                With _player(members(i))
                                    ' c1 is the first Curse in that player's hand, or Nothing when
                                    ' there is none, which matters for the discard choice below.
                                    c1 = .Hands.Find(AddressOf IsCurse)
                                    cnt = SendRevealSetting(members(i), clsCard.CardNo.Mountebank, clsCard.CardNo.Curse, c1)
                                    ' A negative result from SendRevealSetting means the player
                                    ' must be asked; any other result is used as the choice
                                    ' without a prompt.
                                    If cnt < 0 Then
                                        'キャンセル不可なので選択を求める
                                        .IsAttacked = True
                                        SendPlayerList()
                                        first = True
NextChoice:
                                        ' first keeps the turn sound to the opening prompt, so a
                                        ' repeat after the "no Curse" error stays silent.
                                        If first = True Then
                                            SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        End If

                                        first = False
                                        SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Curse) & "を捨て札にしますか？", members(i), members(i), 1, clsCard.Name(clsCard.CardNo.Curse) & "を捨てる？", {"捨てる", "捨てない"})
                                        SendErrPrompt(msg, members(i))
                                        Do Until _return.GetReturn(cnt)
                                        Loop
                                        Select Case cnt
                                            Case 0 '捨てる
                                                '呪いを持っていれば実行
                                                If c1 Is Nothing = True Then
                                                    msg = clsCard.Name(clsCard.CardNo.Curse) & "を持っていません"
                                                    GoTo NextChoice
                                                End If
                                            Case Else '拒否したらシフトキャンセル時の処理
                                                SendSound(clsSound.SoundType.Cancel)
                                                Exit Select
                                        End Select
                                        .IsAttacked = False
                                    End If

                                    ' Choice 0 discards the Curse from hand; any other value,
                                    ' including a decline, gains both a Curse and a Copper.
                                    If cnt = 0 Then
                                        '呪いを持っていれば捨て札に
                                        .RemoveHands(c1)
                                        DiscardCard(members(i), c1, True)
                                    Else
                                        GainCard(members(i), clsCard.CardNo.Curse)
                                        GainCard(members(i), clsCard.CardNo.Copper)
                                    End If
                                End With
NextMember2:
                            Next
                            SendPlayerList()

                        ' +1 card, +1 action and +1 coin; buying it while in play does nothing, as
                        ' the empty case in BuyInPlay shows.
                        Case clsCard.CardNo.Peddler 'ペドラー
                            '特殊効果
                            _CntAction += 1
                            _CntCoinPlus += 1
                            .DrawToHands()

                        Case clsCard.CardNo.Rabble '扇動者
                            '特殊効果
                            .DrawToHands(3)
                            '対象プレイヤーは山札からカードを３枚公開し、アクションカード・財宝カードを捨て札にして、
                            'それ以外のカードを山札に戻す
                            members = GetAnotherIndex(useIndex)
                            ' After the acting player draws 3, each unguarded other player takes
                            ' up to three cards with Draw(3, True), sees them, and then has
                            ' actions and treasures discarded and the rest returned to the deck.
                            For i = 0 To members.Count - 1
                                If viewCard.IsGuard(members(i)) = True Then GoTo NextMember3
                                With _player(members(i))
                                    .IsAttacked = True
                                    SendPlayerList()
                                    cards = .Draw(3, True)
                                    ' A player whose Draw returned nothing is only flagged and
                                    ' unflagged.
                                    If cards.Count > 0 Then
                                        clsMakeSelectorStr.Init(3, members(i), "公開したカード", "OK", "", False)
                                        For Each card In cards : clsMakeSelectorStr.AddCard(card.No, "", "") : Next
                                        SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.Rabble) & "により あなたの山札" & cards.Count.ToString & "枚を公開しました", "", members(i), clsMakeSelectorStr.GetStr(), vbTab)
                                        Do Until _return.GetReturn(index)
                                        Loop
                                        SendSound(clsSound.SoundType.Cancel)

                                        '山札に戻すカードを求める
                                        discardCards = New List(Of clsCard)
                                        ' Each pass rebuilds the selector from the remaining
                                        ' slots; emptied slots stay as Nothing so positions still
                                        ' match the selector.
                                        Do
                                            count = 0
                                            clsMakeSelectorStr.Init(3, members(i), "公開したアクション・財宝以外のカードを山札に戻してください", "自動", "", False)
                                            For j = 0 To cards.Count - 1
                                                card = cards(j)
                                                If card Is Nothing = True Then
                                                    clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "", "")
                                                Else
                                                    ' Action and treasure cards are moved into
                                                    ' discardCards and their slots emptied, so only the
                                                    ' first pass finds any and each is discarded exactly
                                                    ' once.
                                                    If card.IsType(clsCard.CardType.Action) OrElse card.IsType(clsCard.CardType.Treasure) Then
                                                        clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "", "")
                                                        discardCards.Add(card)
                                                        cards(j) = Nothing
                                                    Else
                                                        count += 1
                                                        clsMakeSelectorStr.AddCard(card.No, "戻す", "")
                                                    End If
                                                End If
                                            Next
                                            '仮リスト内に財宝・アクションが含まれていたら捨て札にする
                                            For Each card In discardCards : DiscardCard(members(i), card, True) : Next
                                            discardCards.Clear()
                                            ' The loop ends when no returnable card is left; count
                                            ' was recomputed for this pass.
                                            If count <= 0 Then Exit Do
                                            SendDataSelect(playingCard, "公開したアクション・財宝以外のカードを山札に戻してください", "", members(i), clsMakeSelectorStr.GetStr(), vbTab)
                                            Do Until _return.GetReturn(index)
                                            Loop
                                            ' A negative reply (the "auto" button) puts all
                                            ' remaining cards back in list order, one
                                            ' PutDeckTopCard call per card.
                                            If index < 0 Then
                                                'キャンセル時自動的に全部戻す
                                                For Each card In cards
                                                    If card Is Nothing = True Then Continue For
                                                    PutDeckTopCard(members(i), card, clsCard.CardNo.None, True)
                                                Next
                                                Exit Do
                                            End If
                                            ' Replies carry the slot and which of its two labels
                                            ' was hit, as in Loan where 0 and 1 are the two
                                            ' buttons of its single card, so halving gives the
                                            ' slot: a reply of 4 or 5 picks cards(2).
                                            index \= 2
                                            ' An index that is out of range or points at an
                                            ' already returned slot is ignored and the prompt is
                                            ' rebuilt.
                                            If index < cards.Count AndAlso cards(index) Is Nothing = False Then
                                                PutDeckTopCard(members(i), cards(index), clsCard.CardNo.None, True)
                                                cards(index) = Nothing
                                            End If
                                        Loop
                                        .SendPlayerInfo()
                                        cards.Clear()
                                    End If
                                    .IsAttacked = False
                                End With
NextMember3:
                            Next
                            SendPlayerList()

                        ' +1 buy, plus coins equal to _CntTRToken, then a mandatory trash of one
                        ' hand card when the hand is not empty.
                        Case clsCard.CardNo.TradeRoute '交易所
                            '特殊効果
                            _CntBuy += 1
                            _CntCoinPlus += _CntTRToken
                            If .Hands.Count > 0 Then
                                SendGameInfo()
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                Do Until _return.GetReturn(index) AndAlso index >= 0 AndAlso index < .Hands.Count
                                Loop
                                c1 = .Hands(index)
                                .RemoveHands(c1)
                                TrashCard(useIndex, c1)
                            End If

                        Case clsCard.CardNo.Vault '金庫
                            '特殊効果
                            .DrawToHands(2)
                            ' cards first collects the player's own discards and is reused for
                            ' each other player's two discards further down.
                            cards = New List(Of clsCard)
                            Do Until .Hands.Count = 0

                                SendDataSelect(playingCard, "捨て札にするカードを選択してください", "終了", SelectPlace.Hands, useIndex)
                                ' -1 is the "finish" button; any number of cards may be discarded
                                ' until the hand is empty.
                                Do Until _return.GetReturn(index) AndAlso index >= -1 AndAlso index < .Hands.Count
                                Loop
                                If index = -1 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                Else
                                    c1 = .Hands(index)
                                    .RemoveHands(c1)
                                    cards.Add(c1)
                                    SendDiscardAnime(useIndex, c1.No)
                                End If
                            Loop
                            ' One coin per discarded card, e.g. three cards discarded add 3 coins.
                            _CntCoinPlus += cards.Count '手札からスペースを空けた数だけコイン+
                            For Each c1 In cards : DiscardCard(useIndex, c1) : Next
                            cards.Clear()
                            SendGameInfo()

                            members = GetAnotherIndex(useIndex)
                            ' Each other player is offered a choice, flagged IsReaction rather
                            ' than attacked, with no IsGuard check; cnt carries the yes/no answer
                            ' and then the picked slot.
                            For i = 0 To members.Count - 1
                                With _player(members(i))
                                    .IsReaction = True
                                    SendPlayerList()
                                    If .Hands.Count > 0 Then
                                        SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        SendDataChoice(playingCard, "手札を２枚捨て札にしますか？", members(i), members(i), 1, "手札を捨てる？", {"捨てる", "捨てない"})
                                        Do Until _return.GetReturn(cnt)
                                        Loop
                                        SendSound(clsSound.SoundType.Cancel)
                                        If cnt = 0 Then
                                            cards.Clear()
                                            ' A player who agrees discards two cards, or fewer if
                                            ' the hand runs out, and draws one only when exactly
                                            ' two were discarded.
                                            Do While cards.Count < 2 AndAlso .Hands.Count <> 0
                                                SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - cards.Count).ToString & "枚）", "", SelectPlace.Hands, members(i))
                                                Do Until _return.GetReturn(cnt) AndAlso cnt >= 0 AndAlso cnt < .Hands.Count
                                                Loop
                                                c1 = .Hands(cnt)
                                                .RemoveHands(c1)
                                                cards.Add(c1)
                                                SendDiscardAnime(members(i), c1.No)
                                            Loop
                                            For Each c1 In cards : DiscardCard(members(i), c1) : Next
                                            If cards.Count = 2 Then .DrawToHands()
                                            cards.Clear()
                                        End If
                                    End If
                                    .IsReaction = False
                                End With
                            Next
                            SendPlayerList()

                        ' Draws until the hand has 6 cards: 4 in hand draws 2, and 6 or more draws
                        ' nothing.
                        Case clsCard.CardNo.Watchtower 'ウォッチタワー
                            '特殊効果
                            count = 6 - .Hands.Count
                            If count > 0 Then .DrawToHands(count)

                        ' +1 card, +2 actions and +1 buy, with no choices.
                        Case clsCard.CardNo.WorkersVillage '労働村
                            '特殊効果
                            .DrawToHands()
                            _CntAction += 2
                            _CntBuy += 1
                    End Select
                    ' One SendGameInfo after any action branch refreshes the counters those
                    ' branches changed.
                    SendGameInfo()

                    '以下、財宝カード
                Case clsCard.ActionType.Treasure
                    Dim i, cnt As Integer
                    Select Case playingCard.No
                        ' Adds one coin for each treasure found in the player's Plays list.
                        Case clsCard.CardNo.Bank '銀行
                            '特殊効果
                            _CntCoinPlus += .Plays.FindAll(AddressOf IsTreasureCard).Count

                        Case clsCard.CardNo.Contraband '密輸品
                            '特殊効果
                            If _supplyBlackMarketNow.Count > 0 Then
                                msg = "闇市場は"
                                For Each cardNo As clsCard.CardNo In _supplyBlackMarketNow : msg &= clsCard.Name(cardNo) & "・" : Next
                                msg = Left(msg, msg.Length - 1) & "です"
                            End If
                            '密輸のコイン+
                            _CntCoinPlus += 3
                            ' +3 coins and +1 buy; the next player from GetNextIndex then names a
                            ' card, and unless the answer is None that card is marked IsNotBuy and
                            ' supply counts are resent.
                            _CntBuy += 1
                            SendGameInfo()
                            '密輸はサプライの購入禁止にできる
                            i = GetNextIndex(useIndex)
                            _player(i).IsReaction = True
                            SendPlayerList()
                            Dim c As clsCard.CardNo = WaitNameCard(playingCard, "購入禁止にするカードをサプライもしくはカード検索から選択してください", i, i)
                            _player(i).IsReaction = False
                            SendPlayerList()
                            If c <> clsCard.CardNo.None Then
                                clsCard.IsNotBuy(c) = True
                                SendSupplyCount()
                            End If

                        Case clsCard.CardNo.Hoard '宝の山
                            '特殊効果
                            _CntCoinPlus += 2

                        ' +1 coin, then cards are revealed one at a time until a treasure is
                        ' resolved or Draw returns nothing.
                        Case clsCard.CardNo.Loan '金貸し
                            '特殊効果
                            _CntCoinPlus += 1
                            SendGameInfo()
                            Dim cardIndex As Integer
                            Dim revealed As New List(Of clsCard), setAside As New List(Of clsCard)
                            Do
                                ' revealed is replaced by each Draw, so the lists created in the
                                ' declaration are discarded on the first pass.
                                revealed = .Draw(1, False)
                                If revealed.Count = 0 Then Exit Do
                                ' A treasure gets two labelled buttons and no OK, so its reply is
                                ' 0 (discard) or 1 (trash); other cards get only OK, which replies
                                ' -1 and sets the card aside.
                                If revealed(0).IsType(clsCard.CardType.Treasure) = True Then
                                    clsMakeSelectorStr.Init(1, useIndex, "公開中", "", "", False)
                                    clsMakeSelectorStr.AddCard(revealed(0).No, "捨てる", "廃棄")
                                Else
                                    clsMakeSelectorStr.Init(1, useIndex, "公開中", "OK", "", False)
                                    clsMakeSelectorStr.AddCard(revealed(0).No, "", "")
                                End If
                                SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do Until _return.GetReturn(cardIndex)
                                Loop
                                Select Case cardIndex
                                    Case -1
                                        SendSound(clsSound.SoundType.Cancel)
                                        setAside.Add(revealed(0))
                                    Case 0
                                        DiscardCard(useIndex, revealed(0), True)
                                        Exit Do
                                    Case 1
                                        TrashCard(useIndex, revealed(0))
                                        Exit Do
                                End Select
                                revealed.Clear()
                            Loop
                            ' Set-aside non-treasures are discarded only after the reveal loop
                            ' ends, whichever way it ended.
                            For Each c1 As clsCard In setAside : DiscardCard(useIndex, c1) : Next
                            revealed.Clear()
                            setAside.Clear()
                            .SendPlayerInfo()

                        ' +1 coin and registers a reduction of 2 coins for Action cards, with
                        ' playingCard passed as its source.
                        Case clsCard.CardNo.Quarry '採石場
                            '特殊効果
                            _CntCoinPlus += 1
                            clsCard.SetDecreaseCost(2, 0, clsCard.CardType.Action, TurnPhase.EndGame, clsCard.CardNo.None, playingCard)

                        ' +2 coins; the deck-top choice for cards gained while this is in play is
                        ' in the GainInPlay case.
                        Case clsCard.CardNo.RoyalSeal 'ロイヤル・シール
                            '特殊効果
                            _CntCoinPlus += 2

                        ' +1 coin; the extra copy on a qualifying buy is in the BuyInPlay case.
                        Case clsCard.CardNo.Talisman 'タリスマン
                            '特殊効果
                            _CntCoinPlus += 1

                        ' +1 coin, then reveals one card at a time; every card is shown with only
                        ' an OK button, so the reply is read but not used to decide anything.
                        Case clsCard.CardNo.Venture '目抜き通り
                            '特殊効果
                            _CntCoinPlus += 1
                            SendGameInfo()
                            Dim revealed As New List(Of clsCard), setAside As New List(Of clsCard)
                            Do
                                revealed = .Draw(1, False)
                                If revealed.Count = 0 Then Exit Do
                                clsMakeSelectorStr.Init(1, useIndex, "公開中", "", "", False)
                                clsMakeSelectorStr.AddCard(revealed(0).No, "OK", "")
                                SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do Until _return.GetReturn(cnt)
                                Loop
                                ' Reaching a Treasure exits with it still in revealed. On every
                                ' other path revealed is empty, so the later check plays only a
                                ' found Treasure.
                                If revealed(0).IsType(clsCard.CardType.Treasure) = True Then Exit Do
                                SendSound(clsSound.SoundType.Cancel)
                                setAside.Add(revealed(0))
                                revealed.Clear()
                            Loop
                            ' Set-aside cards are discarded before the found treasure is played,
                            ' and the treasure goes through PlayCard with the Treasure action
                            ' type.
                            For Each c1 As clsCard In setAside : DiscardCard(useIndex, c1) : Next
                            .SendPlayerInfo()
                            If revealed.Count > 0 Then
                                PlayCard(useIndex, revealed(0), clsCard.ActionType.Treasure)
                            End If
                            revealed.Clear()
                            setAside.Clear()
                    End Select
                    SendGameInfo()

                    '以下、購入したカード
                Case clsCard.ActionType.BuyThis

                    Select Case playingCard.No
                        ' After this card is bought, every treasure in the player's Plays list is
                        ' trashed one at a time, re-searching after each removal until none
                        ' remain.
                        Case clsCard.CardNo.Mint 'ミント
                            '場に出ている財宝カードを廃棄する
                            Dim c As clsCard = .Plays.Find(AddressOf IsTreasureCard)
                            Do Until c Is Nothing
                                c.IsTrash = True
                                .Plays.Remove(c)
                                TrashCard(useIndex, c)
                                SendPlayCards()
                                c = .Plays.Find(AddressOf IsTreasureCard)
                            Loop

                    End Select

                    '以下、プレイ中のカードが購入された
                Case clsCard.ActionType.BuyInPlay
                    ' Effects in this case apply only while the card is still in the player's
                    ' Plays list.
                    If .Plays.Contains(playingCard) = False Then Exit Sub
                    Select Case playingCard.No
                        ' Each buy while this is in play gives +1 victory token.
                        Case clsCard.CardNo.Goons 'ならず者
                            '特殊効果
                            .Token(clsPlayerData.TokenType.Victory) += 1
                            .SendPlayerInfo()

                        ' A Gold is gained only when the bought card is a Victory card.
                        Case clsCard.CardNo.Hoard '宝の山
                            If targetCard.IsType(clsCard.CardType.Victory) = False Then Exit Select
                            '勝利点カードを購入した場合、金貨を獲得する
                            GainCard(useIndex, clsCard.CardNo.Gold)

                        Case clsCard.CardNo.Talisman 'タリスマン
                            ' A copy is gained only for a non-Victory card costing at most 4 coins
                            ' and no potion: a card costing 4 qualifies, one costing 5 does not.
                            If targetCard.IsType(clsCard.CardType.Victory) = True Then Exit Sub
                            If targetCard.Coin > 4 OrElse targetCard.Potion > 0 Then Exit Sub

                            GainCard(useIndex, targetCard.No)

                        ' Cards listed here have no effect when something is bought while they are
                        ' in play.
                        Case clsCard.CardNo.KingsCourt, clsCard.CardNo.Peddler, clsCard.CardNo.Mint, clsCard.CardNo.Quarry, clsCard.CardNo.RoyalSeal, _
                            clsCard.CardNo.Mountebank, clsCard.CardNo.Loan, clsCard.CardNo.Rabble, clsCard.CardNo.GrandMarket, clsCard.CardNo.Platinum, clsCard.CardNo.Monument

                    End Select

                Case clsCard.ActionType.GainInPlay
                    Dim cnt As Integer
                    ' As with buys, nothing happens unless this card is still in the player's
                    ' Plays list.
                    If .Plays.Contains(playingCard) = False Then Exit Sub
                    Select Case playingCard.No
                        Case clsCard.CardNo.RoyalSeal 'ロイヤル・シール
                            ' The offer is made only when IsExistGain confirms the gained card is
                            ' still at gainPos; reply 0 puts it on the deck and any other reply
                            ' leaves it.
                            If IsExistGain(useIndex, targetCard, gainPos) = True Then
                                clsMakeSelectorStr.Init(1, useIndex, "対象カード", "そのまま", "", False)
                                clsMakeSelectorStr.AddCard(targetCard.No, "山札の上に", "")
                                SendDataSelect(playingCard, "獲得したカードを山札の上に置くかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do Until _return.GetReturn(cnt)
                                Loop
                                If cnt = 0 Then
                                    ' IsExistGain is called again with its fourth argument True
                                    ' before PutDeckTopCard moves the card, and the discard top is
                                    ' resent afterwards.
                                    IsExistGain(useIndex, targetCard, gainPos, True)
                                    PutDeckTopCard(useIndex, targetCard, targetCard.No, True)
                                    .SendDiscardTop()
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                End If
                            End If

                    End Select

                Case clsCard.ActionType.GainInHand
                    Dim cnt As Integer
                    Select Case playingCard.No
                        Case clsCard.CardNo.Watchtower 'ウォッチタワー
                            '特殊効果
                            If IsExistGain(useIndex, targetCard, gainPos) = True Then
                                .IsReaction = True
                                SendPlayerList()
                                clsMakeSelectorStr.Init(1, useIndex, "対象カード", "そのまま", "", False)
                                clsMakeSelectorStr.AddCard(targetCard.No, "破棄", "山札の上に")
                                SendDataSelect(playingCard, "獲得したカードを破棄するか山札の上に置くか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do Until _return.GetReturn(cnt)
                                Loop
                                ' Reply 0 trashes the gained card, 1 puts it on the deck, and a
                                ' negative reply (the "leave as is" button) changes nothing; only
                                ' the first two reveal this card.
                                If cnt >= 0 Then
                                    SendRevealAnime(useIndex, playingCard.No)
                                    IsExistGain(useIndex, targetCard, gainPos, True)
                                    .SendDiscardTop()
                                    If cnt = 0 Then
                                        TrashCard(useIndex, targetCard)
                                    Else
                                        PutDeckTopCard(useIndex, targetCard, targetCard.No, True)
                                    End If
                                    .SendPlayerInfo()
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                End If
                                .IsReaction = False
                                SendPlayerList()
                            End If
                    End Select
            End Select
        End With
    End Sub

End Class
