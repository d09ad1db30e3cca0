' Resolves the effects of one expansion's cards. It branches first on the action type: playing a
' card, reacting to an attack, scoring at game end, the prompt before scoring, a named card being
' played or gained, and a card leaving play. It then branches on the card number. Interactive
' steps send a prompt to a client and spin on _return.GetReturn until a reply arrives, checking
' the reply and prompting again with an error text held in msg when it is out of range. Effects
' persist through the player data (hands, discards, plays, sin tokens, draw-before/after counts,
' MausoleumCnt), through the game counters _CntAction, _CntBuy, _CntCoinPlus and _CntCoinMinus,
' and through sub numbers stored on a played card, which the UseAction and UseActionAnother
' branches later count. firstCall is passed by reference so that the Prophet reaction plays its
' turn sound only while it is still True, then clears it for the rest of the series.
Partial Public Class clsGame

    ''' <summary>
    ''' カードの効果処理（ 救済 ）
    ''' </summary>
    ''' <param name="useIndex">カードを使用したプレイヤーのINDEX</param>
    ''' <param name="playingCard">プレイしているカード</param>
    ''' <param name="type">アクションタイプ</param>
    ''' <param name="viewCard">処理の主体となったカード</param>
    ''' <param name="targetCard">メインのカードから見た対象となるカード</param>
    ''' <param name="firstCall">初めて呼ばれた場合True（サウンドの管理に利用）</param>
    Private Sub PlayCardSalvation(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal targetCard As clsCard, ByRef firstCall As Boolean)

        ' cnt is reused both as the reply read from _return.GetReturn and as the loop counter over
        ' other players' indexes. Inside those player loops, replies go into sel instead so the
        ' counter is not overwritten.
        Dim cnt As Integer
        Dim sel As Integer
        ' msg is passed to SendErrPrompt or WaitNameCard on the next pass of a selection loop. It
        ' starts empty, so the first prompt shows no error; a rejected choice fills it for the
        ' retry.
        Dim msg As String = String.Empty
        ' Holds the acting player's data for the whole call and is released at the end of the
        ' method.
        Dim pd As clsGame.clsPlayerData = _player(useIndex)

        Select Case type

            ' Every card handled here falls through to SendGameInfo after its Select, so coin, buy
            ' and action counter changes reach the clients once the effect is done.
            Case clsCard.ActionType.Action
                Select Case playingCard.No

                    Case clsCard.CardNo.Salvation_Alms
                        '１．罪トークン－１
                        '２．手札から財宝１枚を廃棄してもよい。
                        '３．他のすべてのプレイヤーは銀貨１枚を獲得する。

                        '1
                        GainSinToken(useIndex, -1)

                        '2
                        If pd.Hands.Exists(Function(c As clsCard) c.IsType(clsCard.CardType.Treasure)) Then
                            ' Repeats until the player cancels with a negative reply or picks a
                            ' treasure. A reply past the end of the hand, or a non-treasure, fills
                            ' msg and prompts again.
                            Do
                                ' SelectPlace.Hands asks the client to pick from useIndex's own
                                ' hand. The reply is an index into pd.Hands.
                                SendDataSelect(playingCard, "廃棄する財宝カードを選択してください", "", SelectPlace.Hands, useIndex)
                                SendErrPrompt(msg, useIndex)
                                ' Busy-waits until GetReturn reports that a reply has arrived and
                                ' writes it into cnt. The same empty Do/Loop Until pattern is used
                                ' for every prompt in this method.
                                Do
                                Loop Until _return.GetReturn(cnt)
                                ' A negative reply means the optional trash is declined. The rest
                                ' of the effect still runs, so the other players receive their
                                ' Silver regardless.
                                If cnt < 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                ElseIf cnt >= pd.Hands.Count Then
                                    msg = "財宝カードを選択してください"
                                Else
                                    ' The card is taken out of the hand with RemoveHands before
                                    ' TrashCard runs, so it moves from hand to trash rather than
                                    ' being copied.
                                    Dim card As clsCard = pd.Hands(cnt)
                                    Select Case True
                                        Case card.IsType(clsCard.CardType.Treasure)
                                            pd.RemoveHands(card)
                                            TrashCard(useIndex, card)
                                            Exit Do
                                        Case Else
                                            msg = "財宝カードを選択してください"
                                    End Select
                                End If
                            Loop
                        Else
                        End If

                        '3
                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        ' Walks the indexes that GetAnotherIndex returns for the other players and
                        ' gives each a Silver straight into their hand via GainPosition.Hand.
                        With index
                            For cnt = 0 To .Count - 1
                                GainCard(index(cnt), clsCard.CardNo.Silver, clsGame.GainPosition.Hand)
                            Next cnt
                        End With
                        ' The array is dropped here because index is declared again in other cases
                        ' of the same Select.
                        index = Nothing

                    ' The reply from SendDataChoice is the zero-based position of the chosen
                    ' option in the string array passed to it.
                    Case clsCard.CardNo.Salvation_Archbishop
                        '１つ選ぶ：罪トークン－１、または他のすべてのプレイヤーは罪トークン＋１
                        SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {"－１罪", "他＋１罪"})
                        ' The choice is mandatory: there is no retry, and any reply other than 0
                        ' is treated as the second option.
                        Do
                        Loop Until _return.GetReturn(cnt)
                        SendSound(clsSound.SoundType.Cancel)

                        ' The short label chosen below is stored on the displayed card so the
                        ' table shows which mode was picked.
                        Dim choice As String = String.Empty

                        ' Reply 0 removes one sin from the player who played the card. Any other
                        ' value, negative included, gives each other player one sin.
                        If cnt = 0 Then
                            choice = "-1罪"
                            GainSinToken(useIndex, -1)
                        Else
                            choice = "他+1罪"
                            Dim index As Integer() = GetAnotherIndex(useIndex)
                            With index
                                For idx As Integer = 0 To .Count - 1
                                    GainSinToken(index(idx), 1)
                                Next idx
                            End With
                            index = Nothing
                        End If

                        ' viewCard, not playingCard, carries the label. SendPlayCards then pushes
                        ' the updated play area to clients.
                        viewCard.ChoiceString = choice
                        SendPlayCards()

                    Case clsCard.CardNo.Salvation_Assassin
                        '１．財宝＋３
                        '２．他のすべてのプレイヤーは手札からアタックカードを１枚廃棄する。できないなら手札を公開する。廃棄されたアタックカード１枚につき、あなたは罪２つ得る。

                        _CntCoinPlus += 3
                        ' Sent before the victims are prompted, so the +3 is already visible while
                        ' they choose.
                        SendGameInfo()

                        ' Counts attack cards trashed across all victims. For example, if two
                        ' victims each trash one, this reaches 2 and the player gains 4 sin below.
                        Dim cntAttackTrash As Integer = 0
                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        For cnt = 0 To index.Count - 1
                            ' Players for whom viewCard.IsGuard returns True are skipped entirely:
                            ' they are not marked attacked, reveal nothing and trash nothing.
                            If viewCard.IsGuard(index(cnt)) Then Continue For

                            With _player(index(cnt))
                                ' IsAttacked stays True while this victim is being handled and is
                                ' cleared after their loop. SendPlayerList inside the loop shows
                                ' the flag to clients.
                                .IsAttacked = True
                                Dim first As Boolean = True
                                ' Ends only when the victim has no attack card, which makes them
                                ' reveal their hand, or when they trash one. A negative or
                                ' out-of-range reply is treated as a wrong choice and re-prompted.
                                Do
                                    If Not .Hands.Exists(Function(c As clsCard) c.IsType(clsCard.CardType.Attack)) Then
                                        .SendHandReveal()
                                        Exit Do
                                    End If

                                    ' The turn sound goes to the victim's client only on the first
                                    ' prompt, not on each retry after a wrong pick.
                                    If first Then SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                    first = False
                                    SendPlayerList()
                                    ' The prompt goes to the victim's index, so the victim picks
                                    ' from their own hand.
                                    SendDataSelect(playingCard, "廃棄するアタックカードを選択してください", "", SelectPlace.Hands, index(cnt), , True)
                                    SendErrPrompt(msg, index(cnt))
                                    Do
                                    Loop Until _return.GetReturn(sel)
                                    ' Any reply outside the hand, cancel included, fills msg and
                                    ' loops back to the prompt.
                                    If sel < 0 OrElse sel >= .Hands.Count Then
                                        msg = "アタックカードを選択してください"
                                        Continue Do
                                    End If
                                    Dim card As clsCard = .Hands(sel)
                                    Select Case True
                                        Case card.IsType(clsCard.CardType.Attack)
                                            .RemoveHands(card)
                                            TrashCard(index(cnt), card)
                                            cntAttackTrash += 1
                                            Exit Do
                                        Case Else
                                            msg = "アタックカードを選択してください"
                                    End Select
                                Loop
                                ' Cleared before moving to the next victim, so at most one player
                                ' is marked attacked at a time during this effect.
                                .IsAttacked = False
                            End With
                        Next cnt
                        index = Nothing
                        ' A final list refresh after the loop shows every IsAttacked flag cleared.
                        SendPlayerList()

                        If cntAttackTrash > 0 Then
                            GainSinToken(useIndex, cntAttackTrash * 2)
                        Else
                            '罪は得られない
                        End If

                    ' WaitNameCard returns the card number the player names. No type filter is
                    ' passed, so any card can be named.
                    Case clsCard.CardNo.Salvation_Baptistry
                        '１．カードを１種類指定し、山札の上から５枚を公開する。指定したカードはすべて廃棄し、それ以外は捨て札にする。
                        '２．廃棄したなら罪トークン－１

                        '1
                        Dim namedNo As clsCard.CardNo = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex)
                        ' Records whether at least one revealed card matched, because the sin
                        ' reduction below happens once however many cards are trashed.
                        Dim trashed As Boolean = False

                        ' Draw with True returns the revealed cards as a list that can hold fewer
                        ' than five. When it comes back empty, nothing is shown and no sin is
                        ' removed.
                        Dim revealed As List(Of clsCard) = pd.Draw(5, True)
                        If revealed.Count > 0 Then
                            ' Refreshes game info first so the shrunken deck count is visible
                            ' alongside the revealed cards.
                            SendGameInfo()

                            ' The selector title combines the named card's name with the player's
                            ' name. Its button slots are built from the revealed card numbers.
                            clsMakeSelectorStr.Init(5, useIndex, clsCard.Name(namedNo) & "を指定　　" & pd.Name & " の山札５枚のカード", "OK", "")
                            For Each card As clsCard In revealed
                                clsMakeSelectorStr.AddCard(card.No)
                            Next card
                            ' The selection is only a display. The reply is awaited but not read,
                            ' and every card is then sorted by number alone.
                            SendDataSelect(playingCard, revealed.Count.ToString() & "枚のカードを公開しました", "", useIndex, clsMakeSelectorStr.GetStr())
                            Do
                            Loop Until _return.GetReturn(cnt)
                            SendSound(clsSound.SoundType.Cancel)
                            ' Each card whose number equals namedNo is trashed and the rest are
                            ' discarded. For example, naming Copper when two Coppers appear among
                            ' five cards trashes both, discards three and removes one sin.
                            For Each card As clsCard In revealed
                                If card.No = namedNo Then
                                    TrashCard(useIndex, card)
                                    trashed = True
                                Else
                                    DiscardCard(useIndex, card)
                                End If
                            Next card

                            '2
                            If trashed Then GainSinToken(useIndex, -1)
                        End If

                    ' Draws two when played as an action. The reaction use of this card is handled
                    ' in the Attacked branch.
                    Case clsCard.CardNo.Salvation_BellTower
                        'カードを２枚引く

                        pd.DrawToHands(2)

                    ' The +1 action is granted even when the discard pile is empty and no
                    ' selection happens.
                    Case clsCard.CardNo.Salvation_Catacombs
                        '１．アクション＋１
                        '２．捨て札からランダムに４枚（４枚以下ならすべて）を公開し、１枚を手札に加え、残りを捨て札にする。

                        _CntAction += 1

                        ' With an empty discard pile the random pick is skipped entirely.
                        If pd.Discards.Count > 0 Then
                            SendGameInfo()

                            Dim disc As New List(Of clsCard)
                            ' Four or fewer cards are all taken and the pile is emptied. Otherwise
                            ' four distinct cards are pulled out one at a time.
                            If pd.Discards.Count <= 4 Then
                                disc.AddRange(pd.Discards)
                                pd.Discards.Clear()
                            Else
                                ' Each pick is removed from Discards before the next draw, so the
                                ' four cards are distinct and stay out of the pile until returned
                                ' below.
                                Do While disc.Count < 4
                                    ' Fix of NextDouble times Count yields an index from 0 to
                                    ' Count - 1. For example, with 7 cards and 0.95 the result is
                                    ' Fix(6.65) = 6.
                                    Dim idx As Integer = Fix(_rnd.NextDouble * pd.Discards.Count)
                                    disc.Add(pd.Discards(idx))
                                    pd.Discards.RemoveAt(idx)
                                Loop
                            End If
                            ' The pile counts changed, so player info is resent before the
                            ' selection appears.
                            pd.SendPlayerInfo()

                            ' The selector has five slots, though disc holds at most four cards.
                            clsMakeSelectorStr.Init(5, useIndex, "捨て札から４枚のカード", "", "")
                            For Each card As clsCard In disc
                                ' Each card is added with an extra back-face entry and a label,
                                ' which gives it two reply slots on the client.
                                clsMakeSelectorStr.AddCard(card.No, clsCard.CardNo.Back, "手札に")

                            Next card
                            ' Re-prompts until the halved reply falls inside disc, so taking one
                            ' card is mandatory.
                            Do
                                SendDataSelect(playingCard, "捨て札の４枚のカードから手札に加えるカード選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                Do
                                Loop Until _return.GetReturn(cnt)
                                ' Replies come two per card, so integer division maps both slots
                                ' of a card to its index. For example, replies 4 and 5 both select
                                ' disc(2).
                                cnt = cnt \ 2
                            Loop While cnt < 0 OrElse cnt >= disc.Count
                            SendSound(clsSound.SoundType.Draw)

                            ' The chosen card goes to the hand and is removed from disc, so the
                            ' loop below returns only the rest to the discard pile.
                            pd.AddHands(disc(cnt))
                            disc.RemoveAt(cnt)
                            For Each card As clsCard In disc
                                ' DiscardCard is called with False here; the other calls in this
                                ' method pass no third argument.
                                DiscardCard(useIndex, card, False)

                            Next card
                            disc.Clear()
                        Else
                        End If

                    Case clsCard.CardNo.Salvation_Crusader
                        'カードを１枚引く、アクション＋２

                        pd.DrawToHands(1)
                        _CntAction += 2
                        ' Records this card on the player's info display. The RemoveInPlay branch
                        ' removes it when the card leaves play.
                        pd.AddSubInformation(playingCard)

                    Case clsCard.CardNo.Salvation_Cultist
                        'アクションカードを１種類指定する。

                        Do
                            ' WaitNameCard is given the Action type filter and the current msg,
                            ' which it shows as the error text on a retry.
                            Dim cardno As clsCard.CardNo = WaitNameCard(playingCard, "指定するアクションカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, "", msg, clsCard.CardType.Action)
                            ' The named number is checked again here. A non-action sets msg and
                            ' the player names again.
                            Select Case clsCard.IsType(cardno, clsCard.CardType.Action)
                                Case True
                                    '1
                                    SendSound(clsSound.SoundType.Cancel)
                                    ' The named number is stored on the card itself. The UseAction
                                    ' and UseActionAnother branches read it back with
                                    ' GetSubNoCount.
                                    playingCard.AddSubNo(cardno)
                                    ' Shows the named card's name next to this card in the
                                    ' player's info until RemoveInPlay clears it.
                                    pd.AddSubInformation(playingCard, clsCard.Name(cardno))
                                    Exit Do

                                Case Else
                                    msg = "アクションカードを選択してください"
                            End Select
                        Loop

                    Case clsCard.CardNo.Salvation_DarkRitual
                        '１．罪トークン＋３、このカードを場から廃棄する。
                        '２．アクションカードを１枚獲得する。

                        '1
                        GainSinToken(useIndex, 3)
                        ' The card is trashed only if it is still among pd.Plays. If it is gone,
                        ' the sin is still gained and the gain below still happens.
                        Dim idx As Integer = pd.Plays.IndexOf(playingCard)
                        If idx >= 0 Then
                            pd.Plays.RemoveAt(idx)
                            TrashCard(useIndex, playingCard)
                            ' IsTrash marks the card object as trashed, and SendPlayCards
                            ' refreshes the play area without it.
                            playingCard.IsTrash = True
                            SendPlayCards()
                        End If

                        '2
                        Do
                            ' Both Action and NotSupply filters are passed, so the naming list can
                            ' include non-supply action cards, which are then rejected below.
                            Dim cardno As clsCard.CardNo = WaitNameCard(playingCard, "獲得するアクションカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, "", msg, clsCard.CardType.Action, clsCard.CardType.NotSupply)
                            Select Case clsCard.IsType(cardno, clsCard.CardType.Action)
                                Case True
                                    ' Prize and non-supply cards only set msg and loop back. Any
                                    ' other action card ends the loop after the gain attempt.
                                    Select Case True
                                        Case clsCard.IsType(cardno, clsCard.CardType.Prize)
                                            msg = "褒賞カードは獲得できません"
                                        Case clsCard.IsType(cardno, clsCard.CardType.NotSupply)
                                            msg = "サプライではないカードは獲得できません"
                                        Case Else
                                            ' If a supply pile with this number exists, GainCard
                                            ' takes from it. Otherwise a fresh clsCard of that
                                            ' number is passed in as the card to gain.
                                            If Array.Exists(_supply, Function(s As clsGame.clsSupplyData) s.No = cardno) Then
                                                GainCard(useIndex, cardno)
                                            Else
                                                GainCard(useIndex, cardno, , New clsCard(cardno))
                                            End If
                                            Exit Do
                                    End Select

                                Case Else
                                    msg = "アクションカードを選択してください"
                            End Select
                        Loop

                    Case clsCard.CardNo.Salvation_Edict
                        'アクションカードを１種類指定する。

                        Do
                            ' Names a card the same way as Cultist. The effect lives in the
                            ' UseAction branches, which give sin to the turn player.
                            Dim cardno As clsCard.CardNo = WaitNameCard(playingCard, "指定するアクションカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, "", msg, clsCard.CardType.Action)
                            Select Case clsCard.IsType(cardno, clsCard.CardType.Action)
                                Case True
                                    SendSound(clsSound.SoundType.Cancel)
                                    playingCard.AddSubNo(cardno)
                                    ' The named card's name is displayed on the player's info
                                    ' until the card leaves play.
                                    pd.AddSubInformation(playingCard, clsCard.Name(cardno))
                                    Exit Do

                                Case Else
                                    msg = "アクションカードを選択してください"
                            End Select
                        Loop

                    Case clsCard.CardNo.Salvation_Graverobber
                        '１．罪トークン＋１
                        '２．他のすべてのプレイヤーの捨て札からランダムに１枚公開し（最大２回）、財宝カードなら獲得してもよい。

                        '1
                        GainSinToken(useIndex, 1)

                        '2
                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        ' Loops over the other players. cnt indexes the array, and sel carries the
                        ' replies inside the loop.
                        For cnt = 0 To index.Count - 1
                            ' Guarded players are skipped before IsAttacked is set, so they are
                            ' never shown as attacked.
                            If viewCard.IsGuard(index(cnt)) Then Continue For
                            With _player(index(cnt))
                                .IsAttacked = True
                                SendPlayerList()

                                ' A victim with an empty discard pile is marked attacked and
                                ' released with no reveal.
                                If .Discards.Count > 0 Then
                                    ' Up to two reveals per victim. Nothing is removed between
                                    ' them, so the second random pick can land on the same card.
                                    For idx As Integer = 1 To 2
                                        ' Picks a random index from 0 to Count - 1 the same way as
                                        ' Catacombs.
                                        Dim rndCnt As Integer = Fix(_rnd.NextDouble * .Discards.Count)
                                        Dim card As clsCard = .Discards(rndCnt)
                                        ' Only a treasure gets gain buttons. Other cards get a
                                        ' single OK button.
                                        Dim gain As Boolean = card.IsType(clsCard.CardType.Treasure)

                                        ' The selector is built under the victim's index with a
                                        ' title showing which reveal (1 or 2) this is, but the
                                        ' prompt itself goes to the player who played the card.
                                        clsMakeSelectorStr.Init(1, index(cnt), .Name & " の公開したカード  " & idx.ToString() & "回目", If(gain, "", "OK"), "")
                                        clsMakeSelectorStr.AddCard(card.No, If(gain, "獲得", ""), If(gain, "そのまま", ""))
                                        SendDataSelect(playingCard, .Name & " の捨て札から公開したカードを獲得するかどうかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr())
                                        Do
                                        Loop Until _return.GetReturn(sel)
                                        ' Reply 0 is a gain attempt. Exit For then skips the
                                        ' second reveal, whether or not GainCard succeeded.
                                        If sel = 0 Then
                                            ' GainCard returns a Boolean. The card leaves the
                                            ' victim's discard pile only when the gain succeeds,
                                            ' so a failed gain leaves the pile unchanged.
                                            If GainCard(useIndex, card.No, , card) Then
                                                .Discards.Remove(card)
                                            Else
                                            End If
                                            Exit For
                                        Else
                                        End If
                                    Next idx
                                Else
                                End If

                                ' Cleared per victim. The final SendPlayerList after the loop
                                ' shows all flags reset.
                                .IsAttacked = False
                            End With
                        Next cnt
                        index = Nothing
                        SendPlayerList()

                    Case clsCard.CardNo.Salvation_Heretic
                        '１．カードを２枚引く
                        '２．アクション+２
                        '３．罪１つ得る

                        '1
                        pd.DrawToHands(2)

                        '2
                        _CntAction += 2

                        '3
                        GainSinToken(useIndex, 1)

                    Case clsCard.CardNo.Salvation_Indulgence
                        '１．財宝+４
                        '２．購入+１
                        '３．罪を１つ得る。他の全てプレイヤーは罪を１つ失う。

                        '1
                        _CntCoinPlus += 4

                        '2
                        _CntBuy += 1

                        '3
                        GainSinToken(useIndex, 1)
                        ' Each other player loses one sin. What happens at zero sin is left to
                        ' GainSinToken.
                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        For cnt = 0 To index.Count - 1
                            GainSinToken(index(cnt), -1)
                        Next cnt
                        index = Nothing

                    Case clsCard.CardNo.Salvation_Inquisitor
                        '１．カードを２枚引く
                        '２．他のすべてのプレイヤーは罪が２つ未満なら罪を２つ得る。そうでないなら罪を２つ失い、銅貨を２枚獲得する。

                        '1
                        pd.DrawToHands(2)

                        '2
                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        For cnt = 0 To index.Count - 1
                            ' Guarded players are skipped, so they neither gain sin nor gain
                            ' Copper.
                            If viewCard.IsGuard(index(cnt)) Then Continue For

                            Dim player As clsGame.clsPlayerData = _player(index(cnt))
                            ' The player data's default indexer, keyed by TokenType.Sin, returns
                            ' the current sin count. For example, 1 sin gains 2 to make 3, while 2
                            ' sin loses 2 to reach 0 and gains two Coppers.
                            If player(clsGame.clsPlayerData.TokenType.Sin) < 2 Then
                                GainSinToken(index(cnt), 2)
                            Else
                                GainSinToken(index(cnt), -2)
                                For idx As Integer = 1 To 2
                                    ' The Coppers go to the default gain position, unlike Alms,
                                    ' which sends Silver to the hand.
                                    GainCard(index(cnt), clsCard.CardNo.Copper)
                                Next idx
                            End If
                            player = Nothing
                        Next cnt
                        index = Nothing

                    Case clsCard.CardNo.Salvation_Mass
                        '１．アクション＋１
                        '２．罪トークン－１

                        '1
                        _CntAction += 1

                        '2
                        GainSinToken(useIndex, -1)

                    Case clsCard.CardNo.Salvation_Mausoleum
                        '１．アクション＋１

                        '1
                        _CntAction += 1
                        ' MausoleumCnt accumulates one per play on the player's data and is kept
                        ' separately from the action counter.
                        pd.MausoleumCnt += 1

                    Case clsCard.CardNo.Salvation_Mendicant
                        '１．財宝+１
                        '２．廃棄場にカードがあるなら、そこから１枚獲得してもよい。

                        '1
                        _CntCoinPlus += 1

                        '2
                        If _trash.Count > 0 Then
                            ' Shown first so current counters are visible while browsing the
                            ' trash.
                            SendGameInfo()
                            ' Six trash entries per page, each entry holding a card number and
                            ' count. For example, 13 entries give (13 - 1) \ 6 + 1 = 3 pages.
                            Dim maxPage As Integer = (_trash.Count - 1) \ 6 + 1
                            ' page is one-based and wraps at both ends below.
                            Dim page As Integer = 1
                            Dim place As Integer
                            Do
                                '廃棄場のカード　と　複数頁がある場合だけ　頁数と『前頁』『次頁』を表示
                                clsMakeSelectorStr.Init(6, useIndex, "廃棄場のカード" & If(maxPage = 1, "", Space(5) & page.ToString() & " / " & maxPage.ToString()), If(maxPage = 1, "", "前頁へ"), If(maxPage = 1, "", "次頁へ"))
                                ' Page p shows entries from (p - 1) * 6 up to p * 6 - 1, so page 2
                                ' covers 6 to 11. The next line stops at the end of the trash.
                                For idx As Integer = (page - 1) * 6 To page * 6 - 1
                                    If _trash.Count <= idx Then Exit For
                                    With _trash(idx)
                                        clsMakeSelectorStr.AddCard(.No, "獲得")
                                    End With
                                Next idx
                                SendDataSelect(playingCard, "廃棄場から獲得するカード選択してください", "獲得しない", useIndex, clsMakeSelectorStr.GetStr())
                                Do
                                Loop Until _return.GetReturn(cnt, place)
                                ' A place value of 0 ends the selection without gaining anything.
                                If place = 0 Then Exit Do

                                ' Reply -1 moves back a page, wrapping from 1 to maxPage. Reply -2
                                ' moves forward, wrapping from maxPage to 1. Any other reply picks
                                ' a card.
                                Select Case cnt
                                    Case -1
                                        SendSound(clsSound.SoundType.Cancel)
                                        page -= 1
                                        If page < 1 Then page = maxPage
                                    Case -2
                                        SendSound(clsSound.SoundType.Cancel)
                                        page += 1
                                        If page > maxPage Then page = 1
                                    Case Else
                                        ' Each card has two reply slots, so the reply is halved
                                        ' and then offset by the page. For example, reply 3 on
                                        ' page 2 gives 1 + 6 = 7.
                                        cnt \= 2
                                        cnt += (page - 1) * 6
                                        ' An index outside the trash prompts again on the same
                                        ' page instead of ending the effect.
                                        If cnt < 0 OrElse cnt >= _trash.Count Then Continue Do
                                        Dim td As clsCardCount = _trash(cnt)
                                        ' A new clsCard of the entry's number is gained. The
                                        ' entry's count drops by one on success, and the entry is
                                        ' removed once its last copy is gone.
                                        If GainCard(useIndex, td.No, , New clsCard(td.No)) Then
                                            If td.Count = 1 Then
                                                _trash.Remove(td)
                                            Else
                                                td.Count -= 1
                                            End If
                                            SendTrashCards()
                                        Else
                                        End If
                                        ' The loop ends after any gain attempt, so a failed
                                        ' GainCard leaves the trash unchanged and allows no second
                                        ' pick.
                                        Exit Do
                                End Select
                            Loop
                        Else
                        End If

                    Case clsCard.CardNo.Salvation_Monk
                        '１．アクション+３
                        '２．財宝-１

                        _CntAction += 3
                        ' The coin penalty is kept in _CntCoinMinus, a counter separate from
                        ' _CntCoinPlus rather than a subtraction from it.
                        _CntCoinMinus += 1

                    Case clsCard.CardNo.Salvation_Pagan
                        '１．カードを４枚引く
                        '２．あなたは罪を１つ得る。

                        '1
                        pd.DrawToHands(4)

                        '2
                        GainSinToken(useIndex, 1)

                    Case clsCard.CardNo.Salvation_Priest
                        '１．カードを２枚引く
                        '２．アクション+１
                        '３．財宝-１

                        '1
                        pd.DrawToHands(2)

                        '2
                        _CntAction += 1

                        '3
                        _CntCoinMinus += 1

                    Case clsCard.CardNo.Salvation_Prophet
                        'アクションカードを１種類指定する。

                        Do
                            ' Like DarkRitual, the naming list is filtered by both Action and
                            ' NotSupply. Here, though, any action number is accepted.
                            Dim cardno As clsCard.CardNo = WaitNameCard(playingCard, "指定するアクションカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, "", msg, clsCard.CardType.Action, clsCard.CardType.NotSupply)
                            Select Case clsCard.IsType(cardno, clsCard.CardType.Action)
                                Case True
                                    '1
                                    SendSound(clsSound.SoundType.Cancel)
                                    playingCard.AddSubNo(cardno)
                                    ' Unlike Cultist and Edict, an extra text argument is passed
                                    ' with the name.
                                    pd.AddSubInformation(playingCard, clsCard.Name(cardno), "？？？？")
                                    Exit Do

                                Case Else
                                    msg = "アクションカードを選択してください"
                            End Select
                        Loop

                    Case clsCard.CardNo.Salvation_Scriptorium
                        'あなたは手札からアクションカードを１枚捨て札にしてもよい。そうしたなら、同じカードを１枚獲得する。

                        If pd.Hands.Exists(Function(c As clsCard) c.IsType(clsCard.CardType.Action)) Then
                            ' Repeats until the player cancels with a negative reply or discards
                            ' an action card. Other replies set msg and prompt again.
                            Do
                                SendDataSelect(playingCard, "捨て札にするアクションカードを選択してください", "", SelectPlace.Hands, useIndex)
                                SendErrPrompt(msg, useIndex)
                                Do
                                Loop Until _return.GetReturn(cnt)
                                ' A negative reply ends the effect silently, without the cancel
                                ' sound Alms plays.
                                If cnt < 0 Then
                                    Exit Do
                                ElseIf cnt >= pd.Hands.Count Then
                                    msg = "アクションカードを選択してください"
                                Else
                                    Dim card As clsCard = pd.Hands(cnt)
                                    Select Case True
                                        Case card.IsType(clsCard.CardType.Action)
                                            ' The card is discarded first, then a card with the
                                            ' same number is gained through GainCard. The gain's
                                            ' result is not checked.
                                            pd.RemoveHands(card)
                                            DiscardCard(useIndex, card)
                                            GainCard(useIndex, card.No)
                                            Exit Do
                                        Case Else
                                            msg = "アクションカードを選択してください"
                                    End Select
                                End If
                            Loop
                        Else
                            '保持していないから利用できない
                        End If

                    Case clsCard.CardNo.Salvation_Tithe
                        '他のすべてのプレイヤーは罪を１つ得るか、手札からランダムに１枚公開する。それが財宝なら、あなたは廃棄するか獲得する。

                        Dim index As Integer() = GetAnotherIndex(useIndex)
                        ' cnt indexes the other players. Both of each victim's replies go into
                        ' sel.
                        For cnt = 0 To index.Count - 1
                            ' Guarded players get no choice and are never marked attacked.
                            If viewCard.IsGuard(index(cnt)) Then Continue For
                            With _player(index(cnt))
                                .IsAttacked = True
                                SendPlayerList()
                                ' The turn sound goes to the victim's client before the choice
                                ' prompt, which is addressed to the victim's own index.
                                SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                SendDataChoice(playingCard, "効果を選択してください", index(cnt), index(cnt), 1, "１つ選べ", New String() {"＋１罪", "ランダム財宝"})
                                Do
                                Loop Until _return.GetReturn(sel)
                                ' Reply 0 means the victim takes one sin. Any other reply leads to
                                ' a random card from their hand.
                                If sel = 0 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    GainSinToken(index(cnt), 1)
                                Else
                                    ' A victim with an empty hand who picks the card option loses
                                    ' nothing.
                                    If .Hands.Count > 0 Then
                                        ' The card is removed from the hand before the attacker
                                        ' decides. Every branch below either trashes it, gains it
                                        ' or puts it back, so it is never lost.
                                        Dim idx As Integer = Fix(_rnd.NextDouble * .Hands.Count)
                                        Dim card As clsCard = .Hands(idx)
                                        .RemoveHands(card)
                                        Dim gain As Boolean = card.IsType(clsCard.CardType.Treasure)
                                        ' Only a treasure gets trash and gain buttons. For any
                                        ' other card the single OK reply falls to Case Else and
                                        ' returns the card to the hand.
                                        clsMakeSelectorStr.Init(1, index(cnt), .Name & " の公開したカード", If(gain, "", "OK"), "")
                                        clsMakeSelectorStr.AddCard(card.No, If(gain, "廃棄", ""), If(gain, "獲得", ""))
                                        ' The selector is built for the victim, but the decision
                                        ' is sent to the player who played the card.
                                        SendDataSelect(playingCard, .Name & " の手札から公開したカードを獲得するかどうかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr())
                                        Do
                                        Loop Until _return.GetReturn(sel)
                                        Select Case sel
                                            Case 0
                                                ' Reply 0 trashes the card on the victim's behalf.
                                                TrashCard(index(cnt), card)
                                            Case 1
                                                ' Reply 1 moves the same card object into the
                                                ' attacker's hand. If GainCard fails, the card goes
                                                ' back into the victim's hand.
                                                If GainCard(useIndex, card.No, clsGame.GainPosition.Hand, card) Then
                                                Else
                                                    .AddHands(card)
                                                End If
                                            Case Else
                                                .AddHands(card)
                                        End Select
                                    End If
                                End If
                                ' The flag is cleared per victim, and SendPlayerList after the
                                ' loop shows every victim released.
                                .IsAttacked = False
                            End With
                        Next cnt
                        index = Nothing
                        SendPlayerList()

                        ' The player who played the card gains one sin when _playView holds two or
                        ' more Tithes.
                        If _playView.FindAll(AddressOf IsTithe).Count > 1 Then
                            ' This sin is separate from any the victims took.
                            GainSinToken(useIndex, 1)
                        End If
                End Select
                ' Runs after every Action case, including those that changed no counter.
                SendGameInfo()

            Case clsCard.ActionType.Attacked
                '鐘楼：手札から捨て札にし、攻撃の前か後にカードを２枚引く。
                Select Case playingCard.No
                    ' The reaction first moves this card from hand to the discard pile, then asks
                    ' when to draw two.
                    Case clsCard.CardNo.Salvation_BellTower
                        pd.RemoveHands(playingCard)
                        DiscardCard(useIndex, playingCard)
                        SendDataChoice(playingCard, "効果を選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {"先にドロー", "後でドロー"})
                        Do
                        Loop Until _return.GetReturn(cnt)
                        SendSound(clsSound.SoundType.Cancel)
                        ' Reply 0 queues two cards before the attack and any other reply queues
                        ' them after. The counters add up, so two such reactions give 4.
                        If cnt = 0 Then
                            pd.DrawBeforeAttack += 2
                        Else
                            pd.DrawAfterAttack += 2
                        End If

                End Select

            Case clsCard.ActionType.GameEnd
                '勝利点
                Select Case playingCard.No
                    ' These add to the player's Victory total directly.
                    Case clsCard.CardNo.Salvation_Archbishop
                        pd.Victory += 2

                    Case clsCard.CardNo.Salvation_Cathedral
                        pd.Victory += 2

                    Case clsCard.CardNo.Salvation_Mausoleum
                        pd.Victory += 1

                End Select

            Case clsCard.ActionType.GameEndPrev
                Select Case playingCard.No
                    Case clsCard.CardNo.Salvation_Cathedral
                        ' The first Curse in pd.Decks is looked up once before the loop. When
                        ' there is none, target is Nothing and option 0 only sets an error
                        ' message.
                        Dim target As clsCard = pd.Decks.Find(Function(c) c.No = clsCard.CardNo.Curse)
                        Do
                            ' The choice repeats until a valid option completes. Trashing a
                            ' missing Curse, or lowering sin at zero, sets msg and prompts again.
                            SendDataChoice(playingCard, "効果を選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {clsCard.Name(clsCard.CardNo.Curse) & "廃棄", "－１罪", "何もしない"})
                            SendErrPrompt(msg, useIndex)
                            Do
                            Loop Until _return.GetReturn(cnt)
                            Select Case cnt
                                Case 0
                                    If target Is Nothing Then
                                        msg = clsCard.Name(clsCard.CardNo.Curse) & "を持っていません"
                                    Else
                                        pd.Decks.Remove(target)
                                        ' The Curse is removed from Decks before TrashCard, which
                                        ' is called with True here, and player info is resent for
                                        ' the new deck count.
                                        TrashCard(useIndex, target, True)
                                        pd.SendPlayerInfo()
                                        Exit Do
                                    End If
                                Case 1
                                    ' Reads the sin count through the default indexer. At zero or
                                    ' below, option 1 is refused.
                                    If pd(clsGame.clsPlayerData.TokenType.Sin) <= 0 Then
                                        msg = "罪トークンがありません"
                                    Else
                                        SendSound(clsSound.SoundType.Cancel)
                                        GainSinToken(useIndex, -1)
                                        Exit Do
                                    End If
                                ' Reply 2, or any other value, ends the prompt with no effect.
                                Case Else
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                            End Select
                        Loop
                End Select

            Case clsCard.ActionType.UseAction
                '指定されたカードをプレイしたとき
                Dim subCnt As Integer = playingCard.GetSubNoCount(targetCard.No)

                Select Case playingCard.No

                    Case clsCard.CardNo.Salvation_Cultist
                        ' Marks the played target for trashing at cleanup and records useIndex in
                        ' its PlayerIdx once per naming.
                        targetCard.IsTrashCleanUp = True
                        For idx As Integer = 1 To subCnt
                            targetCard.PlayerIdx.Add(useIndex)
                        Next idx

                    Case clsCard.CardNo.Salvation_Edict
                        ' The sin goes to _turn, the player whose turn it is, not to the owner of
                        ' this card.
                        GainSinToken(_turn, subCnt)

                    Case clsCard.CardNo.Salvation_DarkRitual


                End Select

            Case clsCard.ActionType.UseActionAnother
                '指定されたカードを他のプレイヤーがプレイまたは獲得したとき
                Dim subCnt As Integer = playingCard.GetSubNoCount(targetCard.No)

                Select Case playingCard.No

                    Case clsCard.CardNo.Salvation_Cultist
                        ' The same handling as in UseAction, applied when another player uses the
                        ' named card.
                        targetCard.IsTrashCleanUp = True
                        For idx As Integer = 1 To subCnt
                            targetCard.PlayerIdx.Add(useIndex)
                        Next idx

                    Case clsCard.CardNo.Salvation_Edict
                        GainSinToken(_turn, subCnt)

                    Case clsCard.CardNo.Salvation_Prophet
                        ' The turn sound plays only for the first call in a series. Clearing the
                        ' ByRef flag stops later reactions from replaying it.
                        If firstCall Then SendSound(clsSound.SoundType.Turn, pd.ClientHandleSelect)
                        firstCall = False
                        ' IsReaction marks this player while they decide, and SendPlayerList shows
                        ' it. Both are undone after the choice.
                        pd.IsReaction = True
                        SendPlayerList()
                        ' The prompt asks whether to discard this card from play in order to gain
                        ' the target card.
                        SendDataChoice(playingCard, "場にある" & clsCard.Name(clsCard.CardNo.Salvation_Prophet) & "を捨て札にしますか？", useIndex, useIndex, 1, targetCard.Name & "を獲得するために...", New String() {"捨てる", "捨てない"})
                        Do
                        Loop Until _return.GetReturn(cnt)
                        ' Reply 0 discards this card. Any other reply only plays the cancel sound.
                        If cnt = 0 Then
                            ' The effect happens only if Plays.Remove succeeds, meaning the card
                            ' is still in play. Otherwise only the cancel sound plays.
                            If pd.Plays.Remove(playingCard) Then
                                DiscardCard(useIndex, playingCard)
                                ' Clears the card's info entry and duration record, then gains a
                                ' card with the target's number into hand.
                                pd.RemoveSubInformation(playingCard)
                                pd.RemoveDuration(playingCard.No)
                                GainCard(useIndex, targetCard.No, clsGame.GainPosition.Hand)
                            Else
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                        Else
                            SendSound(clsSound.SoundType.Cancel)
                        End If
                        pd.IsReaction = False
                        SendPlayerList()

                    Case clsCard.CardNo.Salvation_DarkRitual

                    Case clsCard.CardNo.Salvation_Graverobber

                    Case clsCard.CardNo.Salvation_Heretic

                    Case clsCard.CardNo.Salvation_Indulgence

                    Case clsCard.CardNo.Salvation_Inquisitor

                    Case clsCard.CardNo.Salvation_Mass

                    Case clsCard.CardNo.Salvation_Mausoleum

                    Case clsCard.CardNo.Salvation_Mendicant

                    Case clsCard.CardNo.Salvation_Monk

                    Case clsCard.CardNo.Salvation_Pagan

                    Case clsCard.CardNo.Salvation_Priest

                End Select

            Case clsCard.ActionType.RemoveInPlay
                ' These four cards added sub information when played, so it is removed here when
                ' they leave play.
                Select Case playingCard.No
                    Case clsCard.CardNo.Salvation_Crusader
                        pd.RemoveSubInformation(playingCard)

                    Case clsCard.CardNo.Salvation_Cultist
                        pd.RemoveSubInformation(playingCard)

                    Case clsCard.CardNo.Salvation_Edict
                        pd.RemoveSubInformation(playingCard)

                    Case clsCard.CardNo.Salvation_Prophet
                        pd.RemoveSubInformation(playingCard)

                End Select
        End Select
        ' Releases the cached player reference after whichever branch ran.
        pd = Nothing
    End Sub

End Class
