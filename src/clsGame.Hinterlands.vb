' Resolves one card's effect for the player at useIndex. The outer Select picks the trigger:
' played as an Action or Treasure, being in play, end-of-game scoring, gaining this card, another
' player's gain, a gain from the supply, buying this card, a buy while the card is in play, or
' being discarded. The inner Select then picks the card. Every player decision is sent to a client
' with SendDataSelect, SendDataChoice or SendRevealSetting, and the method then spins on
' _return.GetReturn, so prompts are resolved strictly one after another. Effects write to the
' shared turn counters _CntAction, _CntBuy and _CntCoinPlus and to the player lists, then push the
' new state with SendGameInfo, SendPlayerList or SendPlayerInfo. firstCall is passed ByRef so that
' several reaction calls in a row play the turn sound only once, and Noble Brigand's play branch
' calls this method again with BuyThis to reuse the attack.
Imports System.Windows.Threading

Partial Public Class clsGame

    '==========================================================================================
    '
    '       カード効果(Hinterlands)
    '
    '==========================================================================================
    Private Sub PlayCardHinterlands(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal targetCard As clsCard, ByVal gainPos As GainPosition, ByRef firstCall As Boolean)
        ' errPrompt starts empty on every call and is set only when a player picks a card of the
        ' wrong type. Each prompt loop passes it to SendErrPrompt right after re-sending the
        ' selection, and it is never reset here, so a message set by one wrong pick stays in place
        ' for every later prompt in the same call.
        Dim errPrompt As String = ""

        ' Everything below runs inside With _player(useIndex), so a bare .Hands, .Draw or
        ' .DrawToHands always refers to the acting player. Branches that touch other players
        ' either open their own With block or go through an attackPlayer variable, because the
        ' leading dot would still point at the acting player.
        With _player(useIndex)
            ' A card number that is absent from an inner Select does nothing at that moment. This
            ' is how one card spreads its parts over several branches: Border Village draws in
            ' Action and grants its bonus in GainThis, and Highway draws in Action and lowers
            ' costs in InPlay.
            Select Case type
                Case clsCard.ActionType.Action
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：辺境の村  (Border Village)
                        ' カード種類 ：アクション
                        ' コスト     ：6
                        ' 枚数       ：-
                        ' カード効果：＋１カードを引く
                        '             ＋２アクション
                        '             このカードを獲得したとき、このカードより安いカードを１枚獲得する。
                        Case clsCard.CardNo.BorderVillage
                            ' Border Village gives only the draw and the two actions here; the
                            ' cheaper gain happens in the GainThis branch when the card is gained.
                            .DrawToHands(1)
                            _CntAction += 2

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：地図職人  (Cartographer)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋１カードを引く
                        '             ＋１アクション
                        '             あなたの山札から４枚捲る:捲ったカードのうち、捨て札にするカードを何枚でも選び、残りを山札の元の位置に好きな順番で戻してもよい。
                        Case clsCard.CardNo.Cartographer
                            Dim jPos As Integer
                            Dim isDiscardStep As Boolean
                            Dim drawCard As List(Of clsCard)
                            Dim selPos As Integer

                            ' Cartographer takes its own +1 card and +1 action before the look.
                            ' The drawn card therefore comes off the deck before the four cards
                            ' are revealed and is never one of them.
                            .DrawToHands(1)
                            _CntAction += 1

                            SendGameInfo(-1)
                            ' The number of slots shown is set by drawCard.Count, not by the
                            ' literal 4. A shorter list shows fewer cards, and an empty list skips
                            ' the whole selection.
                            drawCard = .Draw(4)

                            If drawCard.Count > 0 Then
                                ' isDiscardStep True is the discard step. False is the return-to-deck
                                ' step, which starts when the player answers -2.
                                isDiscardStep = True
                                Do
                                    If isDiscardStep Then
                                        ' Both steps use a selector of four slots. In the Select
                                        ' below, -1 acts on every remaining card and -2 moves to
                                        ' the return step. The return step sets no second button
                                        ' text, so it offers only the automatic return.
                                        clsMakeSelectorStr.Init(4, useIndex, "捨て札にするカードを選択してください", "全て捨てる", "次へ")
                                    Else
                                        clsMakeSelectorStr.Init(4, useIndex, "残るカードを順番に山札へ戻してください", "自動で戻す", "")
                                    End If
                                    ' selPos first counts the cards still in their slots, then is
                                    ' reused to hold the player's answer.
                                    selPos = 0
                                    ' The slot list is rebuilt on every pass from the current
                                    ' drawCard contents, so cards already discarded or returned
                                    ' show as empty slots in the next prompt.
                                    For jPos = 0 To drawCard.Count - 1
                                        ' A handled card is set to Nothing rather than removed
                                        ' from the list. Every remaining card keeps its slot, so
                                        ' the index the player sends back still lines up with
                                        ' drawCard; empty slots are shown as CardNo.None.
                                        If drawCard(jPos) Is Nothing Then
                                            clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
                                        Else
                                            selPos += 1
                                            clsMakeSelectorStr.AddCard(drawCard(jPos).No, clsCard.CardNo.Back, If(isDiscardStep, "捨てる", "戻す"))
                                        End If
                                    Next

                                    ' Once every slot is empty the loop ends without another
                                    ' prompt, for example after the player has discarded all four
                                    ' cards one at a time.
                                    If selPos = 0 Then Exit Do

                                    If isDiscardStep Then
                                        SendDataSelect(playingCard, "山札" & drawCard.Count.ToString & "枚のうち捨て札にするカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                    Else
                                        SendDataSelect(playingCard, "山札" & drawCard.Count.ToString & "枚のうち残るカードを順番に山札へ戻してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                    End If
                                    ' Busy-waits until GetReturn reports an answer, and the thread
                                    ' does nothing else in the meantime. Every prompt below waits
                                    ' the same way, so each effect runs strictly one answer after
                                    ' another.
                                    Do : Loop Until _return.GetReturn(selPos)
                                    ' The answer has three cases. -1 applies the current step to
                                    ' every card left: in the discard step all are discarded, in
                                    ' the return step all are returned in slot order. -2 only
                                    ' switches to the return step and prompts again, and a second
                                    ' -2 there changes nothing. Any other value picks one slot.
                                    Select Case selPos
                                        Case -1
                                            ' Nothing slots are skipped, so only the cards still
                                            ' waiting are discarded or returned.
                                            For Each itm As clsCard In drawCard
                                                If itm Is Nothing Then Continue For
                                                If isDiscardStep Then
                                                    DiscardCard(useIndex, itm, True)
                                                Else
                                                    PutDeckTopCard(useIndex, itm, clsCard.CardNo.None, True)
                                                End If
                                            Next
                                            ' Exit Do leaves drawCard holding the handled cards,
                                            ' but the Clear after the loop empties it.
                                            Exit Do

                                        Case -2
                                            SendSound(clsSound.SoundType.Cancel)
                                            isDiscardStep = False

                                        Case Else
                                            ' The answer is halved with integer division to find
                                            ' the slot: 0 or 1 gives slot 0, and 5 gives slot 2. A
                                            ' value such as -3 becomes -1; it is rejected by the
                                            ' range test on the next line, as is any slot already
                                            ' emptied, and the prompt is sent again.
                                            selPos \= 2
                                            If selPos < 0 OrElse selPos >= drawCard.Count OrElse drawCard(selPos) Is Nothing Then Continue Do
                                            ' Each pick is applied at once, so in the return step
                                            ' the order of the player's picks is the order of the
                                            ' PutDeckTopCard calls.
                                            If isDiscardStep Then
                                                DiscardCard(useIndex, drawCard(selPos), True)
                                            Else
                                                PutDeckTopCard(useIndex, drawCard(selPos), clsCard.CardNo.None, True)
                                            End If
                                            ' Clearing the slot stops the card from being picked
                                            ' twice and lets the count at the top of the loop
                                            ' reach zero.
                                            drawCard(selPos) = Nothing

                                    End Select
                                Loop
                                ' The player's counts are refreshed once, after all four cards
                                ' have been settled, rather than after each pick.
                                .SendPlayerInfo()
                                drawCard.Clear()
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：交差点  (Crossroads)
                        ' カード種類 ：アクション
                        ' コスト     ：2
                        ' 枚数       ：1
                        ' カード効果：あなたの手札を公開する:
                        '             手札にある勝利点カード１枚につき＋１カードを引く。
                        '             この手番にプレイした交差点カードがこの１枚だけならば＋３アクションを得る。
                        Case clsCard.CardNo.Crossroads
                            ' The argument to DrawToHands is computed before the draw, so it
                            ' counts the Victory cards in the hand just revealed. Two Victory
                            ' cards draw two; none draws nothing.
                            .SendHandReveal()
                            .DrawToHands(.Hands.FindAll(Function(itm As clsCard) As Boolean
                                                            Return itm.IsType(clsCard.CardType.Victory)
                                                        End Function).Count)
                            ' The +3 actions are granted only when _playView holds exactly one
                            ' Crossroads. With two or more Crossroads there, this play gives no
                            ' actions.
                            If _playView.FindAll(Function(itm As clsCard) As Boolean
                                                     Return itm.No = clsCard.CardNo.Crossroads
                                                 End Function).Count = 1 Then _CntAction += 3


                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：開発  (Develop)
                        ' カード種類 ：アクション
                        ' コスト     ：3
                        ' 枚数       ：10
                        ' カード効果：手札にあるカードを１枚廃棄する:
                        '             コストがその１枚のカードより１コスト高いサプライのカードを獲得し、
                        '             さらにコストがその１枚のカードより１コスト低いサプライのカードを獲得する(この２枚は、好きな順番で自分の山札の上に置く)。
                        Case clsCard.CardNo.Develop
                            Dim handPos As Integer
                            Dim gainCost As Integer
                            Dim trashItem As clsCard
                            Dim getItems As List(Of clsCard.CardNo)
                            Dim gainItem As clsCard.CardNo

                            ' With an empty hand Develop does nothing at all: no trash and no
                            ' gains.
                            If .Hands.Count > 0 Then
                                SendGameInfo(-1)
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False)

                                SendErrPrompt(errPrompt, useIndex)
                                ' The wait ends only on an index inside the hand, so trashing is
                                ' mandatory. A negative or out-of-range answer simply keeps the
                                ' loop waiting and does not send the prompt again.
                                Do : Loop Until _return.GetReturn(handPos) AndAlso handPos >= 0 AndAlso handPos < .Hands.Count
                                ' The card is taken out of the hand before TrashCard, and
                                ' trashItem keeps the reference, so its Coin and Potion can still
                                ' be read for both gains.
                                trashItem = .Hands(handPos)
                                .RemoveHands(trashItem)
                                TrashCard(useIndex, trashItem)

                                getItems = New List(Of clsCard.CardNo)
                                ' The cheaper card is asked for first, then the dearer one.
                                ' Trashing a 4-coin card asks for a 3-coin card and then a 5-coin
                                ' card, and the trashed card's Potion is passed to both. Each
                                ' choice is offered only if IsCanGainCost reports a candidate, so
                                ' getItems ends with 0, 1 or 2 entries.
                                gainCost = trashItem.Coin - 1
                                If IsCanGainCost(gainCost, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                    gainItem = WaitSupplySelect(playingCard, useIndex, vbTab, "", gainCost, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                    ' Only the chosen card number is recorded here; nothing is
                                    ' gained until both choices are made, which is what lets the
                                    ' player set their order afterwards.
                                    getItems.Add(gainItem)
                                    SendSound(clsSound.SoundType.Cancel)
                                End If

                                gainCost = trashItem.Coin + 1
                                If IsCanGainCost(gainCost, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                    gainItem = WaitSupplySelect(playingCard, useIndex, vbTab, "", gainCost, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                    getItems.Add(gainItem)
                                    SendSound(clsSound.SoundType.Cancel)
                                End If

                                ' With no entries nothing is gained, and with one entry there is
                                ' nothing to order. With two, the player is asked which card is
                                ' gained first. Both go to GainPosition.DeckTop, so the choice
                                ' decides which of the two is placed first.
                                Select Case getItems.Count
                                    Case 0
                                    Case 1 : GainCard(useIndex, getItems(0), GainPosition.DeckTop)
                                    Case 2
                                        clsMakeSelectorStr.Init(2, useIndex, "どっちから置く？", "", "")
                                        For Each gItem As clsCard.CardNo In getItems
                                            clsMakeSelectorStr.AddCard(gItem, "置く")
                                        Next
                                        SendDataSelect(playingCard, "獲得した先に山札の上に置くカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                        Dim selReturn As Integer
                                        Do : Loop Until _return.GetReturn(selReturn)
                                        ' An answer of 0 gains getItems(0) first, the cheaper card
                                        ' when both were offered. Any other answer, including a
                                        ' negative one, gains getItems(1) first.
                                        If selReturn = 0 Then
                                            GainCard(useIndex, getItems(0), GainPosition.DeckTop)
                                            GainCard(useIndex, getItems(1), GainPosition.DeckTop)
                                        Else
                                            GainCard(useIndex, getItems(1), GainPosition.DeckTop)
                                            GainCard(useIndex, getItems(0), GainPosition.DeckTop)
                                        End If
                                End Select

                                .SendPlayerInfo()
                                getItems.Clear()
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：公爵夫人  (Duchess)
                        ' カード種類 ：アクション
                        ' コスト     ：2
                        ' 枚数       ：-
                        ' カード効果：＋２コイン
                        '             あなた、および、ほかの各プレイヤーは、それぞれ以下を行う:山札から１枚捲る。
                        '             そのプレイヤーが捲ったカードを、それぞれ捨て札にするかその山札に戻す。
                        Case clsCard.CardNo.Duchess
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim drawCard As List(Of clsCard)
                            Dim selReturn As Integer
                            Dim playerNum As Integer
                            Dim anotherPlayer() As Integer

                            ' Duchess's +2 coins are added before anyone reveals, and SendGameInfo
                            ' publishes them before the first prompt.
                            _CntCoinPlus += 2

                            SendGameInfo(-1)

                            ' 山札が十分でなければ捨て札をシャッフル
                            drawCard = .Draw(1)
                            ' The acting player is asked only when Draw returns a card. An empty
                            ' list skips the question and goes straight on to the other players.
                            If drawCard.Count > 0 Then

                                clsMakeSelectorStr.Init(1, useIndex, "あなたのカード")
                                clsMakeSelectorStr.InitAnother(1, useIndex, .Name & " のカード")
                                ' The selector holds one card with a face and a back view. An
                                ' answer of 0 discards it, and any other value passes it to
                                ' PutDeckTopCard.
                                clsMakeSelectorStr.AddCard(drawCard(0).No, clsCard.CardNo.Back, "捨てる", "戻す")

                                SendDataSelect(playingCard, "あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)

                                Do : Loop Until _return.GetReturn(selReturn)
                                If selReturn = 0 Then
                                    DiscardCard(useIndex, drawCard(0))
                                Else
                                    PutDeckTopCard(useIndex, drawCard(0))
                                End If

                            End If

                            ' 相手の山札を１枚捨てるか山札に戻すか？
                            anotherPlayer = GetAnotherIndex(useIndex)
                            ' Duchess is not an attack: there is no IsGuard check, so every index
                            ' from GetAnotherIndex takes part, in the order that array gives.
                            For playerNum = 0 To anotherPlayer.Count - 1
                                With _player(anotherPlayer(playerNum))
                                    ' IsReaction is raised only while this player decides, and
                                    ' SendPlayerList is sent so the clients can show whose choice
                                    ' is pending. It is lowered again before the next player,
                                    ' whether or not a card was drawn.
                                    .IsReaction = True
                                    SendPlayerList()
                                    drawCard = .Draw(1)
                                    If drawCard.Count > 0 Then
                                        SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)

                                        clsMakeSelectorStr.Init(1, anotherPlayer(playerNum), .Name & " のカード")
                                        clsMakeSelectorStr.AddCard(drawCard(0).No, clsCard.CardNo.Back, "捨てる", "戻す")

                                        ' The choice goes to the other player's own index. The
                                        ' effect waits for that answer before moving on, so each
                                        ' player decides in turn and never at the same time as
                                        ' another.
                                        SendDataSelect(playingCard, "あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", anotherPlayer(playerNum), clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)

                                        Do : Loop Until _return.GetReturn(selReturn)
                                        If selReturn = 0 Then
                                            DiscardCard(anotherPlayer(playerNum), drawCard(0))
                                        Else
                                            PutDeckTopCard(anotherPlayer(playerNum), drawCard(0))
                                        End If

                                    End If
                                    .IsReaction = False
                                End With
                            Next

                            ' The last SendPlayerList publishes the IsReaction flags after the
                            ' final player's flag has been lowered.
                            SendPlayerList()

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：大使館  (Embassy)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋５カードを引く
                        '             あなたの手札を３枚捨て札にする。
                        '             このカードを獲得したとき、ほかの各プレイヤーは銀貨カードを１枚獲得する。
                        Case clsCard.CardNo.Embassy
                            Dim handPos As Integer
                            Dim discardList As List(Of clsCard)
                            Dim discardItem As clsCard

                            ' The five cards are drawn before any discard, so the three discards
                            ' may include cards just drawn.
                            .DrawToHands(5)

                            discardList = New List(Of clsCard)
                            ' The loop stops at three discards or at an empty hand, whichever
                            ' comes first; with only two cards in hand, just two are discarded. An
                            ' index outside the hand is ignored and the same count is asked again.
                            Do While .Hands.Count <> 0 AndAlso discardList.Count < 3
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (3 - discardList.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex, False)
                                Do : Loop Until _return.GetReturn(handPos)
                                If handPos >= 0 AndAlso handPos < .Hands.Count Then
                                    ' The card leaves the hand and is animated at once, but it is
                                    ' only collected here and reaches DiscardCard after the loop.
                                    discardItem = .Hands(handPos)
                                    .RemoveHands(discardItem)
                                    discardList.Add(discardItem)
                                    SendDiscardAnime(useIndex, discardItem.No)
                                End If
                            Loop
                            ' Discarding after all the picks means the discard pile receives the
                            ' cards in the order picked, and none of them is processed while the
                            ' hand is still being chosen from.
                            For Each discardItem In discardList
                                DiscardCard(useIndex, discardItem, False)
                            Next
                            discardList.Clear()

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：御用商人  (Haggler)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋２コイン
                        '             このカードがプレイされている間にカードを購入するたび、そのカードより安い勝利点以外のカードを１枚獲得する。
                        Case clsCard.CardNo.Haggler
                            ' 開始：ほかのカード効果発動。
                            ' 終了：解除

                            ' コイン数アップ
                            _CntCoinPlus += 2

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：公道  (Highway)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋１カードを引く
                        '             ＋１アクション
                        '             このカードがプレイされている間、カードのコストは１コイン少なくなる(０コストより少なくはならない)。
                        Case clsCard.CardNo.Highway
                            ' Highway gives only its +1 card and +1 action here; the cost
                            ' reduction is set up in the InPlay branch.
                            .DrawToHands(1)
                            _CntAction += 1

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：旅籠  (Inn)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋２カードを引く
                        '             ＋２アクション
                        '             あなたの手札２枚を捨て札にする。
                        '             このカードを獲得したとき、捨て札にあるアクションカードを何枚でも公開し、山札に混ぜてシャッフルしてもよい。
                        Case clsCard.CardNo.Inn
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim handPos As Integer
                            Dim discardList As List(Of clsCard)
                            Dim discardItem As clsCard

                            ' 開始：自分→自動で山札はシャッフル
                            .DrawToHands(2)
                            ' Inn draws two cards and gains two actions before asking for
                            ' discards, so the drawn cards can be among those discarded.
                            _CntAction += 2

                            ' 手札2枚を選択して捨てる
                            SendGameInfo(-1)
                            discardList = New List(Of clsCard)
                            ' This follows the same pattern as Embassy with a limit of two:
                            ' invalid indices repeat the prompt, an empty hand ends the loop
                            ' early, and DiscardCard runs only after both picks are made.
                            Do While .Hands.Count <> 0 AndAlso discardList.Count < 2
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - discardList.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex, False)
                                Do : Loop Until _return.GetReturn(handPos)
                                If handPos >= 0 AndAlso handPos < .Hands.Count Then
                                    discardItem = .Hands(handPos)
                                    .RemoveHands(discardItem)
                                    discardList.Add(discardItem)
                                    SendDiscardAnime(useIndex, discardItem.No)
                                End If
                            Loop
                            For Each discardItem In discardList
                                DiscardCard(useIndex, discardItem, False)
                            Next
                            discardList.Clear()

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：万能選手  (Jack of All Trades)
                        ' カード種類 ：アクション
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：銀貨カードを１枚獲得し、
                        '             山札を１枚捲る:そのカードを捨て札にするか、山札に戻す。
                        '             さらに、あなたの手札が５枚になるまで引く。
                        '             （手札が５枚以上であれば、カードは引かない。）
                        '             財宝でないカードをあなたの手札から廃棄してもよい。
                        Case clsCard.CardNo.JackOfAllTrades
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim handNum As Integer
                            Dim drawCard As List(Of clsCard)
                            Dim selReturn As Integer
                            Dim handPos As Integer
                            Dim trashItem As clsCard

                            '--------------------------------------------------------------

                            ' 銀貨１枚を獲得する
                            GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Discard)

                            ' 山札を１枚めくる：山札が十分でなければ捨て札をシャッフル
                            drawCard = .Draw(1)
                            ' The Silver has already been gained to the discard pile before this
                            ' reveal. Only the returned list is used, and an empty list skips the
                            ' question. An answer of 0 discards the revealed card and any other
                            ' value returns it with PutDeckTopCard.
                            If drawCard.Count > 0 Then

                                clsMakeSelectorStr.Init(1, useIndex, "あなたのカード")
                                clsMakeSelectorStr.InitAnother(1, useIndex, .Name & " のカード")
                                clsMakeSelectorStr.AddCard(drawCard(0).No, clsCard.CardNo.Back, "捨てる", "戻す")

                                SendDataSelect(playingCard, "あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)

                                Do : Loop Until _return.GetReturn(selReturn)
                                If selReturn = 0 Then
                                    DiscardCard(useIndex, drawCard(0))
                                Else
                                    PutDeckTopCard(useIndex, drawCard(0))
                                End If

                            End If

                            ' 手札を５枚にする
                            handNum = 5 - .Hands.Count
                            ' handNum is five minus the hand size: three cards in hand draw two
                            ' more. With five or more cards it is zero or negative, so nothing is
                            ' drawn.
                            If handNum > 0 Then .DrawToHands(handNum)

                            ' 手札に財宝でないカードがあれば廃棄するか選択
                            If .Hands.Exists(Function(itm As clsCard) As Boolean
                                                 Return Not itm.IsType(clsCard.CardType.Treasure)
                                             End Function) Then
                                Do
                                    SendDataSelect(playingCard, "廃棄する財宝でないカードを選択してください", "廃棄しない", SelectPlace.Hands, useIndex, False)
                                    SendErrPrompt(errPrompt, useIndex)
                                    Do : Loop Until _return.GetReturn(handPos)
                                    ' A negative answer declines the trash. An index past the end
                                    ' of the hand falls through both tests and repeats the prompt
                                    ' silently. A Treasure sets errPrompt and repeats it. The
                                    ' first non-Treasure picked is trashed and ends the loop.
                                    If handPos < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    ElseIf handPos < .Hands.Count Then
                                        trashItem = .Hands(handPos)
                                        If trashItem.IsType(clsCard.CardType.Treasure) Then
                                            errPrompt = "財宝でないカードを選択してください"
                                        Else
                                            .RemoveHands(trashItem)
                                            TrashCard(useIndex, trashItem)
                                            Exit Do
                                        End If
                                    End If
                                Loop
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：高官  (Mandarin)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋３コイン
                        '             手札にあるカードを１枚、あなたの山札の上に置く。
                        Case clsCard.CardNo.Mandarin
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim handPos As Integer
                            Dim putCard As clsCard

                            ' 開始：自分→自動で山札はシャッフル
                            _CntCoinPlus += 3
                            SendGameInfo(-1)

                            ' The +3 coins are granted even when the hand is empty; only the
                            ' put-back is skipped then. With cards in hand the put-back is
                            ' mandatory, because the wait ends only on a valid index.
                            If .Hands.Count > 0 Then
                                SendDataSelect(playingCard, "山札の上に戻すカードを選択してください", "", SelectPlace.Hands, useIndex, False)
                                SendErrPrompt(errPrompt, useIndex)
                                Do : Loop Until _return.GetReturn(handPos) AndAlso handPos >= 0 AndAlso handPos < .Hands.Count

                                ' The card is taken out of the hand before PutDeckTopCard, so it
                                ' is never in both places at once.
                                putCard = .Hands(handPos)
                                .RemoveHands(putCard)
                                PutDeckTopCard(useIndex, putCard)

                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：名家  (Margrave)
                        ' カード種類 ：アクション - 攻撃
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋３カードを引く
                        '             ＋１購入
                        '             ほかの各プレイヤーは、手札が３枚より多ければ山札から１枚引き、その上で、手札が３枚になるまで捨てる。
                        Case clsCard.CardNo.Margrave
                            ' 開始：自分＋効果発動。
                            ' 開始：ほかのカード効果発動。終了：解除
                            Dim anotherPlayer() As Integer
                            Dim playerNum As Integer
                            Dim attackPlayer As clsPlayerData
                            Dim discardList As List(Of clsCard)
                            Dim handPos As Integer
                            Dim discardItem As clsCard

                            ' The Margrave player's +3 cards and +1 buy are applied and published
                            ' before any other player is attacked.
                            .DrawToHands(3)
                            _CntBuy += 1
                            SendGameInfo(-1)

                            anotherPlayer = GetAnotherIndex(useIndex)
                            For playerNum = 0 To anotherPlayer.Count - 1
                                ' A player for whom viewCard.IsGuard returns True is skipped
                                ' entirely: no flag, no draw and no discard.
                                If viewCard.IsGuard(anotherPlayer(playerNum)) Then Continue For

                                attackPlayer = _player(anotherPlayer(playerNum))

                                ' The hand size is checked before the draw, so a hand of exactly
                                ' three is left alone. A hand of five first draws to six and must
                                ' then discard three to get back to three.
                                If attackPlayer.Hands.Count > 3 Then
                                    attackPlayer.IsAttacked = True
                                    SendPlayerList()

                                    attackPlayer.DrawToHands(1)
                                    discardList = New List(Of clsCard)
                                    SendSound(clsSound.SoundType.Turn, attackPlayer.ClientHandleSelect)
                                    Do
                                        ' This discard prompt goes to the attacked player's index,
                                        ' not to useIndex.
                                        SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, anotherPlayer(playerNum), False, True)
                                        Do : Loop Until _return.GetReturn(handPos)
                                        ' An answer of -1 ends the discards even while the hand is
                                        ' still above three. Other negative or out-of-range
                                        ' answers repeat the prompt.
                                        If handPos = -1 Then Exit Do
                                        If handPos < 0 OrElse handPos >= attackPlayer.Hands.Count Then Continue Do
                                        discardItem = attackPlayer.Hands(handPos)
                                        attackPlayer.RemoveHands(discardItem)
                                        discardList.Add(discardItem)
                                        SendDiscardAnime(anotherPlayer(playerNum), discardItem.No)
                                    Loop While attackPlayer.Hands.Count > 3

                                    ' As with Embassy, the chosen cards leave the hand and are
                                    ' animated at once but reach DiscardCard only after the
                                    ' attacked player has finished.
                                    For Each discardItem In discardList
                                        DiscardCard(anotherPlayer(playerNum), discardItem, False)
                                    Next
                                    discardList.Clear()
                                    ' IsAttacked is lowered only for players who were raised
                                    ' above, that is, players with more than three cards. The
                                    ' final SendPlayerList after the loop publishes the result for
                                    ' everyone.
                                    attackPlayer.IsAttacked = False
                                End If

                            Next
                            SendPlayerList()

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：貴族の盗賊団  (Noble Brigand)
                        ' カード種類 ：アクション - 攻撃
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             このカードを購入したとき、またはプレイしたとき、ほかの各プレイヤーは山札から２枚捲る。
                        '             捲った銀貨カードや金貨カードのうち１枚をあなたが選んで廃棄し、残りは捨て札にする。
                        '             金貨カードを捲らなかったプレイヤーは銅貨カードを１枚獲得する。
                        '             あなたは廃棄されたカードを獲得する。
                        Case clsCard.CardNo.NobleBrigand
                            ' 開始：自分＋効果発動。
                            ' 開始：ほかのカード効果発動。終了：解除
                            _CntCoinPlus += 1

                            SendGameInfo(-1)
                            ' After its +1 coin the play effect calls this method again with
                            ' BuyThis, passing firstCall by reference. Playing and buying Noble
                            ' Brigand therefore run the same attack code in the BuyThis branch.
                            PlayCardHinterlands(useIndex, playingCard, clsCard.ActionType.BuyThis, viewCard, targetCard, gainPos, firstCall)

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：遊牧民の野営地  (Nomad Camp)
                        ' カード種類 ：アクション
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：＋１購入
                        '             ＋２コイン
                        Case clsCard.CardNo.NomadCamp
                            ' Nomad Camp adds one buy and two coins and publishes them at once; it
                            ' asks nothing.
                            _CntBuy += 1
                            _CntCoinPlus += 2
                            SendGameInfo(-1)

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：オアシス  (Oasis)
                        ' カード種類 ：アクション
                        ' コスト     ：3
                        ' 枚数       ：10
                        ' カード効果：＋１カードを引く
                        '             ＋１アクション
                        '             ＋１コイン
                        '             あなたの手札から１枚捨てる。
                        Case clsCard.CardNo.Oasis
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim handPos As Integer
                            Dim discardItem As clsCard

                            ' Oasis gives its card, action and coin before the discard, so the
                            ' card just drawn can be the one discarded.
                            .DrawToHands(1)
                            _CntAction += 1
                            _CntCoinPlus += 1
                            SendGameInfo(-1)

                            ' With cards in hand the discard is mandatory: the wait loop accepts
                            ' only an index inside the hand and never re-sends the prompt.
                            If .Hands.Count > 0 Then
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください", "", SelectPlace.Hands, useIndex, False)
                                Do : Loop Until _return.GetReturn(handPos) AndAlso handPos >= 0 AndAlso handPos < .Hands.Count
                                discardItem = .Hands(handPos)
                                .RemoveHands(discardItem)
                                DiscardCard(useIndex, discardItem)
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：預言者  (Oracle)
                        ' カード種類 ：アクション - 攻撃
                        ' コスト     ：3
                        ' 枚数       ：10
                        ' カード効果：あなた、および、ほかの各プレイヤーは、それぞれ以下を行う:山札を２枚捲る。
                        '             あなたは、捲ったカードを全て捨て札にするか、好きな順番で山札に戻すかを選ぶ。
                        '             その後、＋２カードを引く。
                        Case clsCard.CardNo.Oracle
                            ' 開始：自分＋効果発動。
                            ' 開始：ほかのカード効果発動。終了：解除
                            Dim getCard As List(Of clsCard)
                            Dim anotherPlayer() As Integer
                            Dim playerNum As Integer
                            Dim attackPlayer As clsPlayerData
                            Dim selReturn As Integer

                            ' 自分の山札から２枚めくる
                            getCard = .Draw(2)
                            ' The Oracle player first settles the own two revealed cards. An
                            ' answer of -1 discards both, and -2 starts putting them back one at a
                            ' time. A single drawn card uses the same prompt.
                            If getCard.Count > 0 Then

                                ' 追加アクション選択
                                clsMakeSelectorStr.Init(2, useIndex, "あなた のカード", "捨てる", "戻す")
                                ' Draw(2) may return fewer than two cards, and each one gets its
                                ' own slot in the selector.
                                clsMakeSelectorStr.InitAnother(2, useIndex, .Name & " のカード")
                                For Each itm As clsCard In getCard
                                    clsMakeSelectorStr.AddCard(itm.No)
                                Next
                                SendDataSelect(playingCard, "あなた のカードを捨て札にするか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)

                                Do : Loop Until _return.GetReturn(selReturn)
                                Select Case selReturn
                                Case -1
                                    For Each itm As clsCard In getCard
                                        DiscardCard(useIndex, itm)
                                    Next

                                Case -2
                                    SendSound(clsSound.SoundType.Cancel)

                                    ' The return loop rebuilds the selector on every pass from
                                    ' getCard. Cards already put back appear as empty CardNo.None
                                    ' slots, so the slot positions never shift.
                                    Do
                                        clsMakeSelectorStr.Init(2, useIndex, "あなた のカード")
                                        clsMakeSelectorStr.InitAnother(2, useIndex, .Name & " のカード")

                                        ' selReturn counts the cards still waiting to be returned.
                                        ' The loop ends when it reaches zero.
                                        selReturn = 0
                                        For Each itm As clsCard In getCard
                                            If itm Is Nothing Then
                                                clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
                                            Else
                                                clsMakeSelectorStr.AddCard(itm.No, clsCard.CardNo.Back, "戻す")
                                                selReturn += 1
                                            End If
                                        Next
                                        ' The loop ends when no card is left to return, after both
                                        ' have been put back, or after one if only one was drawn.
                                        If selReturn = 0 Then Exit Do

                                        SendDataSelect(playingCard, "公開したカードを順番に山札に戻してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                        Do : Loop Until _return.GetReturn(selReturn)
                                        ' Any nonzero answer is collapsed to 1, so 0 picks the
                                        ' first card and anything else the second. With only one
                                        ' card drawn, a nonzero answer becomes 1, fails the length
                                        ' test and repeats the prompt.
                                        If selReturn <> 0 Then selReturn = 1
                                        If selReturn >= getCard.Count OrElse getCard(selReturn) Is Nothing Then Continue Do
                                        ' Each pick is put on the deck at once and its slot set to
                                        ' Nothing, so the order of picks is the order of
                                        ' PutDeckTopCard calls.
                                        If selReturn = 0 Then
                                            PutDeckTopCard(useIndex, getCard(0))
                                            getCard(0) = Nothing
                                        Else
                                            PutDeckTopCard(useIndex, getCard(1))
                                            getCard(1) = Nothing
                                        End If
                                    Loop
                                End Select
                            End If

                            anotherPlayer = GetAnotherIndex(useIndex)
                            For playerNum = 0 To anotherPlayer.Count - 1
                                ' A player for whom viewCard.IsGuard returns True reveals nothing.
                                ' Every other player is marked IsAttacked for the duration of
                                ' their reveal.
                                If viewCard.IsGuard(anotherPlayer(playerNum)) Then Continue For

                                attackPlayer = _player(anotherPlayer(playerNum))
                                attackPlayer.IsAttacked = True
                                SendPlayerList()

                                ' 山札から２枚めくる
                                getCard = attackPlayer.Draw(2)
                                If getCard.Count > 0 Then

                                    ' 追加アクション選択
                                    clsMakeSelectorStr.Init(2, anotherPlayer(playerNum), attackPlayer.Name & " のカード", "捨てる", "戻す")
                                    For Each itm As clsCard In getCard
                                        clsMakeSelectorStr.AddCard(itm.No)
                                    Next
                                    ' The keep-or-discard prompt for this player's cards is sent
                                    ' to useIndex, so the Oracle player decides it. The attacked
                                    ' player is only asked later, to order the cards when they go
                                    ' back.
                                    SendDataSelect(playingCard, attackPlayer.Name & " のカードを捨て札にするか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)

                                    Do : Loop Until _return.GetReturn(selReturn)
                                    Select Case selReturn
                                    Case -1
                                        For Each itm As clsCard In getCard
                                            DiscardCard(anotherPlayer(playerNum), itm)
                                        Next

                                    Case -2
                                        SendSound(clsSound.SoundType.Cancel)
                                        ' Only on the return path is the attacked player sent the
                                        ' turn sound and the ordering prompt, which goes to their
                                        ' own index.
                                        SendSound(clsSound.SoundType.Turn, attackPlayer.ClientHandleSelect)
                                        Do
                                            clsMakeSelectorStr.Init(2, anotherPlayer(playerNum), "あなた のカード")
                                            clsMakeSelectorStr.InitAnother(2, anotherPlayer(playerNum), attackPlayer.Name & " のカード")

                                            selReturn = 0
                                            For Each itm As clsCard In getCard
                                                If itm Is Nothing Then
                                                    clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
                                                Else
                                                    clsMakeSelectorStr.AddCard(itm.No, clsCard.CardNo.Back, "戻す")
                                                    selReturn += 1
                                                End If
                                            Next
                                            If selReturn = 0 Then Exit Do

                                            SendDataSelect(playingCard, "公開したカードを順番に山札に戻してください", "", anotherPlayer(playerNum), clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                            Do : Loop Until _return.GetReturn(selReturn)
                                            ' The same collapsing applies here: 0 picks the first
                                            ' card, any nonzero answer the second, and a second
                                            ' slot that is missing or already empty repeats the
                                            ' prompt.
                                            If selReturn <> 0 Then selReturn = 1
                                            If selReturn >= getCard.Count OrElse getCard(selReturn) Is Nothing Then Continue Do
                                            If selReturn = 0 Then
                                                PutDeckTopCard(anotherPlayer(playerNum), getCard(0))
                                                getCard(0) = Nothing
                                            Else
                                                PutDeckTopCard(anotherPlayer(playerNum), getCard(1))
                                                getCard(1) = Nothing
                                            End If
                                        Loop
                                    End Select
                                End If

                                ' The flag is lowered whether or not any card was revealed, so a
                                ' player with nothing to draw is marked and released without a
                                ' prompt.
                                attackPlayer.IsAttacked = False
                            Next
                            SendPlayerList()
                            ' The +2 cards come only after every player's reveal is settled, so
                            ' any cards the Oracle player put back on their own deck are already
                            ' there when this draw happens.
                            .DrawToHands(2)

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：策謀  (Scheme)
                        ' カード種類 ：アクション
                        ' コスト     ：3
                        ' 枚数       ：10
                        ' カード効果：＋１カードを引く
                        '             ＋１アクション
                        '             この手番のクリーンアップ時、プレイしたアクションカードを１枚選び、あなたの山札の上に置いてもよい。
                        Case clsCard.CardNo.Scheme
                            .DrawToHands(1)
                            _CntAction += 1
                            ' SchemeCnt grows by one on each play, so two Schemes played this turn
                            ' leave it at 2.
                            .SchemeCnt += 1

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：香辛料商人  (Spice Merchant)
                        ' カード種類 ：アクション
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：手札の財宝カードを１枚廃棄してもよい。そうしたならば、
                        '             ＋２カードを引く＋１アクション または ＋２コイン＋１購入 のどちらかを選ぶ。
                        Case clsCard.CardNo.SpiceMerchant
                            Dim trashPos As Integer
                            Dim trashItem As clsCard

                            ' The trash prompt is offered only if a Treasure is in hand. Otherwise
                            ' Spice Merchant gives nothing.
                            If .Hands.Exists(Function(itm As clsCard) As Boolean
                                                 Return itm.IsType(clsCard.CardType.Treasure)
                                             End Function) Then

                                Do
                                    SendDataSelect(playingCard, "廃棄する財宝カードを選択してください", "廃棄しない", SelectPlace.Hands, useIndex, False)
                                    SendErrPrompt(errPrompt, useIndex)

                                    Do : Loop Until _return.GetReturn(trashPos)
                                    ' A negative answer declines, and nothing else is given. An
                                    ' index past the hand repeats the prompt silently, and a
                                    ' non-Treasure sets errPrompt and repeats it.
                                    If trashPos < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    ElseIf trashPos < .Hands.Count Then
                                        trashItem = .Hands(trashPos)
                                        If trashItem.IsType(clsCard.CardType.Treasure) Then
                                            .RemoveHands(trashItem)
                                            TrashCard(useIndex, trashItem)

                                            ' The choice is read back into trashPos. An answer of
                                            ' 0 gives +2 cards and +1 action, and any other value
                                            ' gives +2 coins and +1 buy. ChoiceString records
                                            ' which one was taken on viewCard, and SendPlayCards
                                            ' pushes the updated play area.
                                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "＋２ドロー" & vbCr & "＋１アクション", "＋２コイン" & vbCrLf & "＋１購入")
                                            Do : Loop Until _return.GetReturn(trashPos)
                                            If trashPos = 0 Then
                                                SendSound(clsSound.SoundType.Draw)
                                                .DrawToHands(2)
                                                _CntAction += 1
                                                viewCard.ChoiceString = "ﾄﾞﾛｰｱｸ"
                                            Else
                                                SendSound(clsSound.SoundType.Coin)
                                                _CntCoinPlus += 2
                                                _CntBuy += 1
                                                viewCard.ChoiceString = "ｺｲﾝ購入"
                                            End If
                                            SendPlayCards()
                                            Exit Do
                                        Else
                                            errPrompt = "財宝カードを選択してください"
                                        End If
                                    End If
                                Loop

                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：厩舎  (Stables)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：財宝カードを１枚捨て札にしてもよい:＋３カードを引く
                        '             ＋１アクション
                        Case clsCard.CardNo.Stables
                            Dim handPos As Integer
                            Dim discardItem As clsCard

                            ' The discard is offered only when a Treasure is in hand. Declining
                            ' with a negative answer gives nothing at all, not even the action.
                            If .Hands.Exists(Function(itm As clsCard) As Boolean
                                                 Return itm.IsType(clsCard.CardType.Treasure)
                                             End Function) Then
                                Do
                                    SendDataSelect(playingCard, "捨て札にする財宝カードを選択してください", "捨てない", SelectPlace.Hands, useIndex, False)
                                    SendErrPrompt(errPrompt, useIndex)

                                    Do : Loop Until _return.GetReturn(handPos)
                                    If handPos < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    ElseIf handPos < .Hands.Count Then
                                        discardItem = .Hands(handPos)
                                        ' The Treasure is discarded before the three cards are
                                        ' drawn. A non-Treasure pick sets errPrompt and repeats
                                        ' the prompt; an index past the hand repeats it silently.
                                        If discardItem.IsType(clsCard.CardType.Treasure) Then
                                            .RemoveHands(discardItem)
                                            DiscardCard(useIndex, discardItem)
                                            .DrawToHands(3)
                                            _CntAction += 1
                                            viewCard.ChoiceString = "ﾄﾞﾛｰｱｸ"
                                            SendPlayCards()
                                            Exit Do
                                        Else
                                            errPrompt = "財宝カードを選択してください"
                                        End If
                                    End If
                                Loop

                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：交易商  (Trader)
                        ' カード種類 ：アクション
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：手札のカード１枚を廃棄する:そのコスト１につき銀貨カードを１枚獲得する。
                        Case clsCard.CardNo.Trader
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim handPos As Integer
                            Dim trashItem As clsCard
                            Dim loopCnt As Integer

                            ' With cards in hand the trash is mandatory: the wait accepts only an
                            ' index inside the hand.
                            If .Hands.Count > 0 Then
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False)
                                Do : Loop Until _return.GetReturn(handPos) AndAlso handPos >= 0 AndAlso handPos < .Hands.Count
                                trashItem = .Hands(handPos)
                                .RemoveHands(trashItem)
                                TrashCard(useIndex, trashItem)

                                ' One Silver is gained per point of trashItem.Coin: trashing a
                                ' 4-coin card gains four, and a 0-coin card runs the loop zero
                                ' times and gains none.
                                For loopCnt = 1 To trashItem.Coin
                                    GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Discard)
                                Next

                            End If

                    End Select
                    ' Every card in the Action branch ends with this SendGameInfo, including card
                    ' numbers that matched no case.
                    SendGameInfo()

                Case clsCard.ActionType.InPlay
                    Select Case playingCard.No

                        Case clsCard.CardNo.Highway
                            ' While Highway is in play it registers a cost decrease of 1, passing
                            ' this card as the last argument.
                            clsCard.SetDecreaseCost(1, 0, clsCard.CardType.System, TurnPhase.EndGame, clsCard.CardNo.None, playingCard)

                    End Select

                Case clsCard.ActionType.Treasure
                    Select Case playingCard.No
                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：隠し財産  (Cache)
                        ' カード種類 ：財宝
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋３コイン
                        '             このカードを獲得したとき、銅貨カードを２枚獲得する。
                        Case clsCard.CardNo.Cache
                            ' 開始：自分＋効果発動。攻撃ではない
                            _CntCoinPlus += 3

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：愚者の黄金  (Fool's Gold)
                        ' カード種類 ：財宝 - リアクション
                        ' コスト     ：2
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             この手番に既に愚者の黄金をプレイしていたならば、代わりに＋４コイン。
                        '             ほかのプレイヤーが属州カードを獲得したとき、手札のこのカードを廃棄してもよい。そうしたならば金貨カードを１枚獲得し、山札の上に置く。
                        Case clsCard.CardNo.FoolsGold
                            ' 開始：自分＋効果発動。攻撃ではない
                            If _playView.FindAll(Function(itm As clsCard) As Boolean
                                                     Return itm.No = clsCard.CardNo.FoolsGold
                                                 End Function).Count > 1 Then
                                ' A count of one Fool's Gold in _playView gives +1; two or more
                                ' give +4.
                                _CntCoinPlus += 4
                            Else
                                _CntCoinPlus += 1
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：不正利得  (Ill-Gotten Gains)
                        ' カード種類 ：財宝
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             銅貨カードを１枚獲得し、手札に加えてもよい。
                        '             このカードを獲得したとき、ほかの各プレイヤーは呪いカードを１枚獲得する。
                        Case clsCard.CardNo.IllGottenGains
                            ' 開始：自分＋効果発動。攻撃ではない
                            Dim answer As Integer

                            ' The +1 coin is published before the Copper question, so the client
                            ' shows the new total while the player decides.
                            _CntCoinPlus += 1
                            SendGameInfo(-1)

                            SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Copper) & "を獲得しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Copper) & "を...", "獲得する", "獲得しない")
                            Do : Loop Until _return.GetReturn(answer)
                            ' An answer of 0 gains a Copper straight into the hand; any other
                            ' answer gains nothing and plays the cancel sound.
                            If answer = 0 Then
                                GainCard(useIndex, clsCard.CardNo.Copper, GainPosition.Hand)
                            Else
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                    End Select
                    ' The Treasure branch publishes game info once at the end, for every Treasure
                    ' card including those with no case here.
                    SendGameInfo()

                Case clsCard.ActionType.GameEnd
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：農地  (Farmland)
                        ' カード種類 ：勝利点
                        ' コスト     ：6
                        ' 枚数       ：10
                        ' カード効果：＋２勝利点
                        '             このカードを購入したとき、手札のカードを１枚廃棄し、そのカードより２コスト高いカードを１枚獲得する。
                        Case clsCard.CardNo.Farmland
                            ' Farmland always scores 2; its trash-and-gain happens in the BuyThis
                            ' branch.
                            .Victory += 2

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：シルクロード  (Silk Road)
                        ' カード種類 ：勝利点
                        ' コスト     ：4
                        ' 枚数       ：12
                        ' カード効果：あなたのデッキにある勝利点カード４枚につき＋１勝利点(端数切り捨て)。
                        Case clsCard.CardNo.SilkRoad
                            ' Silk Road counts the Victory cards in .Decks and divides with
                            ' integer division: 7 Victory cards give 1 point, 8 give 2, and 3 give
                            ' 0.
                            .Victory += .Decks.FindAll(Function(vItm As clsCard) As Boolean
                                                           Return vItm.IsType(clsCard.CardType.Victory)
                                                       End Function).Count \ 4

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：トンネル  (Tunnel)
                        ' カード種類 ：勝利点 - リアクション
                        ' コスト     ：3
                        ' 枚数       ：12
                        ' カード効果：＋２勝利点
                        '             このカードを捨て札にするとき、公開してもよい:そうしたならば金貨カードを１枚獲得する。
                        Case clsCard.CardNo.Tunnel
                            ' Tunnel always scores 2; revealing it for Gold happens in the DisCard
                            ' branch.
                            .Victory += 2
                    End Select

                Case clsCard.ActionType.GainThis
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：辺境の村  (Border Village)
                        ' カード種類 ：アクション
                        ' コスト     ：6
                        ' 枚数       ：-
                        ' カード効果：＋１カードを引く
                        '             ＋２アクション
                        '             このカードを獲得したとき、このカードより安いカードを１枚獲得する。
                        Case clsCard.CardNo.BorderVillage
                            Dim gainItem As clsCard.CardNo

                            ' The gain is offered at one below this card's coin cost, so a 6-coin
                            ' Border Village passes 5. IsCanGainCost is asked first, and if it
                            ' reports nothing, no prompt is sent.
                            If IsCanGainCost(playingCard.Coin - 1, playingCard.Potion) Then
                                SendSound(clsSound.SoundType.Cancel)
                                gainItem = WaitSupplySelect(playingCard, useIndex, vbTab, "", playingCard.Coin - 1)
                                GainCard(useIndex, gainItem, GainPosition.Discard)
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：隠し財産  (Cache)
                        ' カード種類 ：財宝
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋３コイン
                        '             このカードを獲得したとき、銅貨カードを２枚獲得する。
                        Case clsCard.CardNo.Cache
                            Dim loopCnt As Integer

                            ' Two separate GainCard calls, each placing one Copper in the discard
                            ' pile.
                            For loopCnt = 1 To 2
                                GainCard(useIndex, clsCard.CardNo.Copper, GainPosition.Discard)
                            Next

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：大使館  (Embassy)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋５カードを引く
                        '             あなたの手札を３枚捨て札にする。
                        '             このカードを獲得したとき、ほかの各プレイヤーは銀貨カードを１枚獲得する。
                        Case clsCard.CardNo.Embassy
                            Dim anotherPlayer() As Integer
                            Dim i As Integer

                            ' ほかの各プレイヤーは銀貨カードを１枚獲得する。
                            anotherPlayer = GetAnotherIndex(useIndex)
                            ' Every other index from GetAnotherIndex gains a Silver. No guard
                            ' check applies, because this is a gain effect and not an attack.
                            For i = 0 To anotherPlayer.Count - 1
                                With _player(anotherPlayer(i))
                                    GainCard(anotherPlayer(i), clsCard.CardNo.Silver, GainPosition.Discard)
                                End With
                            Next

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：不正利得  (Ill-Gotten Gains)
                        ' カード種類 ：財宝
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             銅貨カードを１枚獲得し、手札に加えてもよい。
                        '             このカードを獲得したとき、ほかの各プレイヤーは呪いカードを１枚獲得する。
                        Case clsCard.CardNo.IllGottenGains
                            Dim anotherPlayer() As Integer
                            Dim i As Integer

                            ' ほかの各プレイヤーは呪いカードを１枚獲得する。
                            anotherPlayer = GetAnotherIndex(useIndex)
                            ' Likewise every other player gains a Curse to their discard pile,
                            ' with no guard check.
                            For i = 0 To anotherPlayer.Count - 1
                                With _player(anotherPlayer(i))
                                    GainCard(anotherPlayer(i), clsCard.CardNo.Curse, GainPosition.Discard)
                                End With
                            Next

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：旅籠  (Inn)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋２カードを引く
                        '             ＋２アクション
                        '             あなたの手札２枚を捨て札にする。
                        '             このカードを獲得したとき、捨て札にあるアクションカードを何枚でも公開し、山札に混ぜてシャッフルしてもよい。
                        Case clsCard.CardNo.Inn
                            Dim revealList As List(Of clsCard)
                            Dim selPos As Integer
                            Dim selSub As Integer
                            Dim revealCard As clsCard

                            revealList = New List(Of clsCard)
                            ' The loop keeps offering the discard pile for as long as it still
                            ' holds an Action card. It ends either when the player declines or
                            ' when the last Action card has been revealed.
                            Do While .Discards.Exists(Function(itm As clsCard) As Boolean
                                                          Return itm.IsType(clsCard.CardType.Action)
                                                      End Function)
                                SendDataSelectCards(playingCard, "公開する捨て札にあるアクションカードを選択してください", useIndex, String.Empty, "あなたの捨て札のカード", .Discards, "選択終了", False)
                                SendErrPrompt(errPrompt, useIndex)
                                ' A negative selPos ends the reveals. An index past the discard
                                ' pile repeats the prompt; a non-Action card sets errPrompt and
                                ' repeats it. selSub is read but not used.
                                Do : Loop Until _return.GetReturn(selPos, selSub)
                                If selPos < 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If
                                If selPos >= .Discards.Count Then Continue Do
                                revealCard = .Discards(selPos)
                                If Not revealCard.IsType(clsCard.CardType.Action) Then
                                    errPrompt = "アクションカードを選択してください"
                                Else
                                    SendRevealAnime(useIndex, revealCard.No)
                                    revealList.Add(revealCard)
                                    ' The revealed card leaves the discard pile at once, so it
                                    ' cannot be picked twice and the Exists test can run out of
                                    ' Action cards.
                                    .Discards.Remove(revealCard)
                                    .SendPlayerInfo()
                                    ' After the removal, selPos equals Discards.Count only when
                                    ' the removed card was the last entry. For example, with five
                                    ' cards, picking index 4 leaves four, and only then is the top
                                    ' of the discard pile sent again.
                                    If selPos = .Discards.Count Then .SendDiscardTop()
                                End If
                            Loop
                            If revealList.Count > 0 Then
                                For Each revealCard In revealList
                                    .Discards.Remove(revealCard)
                                Next
                                ' The revealed cards are appended to Decks in the order they were
                                ' picked, and the shuffle below then mixes them in.
                                .Decks.AddRange(revealList)
                                revealList.Clear()
                            End If
                            ' The deck is shuffled whenever it holds two or more cards, whether or
                            ' not anything was revealed. A deck of zero or one card is left as it
                            ' is.
                            If .Decks.Count > 1 Then .DeckShuffle()
                            revealList.Clear()
                            .SendPlayerInfo()

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：高官  (Mandarin)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：-
                        ' カード効果：＋３コイン
                        '             手札にあるカードを１枚、あなたの山札の上に置く。
                        '             このカードを獲得したとき、プレイ済みの財宝カードを全て、好きな順番で山札の上に置く。
                        Case clsCard.CardNo.Mandarin
                            ' Nothing inside the loop offers a way out, so the loop ends only when
                            ' .Plays no longer holds a Treasure. The player puts Treasures back
                            ' one at a time, and the order of picks is the order of the
                            ' PutDeckTopCard calls.
                            Do While .Plays.Exists(Function(itm As clsCard) As Boolean
                                                       Return itm.IsType(clsCard.CardType.Treasure)
                                                   End Function)

                                Dim putPos As Integer
                                Dim putCard As clsCard

                                SendDataSelect(playingCard, "プレイ場にある財宝カードを順番に山札へ戻してください", "", SelectPlace.Play, useIndex, False)
                                SendErrPrompt(errPrompt, useIndex)

                                Do : Loop Until _return.GetReturn(putPos)
                                ' The index is checked against _playView rather than .Plays, and
                                ' the card is read from _playView.
                                If putPos < 0 OrElse putPos >= _playView.Count Then Continue Do
                                putCard = _playView(putPos)

                                ' Entries flagged IsBack, IsTrash or IsMulti cannot be picked and
                                ' just repeat the prompt. A non-Treasure sets errPrompt.
                                If putCard.IsBack OrElse putCard.IsTrash Or putCard.IsMulti Then Continue Do
                                If putCard.IsType(clsCard.CardType.Treasure) Then
                                    ' The played entry is marked IsBack, so it can no longer be
                                    ' picked, and is then removed. A fresh clsCard built from
                                    ' No_Exact goes onto the deck in place of the played object.
                                    putCard.IsBack = True
                                    RemovePlayedCard(useIndex, putCard)
                                    PutDeckTopCard(useIndex, New clsCard(putCard.No_Exact))

                                    SendPlayCards()
                                Else
                                    errPrompt = "財宝カードを選択してください"
                                End If
                            Loop

                    End Select

                Case clsCard.ActionType.GainAnother
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：愚者の黄金  (Fool's Gold)
                        ' カード種類 ：財宝 - リアクション
                        ' コスト     ：2
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             この手番に既に愚者の黄金をプレイしていたならば、代わりに＋４コイン。
                        '             ほかのプレイヤーが属州カードを獲得したとき、手札のこのカードを廃棄してもよい。そうしたならば金貨カードを１枚獲得し、山札の上に置く。
                        Case clsCard.CardNo.FoolsGold
                            ' Fool's Gold reacts only when the gained card is a Province; any
                            ' other gain does nothing.
                            If targetCard.No = clsCard.CardNo.Province Then
                                Dim answer As Integer

                                ' デフォルトフォーカスは常に反応に対するフォーカスを行う
                                _player(useIndex).IsReaction = True
                                SendPlayerList()

                                ' 愚者の黄金を廃棄するか？
                                answer = SendRevealSetting(useIndex, clsCard.CardNo.FoolsGold, clsCard.CardNo.FoolsGold, playingCard)
                                ' A negative result from SendRevealSetting means the player must
                                ' be asked directly. The turn sound plays only if firstCall is
                                ' still True, and firstCall is then cleared for the caller, so
                                ' several reactions in a row sound once.
                                If answer < 0 Then
                                    If firstCall Then SendSound(clsSound.SoundType.Turn, _player(useIndex).ClientHandleSelect)
                                    firstCall = False

                                    SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.FoolsGold) & "を廃棄しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.FoolsGold) & "を...", "廃棄する", "廃棄しない")
                                    Do : Loop Until _return.GetReturn(answer)
                                    If answer <> 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                    End If
                                End If
                                ' An answer of 0, whether from the stored setting or from the
                                ' prompt, takes this Fool's Gold out of the hand, trashes it, and
                                ' places a Gold on the deck.
                                If answer = 0 Then
                                    _player(useIndex).RemoveHands(playingCard)
                                    TrashCard(useIndex, playingCard, False)
                                    GainCard(useIndex, clsCard.CardNo.Gold, GainPosition.DeckTop)
                                End If

                                ' IsReaction is lowered and published whichever answer was given.
                                _player(useIndex).IsReaction = False
                                SendPlayerList()

                            End If
                    End Select

                Case clsCard.ActionType.GainInSupply
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：公爵夫人  (Duchess)
                        ' カード種類 ：アクション
                        ' コスト     ：2
                        ' 枚数       ：-
                        ' カード効果：＋２コイン
                        '             あなた、および、ほかの各プレイヤーは、それぞれ以下を行う:山札から１枚捲る。
                        '             そのプレイヤーが捲ったカードを、それぞれ捨て札にするかその山札に戻す。
                        '             公領カードを獲得したとき、公爵夫人を１枚獲得してもよい。
                        Case clsCard.CardNo.Duchess
                            ' Only a Duchy gain offers a Duchess. The cancel sound plays after the
                            ' answer in both cases, and only 0 gains the Duchess to the discard
                            ' pile.
                            If targetCard.No = clsCard.CardNo.Duchy Then
                                Dim answer As Integer

                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Duchess) & "を獲得しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Duchess) & "を...", "獲得する", "獲得しない")
                                Do : Loop Until _return.GetReturn(answer)

                                SendSound(clsSound.SoundType.Cancel)
                                If answer = 0 Then GainCard(useIndex, clsCard.CardNo.Duchess, GainPosition.Discard)
                            End If
                    End Select

                Case clsCard.ActionType.BuyThis
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：農地  (Farmland)
                        ' カード種類 ：勝利点
                        ' コスト     ：6
                        ' 枚数       ：10
                        ' カード効果：＋２勝利点
                        '             このカードを購入したとき、手札のカードを１枚廃棄し、そのカードより２コスト高いカードを１枚獲得する。
                        Case clsCard.CardNo.Farmland
                            ' With an empty hand buying Farmland triggers nothing. Otherwise the
                            ' wait accepts only an index inside the hand, so the trash is
                            ' mandatory.
                            If .Hands.Count > 0 Then
                                Dim handPos As Integer
                                Dim trashItem As clsCard
                                Dim gainItem As clsCard.CardNo

                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False)
                                SendErrPrompt(errPrompt, useIndex)

                                Do : Loop Until _return.GetReturn(handPos) AndAlso handPos >= 0 AndAlso handPos < .Hands.Count
                                trashItem = .Hands(handPos)
                                .RemoveHands(trashItem)
                                TrashCard(useIndex, trashItem)

                                ' The gain is looked up at the trashed card's coin cost plus two,
                                ' with its Potion carried over: trashing a 3-coin card asks for a
                                ' 5-coin card. If IsCanGainCost reports nothing, no card is
                                ' gained.
                                If IsCanGainCost(trashItem.Coin + 2, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                    ' 対象カードのコストを算出
                                    gainItem = WaitSupplySelect(playingCard, useIndex, vbTab, "", trashItem.Coin + 2, trashItem.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                    GainCard(useIndex, gainItem, GainPosition.Discard)
                                End If
                            End If

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：貴族の盗賊団  (Noble Brigand)
                        ' カード種類 ：アクション - 攻撃
                        ' コスト     ：4
                        ' 枚数       ：10
                        ' カード効果：＋１コイン
                        '             このカードを購入したとき、またはプレイしたとき、ほかの各プレイヤーは山札から２枚捲る。
                        '             捲った銀貨カードや金貨カードのうち１枚をあなたが選んで廃棄し、残りは捨て札にする。
                        '             金貨カードを捲らなかったプレイヤーは銅貨カードを１枚獲得する。
                        '             あなたは廃棄されたカードを獲得する。
                        Case clsCard.CardNo.NobleBrigand
                            ' 攻撃：実施
                            Dim anotherPlayer() As Integer
                            Dim i As Integer
                            Dim attackPlayer As clsPlayerData
                            Dim drawCard As List(Of clsCard)
                            Dim gainList As List(Of clsCard)
                            Dim useCard As clsCard
                            Dim hasSilverOrGold As Boolean
                            Dim hasTreasure As Boolean
                            Dim selReturn As Integer

                            anotherPlayer = GetAnotherIndex(useIndex)
                            ' gainList collects the trashed cards from all players. They are
                            ' gained only after every other player has been attacked.
                            gainList = New List(Of clsCard)
                            For i = 0 To anotherPlayer.Count - 1
                                ' A player for whom viewCard.IsGuard returns True reveals nothing
                                ' and gains no Copper.
                                If viewCard.IsGuard(anotherPlayer(i)) Then Continue For

                                attackPlayer = _player(anotherPlayer(i))
                                attackPlayer.IsAttacked = True
                                SendPlayerList()

                                ' Up to two cards are revealed. An empty list skips both the trash
                                ' and the Copper for this player.
                                drawCard = attackPlayer.Draw(2)
                                If drawCard.Count > 0 Then
                                    ' Both flags are read before anything is trashed. A revealed
                                    ' Treasure therefore still spares the player the Copper, even if
                                    ' it is the card trashed.
                                    hasSilverOrGold = drawCard.Exists(AddressOf IsSilverOrGold)
                                    hasTreasure = drawCard.Exists(AddressOf IsTreasureCard)

                                    ' The OK button is offered only when no Silver or Gold was revealed.
                                    clsMakeSelectorStr.Init(2, anotherPlayer(i), attackPlayer.Name & " のカード", If(hasSilverOrGold, "", "OK"), "")
                                    For Each itm As clsCard In drawCard
                                        ' Each revealed Silver or Gold is labelled for trashing.
                                        ' Other cards are shown with an empty label.
                                        clsMakeSelectorStr.AddCard(itm.No, If(itm.No = clsCard.CardNo.Silver OrElse itm.No = clsCard.CardNo.Gold, "廃棄", ""))
                                    Next
                                    SendDataSelect(playingCard, attackPlayer.Name & " から廃棄する" & clsCard.Name(clsCard.CardNo.Silver) & "・" & clsCard.Name(clsCard.CardNo.Gold) & "を選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                    ' The wait also refuses an answer of 2 when only one card was
                                    ' revealed, because there is no second card to trash.
                                    Do : Loop Until _return.GetReturn(selReturn) AndAlso (selReturn <> 2 OrElse drawCard.Count > 1)
                                    ' An answer of 0 trashes the first revealed card and 2 the
                                    ' second. Any other value trashes nothing, and both cards go
                                    ' on to be discarded.
                                    Select Case selReturn
                                        Case 0
                                            gainList.Add(drawCard(0))
                                            TrashCard(anotherPlayer(i), drawCard(0), True)
                                            ' The victim's index is stored on the trashed card,
                                            ' and RemoveAt takes it out of drawCard so the discard
                                            ' loop below skips it.
                                            drawCard(0).PlayerIdx.Add(anotherPlayer(i))
                                            drawCard.RemoveAt(0)
                                        Case 2
                                            gainList.Add(drawCard(1))
                                            TrashCard(anotherPlayer(i), drawCard(1), True)
                                            drawCard(1).PlayerIdx.Add(anotherPlayer(i))
                                            drawCard.RemoveAt(1)
                                    End Select

                                    For Each useCard In drawCard
                                        DiscardCard(anotherPlayer(i), useCard, False)
                                    Next
                                    ' Only a player who revealed no Treasure at all gains a
                                    ' Copper.
                                    If Not hasTreasure Then GainCard(anotherPlayer(i), clsCard.CardNo.Copper, GainPosition.Discard)

                                    drawCard.Clear()
                                End If

                                attackPlayer.IsAttacked = False
                            Next
                            SendPlayerList()

                            ' 廃棄された銀貨または金貨を獲得する
                            For Each useCard In gainList
                                ' GainCard reports success as a Boolean. When it fails, the card
                                ' is trashed again under the index stored in PlayerIdx(0).
                                If Not GainCard(useIndex, useCard.No, GainPosition.Discard, useCard) Then
                                    TrashCard(useCard.PlayerIdx(0), useCard, False, True)
                                End If
                            Next
                            gainList.Clear()

                    End Select

                Case clsCard.ActionType.BuyInPlay
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：御用商人  (Haggler)
                        ' カード種類 ：アクション
                        ' コスト     ：5
                        ' 枚数       ：10
                        ' カード効果：＋２コイン
                        '             このカードがプレイされている間にカードを購入するたび、そのカードより安い勝利点以外のカードを１枚獲得する。
                        Case clsCard.CardNo.Haggler
                            ' 開始：ほかのカード効果発動。終了：解除
                            Dim boughtCard As New clsCard(targetCard)
                            ' The bought card is copied into boughtCard before anything else, and
                            ' its cost is read from that copy.
                            Dim gainItem As clsCard.CardNo

                            ' The gain is asked at one below the bought card's coin cost, with
                            ' Victory passed as the fourth argument. A 5-coin buy passes 4. No
                            ' prompt is sent if IsCanGainCost finds nothing.
                            If IsCanGainCost(boughtCard.Coin - 1, boughtCard.Potion, clsCard.CardType.System, clsCard.CardType.Victory) Then
                                SendSound(clsSound.SoundType.Cancel)
                                gainItem = WaitSupplySelect(playingCard, useIndex, vbTab, "", boughtCard.Coin - 1, boughtCard.Potion, clsCard.CardType.System, clsCard.CardType.Victory)

                                GainCard(useIndex, gainItem, GainPosition.Discard)
                            End If

                    End Select

                Case clsCard.ActionType.DisCard
                    Select Case playingCard.No

                        '--------------------------------------------------------------------------------------------------------------
                        ' カード名   ：トンネル  (Tunnel)
                        ' カード種類 ：勝利点 - リアクション
                        ' コスト     ：3
                        ' 枚数       ：12
                        ' カード効果：＋２勝利点
                        '             このカードを捨て札にするとき、公開してもよい:そうしたならば金貨カードを１枚獲得する。
                        Case clsCard.CardNo.Tunnel
                            Dim answer As Integer

                            ' カードを捨て札に置く際は
                            ' デフォルトフォーカスは常に反応に対するフォーカスを行う
                            _player(useIndex).IsReaction = True
                            ' IsReaction is raised and published before asking, so the client
                            ' shows this player's pending choice.
                            SendPlayerList()

                            ' トンネルを公開するか？
                            answer = SendRevealSetting(useIndex, clsCard.CardNo.Tunnel, clsCard.CardNo.Tunnel, playingCard)
                            ' A negative result from SendRevealSetting means the player is asked
                            ' directly. firstCall limits the turn sound to the first such prompt
                            ' and is cleared for the caller.
                            If answer < 0 Then
                                If firstCall Then SendSound(clsSound.SoundType.Turn, _player(useIndex).ClientHandleSelect)
                                firstCall = False

                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Tunnel) & "を公開しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Tunnel) & "を...", "公開する", "公開しない")
                                Do : Loop Until _return.GetReturn(answer)
                                If answer <> 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                End If
                            End If
                            ' Only an answer of 0 reveals Tunnel and gains a Gold to the discard
                            ' pile. IsReaction is lowered after either answer.
                            If answer = 0 Then
                                SendRevealAnime(useIndex, playingCard.No)
                                GainCard(useIndex, clsCard.CardNo.Gold, GainPosition.Discard) '獲得！
                            End If
                            _player(useIndex).IsReaction = False
                            SendPlayerList()

                    End Select
                    '---------------------------------------------------------------------------------
            End Select

        End With
    End Sub

End Class
