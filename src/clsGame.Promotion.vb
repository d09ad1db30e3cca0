' Resolves card effects inside the game class. It covers Envoy, Black Market, Walled Village,
' Governor, Stash, Scheme, Trader, Knights and Band of Misfits. PlayCardPromotion branches first
' on the timing (action play, treasure play, cleanup start, after a shuffle) and then on the card
' number, while the other methods handle single prompts that are called from elsewhere. Each
' interaction follows the same sequence: build a selector or choice, send it to one client, spin
' on _return.GetReturn until an acceptable answer arrives, apply the effect, then broadcast state
' with SendGameInfo, SendPlayerList, SendSupplyCount or SendPlayCards. The methods share the
' per-turn counters (_CntCoinPlus, _CntAction, _CntPotion), the Black Market lists and _playView.
Option Explicit On

Partial Public Class clsGame

    ''' <summary>
    ''' useIndex is the acting player and type is the timing being resolved. viewCard is the card
    ''' shown in the play area and carries choice text and guard checks. data is read only by the
    ''' Stash shuffle prompt, where it is spliced into the remaining-count label.
    ''' </summary>
    Private Sub PlayCardPromotion(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal data As String)
        With _player(useIndex)
            Select Case type
                Case clsCard.ActionType.Action
                    Select Case playingCard.No
                        Case clsCard.CardNo.Envoy	'外交使節
                            Dim discardIndex As Integer
                            Dim anotherPlayerIndex As Integer
                            ' Draw(5, True) may return fewer than five cards when the deck and
                            ' discard run short, and nothing happens at all when it returns none.
                            Dim viewCards As List(Of clsCard) = .Draw(5, True)

                            If viewCards.Count > 0 Then
                                '左隣のプレイヤーを選択
                                anotherPlayerIndex = GetNextIndex(useIndex)
                                ' IsReaction marks the left neighbour as the one acting so client
                                ' player lists show it. It is cleared after the choice, and each
                                ' change is followed by SendPlayerList.
                                _player(anotherPlayerIndex).IsReaction = True
                                SendPlayerList()
                                SendSound(clsSound.SoundType.Turn, _player(anotherPlayerIndex).ClientHandleSelect)

                                '相手に捨て札にするカードを選択させる
                                clsMakeSelectorStr.Init(5, anotherPlayerIndex, .Name & " の公開したカード")
                                ' The selector entries follow the order of viewCards, and the
                                ' answer is mapped back to a position in that list.
                                For Each card In viewCards
                                    clsMakeSelectorStr.AddCard(card.No, "捨てる")
                                Next
                                SendDataSelect(playingCard, .Name & " の公開した" & viewCards.Count.ToString & "枚から捨て札にするカードを選択してください", "", anotherPlayerIndex, clsMakeSelectorStr.GetStr)
                                ' Answers come back doubled per card, so the loop accepts only
                                ' values whose half is a valid position. With 5 cards, 7 gives
                                ' card 3 and 10 is rejected.
                                Do
                                Loop Until _return.GetReturn(discardIndex) AndAlso 0 <= discardIndex \ 2 AndAlso discardIndex \ 2 < viewCards.Count
                                discardIndex \= 2

                                '捨てる
                                DiscardCard(useIndex, viewCards(discardIndex), True)
                                ' Removal happens after DiscardCard because discardIndex refers to
                                ' the list before shrinking. The remaining cards then all go to
                                ' the player's hand.
                                viewCards.RemoveAt(discardIndex)

                                '手札に加える
                                .AddHands(viewCards)
                                _player(anotherPlayerIndex).IsReaction = False
                                SendPlayerList()
                            End If

                        ' Black Market gives +2 coins, reveals up to three cards from the Black
                        ' Market deck, and lets the player play treasures and buy one revealed
                        ' card. The unbought cards then go back to the deck.
                        Case clsCard.CardNo.BlackMarket	'闇市場
                            Dim msg As String = String.Empty
                            Dim returnIndex As Integer
                            Dim retType As Integer
                            _CntCoinPlus += 2
                            SendGameInfo()

                            '３枚を闇市場デッキから
                            For i As Integer = 1 To 3
                                ' When the deck runs out, the reveal stops early, so
                                ' _supplyBlackMarketNow can hold 0 to 3 cards.
                                If _supplyBlackMarket.Count = 0 Then Exit For
                                ' Cards are taken from the front of _supplyBlackMarket. Cards
                                ' returned later are appended at the end.
                                _supplyBlackMarketNow.Add(_supplyBlackMarket.First)
                                _supplyBlackMarket.RemoveAt(0)
                            Next
                            SendSupplyCount()

                            ' Each pass redraws the selector from the current revealed list and
                            ' shows msg. The loop ends only on a cancel or on a successful
                            ' purchase.
                            Do
                                '公開された闇市場から購入
                                clsMakeSelectorStr.Init(3, useIndex, "闇市場デッキのカード", "購入しない", , True)
                                For Each card In _supplyBlackMarketNow
                                    clsMakeSelectorStr.AddCard(card, "購入")
                                Next
                                SendDataSelect(playingCard, "財宝を使用するか闇市場からカードを購入してください ", "", useIndex, clsMakeSelectorStr.GetStr)
                                ' msg is empty on the first pass and afterwards holds the reason
                                ' IsCanBuy gave for refusing the previous purchase.
                                SendErrPrompt(msg, useIndex)
                                Dim selected As New List(Of Integer)
                                ' GetReturn fills both the selected list and retType. retType 4
                                ' means a revealed card was picked, and any other value means the
                                ' entries are treasure-play requests.
                                Do
                                Loop Until _return.GetReturn(selected, retType)
                                ' An empty answer simply re-prompts.
                                If selected.Count = 0 Then Continue Do

                                If retType = 4 Then
                                    '闇市場からカードを購入
                                    Dim supplyIndex As Integer = selected(0)
                                    ' A negative pick is the "購入しない" button, which leaves the loop
                                    ' without buying.
                                    If supplyIndex < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    End If
                                    supplyIndex \= 2
                                    ' A halved index past the end of the list re-prompts instead
                                    ' of throwing.
                                    If _supplyBlackMarketNow.Count <= supplyIndex Then Continue Do
                                    Dim supply As New clsSupplyData(_supplyBlackMarketNow(supplyIndex), 1)
                                    ' IsCanBuy checks the single-card supply entry against the
                                    ' current coins and potions. On failure it writes msg, which
                                    ' the next pass displays.
                                    If IsCanBuy(supply, msg) Then
                                        ' The cost is paid before the buy is recorded, so
                                        ' SendGameInfo already shows the reduced coins and
                                        ' potions.
                                        _CntCoinPlus -= supply.Coin
                                        _CntPotion -= supply.Potion
                                        SendGameInfo()
                                        Dim buyCard As New clsCard(supply.No)
                                        ' Buy reactions run before AddBuy and GainCard, matching
                                        ' the order used for a normal purchase.
                                        PlayBuyAction(useIndex, buyCard, 0)
                                        .AddBuy(buyCard)
                                        GainCard(useIndex, supply.No, , buyCard)
                                        ' The slot is set to None instead of removed, so the
                                        ' positions of the other revealed cards stay aligned with
                                        ' the selector. A None slot is skipped when cards are
                                        ' returned.
                                        _supplyBlackMarketNow(supplyIndex) = clsCard.CardNo.None
                                        Exit Do
                                    End If
                                Else
                                    ' -2 asks to play every hand treasure whose card number is in
                                    ' selected. -1 does nothing and re-prompts. Any other value is
                                    ' the hand position of one treasure.
                                    Select Case selected(0)
                                        Case Is = -2
                                            Dim notMoneyUse As Boolean = False
                                            ' Matching treasures are batched. When an interrupting
                                            ' treasure is met, the batch so far is played, and on
                                            ' the next pass that card is played alone before
                                            ' rescanning. With hand [Copper, Copper, X, Silver],
                                            ' the coppers are batched, then X is played alone,
                                            ' then Silver is batched.
                                            Do
                                                Dim sitei As New List(Of Integer)
                                                Dim playAddMsg As String = "MEGPLAD"
                                                Dim handRemoveMsg As String = "MEGHNRM" & ControlChars.Tab
                                                Dim handCard As clsCard
                                                For i As Integer = 0 To .Hands.Count - 1
                                                    handCard = .Hands(i)
                                                    If handCard(clsCard.ActionType.Treasure) AndAlso selected.Contains(handCard.No) Then
                                                        If notMoneyUse Then
                                                            .RemoveHands(handCard)
                                                            ' Only on the pass after an interrupt is found does
                                                            ' the first matching treasure get played alone.
                                                            ' Continue Do restarts the scan of the now-changed
                                                            ' hand.
                                                            Call PlayCard(_turn, handCard, clsCard.ActionType.Treasure, False, False, , clsGame.GainPosition.Other)
                                                            .SendPlayerInfo()
                                                            SendGameInfo()
                                                            notMoneyUse = False
                                                            Continue Do
                                                        End If
                                                        If IsTreasureInterrupt(handCard.No) Then
                                                            notMoneyUse = True
                                                            Exit For
                                                        End If
                                                        sitei.Add(i)
                                                        handCard.ClearFlg()
                                                        ' The send strings are collected into one
                                                        ' tab-separated MEGPLAD message, so the client gets
                                                        ' the whole batch in a single SendData.
                                                        playAddMsg &= ControlChars.Tab & handCard.GetSendStr
                                                        .Plays.Add(handCard)
                                                    End If
                                                Next
                                                If sitei.Count = 0 AndAlso Not notMoneyUse Then Exit Do
                                                If 0 < sitei.Count Then
                                                    For i As Integer = 0 To sitei.Count - 1
                                                        ' Every earlier removal shifts later hand positions
                                                        ' down by one, so sitei(i) - i is the card's current
                                                        ' position. For sitei [1, 3], the code removes at 1
                                                        ' and then at 2.
                                                        Dim c As clsCard = .Hands(sitei(i) - i)
                                                        _playView.Add(c)
                                                        Call PlayCard(_turn, c, clsCard.ActionType.Treasure, False, True, , clsGame.GainPosition.Other)
                                                        ' PlayCard runs while the card is still in the hand,
                                                        ' and the card is removed afterwards.
                                                        .Hands.RemoveAt(sitei(i) - i)
                                                        ' The removal message lists the original positions
                                                        ' (1,3 in the example above), not the shifted ones.
                                                        handRemoveMsg &= If(i > 0, ",", "") & sitei(i).ToString
                                                    Next
                                                    SendData(playAddMsg)
                                                    _player(_turn).SendDataSitei(handRemoveMsg, True)
                                                    _player(_turn).SendPlayerInfo()
                                                    SendGameInfo()
                                                    SendSound(clsSound.SoundType.Coin)
                                                End If
                                                sitei.Clear()
                                            Loop
                                        Case Is = -1
                                        Case Else
                                            ' A single treasure is played only if the position is
                                            ' in range and the card has a treasure ability.
                                            ' Otherwise the answer is ignored and the prompt
                                            ' repeats.
                                            If 0 <= selected(0) AndAlso .Hands.Count > selected(0) AndAlso .Hands(selected(0))(clsCard.ActionType.Treasure) Then
                                                Dim c As clsCard = .Hands(selected(0))
                                                .RemoveHands(c)
                                                Call PlayCard(_turn, c, clsCard.ActionType.Treasure, False, False, , clsGame.GainPosition.Other)
                                                .SendPlayerInfo()
                                                SendGameInfo()
                                            End If
                                    End Select
                                End If
                                selected.Clear()
                            Loop

                            ' The player returns revealed leftovers one at a time, and each pick
                            ' is appended to the deck. The "自動" button returns all remaining cards
                            ' in their revealed order, and the loop ends when no non-None card is
                            ' left.
                            Do
                                clsMakeSelectorStr.Init(3, useIndex, "残った闇市場カードを闇市場デッキに戻してください", "自動", , False)
                                Dim cntCard As Integer = 0
                                For i As Integer = 0 To _supplyBlackMarketNow.Count - 1
                                    If _supplyBlackMarketNow(i) <> clsCard.CardNo.None Then
                                        cntCard += 1
                                    End If
                                    ' None slots are still added so selector positions keep
                                    ' matching list indexes.
                                    clsMakeSelectorStr.AddCard(_supplyBlackMarketNow(i), "戻す")
                                Next
                                If cntCard = 0 Then Exit Do
                                SendDataSelect(playingCard, "残った闇市場カードを闇市場デッキに戻してください", "", useIndex, clsMakeSelectorStr.GetStr)
                                Do
                                Loop Until _return.GetReturn(returnIndex)
                                ' The cancel sound plays for every answer, including single picks.
                                SendSound(clsSound.SoundType.Cancel)
                                Select Case returnIndex
                                    Case Is = -1	'自動
                                        '残りを並び順のまま戻す
                                        For Each c In _supplyBlackMarketNow
                                            If c <> clsCard.CardNo.None Then
                                                _supplyBlackMarket.Add(c)
                                            End If
                                        Next
                                        SendSupplyCount()
                                        Exit Do
                                End Select
                                returnIndex \= 2
                                ' A halved index outside the revealed list re-prompts.
                                If returnIndex < 0 OrElse _supplyBlackMarketNow.Count <= returnIndex Then Continue Do
                                _supplyBlackMarket.Add(_supplyBlackMarketNow(returnIndex))
                                _supplyBlackMarketNow(returnIndex) = clsCard.CardNo.None
                                SendSupplyCount()
                            Loop

                            ' The revealed list is emptied only after every leftover has been
                            ' returned, leaving it empty for the next Black Market.
                            _supplyBlackMarketNow.Clear()

                        Case clsCard.CardNo.WalledVillage
                            ' No state is broadcast here. The SendGameInfo after the action-card
                            ' switch covers it.
                            _CntAction += 2
                            .DrawToHands(1)

                        ' Governor gives +1 action, and the player picks one of three effects.
                        ' Every other player then gets the weaker version of the same choice: draw
                        ' 3 or 1, Gold or Silver, and trash to gain +2 or +1.
                        Case clsCard.CardNo.Governor
                            Dim cardIndex As Integer
                            _CntAction += 1
                            SendGameInfo()

                            '効果を選択
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "＋３ドロー", clsCard.Name(clsCard.CardNo.Gold) & "獲得", "廃棄獲得")
                            Do
                            Loop Until _return.GetReturn(cardIndex)

                            Select Case cardIndex
                                Case Is = 0 'ドロー
                                    ' ChoiceString labels the played card with the chosen effect,
                                    ' and SendPlayCards shows that label to the clients.
                                    viewCard.ChoiceString = "ドロー"
                                    SendPlayCards()
                                    SendSound(clsSound.SoundType.Draw)
                                    .DrawToHands(3)

                                Case Is = 1 '財宝獲得
                                    viewCard.ChoiceString = "財宝獲得"
                                    SendPlayCards()
                                    GainCard(useIndex, clsCard.CardNo.Gold)

                                Case Is = 2 '廃棄獲得
                                    viewCard.ChoiceString = "廃棄獲得"
                                    SendPlayCards()
                                    SendSound(clsSound.SoundType.Cancel)
                                    Dim index As Integer
                                    'なにも廃棄しなくてもよい
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", SelectPlace.Hands, useIndex)
                                    Do
                                    Loop Until _return.GetReturn(index) AndAlso index < .Hands.Count
                                    If 0 <= index Then
                                        Dim trashedCard As clsCard = .Hands(index)
                                        .RemoveHands(trashedCard)
                                        TrashCard(useIndex, trashedCard)
                                        ' A gain is offered only if IsCanGainCost finds a
                                        ' candidate for coin cost trashed + 2 and the same potion
                                        ' cost. A trashed card costing 3 passes 5. If no candidate
                                        ' exists, nothing is gained.
                                        If IsCanGainCost(trashedCard.Coin + 2, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                            Dim c = WaitSupplySelect(playingCard, useIndex, , , trashedCard.Coin + 2, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                            GainCard(useIndex, c)
                                        End If
                                    End If
                            End Select

                            '他のプレイヤーの処理
                            Dim otherIndexes As Integer() = GetAnotherIndex(useIndex)
                            For index As Integer = 0 To otherIndexes.Count - 1
                                With _player(otherIndexes(index))
                                    Select Case cardIndex
                                        Case Is = 0 '1ドロー
                                            .DrawToHands(1)

                                        Case Is = 1 '銀獲得
                                            GainCard(otherIndexes(index), clsCard.CardNo.Silver)

                                        Case Is = 2 '廃棄獲得
                                            Dim index2 As Integer
                                            ' Each other player is flagged as reacting during
                                            ' their own trash prompt. The flag is cleared after
                                            ' their answer, and the list is refreshed once after
                                            ' the loop.
                                            .IsReaction = True
                                            SendPlayerList()
                                            SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                            SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", SelectPlace.Hands, otherIndexes(index))
                                            Do
                                            Loop Until _return.GetReturn(index2) AndAlso index2 < .Hands.Count
                                            If 0 <= index2 Then
                                                Dim trashedCard As clsCard = .Hands(index2)
                                                .RemoveHands(trashedCard)
                                                TrashCard(otherIndexes(index), trashedCard)
                                                ' Other players use trashed cost + 1, so a card
                                                ' costing 3 passes 4.
                                                If IsCanGainCost(trashedCard.Coin + 1, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                                    Dim c = WaitSupplySelect(playingCard, otherIndexes(index), , , trashedCard.Coin + 1, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                                    GainCard(otherIndexes(index), c)
                                                End If
                                            Else
                                                SendSound(clsSound.SoundType.Cancel)
                                            End If
                                            .IsReaction = False
                                    End Select
                                End With
                            Next

                            SendPlayerList()
                    End Select
                    ' Game info is sent after every action-time effect, including cards not
                    ' handled in this switch.
                    SendGameInfo()	'強制
                Case clsCard.ActionType.Treasure	'財宝が使用されたタイミング
                    Select Case playingCard.No
                        Case clsCard.CardNo.Stash	'隠し財産
                            ' Played as a treasure, Stash adds 2 coins.
                            _CntCoinPlus += 2
                    End Select
                    SendGameInfo()	'強制
                Case clsCard.ActionType.CleanUpStart
                    Select Case playingCard.No
                        Case clsCard.CardNo.WalledVillage	'守られている村
                            ' The offer to put Walled Village back on the deck appears only when
                            ' Plays holds at most two action cards.
                            If .Plays.FindAll(AddressOf IsActionCard).Count <= 2 Then
                                Dim cardIndex As Integer
                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.WalledVillage) & "を山札の上に戻すかかどうかを選択してください", useIndex, useIndex, 1, "山札の上に...", "戻す", "戻さない")
                                Do
                                Loop Until _return.GetReturn(cardIndex)
                                ' Choice 0 ("戻す") takes the card out of Plays before putting it on
                                ' the deck, so it does not also remain in play.
                                If cardIndex = 0 Then
                                    .Plays.Remove(playingCard)
                                    PutDeckTopCard(useIndex, playingCard, clsCard.CardNo.WalledVillage, True)
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                End If
                            End If
                    End Select

                Case clsCard.ActionType.Shuffle	'シャッフル後
                    Select Case playingCard.No
                        Case clsCard.CardNo.Stash
                            Dim cntCard As Integer = .Decks.Count
                            ' After a shuffle the player picks a position from 1 to deck count +
                            ' 1. With a 4-card deck the answers 1 to 5 are allowed.
                            SendDataCount(playingCard, clsCard.Name(clsCard.CardNo.Stash) & "を置く位置を選択してください", useIndex, "山札作成中", clsCard.CardNo.Stash, "残り" & clsCard.Name(clsCard.CardNo.Stash) & data & " 枚", "上から", "枚目に置く", 1, cntCard + 1)
                            Dim n As Integer
                            Do
                            Loop Until _return.GetReturn(n) AndAlso 1 <= n AndAlso n <= .Decks.Count + 1
                            SendSound(clsSound.SoundType.Cancel)
                            ' Positions are 1-based, so n = 1 inserts at index 0 and n = 5 on a
                            ' 4-card deck appends after the last card.
                            .Decks.Insert(n - 1, playingCard)
                    End Select
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Lets the player mark one action card in play by setting its BackInsteadDisIndex. Invalid
    ''' picks re-prompt with an error message, and a negative answer marks nothing.
    ''' </summary>
    Private Sub PlayScheme(ByVal useIndex As Integer, ByVal cardNo As clsCard.CardNo)
        Dim cardIndex As Integer
        Dim msg As String = String.Empty
        Do
            SendDataSelect(New clsCard(cardNo), "山札の一番上に置くアクションカードを選択してください", "選択しない", SelectPlace.Play, useIndex)
            SendErrPrompt(msg, useIndex)
            Do
            Loop Until _return.GetReturn(cardIndex)
            If cardIndex < 0 Then
                SendSound(clsSound.SoundType.Cancel)
                Exit Do
            End If
            ' A position past _playView gives Nothing, which fails the same check as back-facing,
            ' trashed, multi or non-existent cards.
            Dim c As clsCard = If(cardIndex < _playView.Count, _playView(cardIndex), Nothing)
            If c Is Nothing OrElse c.IsBack OrElse c.IsTrash OrElse c.IsMulti OrElse c.IsNotExist Then
                msg = "場に存在するカードを選択してください"
            ElseIf Not c.IsType(clsCard.CardType.Action) Then
                msg = "アクションカードを選択してください"
            Else
                SendSound(clsSound.SoundType.Put)
                ' Only the marker is set here, taken from the player's GetBackInsteadDisCount. The
                ' card stays in play, and SendPlayCards refreshes the display.
                c.BackInsteadDisIndex = _player(useIndex).GetBackInsteadDisCount
                SendPlayCards()
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' The answer is reported through the ByRef arguments. Answer 0 replaces targetCard with Silver
    ''' and sets pos to Discard and instead to True. Any other answer leaves targetCard and pos
    ''' untouched, with instead False.
    ''' </summary>
    Private Sub PlayTrader(ByVal useIndex As Integer, ByRef targetCard As clsCard.CardNo, ByRef pos As GainPosition, ByRef instead As Boolean)
        instead = False
        Dim i As Integer
        With _player(useIndex)
            .IsReaction = True
            SendPlayerList()
            clsMakeSelectorStr.Init(1, useIndex, "対象のカード")
            clsMakeSelectorStr.AddCard(targetCard, clsCard.Name(clsCard.CardNo.Silver) & "を獲得", "そのまま")
            SendDataSelect(New clsCard(clsCard.CardNo.Trader), clsCard.Name(targetCard) & " の代わりに" & clsCard.Name(clsCard.CardNo.Silver) & "を獲得しますか？", "", useIndex, clsMakeSelectorStr.GetStr)
            Do
            Loop Until _return.GetReturn(i)
            ' 0 is the first button, "Silver を獲得". Any other value keeps the original gain.
            If i = 0 Then
                SendRevealAnime(useIndex, clsCard.CardNo.Trader)
                targetCard = clsCard.CardNo.Silver
                pos = GainPosition.Discard
                instead = True
            Else
                SendSound(clsSound.SoundType.Cancel)
            End If
            .IsReaction = False
            SendPlayerList()
        End With
    End Sub

    ''' <summary>
    ''' For each other player that viewCard does not guard, reveals two cards and lets that player
    ''' trash one whose coin cost is 3 to 6 with no potion. The rest are discarded. If any trashed
    ''' card was a Knight, the played Knight is trashed too.
    ''' </summary>
    Private Sub PlayKnight(ByVal useIndex As Integer, ByRef playingCard As clsCard, ByVal viewCard As clsCard)
        Dim knightFlg As Boolean = False
        Dim plIndex As Integer
        '左隣から時計回りで順番に選択
        For Each anotherIndex In GetAnotherIndex(useIndex)
            If Not viewCard.IsGuard(anotherIndex) Then
                Dim p As clsGame.clsPlayerData = _player(anotherIndex)
                ' IsAttacked marks the victim in the player list while they choose. It is reset
                ' per player, with one refresh after the loop.
                p.IsAttacked = True
                SendPlayerList()
                'カードを公開
                Dim c As List(Of clsCard) = p.Draw(2, True)
                If c.Count > 0 Then
                    ' When no revealed card qualifies, an "OK" button is shown so the player can
                    ' confirm without trashing.
                    Dim canTrash As Boolean = c.Exists(AddressOf IsCost3To6NoPotion)

                    'ディスプレイに見せる
                    clsMakeSelectorStr.Init(2, anotherIndex, p.Name & " のカード", If(canTrash, "", "OK"))
                    For Each card In c
                        clsMakeSelectorStr.AddCard(card.No, If(IsCost3To6NoPotion(card), "廃棄", ""))
                    Next
                    SendSound(clsSound.SoundType.Turn, p.ClientHandleSelect)
                    SendDataSelect(playingCard, playingCard.Name & "により 廃棄するコストが３から６のカードを選択してください", "", anotherIndex, clsMakeSelectorStr.GetStr)

                    '選択させる
                    Do
                    Loop Until _return.GetReturn(plIndex) AndAlso (plIndex <> 2 OrElse c.Count > 1)
                    Dim trash As clsCard = Nothing
                    Select Case plIndex
                        Case Is = 0
                            trash = c(0)
                            c.RemoveAt(0)
                        Case Is = 2
                            trash = c(1)
                            c.RemoveAt(1)
                        Case Else
                            SendSound(clsSound.SoundType.Cancel)
                    End Select
                    If trash IsNot Nothing Then
                        TrashCard(anotherIndex, trash)
                        ' knightFlg accumulates across all victims, so one trashed Knight anywhere
                        ' is enough.
                        knightFlg = knightFlg Or trash.IsType(clsCard.CardType.Knight)
                    End If
                    For Each card In c
                        DiscardCard(anotherIndex, card, False)
                    Next
                    c.Clear()
                End If
                p.IsAttacked = False
            End If
        Next
        SendPlayerList()

        '騎士が廃棄されたら使用した騎士も廃棄
        If knightFlg AndAlso playingCard.IsType(clsCard.CardType.Knight) AndAlso RemovePlayedCard(useIndex, playingCard) Then
            playingCard.IsTrash = True
            SendPlayCards()
            TrashCard(useIndex, playingCard)
        End If
    End Sub

    Private Sub PlayBandOfMisfits(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal viewCard As clsCard)
        With _player(useIndex)
            ' A card is chosen only if IsCanGainCost finds an action card within Band of Misfits'
            ' coin cost minus one and zero potions. Otherwise the card stays as it is.
            If IsCanGainCost(clsCard.Coin(clsCard.CardNo.BandOfMisfits) - 1, 0, clsCard.CardType.Action, clsCard.CardType.System, False) Then
                Dim c As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, "コストが" & (clsCard.Coin(clsCard.CardNo.BandOfMisfits) - 1).ToString & "までのなりきるアクションカードをサプライから選択してください", , clsCard.Coin(clsCard.CardNo.BandOfMisfits) - 1, 0, clsCard.CardType.Action, clsCard.CardType.System, False)
                ' SetBandOfMisfits makes the played card take on the chosen supply card, and
                ' SendPlayCards shows the result.
                playingCard.SetBandOfMisfits(c)
                SendPlayCards()
                SendSound(clsSound.SoundType.Cancel)
            End If
        End With
    End Sub
End Class
