Option Strict Off
Option Explicit On

Imports Dominion.clsCard

Partial Public Class clsGame

    '===種類別処理===
    Private Sub PlayCardDarkAges(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal targetCard As clsCard, ByVal gainPos As GainPosition, ByRef isTrashCancel As Boolean)
        ' Runs one card effect for the player at useIndex. type picks the trigger: play, attack
        ' reaction, game end, trash, gain, buy or cleanup. errPrompt carries a retry message to
        ' the next prompt in the same call.
        Dim errPrompt As String = String.Empty
        ' Inside this block every unqualified member (.Hands, .Discards, .Decks, .Plays,
        ' .DrawToHands) belongs to the player at useIndex. The nested With blocks in the attack
        ' branches temporarily switch these to the attacked opponent. _CntAction, _CntBuy and
        ' _CntCoinPlus are turn-wide counters on the game, not on the player, so each change to
        ' them is followed by SendGameInfo to keep clients in step.
        With _player(useIndex)
            ' The outer Select picks the trigger and the inner Select picks the card number. A
            ' card number not listed under a trigger reaches an empty Case Else, so calling this
            ' method for it has no effect and leaves isTrashCancel untouched.
            Select Case type
                ' Play effects for Action cards. playingCard is the physical card that may be
                ' removed from Plays. viewCard is the card whose ChoiceString label is shown and
                ' whose IsGuard answers per opponent whether an attack is blocked.
                Case clsCard.ActionType.Action
                    Select Case playingCard.No
                        ' Abandoned Mine only adds one coin to the turn total.
                        Case CardNo.AbandonedMine
                            ' Coin bonuses go into _CntCoinPlus, which every coin-giving branch
                            ' below adds to before calling SendGameInfo.
                            _CntCoinPlus += 1
                            SendGameInfo()

                        ' Altar trashes first and then gains, so the optional gain is offered even
                        ' when the hand was empty and nothing was trashed.
                        Case CardNo.Altar
                            '手札廃棄
                            If .Hands.Count > 0 Then
                                ' The selected hand index comes back through _return.GetReturn. It
                                ' is only used after the loop has checked it against the current
                                ' hand size.
                                Dim selected As Integer
                                Do
                                    ' No cancel label is given, and the loop repeats until a valid
                                    ' hand index comes back, so a card must be trashed whenever
                                    ' the hand is not empty.
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                    ' The caller waits here by spinning until the client's reply
                                    ' arrives. Every prompt in this method uses the same loop.
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                Loop While selected < 0 OrElse selected >= .Hands.Count
                                ' After the loop, selected is known to be between 0 and
                                ' Hands.Count - 1, so this lookup is within range.
                                Dim c As clsCard = .Hands(selected)
                                ' The card leaves the hand before TrashCard runs. Every
                                ' trash-from-hand step in this method uses this order, so trash
                                ' reactions never see the card still in hand.
                                .RemoveHands(c)
                                TrashCard(useIndex, c)
                            End If

                            '５コイン以下のカードを獲得してもよい
                            If IsCanGainCost(5, 0, clsCard.CardType.System, clsCard.CardType.System) = False Then Exit Select

                            ' The limits given to WaitSupplySelect (5 coins, 0 potions) match the
                            ' IsCanGainCost check above, so the prompt is only shown when at least
                            ' one card fits. The empty cancel label offers no way to decline,
                            ' unlike the "獲得しない" label used by Dame Natalie.
                            Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 5, 0)
                            ' Without a position argument GainCard places the card wherever its
                            ' default puts it. Only the Armory and Graverobber gains pass DeckTop.
                            GainCard(useIndex, targetNo)

                        ' Armory has no trash step. It only checks whether any card costing up to
                        ' 4 coins with no potion can be gained.
                        Case CardNo.Armory
                            '４コイン以下のカードを獲得してもよい
                            If IsCanGainCost(4, 0, CardType.System, CardType.System) = False Then Exit Select

                            ' Same pattern as Altar: the cost limits passed to the prompt equal
                            ' those checked just before.
                            Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 4, 0)
                            ' Armory puts the gained card on top of the deck instead of the
                            ' default position.
                            GainCard(useIndex, targetNo, GainPosition.DeckTop)

                        ' Bandit Camp draws, adds actions and then gains one card from the
                        ' Supply_Spoils pile.
                        Case CardNo.BanditCamp
                            '流民営地（１ドロー＋２アクション）
                            .DrawToHands(1)
                            ' Bandit Camp draws before adding actions and gains Spoils after the
                            ' counts are sent.
                            _CntAction += 2
                            ' The action count is sent before the Spoils gain, so the client shows
                            ' the new actions while the gain is handled.
                            SendGameInfo()

                            '略奪品獲得
                            GainCard(useIndex, CardNo.Supply_Spoils)

                        ' Band of Misfits has no play effect in this method, so playing it here
                        ' changes nothing.
                        Case CardNo.BandOfMisfits

                        ' Beggar gains three Coppers directly into the hand, using three separate
                        ' GainCard calls instead of one batched gain.
                        Case CardNo.Beggar
                            '乞食団
                            '銅貨を３枚獲得する
                            For i As Integer = 1 To 3
                                ' Each call passes GainPosition.Hand, so each Copper can be used
                                ' in the same turn.
                                GainCard(useIndex, CardNo.Copper, GainPosition.Hand)
                            Next

                        ' Catacombs takes up to three cards off the deck with Draw without putting
                        ' them in hand. The player then keeps all of them or discards them and
                        ' draws three new cards.
                        Case CardNo.Catacombs
                            '墓所
                            Dim draws As List(Of clsCard) = .Draw(3, True)
                            ' If Draw returned no cards, no prompt is sent and the effect ends
                            ' silently.
                            If draws.Count > 0 Then
                                Dim selectNo As Integer
                                ' The selector is built for three card slots with two buttons,
                                ' "手札に" and "３ドロー". The second Init call adds a caption with the
                                ' player's name.
                                clsMakeSelectorStr.Init(3, useIndex, "山札のカード", "手札に", "３ドロー")
                                clsMakeSelectorStr.InitAnother(3, useIndex, _player(useIndex).Name & " のカード")
                                For Each c As clsCard In draws
                                    ' Each drawn card is shown face up, with CardNo.Back as its
                                    ' second image.
                                    clsMakeSelectorStr.AddCard(c.No, clsCard.CardNo.Back)
                                Next
                                ' This overload sends both selector strings built above instead of
                                ' a hand-based selection.
                                SendDataSelect(playingCard, "山札のカードを手札に加えるか新たにドローするか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                ' Only the selector number is read. A reply other than -1 or -2
                                ' takes neither branch below.
                                Do : Loop While Not _return.GetReturn(selectNo, Nothing)
                                ' -1 keeps all three cards in hand. -2 discards them and draws
                                ' three new cards.
                                Select Case selectNo
                                    Case -1
                                        ' Cards are added to the hand one at a time in the order
                                        ' Draw returned them.
                                        For Each c As clsCard In draws
                                            .AddHands(c)
                                        Next
                                        'プレーヤーの状況とともにドロー音を送る
                                        SendSound(clsSound.SoundType.Draw)

                                    Case -2
                                        ' Each of the drawn cards is discarded with the third
                                        ' DiscardCard argument set to True, the same flag used by
                                        ' the other reveal-then-discard effects here.
                                        For Each c As clsCard In draws
                                            DiscardCard(useIndex, c, True)
                                        Next
                                        ' The cards are discarded before the new draw. If that
                                        ' draw reshuffles, the discarded cards may be drawn again.
                                        .DrawToHands(3)

                                End Select
                                ' The temporary list is emptied once its cards have been moved to
                                ' the hand or the discard pile.
                                draws.Clear()
                            End If

                        ' Cultist draws two cards, gives each unguarded opponent a Ruins card and
                        ' may then chain another Cultist from the hand.
                        Case CardNo.Cultist
                            '狂信者
                            '２ドローする
                            .DrawToHands(2)

                            '他のプレーヤー全員は「廃墟」を獲得する
                            Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                            ' GetAnotherIndex supplies the indexes of all other players, and the
                            ' loop visits them in that order.
                            For i As Integer = 0 To otherIndexes.Count - 1
                                ' Players guarded against this attack are skipped. The same check
                                ' comes first in every attack loop below.
                                If viewCard.IsGuard(otherIndexes(i)) Then
                                    '護衛で無効化されている場合
                                Else
                                    ' Each opponent that is not guarded gains one card from the
                                    ' Ruins pile through the normal GainCard path.
                                    GainCard(otherIndexes(i), CardNo.Ruins)
                                End If
                            Next
                            ' The index array is dropped after the attack loop. The same cleanup
                            ' follows every attack loop below.
                            otherIndexes = Nothing

                            '手札に「狂信者」がある場合使用してもよい
                            Dim cultistInHand As clsCard = .Hands.Find(AddressOf IsCultist)
                            ' List.Find returns the first card matching IsCultist, or Nothing, so
                            ' the prompt only appears when another Cultist is in the hand.
                            If cultistInHand IsNot Nothing Then
                                ' Reply 0 means "使用する" and 1 means "使用しない", matching the order of
                                ' the labels passed to SendDataChoice.
                                Dim choice As Integer
                                Do
                                    ' The choice prompt carries two labels. The leading 1 and the
                                    ' label "...を" follow the same layout as every other
                                    ' SendDataChoice call in this method.
                                    SendDataChoice(playingCard, clsCard.Name(CardNo.Cultist) & "を使用しますか？", useIndex, useIndex, 1, clsCard.Name(CardNo.Cultist) & "を...", "使用する", "使用しない")
                                    ' errPrompt starts empty. It only has text after a rejected
                                    ' answer, and SendErrPrompt shows it on top of the next
                                    ' prompt.
                                    SendErrPrompt(errPrompt, useIndex)
                                    Do : Loop While Not _return.GetReturn(choice, Nothing)
                                    If choice <> 0 OrElse cultistInHand IsNot Nothing Then Exit Do
                                    errPrompt = clsCard.Name(CardNo.Cultist) & "を持っていません"
                                Loop
                                ' The cancel sound is played after the answer whichever way the
                                ' player chose.
                                SendSound(clsSound.SoundType.Cancel)
                                If choice = 0 Then
                                    ' The chained Cultist leaves the hand before PlayCard so that
                                    ' it is not counted as both in hand and in play.
                                    .RemoveHands(cultistInHand)
                                    ' The chained Cultist is played as a new play (fourth argument
                                    ' False) with gains going to the top of the deck.
                                    PlayCard(useIndex, cultistInHand, clsCard.ActionType.Action, False, , , GainPosition.DeckTop)
                                End If
                            End If

                        ' Count asks twice in a row. The first choice is discard two, put one on
                        ' the deck, or gain a Copper. The second is +3 coins, trash the whole
                        ' hand, or gain a Duchy.
                        Case CardNo.Count
                            '伯爵
                            '以下から１つを選択してください（任意）：
                            '・カードを２枚捨てる
                            '・カードを１枚山札に戻す
                            '・銅貨を獲得する
                            Dim choice As Integer
                            ' resultStr builds the label shown on viewCard once both choices are
                            ' made.
                            Dim resultStr As String

                            '選択を求める
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "２枚捨てる", "１枚戻す", "銅貨獲得")
                            ' The first reply selects the first effect. 0, 1 and 2 follow the
                            ' order of the three labels after "１つ選ぶ".
                            Do : Loop While Not _return.GetReturn(choice, Nothing)
                            ' resultStr collects both choices, one per line, for the label. An
                            ' answer outside 0 to 2 adds nothing.
                            resultStr = String.Empty
                            ' The cancel sound confirms that the answer arrived before any effect
                            ' is applied.
                            SendSound(clsSound.SoundType.Cancel)

                            Select Case choice
                                ' Discard branch: the label is shown at once and then updated at
                                ' the end with the second choice appended.
                                Case 0
                                    resultStr = "捨てる"
                                    viewCard.ChoiceString = resultStr
                                    SendPlayCards()
                                    ' Cards to discard are held here until both have been picked.
                                    Dim discards As New List(Of clsCard)
                                    ' Stops after two cards or when the hand runs out. Invalid
                                    ' indexes prompt again without counting.
                                    Do While .Hands.Count <> 0 AndAlso discards.Count < 2
                                        ' The prompt shows how many cards are left to pick.
                                        ' Example: after one pick, 2 - 1 gives "あと1枚".
                                        SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - discards.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex)
                                        Do : Loop While Not _return.GetReturn(choice, Nothing)
                                        ' An out-of-range index is ignored and the same prompt is
                                        ' sent again, so only valid picks count toward the two.
                                        If choice >= 0 AndAlso choice < .Hands.Count Then
                                            Dim h As clsCard = .Hands(choice)
                                            ' Cards leave the hand as they are chosen but go to
                                            ' the discard pile together after the loop. Each one
                                            ' gets its animation right away.
                                            .RemoveHands(h)
                                            discards.Add(h)
                                            SendDiscardAnime(useIndex, h.No)
                                        End If
                                    Loop
                                    ' The chosen cards are discarded in the order they were
                                    ' picked.
                                    For Each c As clsCard In discards
                                        DiscardCard(useIndex, c)
                                    Next
                                    ' The list only lives for this branch and is emptied
                                    ' afterwards.
                                    discards.Clear()
                                ' Put-back branch: one card goes from the hand to the top of the
                                ' deck, with no way to decline while the hand has cards.
                                Case 1
                                    resultStr = "戻す"
                                    viewCard.ChoiceString = resultStr
                                    SendPlayCards()
                                    ' With an empty hand this branch only sets the label.
                                    If .Hands.Count > 0 Then
                                        Do
                                            SendDataSelect(playingCard, "山札の上に置くカードを選択してください", "", SelectPlace.Hands, useIndex)
                                            Do : Loop While Not _return.GetReturn(choice, Nothing)
                                        Loop While choice < 0 OrElse choice >= .Hands.Count
                                        Dim h As clsCard = .Hands(choice)
                                        .RemoveHands(h)
                                        ' PutDeckTopCard places the chosen card on the player's
                                        ' deck.
                                        PutDeckTopCard(useIndex, h)
                                    End If

                                ' Copper branch: a single Copper is gained at the default
                                ' position.
                                Case 2
                                    resultStr = "銅貨獲得"
                                    viewCard.ChoiceString = resultStr
                                    SendPlayCards()
                                    GainCard(useIndex, CardNo.Copper)
                            End Select

                            '以下から１つを選択してください（任意）：
                            '・＋３コイン
                            '・手札をすべて廃棄
                            '・公領を獲得する
                            '選択を求める
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "＋３コイン", "手札廃棄", "公領獲得")
                            ' The second reply uses the same 0 to 2 order for "＋３コイン", "手札廃棄" and
                            ' "公領獲得".
                            Do : Loop While Not _return.GetReturn(choice, Nothing)
                            SendSound(clsSound.SoundType.Cancel)

                            ' Each case appends its text after a line break. Example: discard then
                            ' +3 coins gives "捨てる", a new line, then "3コイン".
                            Select Case choice
                                Case 0
                                    resultStr &= vbCrLf & "3コイン"
                                    ' The three coins are added to the turn total and sent at
                                    ' once.
                                    _CntCoinPlus += 3
                                    SendGameInfo()

                                ' Whole-hand trash: every card in hand is trashed, including
                                ' Treasures that could still be played this turn.
                                Case 1
                                    resultStr &= vbCrLf & "手札廃棄"
                                    Dim lst As New List(Of clsCard)
                                    ' The hand is copied before it is cleared so that trashing
                                    ' goes over a list that no longer changes.
                                    lst.AddRange(.Hands)
                                    ' Clearing Hands directly, instead of calling RemoveHands per
                                    ' card, is why the client is sent the hand explicitly below.
                                    .Hands.Clear()
                                    ' The client is told the hand is empty before any trash
                                    ' triggers run.
                                    .SendHandCards(0)
                                    For Each c As clsCard In lst
                                        ' Each card is trashed separately, so any trash trigger of
                                        ' a card runs once per card.
                                        TrashCard(useIndex, c)
                                    Next
                                    lst.Clear()
                                    ' The copy is released once all its cards are trashed.
                                    lst = Nothing

                                ' Duchy branch: one Duchy is gained at the default position.
                                Case 2
                                    resultStr &= vbCrLf & "公領獲得"
                                    GainCard(useIndex, CardNo.Duchy)
                            End Select
                            ' If the first answer was outside 0 to 2, resultStr was empty, so the
                            ' final label starts with a line break before the second choice.
                            viewCard.ChoiceString = resultStr
                            ' The final label with both choices is sent to all clients.
                            SendPlayCards()

                        ' Dame Anna lets the player trash up to two cards from hand and then runs
                        ' the shared knight effect.
                        Case CardNo.DameAnna
                            Dim card As clsCard
                            Dim selected As Integer
                            ' Chosen cards are kept here for the second TrashCard pass after
                            ' selection.
                            Dim discard As New List(Of clsCard)

                            '手札を最大２枚まで順番に廃棄する
                            '（すなわち、任意の枚数２枚まで）
                            Dim cnt As Integer = 0
                            ' Up to two cards. -1 stops early, and other out-of-range replies
                            ' prompt again.
                            Do While .Hands.Count <> 0
                                ' The prompt shows how many may still be trashed. Example: after
                                ' one card, 2 - 1 shows "あと1枚まで". The "廃棄終了" label gives the
                                ' player a way to stop, and that stop comes back as -1.
                                SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (2 - cnt).ToString & "枚まで）", "廃棄終了", SelectPlace.Hands, useIndex)
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                ' -1 ends selection, so zero, one or two cards may be trashed.
                                If selected = -1 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                ElseIf selected < 0 OrElse selected >= .Hands.Count Then
                                    Continue Do
                                Else
                                    ' selected was range-checked on the branch just above.
                                    card = .Hands(selected)
                                    .RemoveHands(card)
                                    ' Each selected card passes through TrashCard twice: once here
                                    ' with the third argument set, and again after the loop with
                                    ' the fourth argument set. Keep both calls and this order.
                                    TrashCard(useIndex, card, True)
                                    discard.Add(card)
                                    ' cnt counts only accepted picks, not rejected replies.
                                    cnt += 1
                                End If
                                ' The two-card limit is checked after each accepted pick, so the
                                ' loop ends right after the second card.
                                If cnt >= 2 Then Exit Do
                            Loop
                            ' The second TrashCard pass runs only after every selection is done,
                            ' so none of it happens in the middle of choosing.
                            For Each c As clsCard In discard
                                ' This is the second TrashCard pass, with only the fourth argument
                                ' set.
                                TrashCard(useIndex, c, , True)
                            Next
                            ' The list is emptied before the knight effect runs.
                            discard.Clear()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Dame Josephine has no extra play effect. Her victory points come from
                        ' the GameEnd branch below.
                        Case CardNo.DameJosephine
                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Dame Molly adds two actions before the knight effect.
                        Case CardNo.DameMolly
                            '＋２アクション
                            _CntAction += 2
                            ' The new action count is sent before PlayKnight so the display is
                            ' current during the attack.
                            SendGameInfo()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Dame Natalie offers an optional gain of a card costing up to 3 coins,
                        ' and then the knight effect runs either way.
                        Case CardNo.DameNatalie
                            '３コイン以下のカードを獲得してもよい

                            If IsCanGainCost(3, 0, CardType.System, CardType.System) Then
                                ' Unlike Altar and Armory, a cancel label ("獲得しない") is passed
                                ' here, so the player may decline.
                                Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "獲得しない", 3, 0)
                                ' Declining comes back as CardNo.None, which is checked here so
                                ' that GainCard is never asked to gain None.
                                If targetNo = CardNo.None Then
                                    SendSound(clsSound.SoundType.Cancel)
                                Else
                                    GainCard(useIndex, targetNo)
                                End If
                            End If

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Dame Sylvia adds two coins before the knight effect.
                        Case CardNo.DameSylvia
                            '＋２コイン
                            _CntCoinPlus += 2
                            SendGameInfo()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Death Cart gives five coins and then trashes either an Action from hand
                        ' or itself. Its on-gain effect is in the GainThis branch below.
                        Case CardNo.DeathCart
                            '＋５コインを取る
                            _CntCoinPlus += 5
                            ' The coins are added and sent before any trashing, so the bonus is
                            ' kept whichever card is trashed.
                            SendGameInfo()

                            '自分の手札にアクションカードがある場合、そのうち１枚を廃棄してもよい
                            '廃棄しなかった場合、このカードを廃棄する
                            Dim isActionTrashed As Boolean = False
                            ' The prompt appears only when an Action is in hand. isActionTrashed records
                            ' whether one was trashed.
                            If .Hands.Exists(AddressOf IsActionCard) Then
                                ' The loop runs until an Action card is trashed or the player
                                ' declines.
                                Do
                                    '選択を求める
                                    SendDataSelect(playingCard, "廃棄するアクションカードを選択してください", "廃棄しない", SelectPlace.Hands, useIndex)
                                    ' errPrompt holds the message from a previous non-Action pick
                                    ' and is shown with this prompt.
                                    SendErrPrompt(errPrompt, useIndex)

                                    '選択
                                    Dim selectNo As Integer
                                    Do : Loop While Not _return.GetReturn(selectNo, Nothing)
                                    ' Any negative reply is taken as "廃棄しない". The loop ends and
                                    ' Death Cart then trashes itself.
                                    If selectNo < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    End If

                                    'Validation
                                    If selectNo >= .Hands.Count Then Continue Do
                                    ' Negative and too-large indexes were handled just above, so
                                    ' this lookup stays in range.
                                    Dim ch As clsCard = .Hands(selectNo)
                                    If ch.IsType(clsCard.CardType.Action) = False Then
                                        ' A non-Action pick sets the message and the loop shows
                                        ' the prompt again.
                                        errPrompt = "アクションカードを選択してください"
                                    Else
                                        .RemoveHands(ch)
                                        TrashCard(useIndex, ch)
                                        ' This flag alone decides whether Death Cart itself is
                                        ' trashed below.
                                        isActionTrashed = True

                                        Exit Do
                                    End If
                                Loop
                            End If
                            ' Death Cart trashes itself only when no Action card was trashed, and
                            ' only if it is still in play.
                            If isActionTrashed = True Then Exit Select

                            ' RemovePlayedCard is asked to take Death Cart out of play. Its result
                            ' is True only when that happens, and only then is the card trashed
                            ' and flagged.
                            If RemovePlayedCard(useIndex, playingCard) = True Then
                                TrashCard(useIndex, playingCard)
                                ' IsTrash marks the card object, and SendPlayCards sends the
                                ' changed play area to the clients.
                                playingCard.IsTrash = True
                                SendPlayCards()
                            End If

                        ' Forager gives an action and a buy, forces a trash from hand, and then
                        ' pays coins based on the trash pile.
                        Case CardNo.Forager
                            '＋１アクション
                            _CntAction += 1
                            '＋１購入
                            _CntBuy += 1
                            ' Both counters are sent together before the trash prompt.
                            SendGameInfo()

                            '手札１枚の廃棄
                            If .Hands.Count > 0 Then
                                ' With cards in hand, the player must trash one. The prompt has no
                                ' cancel label, and the loop repeats until a valid index arrives.
                                Dim selectNo As Integer
                                Do
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                    Do : Loop While Not _return.GetReturn(selectNo, Nothing)
                                Loop While selectNo < 0 OrElse selectNo >= .Hands.Count
                                Dim ch As clsCard = .Hands(selectNo)
                                .RemoveHands(ch)
                                ' The card is trashed before the trash pile is counted below, so a
                                ' Treasure trashed here can raise the bonus.
                                TrashCard(useIndex, ch)
                            End If

                            ' ＋［廃棄場にある財宝カードの種類数］コイン
                            Dim coin As Integer = _trash.FindAll(AddressOf IsTreasureCount).Count
                            ' FindAll counts matching entries of _trash. Each entry has its own
                            ' Count of copies, so copies grouped in one entry add only 1. Example:
                            ' one entry of three Coppers plus one entry of a Silver gives +2.
                            _CntCoinPlus += coin
                            SendGameInfo()

                            ' The label shows the coins gained by this play. Example: "2コイン".
                            viewCard.ChoiceString = coin.ToString & "コイン"
                            SendPlayCards()

                        ' Fortress draws one card and adds two actions. When it is trashed, the
                        ' TrashThis branch returns it to the hand.
                        Case CardNo.Fortress
                            '１ドローする
                            .DrawToHands(1)
                            '＋２アクション
                            _CntAction += 2
                            ' One SendGameInfo after the action change. The draw itself is sent by
                            ' DrawToHands.
                            SendGameInfo()

                        ' Graverobber either gains a card costing 3 to 6 from the trash onto the
                        ' deck, or trashes an Action from hand to gain a card costing up to 3
                        ' more.
                        Case CardNo.Graverobber
                            '墓荒らし
                            '以下から１つを選択する：
                            '・廃棄場から３～６コインのカードを山札の上に獲得する
                            '・手札のアクションカードを廃棄し、それより３コイン高いカードまでを獲得する
                            Dim selected As Integer
                            ' Two labels follow "１つ選ぶ". Reply 0 is the trash-pile gain and any
                            ' other reply is the Action trash.
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "廃棄場から獲得", "手札廃棄して獲得")
                            Do : Loop While Not _return.GetReturn(selected, Nothing)
                            ' The cancel sound confirms the answer before either branch runs.
                            SendSound(clsSound.SoundType.Cancel)

                            ' Choice 0 gains from the trash to the deck top. Any other reply goes
                            ' on to the trash-an-Action branch.
                            If selected = 0 Then
                                ' The label is set before the gain prompt so that other players
                                ' see which option was chosen.
                                viewCard.ChoiceString = "獲得"
                                SendPlayCards()
                                ' IsCost3To6NoPotionCount filters the trash entries. The result
                                ' only holds references to the entries in _trash, so later changes
                                ' to an entry's Count affect _trash itself.
                                Dim candidates As List(Of clsGame.clsCardCount) = _trash.FindAll(AddressOf IsCost3To6NoPotionCount)
                                ' With no eligible card in the trash, nothing is shown and the
                                ' effect ends after the label.
                                If candidates.Count > 0 Then
                                    ' Six cards per page, rounded up. Example: 13 eligible cards
                                    ' give ((13 - 1) \ 6) + 1 = 3 pages, and 6 cards give 1 page,
                                    ' which hides the page buttons.
                                    Dim maxPage As Integer = ((candidates.Count - 1) \ 6) + 1 '全ページ数
                                    ' page is 1-based and stays between 1 and maxPage because of
                                    ' the wrap checks below.
                                    Dim page As Integer = 1 '表示中のページ
                                    ' Each pass rebuilds the selector for the current page, waits
                                    ' for one reply, and then turns the page or gains.
                                    Do
                                        ' The page indicator and the two page buttons are only
                                        ' filled in when there is more than one page. Example:
                                        ' page 2 of 3 shows "2 / 3" after five spaces.
                                        clsMakeSelectorStr.Init(6, useIndex, "廃棄場のカード" & If(maxPage = 1, "", Space(5) & page.ToString & " / " & maxPage.ToString), If(maxPage = 1, "", "前頁へ"), If(maxPage = 1, "", "次頁へ"))
                                        ' Selector replies carry two entries per card, so integer
                                        ' division by 2 gives the slot on the current page and
                                        ' (page - 1) * 6 turns it into an index into candidates. Example:
                                        ' reply 5 on page 2 gives slot 2 and candidates(8).
                                        For loopCnt As Integer = (page - 1) * 6 To page * 6 - 1
                                            ' The last page may have fewer than six cards.
                                            ' Example: 13 cards show 12 and 13 only on page 3.
                                            If candidates.Count <= loopCnt Then Exit For
                                            ' Each card is shown with the label "獲得".
                                            clsMakeSelectorStr.AddCard(candidates(loopCnt).No, "獲得")
                                        Next
                                        ' vbTab is passed as the second selector string, the same
                                        ' as in the other single-list selectors here.
                                        SendDataSelect(playingCard, "廃棄場から獲得するカード選択してください", String.Empty, useIndex, clsMakeSelectorStr.GetStr, vbTab)

                                        Dim mode As Integer
                                        ' This call reads both the selection number and a mode.
                                        Do : Loop While Not _return.GetReturn(selected, mode)
                                        ' A reply with mode 0 leaves without gaining anything, and
                                        ' the trash stays untouched.
                                        If mode = 0 Then Exit Do

                                        ' -1 and -2 are the previous and next page buttons.
                                        ' Anything else is a card slot.
                                        Select Case selected
                                            Case -1
                                                SendSound(clsSound.SoundType.Cancel)
                                                ' Paging wraps in both directions: going back from
                                                ' page 1 shows the last page, and going forward from
                                                ' the last page shows page 1.
                                                page -= 1
                                                If page < 1 Then page = maxPage
                                            Case -2
                                                SendSound(clsSound.SoundType.Cancel)
                                                page += 1
                                                If page > maxPage Then page = 1
                                            Case Else
                                                ' Integer division turns the raw reply into the slot
                                                ' on this page. Example: reply 4 gives slot 2.
                                                selected \= 2
                                                ' Adding (page - 1) * 6 gives the index into
                                                ' candidates. Example: slot 2 on page 3 gives index
                                                ' 14.
                                                selected += (page - 1) * 6
                                                ' An index past the end, for example from an empty
                                                ' slot on the last page, sends the same page again.
                                                If selected < 0 OrElse selected >= candidates.Count Then Continue Do
                                                ' tar is the shared trash entry, so changing its
                                                ' Count below changes the trash pile directly.
                                                Dim tar As clsCardCount = candidates(selected)
                                                ' The trash is changed only when GainCard reports
                                                ' success, so a failed gain leaves the trash as it
                                                ' was.
                                                If GainCard(useIndex, tar.No, GainPosition.DeckTop, New clsCard(tar.No)) = True Then
                                                    '廃棄場から取り除く
                                                    If tar.Count = 1 Then
                                                        ' The last copy removes the whole entry, so no entry
                                                        ' with a Count of zero is left in _trash.
                                                        _trash.Remove(tar)
                                                    Else
                                                        ' With more than one copy, only the count goes down
                                                        ' by one.
                                                        tar.Count -= 1
                                                    End If
                                                    ' The trash display is refreshed after any change to
                                                    ' _trash.
                                                    SendTrashCards()
                                                End If
                                                ' After one valid card slot the selection ends even
                                                ' if GainCard returned False, so at most one card is
                                                ' taken.
                                                Exit Do
                                        End Select
                                    Loop
                                End If
                                ' The candidates list is emptied. The entries in _trash stay as
                                ' they are.
                                candidates.Clear()
                                ' Exit Select keeps the first branch from falling into the
                                ' trash-an-Action branch below.
                                Exit Select
                            End If

                            ' Trash-an-Action branch: the label is set whether or not the hand
                            ' holds an Action.
                            viewCard.ChoiceString = "廃棄獲得"
                            SendPlayCards()
                            ' Without an Action in hand the prompt is skipped and nothing is
                            ' trashed or gained.
                            If .Hands.Exists(AddressOf IsActionCard) Then
                                Do
                                    ' String.Empty as the cancel label is passed, but a negative
                                    ' reply still ends the loop just below.
                                    SendDataSelect(playingCard, "廃棄するアクションカードを選択してください", String.Empty, SelectPlace.Hands, useIndex)
                                    SendErrPrompt(errPrompt, useIndex)
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                    ' A negative reply leaves without trashing or gaining.
                                    If selected < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    End If
                                    If selected >= .Hands.Count Then Continue Do
                                    ' The index is known to be non-negative and below Hands.Count
                                    ' here.
                                    Dim ch As clsCard = .Hands(selected)
                                    If ch.IsType(clsCard.CardType.Action) Then
                                        .RemoveHands(ch)
                                        ' The Action is trashed before its cost is read for the
                                        ' gain limit.
                                        TrashCard(useIndex, ch)
                                        ' The card is trashed before the check, so it is lost even
                                        ' when no card costing up to its cost + 3 can be gained.
                                        If IsCanGainCost(ch.Coin + 3, ch.Potion, CardType.System, CardType.System) = False Then Exit Do

                                        ' The limit is the trashed card's coin cost plus 3 and its
                                        ' potion cost. Example: an Action costing 4 coins and no
                                        ' potion allows cards up to 7 coins and no potion.
                                        Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", ch.Coin + 3, ch.Potion)
                                        ' The gained card goes to the default position, unlike the
                                        ' deck-top gain in the other branch.
                                        GainCard(useIndex, targetNo)
                                        Exit Do
                                    End If
                                    ' Reached only after a valid index that points to a non-Action
                                    ' card. The message is shown with the next prompt.
                                    errPrompt = "アクションカードを選択してください"
                                Loop
                            End If

                        ' Hermit may trash one non-Treasure card from the hand or the discard
                        ' pile, and then gains a card costing up to 3 coins. Its cleanup effect is
                        ' in the CleanUpDiscard branch below.
                        Case CardNo.Hermit
                            '隠者

                            '手札か捨て札の中に財宝カード以外のカードがある場合１枚を廃棄してよい
                            If .Hands.Count + .Discards.Count > 0 Then
                                Dim selectNo As Integer
                                Dim selectMode As Integer
                                Do
                                    ' The discard pile is passed as the card list, and the hand is
                                    ' selected through the same prompt. selectMode tells which of
                                    ' the two a reply refers to.
                                    SendDataSelectCards(playingCard, "廃棄する財宝でないカードを捨て札か手札から選択してください", useIndex,
                                                        "廃棄しない", "あなたの捨て札のカード", .Discards, , True)
                                    SendErrPrompt(errPrompt, useIndex)
                                    ' Both the index and the mode are read from the reply.
                                    Do : Loop While Not _return.GetReturn(selectNo, selectMode)
                                    If selectNo < 0 Then '-1が返ってきた場合選択を中止する
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    End If
                                    ' selectMode 1 points into the hand. Any other mode points
                                    ' into the discard pile, so each index is checked against its
                                    ' own list.
                                    If selectNo >= If(selectMode = 1, .Hands.Count, .Discards.Count) Then Continue Do
                                    Dim card As clsCard
                                    If selectMode = 1 Then
                                        ' Mode 1 reads from the hand.
                                        card = .Hands(selectNo)
                                    Else
                                        ' Any other mode reads from the discard pile.
                                        card = .Discards(selectNo)
                                    End If
                                    If card.IsType(clsCard.CardType.Treasure) = True Then
                                        ' A Treasure is refused with a message, and the prompt is
                                        ' shown again.
                                        errPrompt = "財宝カードでないカードを選択してください"
                                    Else
                                        If selectMode = 1 Then
                                            ' RemoveHands is used for hand cards so that the hand
                                            ' update goes through the player object as in the
                                            ' other branches.
                                            .RemoveHands(card)
                                        Else
                                            ' The card is taken from Discards directly, so player
                                            ' info and the discard top are sent here.
                                            .Discards.Remove(card)
                                            .SendPlayerInfo()
                                            .SendDiscardTop()
                                        End If
                                        ' The chosen card is trashed whichever pile it came from.
                                        TrashCard(useIndex, card)
                                        ' At most one card is trashed per play.
                                        Exit Do
                                    End If
                                Loop
                            End If

                            '３コイン以下のカードを獲得してもよい
                            If IsCanGainCost(3, 0, CardType.System, CardType.System) = False Then Exit Select

                            ' The gain still happens when nothing was trashed.
                            Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 3, 0)
                            ' The cost limit passed here is 3 coins and 0 potions, matching the
                            ' IsCanGainCost check above.
                            GainCard(useIndex, targetNo)

                        ' Hunting Grounds only draws four cards on play. Its trash effect is in
                        ' the TrashThis branch below.
                        Case CardNo.HuntingGrounds
                            '狩猟区
                            '４枚ドローする
                            .DrawToHands(4)

                        ' Ironmonger draws, adds an action, then reveals the top card and gives a
                        ' bonus based on the revealed card's types.
                        Case CardNo.Ironmonger
                            '鉄物商
                            '１ドローする
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            SendGameInfo()

                            '山札の一番上のカードを公開し、捨て札にするか山札に戻す
                            Dim revealed As List(Of clsCard) = .Draw(1, True)
                            ' With nothing to reveal, the type bonuses are skipped as well.
                            If revealed.Count <= 0 Then Exit Select
                            ' The selector has one card slot with the card's two options, "捨てる"
                            ' and "戻す".
                            clsMakeSelectorStr.Init(1, useIndex, "山札の一番上のカード")
                            clsMakeSelectorStr.AddCard(revealed(0).No, "捨てる", "戻す")
                            ' The leading space in the message text is part of the string sent to
                            ' the client.
                            SendDataSelect(playingCard, " あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Dim selected As Integer
                            ' The reply number alone decides between discard and put back.
                            Do : Loop While Not _return.GetReturn(selected, Nothing)
                            ' Reply 0 discards the card. Any other reply, including a negative
                            ' one, puts it back on the deck.
                            If selected = 0 Then
                                ' The revealed card is discarded with the True flag, as are the
                                ' other revealed cards in this method.
                                DiscardCard(useIndex, revealed(0), True)
                            Else
                                ' PutDeckTopCard puts the same card object back, so the type
                                ' checks below still apply to it.
                                PutDeckTopCard(useIndex, revealed(0))
                            End If

                            'アクションなら＋１アクション、財宝なら＋１コイン、勝利点なら１ドロー
                            If revealed(0).IsType(CardType.Action) Then _CntAction += 1
                            ' The three type checks are separate Ifs, so a card with two of these
                            ' types gets both bonuses. Example: an Action-Victory card gives +1
                            ' action and one card.
                            If revealed(0).IsType(CardType.Treasure) Then _CntCoinPlus += 1
                            ' If the Victory card was put back, this draw takes that same card.
                            If revealed(0).IsType(CardType.Victory) Then .DrawToHands(1)
                            ' One SendGameInfo covers the action and coin changes above.
                            SendGameInfo()
                            ' The one-card list is emptied once the card has been placed.
                            revealed.Clear()

                        ' Junk Dealer draws, adds an action and a coin, and then makes the player
                        ' trash one card if the hand is not empty.
                        Case CardNo.JunkDealer
                            '廃品買い
                            '１ドロー、＋１アクション、＋１コイン
                            .DrawToHands(1)
                            _CntAction += 1
                            _CntCoinPlus += 1
                            ' The three gains are sent before the trash prompt.
                            SendGameInfo()

                            '手札を１枚廃棄する
                            If .Hands.Count <= 0 Then Exit Select
                            ' The empty hand case has already left the Select, so the loop below
                            ' always has a card to choose.
                            Dim selected As Integer
                            Do
                                SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                            Loop While selected < 0 OrElse selected >= .Hands.Count
                            ' The index was checked by the loop condition, so this lookup stays in
                            ' range.
                            Dim ch As clsCard = .Hands(selected)
                            .RemoveHands(ch)
                            ' Exactly one card is trashed, with no option to decline.
                            TrashCard(useIndex, ch)

                        ' Knights has no effect in this method. A played Knights card changes
                        ' nothing here.
                        Case CardNo.Knights
                            '騎士

                        Case CardNo.Madman
                            '狂人
                            '＋２アクション
                            _CntAction += 2
                            ' The actions are kept even when the rest of Madman's effect is
                            ' skipped below.
                            SendGameInfo()

                            ' The index is taken before anything is removed. If the card is no
                            ' longer in Plays, for example on a second run of a doubled play,
                            ' nothing returns to the supply and no cards are drawn.
                            Dim usingIndex As Integer = .Plays.IndexOf(playingCard)
                            ' Array.Find gives the first supply entry matching IsMadmanSupply, or
                            ' Nothing when no such pile is in the game.
                            Dim madmanSupply As clsSupplyData = Array.Find(_supply, AddressOf IsMadmanSupply)
                            ' Both the played card and a Madman supply pile must exist. Otherwise
                            ' the rest of the effect, including the draw, is skipped.
                            If usingIndex < 0 OrElse madmanSupply Is Nothing Then Exit Select

                            'サプライに戻す
                            .Plays.RemoveAt(usingIndex)
                            ' The card is taken out of Plays by index before TrashCard, with the
                            ' third argument set, as Spoils does when it returns to its pile.
                            TrashCard(useIndex, playingCard, True)

                            ' The card is marked as no longer existing rather than trashed,
                            ' because it goes back to the pile: the supply count is raised below.
                            playingCard.IsNotExist = True
                            ' The play area is sent again so that clients stop showing Madman in
                            ' play.
                            SendPlayCards()

                            ' The returned card is counted back into the Madman pile by raising
                            ' its count, not by adding a card object.
                            madmanSupply.Count += 1
                            ' Once the supply count is sent, the draw that follows uses the
                            ' current hand size. Example: 4 cards in hand draws 4, ending with 8.
                            SendSupplyCount()

                            '手札の枚数分ドローする
                            .DrawToHands(.Hands.Count)

                        ' Marauder gains one Spoils for the player and then gives each unguarded
                        ' opponent a Ruins card, the same attack loop as Cultist.
                        Case CardNo.Marauder
                            '略奪品を獲得する
                            GainCard(useIndex, CardNo.Supply_Spoils)

                            '他のプレーヤー全員は「廃墟」を獲得する
                            Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                            ' Opponents are visited in the order GetAnotherIndex returns.
                            For i As Integer = 0 To otherIndexes.Count - 1
                                If viewCard.IsGuard(otherIndexes(i)) Then
                                    '護衛で無効化されている場合
                                Else
                                    ' Each unguarded opponent gains from the Ruins pile through
                                    ' GainCard.
                                    GainCard(otherIndexes(i), CardNo.Ruins)
                                End If
                            Next
                            ' The index array is dropped after the attack.
                            otherIndexes = Nothing

                        ' Market Square draws one card and adds an action and a buy. Its reaction
                        ' when another card is trashed is in the TrashInHand branch below.
                        Case CardNo.MarketSquare
                            '市場広場
                            '１枚ドローする
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            '＋１購入
                            _CntBuy += 1
                            ' All three changes are sent together.
                            SendGameInfo()

                        ' Mercenary may trash two cards from hand. Only when exactly two are
                        ' trashed does it draw two, add two coins and attack.
                        Case CardNo.Mercenary
                            '傭兵

                            '手札を２枚廃棄してもよい
                            Dim trashCount As Integer = 0
                            ' With an empty hand no question is asked, and trashCount stays 0, so
                            ' no bonus follows.
                            If .Hands.Count > 0 Then
                                Dim selected As Integer
                                ' Reply 0 means "廃棄する". Any other reply skips the trash.
                                SendDataChoice(playingCard, "手札を２枚廃棄しますか？", useIndex, useIndex, 1, "手札を廃棄する？", "廃棄する", "廃棄しない")
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                SendSound(clsSound.SoundType.Cancel)
                                ' Agreeing does not promise two cards. With one card in hand the
                                ' loop stops after one.
                                If selected = 0 Then
                                    Dim lst As New List(Of clsCard)
                                    ' Stops after two cards or when the hand runs out. Invalid
                                    ' indexes prompt again without counting.
                                    Do While trashCount < 2 AndAlso .Hands.Count <> 0
                                        ' The prompt shows the cards still to trash. Example:
                                        ' after one card, 2 - 1 gives "あと1枚".
                                        SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (2 - trashCount).ToString & "枚）", "", SelectPlace.Hands, useIndex)
                                        Do : Loop While Not _return.GetReturn(selected, Nothing)
                                        ' Invalid indexes, including negative ones, prompt again
                                        ' because this prompt has no cancel label.
                                        If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                        Dim ch As clsCard = .Hands(selected)
                                        .RemoveHands(ch)
                                        ' Same two-pass trashing as Dame Anna: the third argument
                                        ' is set during selection, and the fourth is set after the
                                        ' loop.
                                        TrashCard(useIndex, ch, True)
                                        lst.Add(ch)
                                        ' trashCount counts only accepted cards and decides the
                                        ' bonus below.
                                        trashCount += 1
                                    Loop
                                    For Each c As clsCard In lst
                                        ' Second TrashCard pass over the chosen cards, after all
                                        ' selection is finished.
                                        TrashCard(useIndex, c, , True)
                                    Next
                                    lst.Clear()
                                    ' The list is released after both passes.
                                    lst = Nothing
                                End If
                            End If

                            '手札を２枚廃棄した場合、２ドロー、＋２コイン、他のプレーヤー全員は手札が３枚になるまで捨て札にする
                            If trashCount = 2 Then
                                ' Reached only with trashCount = 2. Example: a one-card hand
                                ' trashes one card and gets no draw, coins or attack.
                                .DrawToHands(2)
                                _CntCoinPlus += 2
                                ' The two coins are sent before the opponents start discarding.
                                SendGameInfo()

                                ' Each opponent is handled in turn. An opponent is asked only if
                                ' unguarded and holding more than 3 cards.
                                Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                                For i As Integer = 0 To otherIndexes.Count - 1
                                    If viewCard.IsGuard(otherIndexes(i)) Then
                                        '護衛で無効化されている場合
                                    Else
                                        With _player(otherIndexes(i))
                                            ' Only players holding more than 3 cards are attacked.
                                            ' IsAttacked is set while they choose and cleared
                                            ' afterwards.
                                            If .Hands.Count > 3 Then
                                                ' IsAttacked plus SendPlayerList shows all clients
                                                ' which opponent is choosing.
                                                .IsAttacked = True
                                                SendPlayerList()
                                                ' The turn sound is sent to the attacked player's
                                                ' client through ClientHandleSelect, since that
                                                ' player must answer next.
                                                SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                                Dim lst As New List(Of clsCard)
                                                ' Each attacked player gets their own selection
                                                ' variable and discard list.
                                                Dim selected As Integer
                                                Do
                                                    ' The extra arguments send this prompt to the
                                                    ' attacked player instead of the one playing.
                                                    SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, otherIndexes(i), False, True)
                                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                                    ' A reply of -1 ends this player's discarding even
                                                    ' if they still hold more than 3 cards.
                                                    If selected = -1 Then Exit Do
                                                    ' Other out-of-range replies send the same prompt
                                                    ' again.
                                                    If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                                    Dim ch As clsCard = .Hands(selected)
                                                    .RemoveHands(ch)
                                                    lst.Add(ch)
                                                    ' Cards leave the hand first and are discarded
                                                    ' together once the player is down to 3.
                                                    SendDiscardAnime(otherIndexes(i), ch.No)
                                                Loop While .Hands.Count > 3
                                                ' The cards are discarded to the attacked player's
                                                ' own pile after they have finished choosing.
                                                For Each c As clsCard In lst
                                                    DiscardCard(otherIndexes(i), c)
                                                Next
                                                lst.Clear()
                                                ' The attack flag is cleared for this player before
                                                ' the next opponent is handled.
                                                .IsAttacked = False
                                            End If
                                        End With
                                    End If
                                Next
                                ' The index array is dropped once every opponent has been handled.
                                otherIndexes = Nothing
                                ' The player list is sent again so that no one is still shown as
                                ' attacked.
                                SendPlayerList()
                            End If

                        ' Mystic adds an action and two coins, asks for a card name, and puts the
                        ' top card into the hand when it matches.
                        Case CardNo.Mystic
                            'ミステリアス人

                            '＋１アクション、＋２コイン
                            _CntAction += 1
                            ' The coins are given before the guess and kept whatever the outcome.
                            _CntCoinPlus += 2
                            ' The counters are sent before the name prompt.
                            SendGameInfo()

                            ' 指定するカードをサプライもしくはカード検索から選択してください。
                            Dim nameCardNo As CardNo = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, String.Empty)

                            ' 山札の上１枚を公開する
                            Dim revealed As List(Of clsCard) = .Draw(1, anime:=False)

                            ' The slot for the revealed card shows NoCard when the deck is empty.
                            ' The player still confirms before the effect ends.
                            clsMakeSelectorStr.Init(2, useIndex, "予想ｶｰﾄﾞ   公開ｶｰﾄﾞ", "OK")
                            ' The named card fills the first of the two slots.
                            clsMakeSelectorStr.AddCard(nameCardNo)
                            ' The second slot shows the revealed card, or CardNo.NoCard when Draw
                            ' returned nothing.
                            clsMakeSelectorStr.AddCard(If(revealed.Count = 0, CardNo.NoCard, revealed(0).No))
                            ' The display goes only to the player at useIndex.
                            SendDataSelect(playingCard, "山札の一番上を公開しました", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Dim dummy As Integer
                            ' The reply is only a confirmation, so its value is not used.
                            Do : Loop While Not _return.GetReturn(dummy, Nothing)

                            ' With an empty deck there is nothing to put in hand or back on the
                            ' deck.
                            If revealed.Count <= 0 Then Exit Select

                            ' The drawn card goes to hand only on an exact card number match with
                            ' the named card. Otherwise it returns to the deck top.
                            If revealed(0).No = nameCardNo Then
                                '手札に
                                .AddHands(revealed)
                                'プレーヤーの状況とともにドロー音を送る
                                SendSound(clsSound.SoundType.Draw)
                            Else
                                '山札の上に戻す
                                PutDeckTopCard(useIndex, revealed(0))
                                ' The cancel sound marks the miss after the card has gone back on
                                ' the deck.
                                SendSound(clsSound.SoundType.Cancel)
                            End If

                        ' Necropolis only adds two actions.
                        Case CardNo.Necropolis
                            '納骨所
                            '＋２アクション
                            _CntAction += 2
                            ' The new action total is sent to the clients.
                            SendGameInfo()

                        ' Pillage trashes itself, then makes each unguarded opponent with five or
                        ' more cards discard one card chosen by the player who played it, and
                        ' finally gains two Spoils.
                        Case CardNo.Pillage
                            '略奪

                            Dim idx As Integer = .Plays.IndexOf(playingCard)
                            ' Pillage trashes itself before attacking, and only if it is still in
                            ' play. The attack and the Spoils happen either way.
                            If idx >= 0 Then
                                ' The card is taken out of Plays at the index found above before
                                ' it is trashed.
                                .Plays.RemoveAt(idx)
                                TrashCard(useIndex, playingCard)
                                playingCard.IsTrash = True
                                ' The play area is sent after the IsTrash flag is set, so clients
                                ' see Pillage leave play.
                                SendPlayCards()
                            End If

                            '他のプレーヤー全員は手札が５枚以上なら捨て札を１枚選ばれて捨てる
                            Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                            ' Opponents are visited in GetAnotherIndex order. Each is checked for
                            ' a guard and for hand size.
                            For i As Integer = 0 To otherIndexes.Count - 1
                                If viewCard.IsGuard(otherIndexes(i)) Then
                                    '護衛で無効化されている場合
                                Else
                                    With _player(otherIndexes(i))
                                        ' The threshold is five cards. Example: an opponent with
                                        ' exactly 4 cards is skipped without being revealed.
                                        If .Hands.Count >= 5 Then
                                            ' IsAttacked is set for this opponent only while their
                                            ' hand is shown and a card is chosen.
                                            .IsAttacked = True
                                            SendPlayerList()
                                            ' The target's hand is revealed and the attacking
                                            ' player chooses which card is discarded. Only players
                                            ' with 5 or more cards are affected.
                                            .SendHandReveal()
                                            Dim targetNo As Integer
                                            Do
                                                ' The prompt goes to the attacking player (useIndex)
                                                ' and lists the opponent's hand, so the attacker
                                                ' picks the card.
                                                SendDataSelectCards(playingCard, .Name & " の手札から捨て札にするカードを選択してください", useIndex, String.Empty, .Name & " の手札から捨て札にするカードを選択してください",
                                                                      .Hands)
                                                Do : Loop While Not _return.GetReturn(targetNo, Nothing)
                                            Loop While targetNo < 0 OrElse targetNo >= .Hands.Count
                                            ' The loop above only ends on an index inside the
                                            ' opponent's hand.
                                            Dim discard As clsCard = .Hands(targetNo)
                                            .RemoveHands(discard)
                                            ' The chosen card goes to the opponent's discard pile,
                                            ' not the attacker's.
                                            DiscardCard(otherIndexes(i), discard, True)
                                            ' The attack flag is cleared before the next opponent.
                                            .IsAttacked = False
                                        End If
                                    End With
                                End If
                            Next
                            ' The player list is sent once after all opponents so that no one
                            ' stays shown as attacked.
                            SendPlayerList()
                            otherIndexes = Nothing

                            '略奪品を２枚獲得する
                            GainCard(useIndex, CardNo.Supply_Spoils)
                            ' Two separate gains, each taking one Spoils card.
                            GainCard(useIndex, CardNo.Supply_Spoils)

                        ' Poor House reveals the hand and then gives four coins minus one per
                        ' Treasure in hand.
                        Case CardNo.PoorHouse
                            '貧乏屋敷

                            .SendHandReveal()

                            '＋４コイン、手札の財宝カード１枚につき－１コイン
                            Dim count As Integer = 4 - .Hands.FindAll(AddressOf IsTreasureCard).Count
                            ' When the result is exactly zero, for example with four Treasures in
                            ' hand, nothing is added or sent. Five Treasures gives -1, which
                            ' lowers the total.
                            If count <> 0 Then
                                ' A negative count lowers the coins already gained this turn.
                                _CntCoinPlus += count
                                ' Only the running coin total is clamped at zero. Example: a total
                                ' of 1 plus -2 becomes 0, while the label below still shows -2.
                                If _CntCoinPlus < 0 Then _CntCoinPlus = 0
                                SendGameInfo()
                            End If

                            ' The label shows the raw count, which can be negative. Example:
                            ' "-1コイン".
                            viewCard.ChoiceString = count.ToString & "コイン"
                            SendPlayCards()

                        ' Procession plays an Action from hand twice, trashes it if it is still in
                        ' play, and gains an Action costing one more coin.
                        Case CardNo.Procession
                            '行列

                            '手札にアクションカードがない場合この項目を行わない
                            If .Hands.Exists(AddressOf IsActionCard) = False Then Exit Select
                            ' The loop runs until an Action has been handled or the player
                            ' declines.
                            Do

                                '選択を求める
                                SendDataSelect(playingCard, "使用するアクションカードを選択してください", "使用しない", SelectPlace.Hands, useIndex)
                                ' errPrompt is shown with the prompt after a non-Action pick.
                                SendErrPrompt(errPrompt, useIndex)

                                '選択
                                Dim selectNo As Integer
                                Do : Loop While Not _return.GetReturn(selectNo, Nothing)
                                ' A negative reply means "使用しない" and ends the effect with nothing
                                ' played.
                                If selectNo < 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If

                                ' An index past the hand sends the same prompt again without a
                                ' message.
                                If selectNo >= .Hands.Count Then Continue Do
                                Dim actionCard As clsCard = .Hands(selectNo)
                                If actionCard.IsType(clsCard.CardType.Action) = False Then
                                    ' The message is kept and shown on the next pass.
                                    errPrompt = "アクションカードを選択してください"
                                    '選び直し
                                    Continue Do
                                Else
                                    '手札から取り除き、２回使用する
                                    .RemoveHands(actionCard)
                                    ' Counts how many of the two plays left IsNotDurationEffect
                                    ' set on the card.
                                    Dim cntDurationEffect As Integer = 0
                                    For i As Integer = 1 To 2
                                        ' The second run passes True for the fourth parameter (i >
                                        ' 1), so PlayCard can tell a repeat from the first play of
                                        ' the same card.
                                        PlayCard(useIndex, actionCard, clsCard.ActionType.Action, i > 1, , , GainPosition.DeckTop)
                                        ' Counts how many of the two runs left IsNotDurationEffect
                                        ' set. The flag survives only when both runs set it.
                                        If actionCard.IsNotDurationEffect = True Then cntDurationEffect += 1
                                    Next
                                    '情報更新
                                    actionCard.IsNotDurationEffect = (cntDurationEffect = 2)
                                    ' A Duration card where neither run cleared the effect marks
                                    ' Procession itself, so Procession stays in play along with
                                    ' the repeated card.
                                    If actionCard.IsType(clsCard.CardType.Duration) AndAlso cntDurationEffect <= 0 Then
                                        ' IsMultiDuration is set on Procession itself, not on the
                                        ' repeated card.
                                        playingCard.IsMultiDuration = True
                                    End If

                                    ' The doubled card is trashed only if RemovePlayedCard still
                                    ' finds it in play. A card that already left play during its
                                    ' own effect is not trashed a second time.
                                    If RemovePlayedCard(useIndex, actionCard) = True Then
                                        ' IsTrash is set and the play area sent before TrashCard
                                        ' runs, the opposite order to Death Cart.
                                        actionCard.IsTrash = True
                                        SendPlayCards()
                                        ' The card is trashed from the acting player's side after
                                        ' both plays.
                                        TrashCard(useIndex, actionCard)
                                    End If

                                    '廃棄したカードに＋１コインを加えたコストのアクションカードを獲得する
                                    If IsCanGainCost(clsCard.Coin(actionCard.No_Exact) + 1, clsCard.Potion(actionCard.No_Exact), clsCard.CardType.Action, clsCard.CardType.System, True) = False Then Exit Do

                                    ' The limit is the card's own coin cost from clsCard.Coin for
                                    ' No_Exact plus 1, with its potion cost and an Action filter.
                                    ' Example: a 5-coin Action allows Actions up to 6 coins. The
                                    ' same limits are given to IsCanGainCost just above.
                                    Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", clsCard.Coin(actionCard.No_Exact) + 1, clsCard.Potion(actionCard.No_Exact), clsCard.CardType.Action, clsCard.CardType.System, True)
                                    ' The gained card goes to the default position.
                                    GainCard(useIndex, targetNo)
                                    ' The loop always ends after one trashed card, whether or not
                                    ' a gain was possible.
                                    Exit Do
                                End If
                            Loop

                        ' Rats draws, adds an action, gains another Rats, and then trashes a card
                        ' from hand other than Rats. When only Rats are in hand, the hand is
                        ' revealed instead.
                        Case CardNo.Rats
                            'ネズミ
                            '１ドローし
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before the Rats gain.
                            SendGameInfo()

                            'ネズミを獲得する
                            GainCard(useIndex, CardNo.Rats)

                            '手札からネズミ以外のカードを１枚廃棄する
                            If .Hands.Exists(AddressOf IsNotRats) Then
                                ' The check above ensures at least one non-Rats card is in hand,
                                ' so this loop can end.
                                Dim c As clsCard
                                Dim selected As Integer
                                Do
                                    SendDataSelect(playingCard, "廃棄する" & clsCard.Name(CardNo.Rats) & "以外のカードを選択してください", "", SelectPlace.Hands, useIndex)
                                    ' The error message is shown again after a Rats card is
                                    ' picked.
                                    SendErrPrompt(errPrompt, useIndex)
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                    ' Out-of-range replies prompt again with whatever message is
                                    ' held in errPrompt.
                                    If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                    c = .Hands(selected)
                                    ' The comparison uses No, so any card numbered Rats is
                                    ' refused.
                                    If c.No = CardNo.Rats Then
                                        errPrompt = clsCard.Name(CardNo.Rats) & "以外のカードを選択してください"
                                        '選び直し
                                    Else
                                        .RemoveHands(c)
                                        ' One non-Rats card is trashed, and the loop ends.
                                        TrashCard(useIndex, c)
                                        Exit Do
                                    End If
                                Loop
                            Else
                                '廃棄できない場合は手札を公開する
                                .SendHandReveal()
                            End If

                        ' Rebuild names a card and reveals cards one at a time until it finds a
                        ' Victory card with a different number. It trashes that card and gains a
                        ' Victory card costing up to 3 more.
                        Case CardNo.Rebuild
                            'よみがえった都
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before the name prompt.
                            SendGameInfo()

                            ' 指定するカードをサプライもしくはカード検索から選択してください。
                            Dim nameCard As CardNo = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, String.Empty)

                            ' 指定したカード以外の勝利点カードが出るまで山札を公開してゆく
                            Dim revealed As New List(Of clsCard)
                            ' revealVictory stays Nothing when the deck runs out first, and that
                            ' skips the trash and gain below.
                            Dim revealVictory As clsCard = Nothing
                            ' Cards passed over during the search are collected here and discarded
                            ' together at the end.
                            Dim discards As New List(Of clsCard)
                            ' Each pass reveals one card and waits for the player to confirm it.
                            Do
                                ' Draw takes one card without animation, and each pass replaces
                                ' revealed with a new one-card list.
                                revealed = .Draw(1, anime:=False)
                                ' An empty result ends the search with no Victory card found.
                                If revealed.Count = 0 Then Exit Do
                                ' The caption shows the named card so that the player can follow
                                ' the search.
                                clsMakeSelectorStr.Init(1, useIndex, "指定：" & clsCard.Name(nameCard))
                                clsMakeSelectorStr.AddCard(revealed(0).No, "OK")
                                ' The card is shown with a single "OK" label, and the reply is
                                ' only a confirmation.
                                SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Dim dummy As Integer
                                Do : Loop While Not _return.GetReturn(dummy, Nothing)

                                ' The search stops at the first Victory card that is not the named
                                ' card. A named Victory card is discarded like any other card.
                                If revealed(0).IsType(clsCard.CardType.Victory) AndAlso revealed(0).No <> nameCard Then
                                    ' The found Victory card is kept here. It is not added to
                                    ' discards and is trashed below.
                                    revealVictory = revealed(0)
                                    Exit Do
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                    ' A non-matching card is kept aside and the temporary list is
                                    ' emptied before the next draw.
                                    discards.Add(revealed(0))
                                    revealed.Clear()
                                End If
                            Loop

                            'それ以外の公開したカードを捨て札にする
                            For Each c As clsCard In discards
                                ' Cards passed over are discarded in the order they were revealed.
                                DiscardCard(useIndex, c)
                            Next
                            revealed.Clear()
                            ' Both lists are emptied once their cards have been placed.
                            discards.Clear()

                            '出た勝利点カードを廃棄し、それよりも３コインまで高い勝利点カードを獲得する
                            If revealVictory Is Nothing Then Exit Select
                            ' The found Victory card is trashed before the gain.
                            TrashCard(useIndex, revealVictory)
                            ' Up to 3 more coins than the trashed card and the same potions,
                            ' Victory cards only. Example: a 2-coin card allows Victory cards up
                            ' to 5.
                            If IsCanGainCost(revealVictory.Coin + 3, revealVictory.Potion, CardType.Victory, CardType.System) = True Then
                                ' The limits passed here are the same as those checked just above,
                                ' with Victory as the type filter.
                                Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", revealVictory.Coin + 3, revealVictory.Potion, CardType.Victory, CardType.System)
                                ' The gained card goes to the default position.
                                GainCard(useIndex, targetNo)
                            End If

                        ' Rogue gives two coins and then gains a card costing 3 to 6 from the
                        ' trash, with the same paged selector as Graverobber. When no such card is
                        ' there, the knight effect runs instead.
                        Case CardNo.Rogue
                            '無法者
                            '＋２コインを取る
                            _CntCoinPlus += 2
                            ' The coins are sent before the trash is searched.
                            SendGameInfo()

                            '廃棄場にコスト３～６コインのカードがある場合、そのうち１枚を獲得する
                            '獲得したカードは廃棄場から移す
                            '対象が廃棄場にない場合、騎士効果
                            Dim candidates As List(Of clsGame.clsCardCount) = _trash.FindAll(AddressOf IsCost3To6NoPotionCount)
                            ' The knight effect runs only when this list is empty, so Rogue never
                            ' does both.
                            If candidates.Count > 0 Then
                                ' Same page count as Graverobber: six cards per page, rounded up.
                                Dim maxPage As Integer = ((candidates.Count - 1) \ 6) + 1 '全ページ数
                                Dim page As Integer = 1 '表示中のページ
                                Do
                                    ' The page caption and page buttons are filled in only when
                                    ' more than one page exists.
                                    clsMakeSelectorStr.Init(6, useIndex, "廃棄場のカード" & If(maxPage = 1, "", Space(5) & page.ToString & " / " & maxPage.ToString), If(maxPage = 1, "", "前頁へ"), If(maxPage = 1, "", "次頁へ"))
                                    ' Fills at most six slots for the current page, starting at
                                    ' index (page - 1) * 6.
                                    For loopCnt As Integer = (page - 1) * 6 To page * 6 - 1
                                        If candidates.Count <= loopCnt Then Exit For
                                        clsMakeSelectorStr.AddCard(candidates(loopCnt).No, "獲得")
                                    Next
                                    ' The selector goes only to the player at useIndex.
                                    SendDataSelect(playingCard, "廃棄場から獲得するカード選択してください", String.Empty, useIndex, clsMakeSelectorStr.GetStr, vbTab)

                                    Dim selected As Integer
                                    Dim mode As Integer
                                    ' Both the selection number and the mode are read.
                                    Do : Loop While Not _return.GetReturn(selected, mode)
                                    ' A mode of 0 leaves without gaining, and the trash is left as
                                    ' it was.
                                    If mode = 0 Then Exit Do

                                    Select Case selected
                                        ' Previous page, wrapping from page 1 to the last page.
                                        Case -1
                                            SendSound(clsSound.SoundType.Cancel)
                                            page -= 1
                                            If page < 1 Then page = maxPage
                                        ' Next page, wrapping from the last page to page 1.
                                        Case -2
                                            SendSound(clsSound.SoundType.Cancel)
                                            page += 1
                                            If page > maxPage Then page = 1
                                        Case Else
                                            ' Same slot decoding as Graverobber: reply \ 2 is the
                                            ' slot on the page, and (page - 1) * 6 turns it into
                                            ' an index into candidates.
                                            selected \= 2
                                            selected += (page - 1) * 6
                                            ' An index outside candidates sends the same page
                                            ' again.
                                            If selected < 0 OrElse selected >= candidates.Count Then Continue Do
                                            ' tar is the entry shared with _trash, so its Count is
                                            ' changed in place below.
                                            Dim tar As clsCardCount = candidates(selected)
                                            ' Unlike Graverobber, no position is given, so the
                                            ' card goes to the default gain position instead of
                                            ' the deck top.
                                            If GainCard(useIndex, tar.No, , New clsCard(tar.No)) = True Then
                                                '廃棄場から取り除く
                                                If tar.Count = 1 Then
                                                    ' The last copy removes the whole entry from the
                                                    ' trash pile.
                                                    _trash.Remove(tar)
                                                Else
                                                    ' With several copies, one is taken off the entry's
                                                    ' count.
                                                    tar.Count -= 1
                                                End If
                                                ' The trash display is refreshed after the change.
                                                SendTrashCards()
                                            End If
                                            ' One valid pick ends the selection even when the gain
                                            ' did not succeed.
                                            Exit Do
                                    End Select
                                Loop
                            Else
                                '対象が廃棄場にない場合、騎士効果
                                PlayKnight(useIndex, playingCard, viewCard)
                            End If
                            ' The candidate list is emptied whichever branch ran.
                            candidates.Clear()

                        ' Ruined Library only draws one card.
                        Case CardNo.RuinedLibrary
                            '廃墟の書庫
                            '１ドローする
                            .DrawToHands(1)

                        ' Ruined Market only adds a buy.
                        Case CardNo.RuinedMarket
                            '廃墟の市場
                            '＋１購入
                            _CntBuy += 1
                            ' The buy count is sent to the clients.
                            SendGameInfo()

                        ' Ruined Village only adds an action.
                        Case CardNo.RuinedVillage
                            '廃墟の村
                            '＋１アクション
                            _CntAction += 1
                            ' The action count is sent to the clients.
                            SendGameInfo()

                        ' Sage adds an action and then reveals cards until one costs 3 coins or
                        ' more. That card goes to the hand and the others are discarded.
                        Case CardNo.Sage
                            '賢者
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before the reveal starts.
                            SendGameInfo()

                            '３コイン以上のカードが出るまで山札を公開し、それを手札に加える
                            '残りは捨て札にする
                            Dim foundCount As Integer = 0
                            ' draws holds the current one-card reveal, and discards collects the
                            ' cards passed over.
                            Dim draws As New List(Of clsCard)
                            Dim discards As New List(Of clsCard)
                            Do
                                ' Each pass takes one card without animation, replacing the
                                ' previous list.
                                draws = .Draw(1, anime:=False)
                                ' An empty deck ends the search. Anything passed over is still
                                ' discarded below.
                                If draws.Count = 0 Then Exit Do
                                clsMakeSelectorStr.Init(1, useIndex, "公開中")
                                clsMakeSelectorStr.AddCard(draws(0).No, "OK")
                                ' Each revealed card waits for the player's confirmation before it
                                ' is checked.
                                SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Dim dummy As Integer
                                Do : Loop While Not _return.GetReturn(dummy, Nothing)
                                ' Only the coin cost is checked. The first card costing 3 or more
                                ' goes to hand, and the loop stops after that one card or when the
                                ' deck runs out.
                                If draws(0).Coin >= 3 Then
                                    SendSound(clsSound.SoundType.Draw)
                                    ' The card goes straight to the hand with AddHands after the
                                    ' draw sound.
                                    .AddHands(draws)
                                    foundCount += 1
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                    ' A card below 3 coins is kept aside to be discarded after the
                                    ' search.
                                    discards.Add(draws(0))
                                End If
                                ' The one-card list is emptied before the next pass.
                                draws.Clear()
                            Loop While foundCount < 1
                            ' Cards revealed on the way are gathered and discarded only after the
                            ' search ends, so they cannot be reshuffled into the cards still being
                            ' revealed.
                            For Each c As clsCard In discards
                                DiscardCard(useIndex, c)
                            Next
                            draws.Clear()
                            ' Both lists are emptied once their cards have been handled.
                            discards.Clear()

                        ' Scavenger gives two coins, may move the whole deck into the discard
                        ' pile, and then puts one card from the discard pile on top of the deck.
                        Case CardNo.Scavenger
                            '清掃人
                            '＋２コインを取る
                            _CntCoinPlus += 2
                            ' The coins are sent before the deck question.
                            SendGameInfo()

                            ' まずあなたは自身の山札のカードを全て捨て札にしてもよい
                            Dim selected As Integer
                            '選択を求める
                            SendDataChoice(playingCard, "山札を全て捨てるかどうかを選択してください", useIndex, useIndex, 1, "山札を全て...", "捨てる", "捨てない")
                            ' Reply 0 means "捨てる". Any other reply keeps the deck as it is.
                            Do : Loop While Not _return.GetReturn(selected, Nothing)
                            If selected = 0 Then
                                ' The whole deck moves into the discard pile without triggering
                                ' anything per card. Player info and the discard top are refreshed
                                ' right after.
                                .Discards.AddRange(.Decks)
                                .Decks.Clear()
                                .SendPlayerInfo()
                                .SendDiscardTop()
                                ' The label records that the deck was discarded.
                                viewCard.ChoiceString = "山札全捨"
                                SendPlayCards()
                                SendSound(clsSound.SoundType.Draw)
                            Else
                                ' The cancel sound marks a declined deck discard.
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                            ' そして捨て札の中から１枚選び山札の一番上に置く
                            If .Discards.Count <= 0 Then Exit Select
                            ' The player must pick a card here: the prompt has no cancel label,
                            ' and the loop repeats until the index is inside the discard pile.
                            Do
                                ' The discard pile is listed for selection. errPrompt is sent with
                                ' it but stays empty in this branch.
                                SendDataSelectCards(playingCard, "山札の一番上に置くカードを捨て札から選択してください", useIndex, String.Empty, "あなたの捨て札のカード", .Discards, , True)
                                SendErrPrompt(errPrompt, useIndex)
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                            Loop While selected < 0 OrElse selected >= .Discards.Count
                            ' The index is within range after the loop.
                            Dim target As clsCard = .Discards(selected)
                            ' The card is taken straight out of Discards rather than through a
                            ' player method, so the discard top is sent again below.
                            .Discards.Remove(target)
                            ' The chosen card becomes the new top of the deck.
                            PutDeckTopCard(useIndex, target)
                            ' The discard top is refreshed because the removed card may have been
                            ' the visible top.
                            .SendDiscardTop()

                        ' Sir Bailey draws one card and adds an action before the knight effect.
                        Case CardNo.SirBailey
                            '騎士ベイリー
                            '１ドローし
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before PlayKnight.
                            SendGameInfo()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Sir Destry draws two cards before the knight effect.
                        Case CardNo.SirDestry
                            '騎士デストリー
                            '２枚ドロー
                            .DrawToHands(2)

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Sir Martin adds two buys before the knight effect.
                        Case CardNo.SirMartin
                            '騎士マーティン
                            '＋２購入
                            _CntBuy += 2
                            ' The buys are sent before PlayKnight.
                            SendGameInfo()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Sir Michael makes each unguarded opponent discard down to 3 cards, then
                        ' runs the knight effect. The loop is the same as in the Mercenary attack.
                        Case CardNo.SirMichael
                            '騎士マイケル
                            '他の全員は手札が３枚になるまで手札を捨てる

                            Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                            ' Each opponent is checked in turn for a guard and for a hand above 3
                            ' cards.
                            For i As Integer = 0 To otherIndexes.Count - 1
                                If viewCard.IsGuard(otherIndexes(i)) Then
                                    '護衛で無効化されている場合
                                Else
                                    With _player(otherIndexes(i))
                                        ' Only players holding more than 3 cards are attacked.
                                        ' IsAttacked is set while they choose.
                                        If .Hands.Count > 3 Then
                                            ' The opponent is flagged as attacked and all clients
                                            ' are told before they choose.
                                            .IsAttacked = True
                                            SendPlayerList()
                                            ' The turn sound is sent to the attacked player's
                                            ' client.
                                            SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                            Dim lst As New List(Of clsCard)
                                            Dim selected As Integer
                                            Do
                                                ' The extra arguments send the prompt to the
                                                ' opponent at otherIndexes(i), as in the Mercenary
                                                ' and Urchin attacks.
                                                SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, otherIndexes(i), False, True)
                                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                                ' A reply of -1 stops this opponent's discarding
                                                ' early.
                                                If selected = -1 Then Exit Do
                                                ' Other out-of-range replies prompt again.
                                                If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                                Dim ch As clsCard = .Hands(selected)
                                                .RemoveHands(ch)
                                                lst.Add(ch)
                                                ' The discard animation plays for each card as it is
                                                ' picked, while the actual discards wait until after
                                                ' the loop.
                                                SendDiscardAnime(otherIndexes(i), ch.No)
                                            Loop While .Hands.Count > 3
                                            For Each c As clsCard In lst
                                                ' The collected cards go to the opponent's own
                                                ' discard pile.
                                                DiscardCard(otherIndexes(i), c)
                                            Next
                                            lst.Clear()
                                            ' The attack flag is cleared before the next opponent.
                                            .IsAttacked = False
                                        End If
                                    End With
                                End If
                            Next
                            otherIndexes = Nothing
                            ' The list is sent once more so that no one is still shown as attacked
                            ' before the knight effect runs.
                            SendPlayerList()

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Sir Vander has only the knight effect on play. Gaining a Gold when it is
                        ' trashed is handled in the TrashThis branch.
                        Case CardNo.SirVander
                            '騎士ヴァンダー

                            '騎士効果
                            PlayKnight(useIndex, playingCard, viewCard)

                        ' Squire gives one coin and then one of +2 actions, +2 buys or a Silver.
                        ' Its trash effect is in the TrashThis branch below.
                        Case CardNo.Squire
                            'プレーヤーは以下から１つを選択してください（任意）：
                            '・＋２アクション
                            '・＋２購入
                            '・銀貨を獲得する
                            '＋１コイン
                            _CntCoinPlus += 1
                            ' The coin is sent before the choice.
                            SendGameInfo()

                            Dim choice As Integer
                            ' The three options follow "１つ選ぶ" in the order that the Select below
                            ' expects, 0 to 2.
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "＋２アクション", "＋２購入", "銀貨獲得")
                            Do : Loop While Not _return.GetReturn(choice, Nothing)
                            ' The cancel sound confirms the answer before any effect is applied.
                            SendSound(clsSound.SoundType.Cancel)

                            ' Replies other than 0 to 2 give only the +1 coin.
                            Select Case choice
                                Case 0
                                    ' Each case shows its label before applying its effect.
                                    viewCard.ChoiceString = "２アク"
                                    SendPlayCards()
                                    _CntAction += 2
                                    SendGameInfo()

                                Case 1
                                    viewCard.ChoiceString = "２購入"
                                    SendPlayCards()
                                    ' The two buys are added to the turn's buy count.
                                    _CntBuy += 2
                                    SendGameInfo()

                                Case 2
                                    viewCard.ChoiceString = "銀貨"
                                    SendPlayCards()
                                    ' The Silver is gained at the default position.
                                    GainCard(useIndex, CardNo.Silver)
                            End Select

                        ' Storeroom adds a buy and then runs two discard phases. Cards discarded
                        ' in the first phase are replaced by draws, and cards discarded in the
                        ' second phase give one coin each.
                        Case CardNo.Storeroom
                            '物置

                            ' ＋１購入
                            _CntBuy += 1
                            ' The buy is sent before the first discard phase.
                            SendGameInfo()

                            ' カードを好きな枚数捨て、その枚数と同じだけ山札からドローする
                            Dim selected As Integer
                            ' lst is used by both phases and is cleared between them.
                            Dim lst As New List(Of clsCard)
                            ' Phase one runs until the player presses "終了" (-1) or the hand is
                            ' empty.
                            Do While .Hands.Count <> 0
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください", "終了", SelectPlace.Hands, useIndex)
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                ' -1 ends the phase. Other bad indexes prompt again.
                                If selected = -1 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If
                                If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                Dim card As clsCard = .Hands(selected)
                                .RemoveHands(card)
                                lst.Add(card)
                                ' Each card plays its discard animation when picked, and all
                                ' picked cards are discarded together afterwards.
                                SendDiscardAnime(useIndex, card.No)
                            Loop
                            For Each c As clsCard In lst
                                ' The cards are discarded before the draw, so they are already in
                                ' the discard pile if the draw needs more cards.
                                DiscardCard(useIndex, c)
                            Next
                            ' The draw count equals the number of cards discarded in this first
                            ' phase. Example: 3 discarded means 3 drawn.
                            .DrawToHands(lst.Count)
                            ' lst is emptied before it is reused, so the coins from the second
                            ' phase count only cards discarded in that phase.
                            lst.Clear()

                            ' カードを好きな枚数捨て、捨てた枚数分のコインを得る
                            Do While .Hands.Count <> 0
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください", "終了", SelectPlace.Hands, useIndex)
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                ' -1 ends phase two.
                                If selected = -1 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If
                                ' Out-of-range indexes prompt again without counting.
                                If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                Dim card As clsCard = .Hands(selected)
                                .RemoveHands(card)
                                lst.Add(card)
                                ' The discard animation plays for each card as it is picked.
                                SendDiscardAnime(useIndex, card.No)
                            Loop
                            For Each c As clsCard In lst
                                ' The phase-two cards are discarded before the coins are counted.
                                DiscardCard(useIndex, c)
                            Next
                            ' One coin per card discarded in the second phase. Example: discarding
                            ' 2 gives +2.
                            _CntCoinPlus += lst.Count
                            ' The list is emptied after its count has been added to the coins.
                            lst.Clear()
                            ' The coin total is sent after phase two.
                            SendGameInfo()

                        ' Urchin draws one card, adds an action and makes unguarded opponents
                        ' discard down to 4 cards. Its trash option is in the UseAction branch
                        ' below.
                        Case CardNo.Urchin
                            '浮浪児
                            '１ドローし
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before the attack.
                            SendGameInfo()

                            '他のプレーヤー全員は手札が４枚になるまで捨て札にする
                            Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
                            ' Opponents are visited in GetAnotherIndex order.
                            For i As Integer = 0 To otherIndexes.Count - 1
                                If viewCard.IsGuard(otherIndexes(i)) Then
                                    '護衛で無効化されている場合
                                Else
                                    With _player(otherIndexes(i))
                                        ' Urchin's threshold is 4 cards instead of 3. The rest
                                        ' matches the Sir Michael attack.
                                        If .Hands.Count > 4 Then
                                            ' The opponent is flagged as attacked while they
                                            ' choose.
                                            .IsAttacked = True
                                            SendPlayerList()
                                            ' The turn sound goes to the attacked player's client.
                                            SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                            Dim lst As New List(Of clsCard)
                                            Dim selected As Integer
                                            Do
                                                ' The prompt text and the loop condition both use 4
                                                ' as the target hand size.
                                                SendDataSelect(playingCard, "手札が４枚になるまで捨ててください", "", SelectPlace.Hands, otherIndexes(i), False, True)
                                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                                ' -1 stops discarding early for this opponent.
                                                If selected = -1 Then Exit Do
                                                ' Other invalid indexes prompt again.
                                                If selected < 0 OrElse selected >= .Hands.Count Then Continue Do
                                                Dim ch As clsCard = .Hands(selected)
                                                .RemoveHands(ch)
                                                lst.Add(ch)
                                                ' The animation plays for each card as it is picked.
                                                SendDiscardAnime(otherIndexes(i), ch.No)
                                            Loop While .Hands.Count > 4
                                            For Each c As clsCard In lst
                                                ' The cards are discarded to the opponent's pile
                                                ' after their choice is finished.
                                                DiscardCard(otherIndexes(i), c)
                                            Next
                                            lst.Clear()
                                            ' The attack flag is cleared for this opponent.
                                            .IsAttacked = False
                                        End If
                                    End With
                                End If
                            Next
                            otherIndexes = Nothing
                            ' The player list is sent once after the attack.
                            SendPlayerList()

                        ' Survivors looks at the top two cards and either discards both or puts
                        ' them back in an order the player picks.
                        Case CardNo.Survivors
                            '生存者
                            '自身の山札のカードを２枚めくる
                            Dim revealed As List(Of clsCard) = .Draw(2, True)
                            ' With nothing drawn, the effect ends with no prompt. One card still
                            ' goes through the same flow as two.
                            If revealed.Count <= 0 Then Exit Select
                            ' Game info is sent after the two cards leave the deck.
                            SendGameInfo()

                            '２枚を捨て札にする ／ ２枚を山札の上の好きな順番に戻す
                            clsMakeSelectorStr.Init(2, useIndex, .Name & " の山札２枚のカード", "捨てる", "戻す")
                            For Each c As clsCard In revealed
                                clsMakeSelectorStr.AddCard(c.No, clsCard.CardNo.Back)
                            Next
                            ' The message shows how many cards were actually drawn. Example:
                            ' "1枚..." when only one card was available.
                            SendDataSelect(playingCard, revealed.Count.ToString & "枚のカードを捨て札にするか山札に戻すかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)

                            Dim selected As Integer
                            ' Only the selector number is read. -1 discards and any other reply
                            ' goes on to placing the cards back.
                            Do : Loop While Not _return.GetReturn(selected, Nothing)
                            SendSound(clsSound.SoundType.Cancel)

                            '２枚を捨て札にする
                            If selected = -1 Then
                                For Each c As clsCard In revealed
                                    DiscardCard(useIndex, c, True)
                                Next
                            Else
                                ' Each pass rebuilds the selector from the cards not yet placed
                                ' and asks for the next one.
                                Do
                                    ' count is the number of cards still waiting to be placed in
                                    ' this pass.
                                    Dim count As Integer = 0
                                    '選択を求める
                                    clsMakeSelectorStr.Init(2, useIndex, "順番に山札へカードを戻してください", "自動")
                                    clsMakeSelectorStr.InitAnother(2, useIndex, .Name & " の山札２枚のカード")
                                    For Each c As clsCard In revealed
                                        If c Is Nothing Then
                                            ' An empty slot stands in for a card already placed,
                                            ' so slot positions match indexes in revealed.
                                            clsMakeSelectorStr.AddCard(CardNo.None)
                                        Else
                                            ' A card still to place is shown with its back image
                                            ' and the label "戻す".
                                            clsMakeSelectorStr.AddCard(c.No, clsCard.CardNo.Back, "戻す")
                                            count += 1
                                        End If
                                    Next
                                    ' The loop ends once every revealed card has been put back.
                                    If count = 0 Then Exit Do
                                    ' The prompt offers "自動" in addition to the card slots.
                                    SendDataSelect(playingCard, "順番に山札に戻すカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                    ' Only the selection number is read.
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                    ' A negative reply ("自動") puts the remaining cards back in
                                    ' list order and stops.
                                    If selected < 0 Then
                                        ' The remaining cards are placed in list order, so the
                                        ' card later in the list ends up on top.
                                        For Each c As clsCard In revealed
                                            If c Is Nothing Then
                                            Else
                                                PutDeckTopCard(useIndex, c)
                                            End If
                                        Next
                                        ' The loop ends after the automatic placement.
                                        Exit Do
                                    Else
                                        ' Selector replies carry two entries per card, so \ 2
                                        ' gives the index into revealed. A placed card becomes
                                        ' Nothing so that it cannot be chosen again and is drawn
                                        ' as an empty slot.
                                        selected = selected \ 2
                                        ' An index past the list or at an empty slot sends the
                                        ' prompt again.
                                        If selected >= revealed.Count OrElse revealed(selected) Is Nothing Then Continue Do
                                        ' Cards are placed one at a time, so the card picked last
                                        ' ends up on top of the deck.
                                        PutDeckTopCard(useIndex, revealed(selected))
                                        revealed(selected) = Nothing
                                    End If
                                Loop
                            End If

                        ' Vagrant draws one card, adds an action, then reveals the top card and
                        ' keeps it in hand only if it is a Victory, Curse, Ruins or Shelter card.
                        Case CardNo.Vagrant
                            '浮浪者
                            '１ドローし
                            .DrawToHands(1)
                            '＋１アクション
                            _CntAction += 1
                            ' The action is sent before the reveal.
                            SendGameInfo()
                            '自身の山札の一番上のカードを公開する
                            Dim reveal As List(Of clsCard) = .Draw(1, True)
                            ' NoCard is the value shown when the deck is empty.
                            Dim revealNo As CardNo = CardNo.NoCard
                            ' With an empty deck, NoCard is shown and only the cancel sound is
                            ' played.
                            If reveal.Count > 0 Then revealNo = reveal(0).No
                            ' One card slot with the label "OK". The reply is only a confirmation.
                            clsMakeSelectorStr.Init(1, useIndex, "山札の一番上")
                            clsMakeSelectorStr.AddCard(revealNo, "OK")
                            SendDataSelect(playingCard, " あなたの山札の１番上のカードを公開しました", String.Empty, useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Dim dummy As Integer
                            ' The confirmation value is not used.
                            Do : Loop While Not _return.GetReturn(dummy, Nothing)
                            '呪い・廃墟・避難所・勝利点カードなら手札に加え、それ以外なら山札に戻す
                            If reveal.Count > 0 Then
                                ' The four types are combined into one mask for a single IsType
                                ' check.
                                If reveal(0).IsType(CardType.Victory Or CardType.Curse Or CardType.Ruins Or CardType.Shelter) Then
                                    ' A matching card goes straight to the hand with the draw
                                    ' sound.
                                    .AddHands(reveal(0))
                                    'プレーヤーの状況とともにドロー音を送る
                                    SendSound(clsSound.SoundType.Draw)
                                Else
                                    ' A non-matching card goes back on top of the deck.
                                    PutDeckTopCard(useIndex, reveal(0))
                                End If
                            Else
                                ' The cancel sound marks an empty reveal.
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                            ' The revealed list is emptied after its card has been placed.
                            reveal.Clear()

                        ' Wandering Minstrel draws one card, adds two actions, reveals three
                        ' cards, puts the Action cards back on the deck in an order the player
                        ' picks, and discards the rest.
                        Case CardNo.WanderingMinstrel
                            '吟遊詩人
                            '１ドローする
                            .DrawToHands(1)

                            '＋２アクションを得る
                            _CntAction += 2
                            ' The actions are sent before the reveal.
                            SendGameInfo()

                            '３枚のカードを公開
                            Dim draws As List(Of clsCard) = .Draw(3, True)

                            ' With nothing revealed there is nothing to place or discard.
                            If draws.Count = 0 Then Exit Select
                            ' IsActionCardNotNull is used here and in the loop because placed
                            ' cards are replaced with Nothing in draws.
                            If draws.Exists(AddressOf IsActionCardNotNull) Then
                                'その中のアクションカードを好きな順番で山札の上に置き、残りを捨て札にする
                                Dim selected As Integer
                                ' The loop runs until no Action card is left in draws, or until
                                ' "自動" is pressed.
                                Do While draws.Exists(AddressOf IsActionCardNotNull)
                                    ' Three slots, with "自動" as the extra button.
                                    clsMakeSelectorStr.Init(3, useIndex, "山札の上に置くアクションカードを選択してください", "自動")
                                    Dim count As Integer = 0
                                    For idx As Integer = 0 To draws.Count - 1
                                        If draws(idx) Is Nothing Then
                                            ' Already placed cards show as empty slots, so slot
                                            ' numbers keep matching indexes in draws.
                                            clsMakeSelectorStr.AddCard(CardNo.None)
                                        Else
                                            count += 1
                                            ' Only Action cards get the "戻す" label. Other cards
                                            ' are shown without one.
                                            clsMakeSelectorStr.AddCard(draws(idx).No, If(draws(idx).IsType(clsCard.CardType.Action), "戻す", String.Empty))
                                        End If
                                    Next
                                    ' The second selector string is passed as well, as in the
                                    ' other multi-card selectors.
                                    SendDataSelect(playingCard, "公開したカードの中から山札に戻すアクションカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                    ' Only the selection number is read.
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                    Select Case selected
                                        ' -1 puts every remaining Action card back in list order.
                                        ' Non-Action cards stay in draws and are discarded below.
                                        Case -1
                                            ' The remaining Action cards are placed in list order,
                                            ' so the later one ends up on top.
                                            For i As Integer = 0 To draws.Count - 1
                                                If draws(i) Is Nothing Then
                                                    '何もしない
                                                Else
                                                    If draws(i).IsType(clsCard.CardType.Action) = False Then
                                                        '何もしない
                                                    Else
                                                        ' Each placed card becomes Nothing so that the
                                                        ' discard loop below skips it.
                                                        PutDeckTopCard(useIndex, draws(i))
                                                        draws(i) = Nothing
                                                    End If
                                                End If
                                            Next
                                            ' The placing loop ends after the automatic placement.
                                            Exit Do
                                        Case Else
                                            ' Same two-entries-per-card reply as the other
                                            ' selectors. Only non-Nothing Action cards are
                                            ' accepted, and any other reply prompts again.
                                            selected \= 2
                                            If selected < 0 OrElse selected >= draws.Count OrElse draws(selected) Is Nothing OrElse draws(selected).IsType(clsCard.CardType.Action) = False Then Continue Do
                                            ' A picked card goes on the deck at once, so the card
                                            ' picked last ends up on top.
                                            PutDeckTopCard(useIndex, draws(selected))
                                            ' The slot is emptied so that it cannot be picked
                                            ' again and is not discarded later.
                                            draws(selected) = Nothing
                                    End Select
                                Loop
                            Else
                                ' No Action card was revealed, so the display has only an "OK"
                                ' button.
                                clsMakeSelectorStr.Init(3, useIndex, "あなたの山札から３枚のカードを公開しました", "OK")
                                Dim count As Integer = 0
                                For i As Integer = 0 To draws.Count - 1
                                    If draws(i) Is Nothing Then
                                        ' This branch runs on a fresh draw list, so empty slots
                                        ' are only a safeguard for Nothing entries.
                                        clsMakeSelectorStr.AddCard(CardNo.None)
                                    Else
                                        count += 1
                                        clsMakeSelectorStr.AddCard(draws(i).No)
                                    End If
                                Next
                                ' This branch has no Action cards. The reply only confirms the
                                ' display, and all revealed cards are discarded below.
                                SendDataSelect(playingCard, "公開したカードの中から山札に戻すアクションカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
                                Dim selected As Integer
                                ' The reply is only a confirmation and is not used.
                                Do : Loop While Not _return.GetReturn(selected, Nothing)
                                ' The cancel sound marks the end of the reveal.
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                            '捨て札
                            For Each c As clsCard In draws
                                ' Cards already placed on the deck are Nothing here and are
                                ' skipped.
                                If c Is Nothing Then
                                    Continue For
                                Else
                                    ' Every remaining revealed card is discarded with the True
                                    ' flag.
                                    DiscardCard(useIndex, c, True)
                                End If
                            Next
                            ' The list is emptied after the discards.
                            draws.Clear()

                        ' Other Action card numbers have no effect in this method.
                        Case Else
                    End Select

                ' Play effects for Treasure cards.
                Case clsCard.ActionType.Treasure
                    Select Case playingCard.No
                        ' Counterfeit gives one coin and one buy, then may play a Treasure from
                        ' hand twice and trash it.
                        Case CardNo.Counterfeit
                            '偽金
                            '＋１コインを得る
                            ' ＋１購入
                            _CntCoinPlus += 1
                            _CntBuy += 1
                            ' The coin and buy are sent before the Treasure prompt.
                            SendGameInfo()

                            '手札に財宝カードがある場合、そのうち１枚を２回使用して廃棄してもよい
                            If .Hands.Exists(AddressOf IsTreasureCard) Then
                                ' The loop runs until a Treasure has been used or the player
                                ' declines with "使用しない".
                                Do
                                    SendDataSelect(playingCard, "使用する財宝カードを選択してください", "使用しない", SelectPlace.Hands, useIndex)
                                    ' errPrompt carries the message from an earlier non-Treasure
                                    ' pick.
                                    SendErrPrompt(errPrompt, useIndex)
                                    Dim selected As Integer
                                    Do : Loop While Not _return.GetReturn(selected, Nothing)
                                    ' A negative reply declines, and nothing more happens.
                                    If selected < 0 Then
                                        SendSound(clsSound.SoundType.Cancel)
                                        Exit Do
                                    End If
                                    ' An index past the hand prompts again without a message.
                                    If selected >= .Hands.Count Then Continue Do
                                    Dim card As clsCard = .Hands(selected)
                                    If card.IsType(clsCard.CardType.Treasure) = False Then
                                        ' A non-Treasure pick sets the message and the prompt
                                        ' repeats.
                                        errPrompt = "財宝カードを選択してください"
                                        '選択し直し
                                    Else
                                        ' The Treasure leaves the hand before it is played, as in
                                        ' Procession.
                                        .RemoveHands(card)
                                        '使用
                                        For i As Integer = 1 To 2
                                            ' The Treasure is played twice, with True as the
                                            ' fourth argument on the second play. It is trashed
                                            ' only if it is still in play afterwards.
                                            PlayCard(useIndex, card, clsCard.ActionType.Treasure, i > 1, , , GainPosition.DeckTop)
                                        Next

                                        ' RemovePlayedCard returns True only when the card is
                                        ' still in play and has been removed. Only then is the
                                        ' card trashed.
                                        If RemovePlayedCard(useIndex, card) = True Then
                                            card.IsTrash = True
                                            TrashCard(useIndex, card)
                                            SendPlayCards()
                                        End If

                                        ' At most one Treasure is used per Counterfeit.
                                        Exit Do
                                    End If
                                Loop
                            End If

                        ' Spoils gives three coins and then goes back to its supply pile.
                        Case CardNo.Spoils
                            ' ＋3コイン
                            _CntCoinPlus += 3
                            ' The coins are sent first, so they are kept even when the return to
                            ' the pile is skipped.
                            SendGameInfo()

                            ' Spoils returns to its own supply pile. With no such pile, or when the
                            ' card is no longer in play, it simply stays where it is.
                            Dim spoilsSupply As clsSupplyData = Array.Find(_supply, AddressOf IsSpoilsSupply)
                            ' Without a Spoils pile the effect ends here.
                            If spoilsSupply Is Nothing Then Exit Select
                            If RemovePlayedCard(useIndex, playingCard) = False Then Exit Select
                            ' IsNotExist is set before TrashCard, the same order as Madman.
                            playingCard.IsNotExist = True
                            ' The play area is sent so that clients see Spoils leave play.
                            SendPlayCards()
                            ' The card is taken out of play and marked nonexistent before
                            ' TrashCard, and the supply count is raised afterwards, so it returns
                            ' to the pile instead of staying in the trash.
                            TrashCard(useIndex, playingCard, True)

                            ' The pile count is raised by one to take the card back.
                            spoilsSupply.Count += 1
                            ' The new supply count is sent to the clients.
                            SendSupplyCount()

                        ' Other Treasure card numbers have no effect here.
                        Case Else
                    End Select

                ' Reaction when the player is attacked. Only Beggar reacts.
                Case clsCard.ActionType.Attacked
                    ' The check is on playingCard.No, which is the card in the attacked player's
                    ' hand.
                    If playingCard.No = CardNo.Beggar Then
                        '乞食団を捨て札にする
                        '銀貨を２枚獲得する（１枚は山札の上）
                        .RemoveHands(playingCard)
                        ' Beggar is removed from the hand and discarded with the True flag.
                        DiscardCard(useIndex, playingCard, True)
                        ' The first Silver goes on top of the deck.
                        GainCard(useIndex, CardNo.Silver, GainPosition.DeckTop)
                        ' The second Silver goes to the default position.
                        GainCard(useIndex, CardNo.Silver)
                    End If

                ' End-of-game scoring. Each listed card adds to the player's .Victory total.
                Case clsCard.ActionType.GameEnd
                    Select Case playingCard.No
                        ' Dame Josephine adds two victory points for each time this branch runs
                        ' for her.
                        Case CardNo.DameJosephine
                            'ダメ・ジョゼフィーヌ
                            '２勝利点

                            .Victory += 2

                        ' Integer division rounds down. Example: 7 Silvers matched by IsSilver in
                        ' Decks give 7 \ 3 = 2 points.
                        Case CardNo.Feodum
                            'Feodum
                            '銀貨３枚ごとに１勝利点

                            .Victory += .Decks.FindAll(AddressOf IsSilver).Count \ 3

                        ' Overgrown Estate adds nothing here.
                        Case CardNo.OvergrownEstate
                            '生い茂る屋敷
                            '０勝利点

                            .Victory += 0

                        ' Other card numbers add no points in this branch.
                        Case Else

                    End Select

                ' Effects that run when the card itself is trashed. Setting isTrashCancel to True
                ' tells the caller, through the ByRef parameter, to undo the trash.
                Case clsCard.ActionType.TrashThis
                    Select Case playingCard.No
                        ' The limit is one coin less than Catacombs' own cost from clsCard.Coin,
                        ' with its potion cost. Example: a cost of 5 allows cards up to 4 coins.
                        Case CardNo.Catacombs
                            '墓所
                            '少ないコストのカードを獲得してもよい
                            If IsCanGainCost(clsCard.Coin(CardNo.Catacombs) - 1, clsCard.Potion(CardNo.Catacombs), CardType.System, CardType.System) = False Then Exit Select

                            ' The prompt uses the same limits as the check above.
                            Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", clsCard.Coin(CardNo.Catacombs) - 1, clsCard.Potion(CardNo.Catacombs))
                            ' The gained card goes to the default position.
                            GainCard(useIndex, targetNo)

                        ' Cultist draws three cards when it is trashed.
                        Case CardNo.Cultist
                            '狂信者
                            '＋３ドロー
                            .DrawToHands(3)

                        ' Feodum gains three Silvers through three separate GainCard calls.
                        Case CardNo.Feodum
                            'Feodum
                            '３枚の銀貨を獲得する
                            For i As Integer = 1 To 3
                                GainCard(useIndex, CardNo.Silver)
                            Next

                        ' Fortress goes back to the hand as a new clsCard built from No_Exact, not
                        ' as the trashed object itself.
                        Case CardNo.Fortress
                            '城塞
                            '城塞は手札に戻る
                            .AddHands(New clsCard(playingCard.No_Exact))

                            '廃棄を取り消す
                            isTrashCancel = True

                        ' Hunting Grounds gains either one Duchy or three Estates when trashed.
                        Case CardNo.HuntingGrounds
                            '狩猟区
                            '公領１枚か屋敷３枚を獲得する
                            Dim selected As Integer
                            ' The two labels are in the order the reply check below expects:
                            ' "公領１枚" is 0.
                            SendDataChoice(playingCard, "獲得するカードを選択してください", useIndex, useIndex, 1, "どれを獲得する？", "公領１枚", "屋敷３枚")
                            Do : Loop While Not _return.GetReturn(selected, Nothing)
                            ' The cancel sound confirms the answer.
                            SendSound(clsSound.SoundType.Cancel)
                            ' Reply 0 gains a Duchy. Any other reply gains three Estates.
                            If selected = 0 Then
                                GainCard(useIndex, CardNo.Duchy)
                            Else
                                For i As Integer = 1 To 3
                                    ' Three separate Estate gains at the default position.
                                    GainCard(useIndex, CardNo.Estate)
                                Next
                            End If

                        ' Overgrown Estate draws one card when trashed.
                        Case CardNo.OvergrownEstate
                            '生い茂る屋敷
                            '１ドローする
                            .DrawToHands(1)

                        ' Rats draws one card when trashed.
                        Case CardNo.Rats
                            'ネズミ
                            '１ドローする
                            .DrawToHands(1)

                        ' Sir Vander gains a Gold when trashed.
                        Case CardNo.SirVander
                            '騎士ヴァンダー
                            '金貨を獲得する
                            GainCard(useIndex, CardNo.Gold)

                        ' Squire gains an Attack card when trashed.
                        Case CardNo.Squire
                            '従者
                            'アタックカードを獲得する
                            If IsCanGainCost(Integer.MaxValue, Integer.MaxValue, CardType.Attack, CardType.System) Then
                                Dim targetNo As CardNo = WaitSupplySelect(playingCard, useIndex, "獲得するアタックカードを選択してください", "", Integer.MaxValue, Integer.MaxValue, CardType.Attack, CardType.System)
                                ' The gained Attack card goes to the default position.
                                GainCard(useIndex, targetNo)
                            End If

                        ' Other card numbers do nothing when trashed.
                        Case Else

                    End Select

                ' Effects for a card in hand when some other card is trashed. Only Market Square
                ' reacts.
                Case clsCard.ActionType.TrashInHand
                    Select Case playingCard.No
                        ' Market Square asks, or follows the stored reveal setting, whether to
                        ' discard itself from hand to gain a Gold.
                        Case CardNo.MarketSquare
                            '市場広場
                            'カードが廃棄されたとき、捨て札にしてもよい
                            Dim revealSetting As Integer = SendRevealSetting(useIndex, CardNo.MarketSquare, CardNo.MarketSquare, playingCard)
                            ' A negative reveal setting means the player is asked each time. A
                            ' setting of 0 discards without asking.
                            If revealSetting < 0 Then
                                'MarketSquareを捨て札にしますか
                                SendDataChoice(playingCard, clsCard.Name(CardNo.MarketSquare) & " を捨て札にしますか？", useIndex, useIndex, 1, clsCard.Name(CardNo.MarketSquare) & " を...", "捨てる", "捨てない")
                                ' The reply is written over revealSetting, so 0 ("捨てる") leads into
                                ' the same check below as a stored setting of 0.
                                Do : Loop While Not _return.GetReturn(revealSetting, Nothing)
                                ' Any answer other than discard plays the cancel sound.
                                If revealSetting <> 0 Then SendSound(clsSound.SoundType.Cancel)
                            End If

                            ' The bonus needs the card to still be in hand. A fresh Market Square
                            ' is discarded in place of playingCard, and then a Gold is gained.
                            If revealSetting = 0 AndAlso _
                            .RemoveHands(playingCard) = True Then
                                ' The fresh card goes to the discard pile with the True flag.
                                DiscardCard(useIndex, New clsCard(CardNo.MarketSquare), True)
                                '金貨を獲得する
                                GainCard(useIndex, CardNo.Gold)
                            End If

                        ' Other card numbers have no in-hand trash reaction.
                        Case Else
                    End Select

                ' Effects that run when the card itself is gained.
                Case clsCard.ActionType.GainThis
                    Select Case playingCard.No
                        ' Death Cart makes the player gain two Ruins when it is gained.
                        Case CardNo.DeathCart
                            '廃墟を２枚獲得する
                            For i As Integer = 1 To 2
                                ' Two separate Ruins gains at the default position.
                                GainCard(useIndex, CardNo.Ruins)
                            Next

                        ' Other card numbers do nothing when gained.
                        Case Else
                    End Select

                ' Effects for a card in hand when a card is bought. Only Hovel reacts.
                Case clsCard.ActionType.BuyInHand
                    Select Case playingCard.No
                        ' Hovel may be trashed from hand, based on the stored reveal setting or
                        ' the player's answer.
                        Case CardNo.Hovel
                            'カードを買った時に廃棄してもよい
                            Dim revealSetting As Integer = SendRevealSetting(useIndex, CardNo.Hovel, CardNo.Hovel, playingCard)
                            ' Same setting rule as Market Square: a negative value asks the
                            ' player, and 0 trashes.
                            If revealSetting < 0 Then
                                ' The cancel sound plays before the question is shown.
                                SendSound(clsSound.SoundType.Cancel)
                                'Hovelを廃棄しますか
                                SendDataChoice(playingCard, clsCard.Name(CardNo.Hovel) & "を廃棄しますか？", useIndex, useIndex, 1, clsCard.Name(CardNo.Hovel) & "を...", "廃棄する", "廃棄しない")
                                ' The reply is written over revealSetting, so 0 ("廃棄する") takes the
                                ' trash path below.
                                Do : Loop While Not _return.GetReturn(revealSetting, Nothing)
                                If revealSetting <> 0 Then SendSound(clsSound.SoundType.Cancel)
                            End If
                            ' Only 0, from the setting or the answer, trashes Hovel.
                            If revealSetting = 0 Then
                                .RemoveHands(playingCard)
                                ' Hovel is removed from the hand and then trashed.
                                TrashCard(useIndex, playingCard)
                            End If

                        ' Other card numbers do nothing on buy.
                        Case Else
                    End Select

                ' Effects when a played card is discarded in cleanup. Only Hermit reacts.
                Case clsCard.ActionType.CleanUpDiscard
                    Select Case playingCard.No
                        Case CardNo.Hermit
                            'クリーンアップで捨て札にするとき、これを廃棄する

                            If RemovePlayedCard(useIndex, playingCard) = True Then
                                ' Hermit is trashed only if RemovePlayedCard took it out of play.
                                ' IsTrash is set and the play area sent first.
                                playingCard.IsTrash = True
                                SendPlayCards()
                                ' TrashCard runs after the flag and the update.
                                TrashCard(useIndex, playingCard)
                            End If

                            '狂人を獲得する
                            GainCard(useIndex, CardNo.Supply_Madman)

                        ' Other card numbers do nothing at cleanup.
                        Case Else
                    End Select

                ' Effects for a card in play when an Action card is used. Only Urchin reacts.
                Case clsCard.ActionType.UseAction
                    Select Case playingCard.No
                        Case CardNo.Urchin
                            '浮浪児

                            'アクションカードの使用時、これを廃棄してもよい
                            ' 廃棄した場合、傭兵を獲得する
                            Dim choice As Integer
                            ' Reply 0 means "廃棄する".
                            SendDataChoice(playingCard, clsCard.Name(CardNo.Urchin) & "を廃棄しますか？", useIndex, useIndex, 1, clsCard.Name(CardNo.Urchin) & "を...", "廃棄する", "廃棄しない")
                            Do : Loop While Not _return.GetReturn(choice, Nothing)
                            ' The cancel sound confirms the answer.
                            SendSound(clsSound.SoundType.Cancel)
                            ' Reply 0 trashes Urchin if it is still in play. Mercenary is gained
                            ' whether or not that removal succeeded.
                            If choice = 0 Then
                                ' Urchin is trashed only if it is still in play and
                                ' RemovePlayedCard took it out.
                                If RemovePlayedCard(useIndex, playingCard) = True Then
                                    playingCard.IsTrash = True
                                    SendPlayCards()
                                    TrashCard(useIndex, playingCard)
                                End If
                                '傭兵を獲得する
                                GainCard(useIndex, CardNo.Supply_Mercenary)
                            End If
                        ' Other card numbers do nothing in this branch.
                        Case Else
                    End Select

                ' Other trigger types have no Dark Ages effects in this method.
                Case Else
            End Select
        End With
    End Sub

End Class
