Option Strict Off
Option Explicit On

Imports System

Partial Public Class clsGame

    ''' <summary>
    ''' Applies one base-set card for the player at useIndex. The outer Select picks the phase from
    ''' type, and the inner Select picks the card. Each interactive step sends a selector to a
    ''' client, then spins on _return.GetReturn with no timeout until that client answers. So this
    ''' thread blocks for as long as a player takes to decide. viewCard carries the per-player guard
    ''' flags that the attack cases check.
    ''' </summary>
    Private Sub PlayCardBase(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard)
        ' Shared by every case. It is set after an invalid pick and shown through SendErrPrompt
        ' when the player is prompted again.
        Dim prompt As String = String.Empty

        Dim player As clsPlayerData = _player.Item(useIndex)

        Select Case type
            Case clsCard.ActionType.Action
                Select Case playingCard.No
                    ' Reveals one card at a time until two treasures have been found or nothing
                    ' more can be drawn. With Estate, Copper, Village, Silver on top, Copper and
                    ' Silver go to the hand, and Estate and Village are discarded.
                    Case clsCard.CardNo.Adventurer
                        Dim treasureCount As Integer = 0
                        Dim cards As New List(Of clsCard)
                        Dim outside As New List(Of clsCard)
                        Dim num As Integer
                        Do
                            cards = player.Draw(1, False)
                            If cards.Count = 0 Then
                                Exit Do
                            End If
                            clsMakeSelectorStr.Init(1, useIndex, "公開中", "", "", False)
                            clsMakeSelectorStr.AddCard(cards(0).No, "OK", "")
                            SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Do
                            Loop Until _return.GetReturn(num, 0)
                            If cards(0).IsType(clsCard.CardType.Treasure) Then
                                SendSound(clsSound.SoundType.Draw, -1)
                                player.AddHands(cards)
                                treasureCount += 1
                            Else
                                SendSound(clsSound.SoundType.Cancel, -1)
                                outside.Add(cards(0))
                            End If
                            cards.Clear()
                            If treasureCount >= 2 Then
                                Exit Do
                            End If
                        Loop

                        ' Non-treasures are kept aside and discarded only after the loop ends, so
                        ' they are not in the discard pile while revealing is still going on.
                        For Each card As clsCard In outside
                            DiscardCard(useIndex, card, False)
                        Next

                        cards.Clear()
                        outside.Clear()

                    Case clsCard.CardNo.Bureaucrat
                        ' The Silver goes on top of the user's deck before any opponent is
                        ' attacked.
                        GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.DeckTop, Nothing, Nothing)
                        Dim target As Integer()
                        target = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To target.Count - 1
                            ' A target whose guard flag was set on viewCard, as the Moat reaction
                            ' below does, is skipped entirely.
                            If viewCard.IsGuard(target(i)) Then
                                Continue For
                            End If
                            With _player.Item(target(i))
                                .IsAttacked = True
                                SendPlayerList(-1)
                                Dim first As Boolean = True
                                Do
                                    ' A target with no Victory card only reveals the hand.
                                    ' Otherwise the loop repeats until a valid Victory card from
                                    ' hand is picked, because this prompt offers no cancel.
                                    If .Hands.Exists(Function(x) x.IsType(clsCard.CardType.Victory)) = False Then
                                        .SendHandReveal()
                                        Exit Do
                                    Else
                                        If first = True Then
                                            ' The turn sound goes to the target's client only
                                            ' before the first prompt, not on each retry.
                                            SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                        End If
                                        first = False
                                        SendDataSelect(playingCard, "山札の上に置く勝利点カードを選択してください", "", SelectPlace.Hands, target(i), False, True, "")
                                        SendErrPrompt(prompt, target(i))
                                        Dim sel As Integer
                                        Do
                                        Loop Until _return.GetReturn(sel, 0)
                                        ' An out-of-range index or a non-Victory card falls
                                        ' through to the error text and re-prompts.
                                        If sel >= 0 AndAlso sel < .Hands.Count Then
                                            Dim s As clsCard = .Hands.Item(sel)
                                            If s.IsType(clsCard.CardType.Victory) = True Then
                                                .RemoveHands(s)
                                                PutDeckTopCard(target(i), s, s.No, True)
                                                Exit Do
                                            End If
                                        End If
                                        prompt = "勝利点カードを選択してください"

                                    End If
                                Loop
                                ' Cleared per target, and the list is resent after the loop so
                                ' clients stop showing anyone as attacked.
                                .IsAttacked = False
                            End With
                        Next
                        target = Nothing
                        SendPlayerList(-1)

                    ' Each pick leaves the hand at once, so indexes shift between prompts. The
                    ' draw at the end equals the number discarded: discarding 3 cards draws 3.
                    Case clsCard.CardNo.Cellar
                        _CntAction += 1
                        Dim discarded As New List(Of clsCard)
                        Dim num As Integer
                        Do
                            If player.Hands.Count = 0 Then
                                Exit Do
                            End If
                            SendDataSelect(playingCard, "捨て札にするカードを選択してください", "終了", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(num, 0)
                            ' -1 is the "終了" button. Any other out-of-range answer simply prompts
                            ' again.
                            If num = -1 Then
                                SendSound(clsSound.SoundType.Cancel, -1)
                                Exit Do
                            End If
                            If num < 0 OrElse num >= player.Hands.Count Then
                                Continue Do
                            End If
                            Dim card As clsCard = player.Hands.Item(num)
                            player.RemoveHands(card)
                            discarded.Add(card)
                            ' Only the animation plays now. The real DiscardCard calls follow
                            ' after the loop ends.
                            SendDiscardAnime(useIndex, card.No)
                        Loop
                        For Each card As clsCard In discarded
                            DiscardCard(useIndex, card, False)
                        Next
                        player.DrawToHands(discarded.Count)

                    Case clsCard.CardNo.Chancellor
                        _CntCoinPlus += 2
                        SendGameInfo(-1)
                        Dim num As Integer
                        ' Answer 0 ("捨てる") moves the whole deck onto the discards in its current
                        ' order. Any other answer keeps the deck.
                        SendDataChoice(playingCard, "山札を全て捨てるかどうかを選択してください", useIndex, useIndex, 1, "山札を全て...", New String() {"捨てる", "捨てない"})
                        Do
                        Loop Until _return.GetReturn(num, 0)
                        If num = 0 Then
                            player.Discards.AddRange(player.Decks)
                            player.Decks.Clear()
                            player.SendPlayerInfo(-1)
                            player.SendDiscardTop(-1)
                            ' ChoiceString labels the played card so the play area shows which
                            ' choice was made.
                            viewCard.ChoiceString = "山札全捨"
                            SendPlayCards(-1)
                            SendSound(clsSound.SoundType.Draw, -1)
                        Else
                            SendSound(clsSound.SoundType.Cancel, -1)
                        End If

                    ' Trashes up to 4 cards. The prompt shows the remaining allowance as 4 -
                    ' count, so after two trashes it reads 2.
                    Case clsCard.CardNo.Chapel
                        Dim trash As New List(Of clsCard)
                        Dim num As Integer
                        Dim count As Integer
                        Do
                            If player.Hands.Count = 0 Then
                                Exit Do '捨てれる手札がない
                            End If
                            SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (4 - count).ToString & "枚まで）", "廃棄終了", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(num, 0)
                            If num = -1 Then
                                'キャンセル
                                SendSound(clsSound.SoundType.Cancel, -1)
                                Exit Do
                            Else
                                If num < 0 OrElse num >= player.Hands.Count Then
                                    Continue Do
                                End If
                                Dim t As clsCard = player.Hands.Item(num)
                                player.RemoveHands(t)
                                ' Each card goes through TrashCard twice: here with (True, False)
                                ' when it is picked, and again after the loop with (False, True).
                                ' Both calls are needed for every trashed card.
                                TrashCard(useIndex, t, True, False)
                                trash.Add(t)
                                count += 1
                                ' The fourth trash ends the loop without a further prompt.
                                ' Cancelling or emptying the hand can end it earlier.
                                If count >= 4 Then
                                    Exit Do
                                End If
                            End If
                        Loop
                        For Each card As clsCard In trash
                            TrashCard(useIndex, card, False, True)
                        Next
                        trash.Clear()

                    Case clsCard.CardNo.CouncilRoom
                        _CntBuy += 1
                        player.DrawToHands(4)
                        Dim target As Integer()
                        target = GetAnotherIndex(useIndex)
                        ' Every other player draws one card. There is no guard check because this
                        ' is not an attack.
                        For i As Integer = 0 To target.Count - 1
                            With _player.Item(target(i))
                                .DrawToHands(1)
                            End With
                        Next
                        target = Nothing

                    Case clsCard.CardNo.Feast
                        ' Feast removes itself from Plays only if it is still there. When Throne
                        ' Room plays it a second time, IndexOf is -1, so nothing is trashed again
                        ' but a card is still gained.
                        Dim num As Integer = player.Plays.IndexOf(playingCard)
                        If num >= 0 Then
                            player.Plays.RemoveAt(num)
                            TrashCard(useIndex, playingCard, False, False)
                            ' IsTrash keeps the card in the played view but marks it as trashed
                            ' when SendPlayCards redraws the play area.
                            playingCard.IsTrash = True
                            SendPlayCards(-1)
                        End If
                        ' Checking first avoids prompting when nothing costs 5 coins or less with
                        ' no potion. The gain goes to the discard pile.
                        If IsCanGainCost(5, 0, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
                            Dim g As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 5, 0, clsCard.CardType.System, clsCard.CardType.System, False, False, False, Nothing)
                            GainCard(useIndex, g, GainPosition.Discard, Nothing, Nothing)
                        End If

                    Case clsCard.CardNo.Festival
                        _CntAction += 2
                        _CntBuy += 1
                        _CntCoinPlus += 2

                    Case clsCard.CardNo.Laboratory
                        _CntAction += 1
                        player.DrawToHands(2)

                    Case clsCard.CardNo.Library
                        Dim card As New List(Of clsCard)
                        Dim cardOutside As New List(Of clsCard)
                        Dim num As Integer
                        Do
                            ' Drawing stops once the hand holds 7 cards or the draw is empty. With
                            ' 5 in hand, at least two more cards are revealed.
                            If player.Hands.Count >= 7 Then
                                Exit Do
                            End If
                            card = player.Draw(1, False)
                            If card.Count = 0 Then
                                Exit Do
                            End If
                            clsMakeSelectorStr.Init(1, useIndex, "", "", "", False)
                            ' The "除く" button is offered only for Action cards. Non-actions show
                            ' only "引く".
                            clsMakeSelectorStr.AddCard(card(0).No, clsCard.CardNo.Back, "引く", If(card(0).IsType(clsCard.CardType.Action), "除く", ""))
                            SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                            Do
                            Loop Until _return.GetReturn(num, 0)
                            ' Answer 0 takes the card into the hand. Any other answer sets it
                            ' aside, to be discarded after the loop.
                            If num = 0 Then
                                player.AddHands(card)
                                SendSound(clsSound.SoundType.Draw, -1)
                            Else
                                SendSound(clsSound.SoundType.Cancel, -1)
                                cardOutside.Add(card(0))
                                SendDiscardAnime(useIndex, card(0).No)
                            End If
                            card.Clear()
                        Loop
                        For Each c As clsCard In cardOutside
                            DiscardCard(useIndex, c, False)
                        Next
                        card.Clear()
                        cardOutside.Clear()

                    Case clsCard.CardNo.Market
                        _CntAction += 1
                        _CntBuy += 1
                        _CntCoinPlus += 1
                        player.DrawToHands(1)

                    Case clsCard.CardNo.Militia
                        _CntCoinPlus += 2
                        SendGameInfo(-1)
                        Dim target As Integer()
                        target = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To target.Count - 1
                            If viewCard.IsGuard(target(i)) Then
                                Continue For
                            End If
                            With _player.Item(target(i))
                                ' Only targets holding more than 3 cards are prompted. A target
                                ' with 5 cards picks twice.
                                If .Hands.Count > 3 Then
                                    .IsAttacked = True
                                    SendPlayerList(-1)
                                    SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                    Dim discarded As New List(Of clsCard)
                                    Dim num As Integer
                                    Do
                                        SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, target(i), False, True, "")
                                        Do
                                        Loop Until _return.GetReturn(num, 0)
                                        ' -1 stops discarding early, even with more than 3 cards
                                        ' left. An index past the end re-prompts.
                                        If num = -1 Then
                                            Exit Do
                                        Else
                                            If num >= .Hands.Count Then
                                                Continue Do
                                            End If
                                            Dim t As clsCard = .Hands.Item(num)
                                            .RemoveHands(t)
                                            discarded.Add(t)
                                            SendDiscardAnime(target(i), t.No)
                                        End If
                                    Loop While .Hands.Count > 3
                                    For Each t As clsCard In discarded
                                        DiscardCard(target(i), t, False)
                                    Next
                                    .IsAttacked = False
                                End If
                            End With
                        Next
                        target = Nothing
                        SendPlayerList(-1)

                    Case clsCard.CardNo.Mine
                        ' Without a treasure in hand, Mine does nothing. Otherwise the loop has no
                        ' cancel and repeats until a treasure from hand is chosen.
                        If player.Hands.Exists(Function(x) x.IsType(clsCard.CardType.Treasure)) Then
                            Dim t As clsCard
                            Dim num As Integer
                            Do
                                SendDataSelect(playingCard, "廃棄する財宝カードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                SendErrPrompt(prompt, useIndex)
                                Do
                                Loop Until _return.GetReturn(num, 0)
                                If num < 0 OrElse num >= player.Hands.Count Then
                                    prompt = "財宝カードを選択してください"
                                    Continue Do
                                End If
                                t = player.Hands.Item(num)
                                If t.IsType(clsCard.CardType.Treasure) = False Then
                                    prompt = "財宝カードを選択してください"
                                    Continue Do
                                End If
                                ' Exit Do is reached only here, after t has been assigned, so t is
                                ' set whenever the gain below runs.
                                player.RemoveHands(t)
                                TrashCard(useIndex, t, False, False)
                                Exit Do
                            Loop
                            ' The gain limit is the trashed card's coin cost plus 3, with the same
                            ' potion cost, filtered by the Treasure type. Trashing a Copper
                            ' costing 0 allows a treasure costing up to 3. The gained card goes to
                            ' the hand.
                            If IsCanGainCost(t.Coin + 3, t.Potion, clsCard.CardType.Treasure, clsCard.CardType.System, False) = True Then
                                Dim g As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", t.Coin + 3, t.Potion, clsCard.CardType.Treasure, clsCard.CardType.System, False, False, False, Nothing)
                                GainCard(useIndex, g, GainPosition.Hand, Nothing, Nothing)
                            End If
                        End If

                    Case clsCard.CardNo.Moat
                        player.DrawToHands(2)

                    Case clsCard.CardNo.Moneylender
                        ' Only the first Copper found is trashed. With no Copper in hand, there is
                        ' no +3.
                        Dim card As clsCard = player.Hands.Find(Function(x) x.No = clsCard.CardNo.Copper)
                        If card Is Nothing = False Then
                            player.RemoveHands(card)
                            TrashCard(useIndex, card, False, False)
                            _CntCoinPlus += 3
                        End If

                    Case clsCard.CardNo.Remodel
                        If player.Hands.Count > 0 Then
                            Dim num As Integer
                            ' The loop repeats until a valid hand index is given, so the player
                            ' must trash a card.
                            Do
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                SendErrPrompt(prompt, useIndex)
                                Do
                                Loop Until _return.GetReturn(num, 0)
                            Loop Until num >= 0 AndAlso num < player.Hands.Count
                            Dim haveCard As clsCard = player.Hands.Item(num)
                            player.RemoveHands(haveCard)
                            TrashCard(useIndex, haveCard, False, False)
                            ' The gain limit is the trashed card's coin cost plus 2, with the same
                            ' potion cost. Trashing an Estate costing 2 allows a card costing up
                            ' to 4.
                            If IsCanGainCost(haveCard.Coin + 2, haveCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
                                Dim c As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", haveCard.Coin + 2, haveCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False, False, False, Nothing)
                                GainCard(useIndex, c, GainPosition.Discard, Nothing, Nothing)
                            End If
                        End If

                    Case clsCard.CardNo.Smithy
                        player.DrawToHands(3)

                    Case clsCard.CardNo.Spy
                        _CntAction += 1
                        player.DrawToHands(1)
                        SendGameInfo(-1)
                        ' The user's own top card is handled first, before any opponent. Answer 0
                        ' discards it, and any other answer puts it back on top.
                        Dim card As List(Of clsCard) = player.Draw(1, True)
                        If card.Count > 0 Then
                            Dim index As Integer
                            clsMakeSelectorStr.Init(1, useIndex, "あなたのカード", "", "", False)
                            clsMakeSelectorStr.AddCard(card(0).No, "捨てる", "戻す")
                            SendDataSelect(playingCard, " あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Do
                            Loop Until _return.GetReturn(index, 0)
                            If index = 0 Then
                                DiscardCard(useIndex, card(0), True)
                            Else
                                PutDeckTopCard(useIndex, card(0), clsCard.CardNo.None, True)
                            End If
                        End If
                        Dim target As Integer()
                        target = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To target.Count - 1
                            If viewCard.IsGuard(target(i)) Then
                                Continue For
                            End If
                            With _player.Item(target(i))
                                .IsAttacked = True
                                SendPlayerList(-1)
                                card = .Draw(1, True)
                                If card.Count > 0 Then
                                    Dim num As Integer
                                    ' The selector is built under the target's index, but it is
                                    ' sent to the user, who decides about each opponent's top
                                    ' card.
                                    clsMakeSelectorStr.Init(1, target(i), .Name & " のカード", "", "", False)
                                    clsMakeSelectorStr.AddCard(card(0).No, "捨てる", "戻す")
                                    SendDataSelect(playingCard, .Name & " の山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                    Do
                                    Loop Until _return.GetReturn(num, 0)
                                    If num = 0 Then
                                        DiscardCard(target(i), card(0), True)
                                    Else
                                        PutDeckTopCard(target(i), card(0), clsCard.CardNo.None, True)
                                    End If
                                End If

                                .IsAttacked = False
                            End With
                        Next
                        target = Nothing
                        SendPlayerList(-1)

                    Case clsCard.CardNo.Thief
                        Dim trashedTreasures As New List(Of clsCard)
                        ' Indexed by player index and sized to the player count. Only attacked
                        ' targets get a list, and the rest stay Nothing, which is checked at the
                        ' end.
                        Dim leftovers(_player.Count - 1) As List(Of clsCard)
                        Dim target As Integer() = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To target.Count - 1
                            If viewCard.IsGuard(target(i)) Then
                                Continue For
                            End If
                            With _player.Item(target(i))
                                .IsAttacked = True
                                SendPlayerList(-1)
                                leftovers(target(i)) = New List(Of clsCard)
                                ' Each unguarded target reveals up to two cards, and the user may
                                ' trash at most one of them.
                                Dim top As List(Of clsCard) = .Draw(2, True)
                                If top.Count > 0 Then
                                    Dim hasTreasure As Boolean = top.Exists(Function(x) x.IsType(clsCard.CardType.Treasure))
                                    Dim num As Integer
                                    clsMakeSelectorStr.Init(2, target(i), .Name & " のカード", If(hasTreasure = True, "", "OK"), "", False)
                                    For Each c As clsCard In top
                                        clsMakeSelectorStr.AddCard(c.No, If(c.IsType(clsCard.CardType.Treasure), "廃棄", ""), "")
                                    Next
                                    SendDataSelect(playingCard, .Name & " の廃棄する財宝カードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                    Do
                                    Loop Until _return.GetReturn(num, 0)
                                    ' The selector answers 0 for the first card's button and 2 for
                                    ' the second's. Any other answer, such as "OK", trashes
                                    ' nothing. Case 2 rechecks top.Count because only one card may
                                    ' have been revealed.
                                    Select Case num
                                        Case 0
                                            TrashCard(target(i), top(0), True, False)
                                            trashedTreasures.Add(top(0))
                                            ' PlayerIdx records the owner, so a card the user does
                                            ' not take can later be finished in that player's
                                            ' trash.
                                            top(0).PlayerIdx.Add(target(i))
                                            top.RemoveAt(0)
                                                Case 2
                                            If top.Count > 1 Then
                                                TrashCard(target(i), top(1), True, False)
                                                trashedTreasures.Add(top(1))
                                                top(1).PlayerIdx.Add(target(i))
                                                top.RemoveAt(1)
                                            End If
                                    End Select
                                    ' Revealed cards that were not trashed are kept per player and
                                    ' discarded only after the gain step.
                                    For Each c As clsCard In top
                                        leftovers(target(i)).Add(c)
                                    Next
                                End If
                                .IsAttacked = False
                            End With
                        Next
                        SendPlayerList(-1)

                        ' The selector is rebuilt on each pass. Taken entries are set to None but
                        ' still added, which keeps the positions aligned. trashCnt counts the
                        ' entries left, and the loop ends when none remain or the user presses
                        ' "終了".
                        Do
                            Dim trashCnt As Integer = 0
                            Dim num As Integer

                            clsMakeSelectorStr.Init(3, useIndex, "廃棄した財宝カード", "終了", "", False)
                            For Each c As clsCard In trashedTreasures
                                If c.No <> clsCard.CardNo.None Then
                                    trashCnt += 1
                                End If
                                clsMakeSelectorStr.AddCard(c.No, "獲得", "")
                            Next
                            If trashCnt = 0 Then
                                Exit Do
                            End If
                            SendDataSelect(playingCard, "廃棄した財宝カードのうち獲得するカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)

                            Do
                            Loop Until _return.GetReturn(num, 0)
                            If num < 0 Then
                                '終了
                                SendSound(clsSound.SoundType.Cancel, -1)
                                Exit Do
                            End If
                            ' The answer is halved to get the list position: answer 2 selects
                            ' entry 1, as in the reveal step above.
                            num \= 2
                            If num >= trashedTreasures.Count Then
                                Continue Do
                            End If
                            If trashedTreasures(num).No <> clsCard.CardNo.None Then
                                ' If the gain fails, the card is finished in its original owner's
                                ' trash instead. In both cases it is then marked None so it cannot
                                ' be chosen again.
                                If GainCard(useIndex, trashedTreasures(num).No, GainPosition.Discard, trashedTreasures(num), Nothing) = False Then
                                    TrashCard(trashedTreasures(num).PlayerIdx.Item(0), trashedTreasures(num), False, True)
                                End If
                                trashedTreasures(num).No = clsCard.CardNo.None
                            End If
                        Loop
                        ' Treasures the user did not take get their second TrashCard call under
                        ' the owner taken from PlayerIdx.
                        For Each c As clsCard In trashedTreasures
                            If c.No <> clsCard.CardNo.None Then
                                TrashCard(c.PlayerIdx.Item(0), c, False, True)
                            End If
                        Next
                        trashedTreasures.Clear()

                        For i As Integer = 0 To target.Count - 1
                            If leftovers(target(i)) Is Nothing = False Then
                                For Each c As clsCard In leftovers(target(i))
                                    DiscardCard(target(i), c, False)
                                Next
                                leftovers(target(i)).Clear()
                                leftovers(target(i)) = Nothing
                            End If
                        Next
                        target = Nothing
                        leftovers = Nothing
                    Case clsCard.CardNo.ThroneRoom
                        If player.Hands.Exists(Function(x) x.IsType(clsCard.CardType.Action)) Then
                            Dim card As clsCard
                            Dim num As Integer
                            Do
                                SendDataSelect(playingCard, "使用するアクションカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                SendErrPrompt(prompt, useIndex)
                                Do
                                Loop Until _return.GetReturn(num, 0)
                                ' A negative answer cancels, and Throne Room then has no effect.
                                ' An index past the end or a non-action re-prompts with the error
                                ' text.
                                If num < 0 Then
                                    SendSound(clsSound.SoundType.Cancel, -1)
                                    Exit Do
                                End If
                                If num >= player.Hands.Count Then
                                    prompt = "アクションカードを選択してください"
                                    Continue Do
                                End If
                                card = player.Hands.Item(num)
                                If card.IsType(clsCard.CardType.Action) = False Then
                                    prompt = "アクションカードを選択してください"
                                Else
                                    player.RemoveHands(card)
                                    Dim notDurationCount As Integer = 0
                                    For i As Integer = 1 To 2
                                        ' The same card is played twice. The second call passes
                                        ' True for the i > 1 argument.
                                        PlayCard(useIndex, card, clsCard.ActionType.Action, _
                                                 i > 1, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
                                        If card.IsNotDurationEffect = True Then
                                            notDurationCount += 1
                                        End If
                                    Next
                                    ' The card keeps IsNotDurationEffect only if both plays set
                                    ' it. For example, if one of the two plays set it, the count
                                    ' is 1 and the flag ends False.
                                    card.IsNotDurationEffect = notDurationCount = 2
                                    ' Throne Room itself is marked IsMultiDuration only when the
                                    ' chosen card is a Duration card and neither play set
                                    ' IsNotDurationEffect.
                                    If card.IsType(clsCard.CardType.Duration) = False OrElse notDurationCount > 0 Then
                                        Exit Do
                                    End If
                                    playingCard.IsMultiDuration = True
                                    Exit Do
                                End If
                            Loop
                        End If

                    Case clsCard.CardNo.Village
                        _CntAction += 2
                        player.DrawToHands(1)

                    Case clsCard.CardNo.Witch
                        player.DrawToHands(2)
                        Dim target As Integer()
                        target = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To target.Count - 1
                            ' Each unguarded opponent gains a Curse into the discard pile, after
                            ' the user's two-card draw.
                            If viewCard.IsGuard(target(i)) Then
                                Continue For
                            End If
                            With _player.Item(target(i))
                                GainCard(target(i), clsCard.CardNo.Curse, GainPosition.Discard, Nothing, Nothing)
                            End With
                        Next
                        target = Nothing

                    Case clsCard.CardNo.Woodcutter
                        _CntBuy += 1
                        _CntCoinPlus += 2

                    Case clsCard.CardNo.Workshop
                        If IsCanGainCost(4, 0, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
                            Dim g As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 4, 0, clsCard.CardType.System, clsCard.CardType.System, False, False, False, Nothing)
                            GainCard(useIndex, g, GainPosition.Discard, Nothing, Nothing)
                        End If

                End Select
                ' Sent after every action so that counter changes such as _CntAction, _CntBuy and
                ' _CntCoinPlus reach the clients.
                SendGameInfo(-1)

            Case clsCard.ActionType.Attacked
                Select Case playingCard.No
                    Case clsCard.CardNo.Moat
                        '相手の効果を受けない
                        SendRevealAnime(useIndex, playingCard.No)
                        ' Setting this player's flag on viewCard is what makes the attack cases
                        ' above skip this index through viewCard.IsGuard.
                        viewCard.IsGuard(useIndex) = True
                        player.IsGuard = True
                        player.SendPlayerInfo(-1)

                End Select
                SendGameInfo(-1)

            Case clsCard.ActionType.GameEnd
                Select Case playingCard.No
                    Case clsCard.CardNo.Gardens
                        ' Only Decks is counted, with integer division: 39 cards give 3 points,
                        ' and 9 give none.
                        player.Victory += player.Decks.Count \ 10

                End Select
        End Select
        ' Clears only the local reference. The player data stays in _player.
        player = Nothing
    End Sub

End Class
