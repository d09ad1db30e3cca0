' Carries out the effect of each Cornucopia card for clsGame. It dispatches first on the kind of
' trigger: played as an action or treasure, scored at game end, revealed against an attack, taken
' back from aside, or active while in play. It then dispatches on the card number. Effects change
' the turn counters _CntAction, _CntBuy and _CntCoinPlus and the players' hands, decks and
' discards, then push the new state to clients through the Send* calls. Most player decisions
' follow one pattern: send a prompt with SendDataSelect or SendDataChoice, then spin on
' _return.GetReturn until a reply arrives, so the method holds its thread for the whole effect.
Option Explicit On

Imports Microsoft.Win32.SafeHandles
Imports System.Threading.Timer

Partial Public Class clsGame

    ''' <summary>
    ''' useIndex is the player whose card triggered the effect. viewCard carries the displayed state
    ''' of the played card, such as ChoiceString text and IsTrash, and its IsGuard check is used to
    ''' skip protected attack targets. A card number not listed under a trigger has no effect,
    ''' except the state refresh at the end of the Action and Treasure branches.
    ''' </summary>
    Private Sub PlayCardCornucopia _
            (ByVal useIndex As Integer, _
             ByVal playingCard As clsCard, _
             ByVal type As clsCard.ActionType, _
             ByVal viewCard As clsCard)

        ' Error text shared by the reveal prompts of Remake, Tournament and YoungWitch. It is set
        ' when a player picks "reveal" without holding the card, and SendErrPrompt sends it with
        ' the repeated prompt.
        Dim cErrPrompt As String = String.Empty     'エラー表示

        '-----------------------------------------------------------------------------
        'ドミニオン (２) コーニュコピア
        '-----------------------------------------------------------------------------

        Select Case type

            ' Cards played as actions; after the inner Select, SendGameInfo pushes the final
            ' counters whichever card ran.
            Case clsCard.ActionType.Action

                Select Case playingCard.No
                    ' The Gold is gained with GainPosition.DeckTop, so it goes onto the deck
                    ' rather than into the discard pile.
                    Case clsCard.CardNo.BagOfGold
                        '金貨袋
                        '＋1 アクション
                        '金貨を１枚獲得する。それをあなたの山札の上に置く。
                        '---------------------------

                        '＋１アクション
                        _CntAction += 1
                        '
                        GainCard(useIndex, clsCard.CardNo.Gold, GainPosition.DeckTop)

                    ' Gives +2 actions, then reveals from the deck until an Action or Treasure
                    ' card turns up.
                    Case clsCard.CardNo.FarmingVillage
                        '村落
                        '+2 アクション
                        'アクションカードか財宝カードが出るまで、山札からカードを１枚ずつめくっていく。
                        'そのカードを手札に加え、残りは捨て札にする。
                        '---------------------------

                        Dim revealList As New List(Of clsCard)
                        ' Non-matching revealed cards wait here and reach the discard pile only
                        ' after the reveal loop ends, in the order they were revealed.
                        Dim skippedList As New List(Of clsCard)
                        Dim skippedCard As clsCard

                        '＋2 アクション
                        _CntAction += 2
                        ' The new action count is sent before the reveal loop, so clients show it
                        ' while the player is still acknowledging cards.
                        SendGameInfo()

                        ' Reveals one card per pass. The loop ends when a card is an Action or
                        ' Treasure, which goes to hand, or when Draw returns no card; in that
                        ' second case nothing is added to hand and all revealed cards are
                        ' discarded.
                        Do
                            ' 1枚 引く
                            revealList = _player(useIndex).Draw(1)
                            If revealList.Count = 0 Then
                                Exit Do
                            End If

                            Dim ret As Integer

                            ' Each revealed card is shown only to its owner with a single OK
                            ' button. The reply value is not used, and the wait just paces the
                            ' reveal one card at a time.
                            clsMakeSelectorStr.Init(1, useIndex, "公開中")
                            clsMakeSelectorStr.AddCard(revealList(0).No, "OK", "")
                            SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)

                            ' Spins until GetReturn reports a reply, which it writes into ret.
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            ' A card of either type stops the search. AddHands receives the whole
                            ' list, which at this point holds only the one card just drawn.
                            If revealList(0).IsType(clsCard.CardType.Action) Or revealList(0).IsType(clsCard.CardType.Treasure) Then
                                SendSound(clsSound.SoundType.Draw)
                                _player(useIndex).AddHands(revealList)

                                Exit Do

                            Else
                                SendSound(clsSound.SoundType.Cancel)
                                skippedList.Add(revealList(0))
                                revealList.Clear()
                            End If
                        Loop

                        For Each skippedCard In skippedList
                            DiscardCard(useIndex, skippedCard)
                        Next

                    ' Draws two cards and gains an Estate to the discard pile, then attacks each
                    ' other player in turn.
                    Case clsCard.CardNo.Followers
                        '従者
                        '+2 カード
                        '屋敷を１枚獲得する。
                        '他の各プレイヤーは呪いを１枚獲得し、手札が３枚になるまで捨て札にする。
                        '---------------------------

                        'カードを２枚引く
                        _player(useIndex).DrawToHands(2)


                        '屋敷を１枚獲得する。
                        '---------------------------
                        GainCard(useIndex, clsCard.CardNo.Estate, GainPosition.Discard)

                        '各プレイヤーが-----------------------------------------------

                        Dim attackedUserIndexes() As Integer = GetAnotherIndex(useIndex)
                        Dim index As Integer

                        ' A player for whom viewCard.IsGuard returns True is skipped entirely:
                        ' they gain no Curse and are not asked to discard.
                        For index = 0 To attackedUserIndexes.Count - 1

                            'マスト, 門番, コージ, 小作人, メイジ,
                            'タウンの特殊機能を無効化する.
                            If (viewCard.IsGuard(attackedUserIndexes(index))) Then Continue For

                            With _player(attackedUserIndexes(index))

                                '呪いを１枚獲得する-----------------------------

                                GainCard(attackedUserIndexes(index), clsCard.CardNo.Curse, GainPosition.Discard)

                                '他の各プレイヤーは手札が４枚以上なら
                                '------------------------------------
                                If .Hands.Count > 3 Then

                                    ' IsAttacked marks this player in the player list while they
                                    ' choose, and it is cleared after their discards.
                                    .IsAttacked = True
                                    SendPlayerList()

                                    Dim discarded As clsCard, ret As Integer
                                    Dim discardList As New List(Of clsCard)

                                    ' The turn sound goes to the attacked player's client so they
                                    ' notice the prompt.
                                    SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                    ' Asks for one card per pass until the hand is down to three.
                                    ' A reply of -1 ends discarding early and can leave more than
                                    ' three cards. Example: a five-card hand takes two passes,
                                    ' each removing the chosen card.
                                    Do
                                        SendDataSelect(playingCard, "手札が３枚になるまで捨ててください", "", SelectPlace.Hands, attackedUserIndexes(index), False)
                                        Do
                                        Loop While _return.GetReturn(ret) = False
                                        If ret = -1 Then Exit Do

                                        ' ret indexes the attacked player's current hand, so the
                                        ' card is read before RemoveHands shifts the remaining
                                        ' cards.
                                        discarded = .Hands(ret)
                                        .RemoveHands(discarded)

                                        discardList.Add(discarded)
                                        SendDiscardAnime(attackedUserIndexes(index), discarded.No)
                                    Loop Until .Hands.Count <= 3

                                    ' Chosen cards leave the hand at once, with an animation, but
                                    ' go into the discard pile together after selection ends.
                                    For Each discarded In discardList
                                        DiscardCard(attackedUserIndexes(index), discarded)
                                    Next

                                    discardList.Clear()

                                    '------------------------------------
                                    .IsAttacked = False
                                End If
                            End With

                        Next index

                        SendPlayerList()

                    ' Gives +2 coins, then each unguarded other player reveals from their own deck
                    ' until a Victory or Curse card, which goes back on top of that deck.
                    Case clsCard.CardNo.FortuneTeller
                        '占い師
                        '+2 コイン
                        '他の各プレイヤーは、呪いか勝利点かをめくるまで、山札からカードを１枚ずつめくっていく。
                        'そのプレイヤーは、めくった呪いか勝利点を山札の上に置く（それ以外は捨て札にする）。
                        '---------------------------------------------------------------------

                        '+2 コイン
                        _CntCoinPlus += 2
                        SendGameInfo()

                        '他の各プレイヤーは、-------------------------------------------------

                        Dim attackedUserIndexes() As Integer = GetAnotherIndex(useIndex)
                        Dim index As Integer, skippedCard As clsCard
                        Dim revealList As New List(Of clsCard)
                        Dim skippedList As New List(Of clsCard)
                        Dim isFirst As Boolean

                        ' Each unguarded other player is handled in turn and is flagged IsAttacked
                        ' while their deck is revealed.
                        For index = 0 To attackedUserIndexes.Count - 1

                            'マスト, 門番, コージ, 小作人, メイジ,
                            'タウンの特殊機能を無効化する.
                            If (viewCard.IsGuard(attackedUserIndexes(index))) Then Continue For

                            With _player(attackedUserIndexes(index))

                                .IsAttacked = True
                                SendPlayerList()

                                '呪いか勝利点かをめくるまで、-------------------------------------------------

                                revealList.Clear()
                                ' Both lists are reused across target players, so they are emptied
                                ' before each player's reveal.
                                skippedList.Clear()
                                ' isFirst makes the turn sound play once per target, on their
                                ' first revealed card, rather than once per card.
                                isFirst = True

                                Do
                                    ' 1枚 引く
                                    revealList = .Draw(1)

                                    ' An empty draw means this player has no more cards to reveal.
                                    ' The cards skipped so far are still discarded below.
                                    If revealList.Count = 0 Then
                                        Exit Do
                                    End If

                                    If isFirst Then SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                    isFirst = False

                                    Dim ret As Integer
                                    ' The reveal is shown to the attacked player, not to the one
                                    ' who played the card, and it waits for their OK.
                                    clsMakeSelectorStr.Init(1, attackedUserIndexes(index), .Name & " のカード")
                                    clsMakeSelectorStr.AddCard(revealList(0).No, "OK", "")
                                    SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.FortuneTeller) & "により あなたの山札を公開しています", "", attackedUserIndexes(index), clsMakeSelectorStr.GetStr, vbTab)

                                    Do
                                        'プレイヤーの返答があるまで待機
                                    Loop While _return.GetReturn(ret) = False

                                    If revealList(0).IsType(clsCard.CardType.Victory) Or revealList(0).IsType(clsCard.CardType.Curse) Then
                                        ' The found card is put back on top of the deck it came
                                        ' from, and the search for this player ends.
                                        PutDeckTopCard(attackedUserIndexes(index), revealList(0), revealList(0).No)
                                        Exit Do
                                    Else
                                        SendSound(clsSound.SoundType.Cancel)
                                        skippedList.Add(revealList(0))
                                        revealList.Clear()
                                    End If
                                Loop
                                '-------------------------------------------------

                                For Each skippedCard In skippedList
                                    DiscardCard(attackedUserIndexes(index), skippedCard)
                                Next

                                revealList.Clear()
                                skippedList.Clear()

                                .IsAttacked = False
                            End With
                            '-------------------------------------------------

                        Next index
                        SendPlayerList()

                    ' Gives +1 action and one card, then offers two optional discards. The first
                    ' pass (j = 0) pays +1 action and the second (j = 1) pays +1 buy.
                    Case clsCard.CardNo.Hamlet
                        '小作人
                        '+1 カード
                        '+1 アクション
                        'あなたは手札からカードを１枚捨て札にしても良い。そうした場合、+1 アクション。
                        'あなたは手札からカードを１枚捨て札にしても良い。そうした場合、+1 購入。
                        '----------------------------

                        '+1 アクション
                        _CntAction += 1

                        SendGameInfo()

                        Dim handCard As clsCard, ret As Integer

                        _player(useIndex).DrawToHands(1)

                        ' Each pass stops if the hand is empty. Otherwise reply 1, the second
                        ' choice, declines, and any other reply goes on to pick a card.
                        For j As Integer = 0 To 1

                            '捨て札にしますか？
                            If _player(useIndex).Hands.Count = 0 Then Exit For

                            SendDataChoice(playingCard, "手札のカードを捨て札にしますか？", useIndex, useIndex, 1, "捨て札にする？", New String() {If(j = 0, "＋１アクション", "＋１購入"), "捨てない"})
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            SendSound(clsSound.SoundType.Cancel)

                            If ret <> 1 Then

                                'どのカードを捨て札にしますか？
                                SendDataSelect(playingCard, (If(j = 0, "＋１アクション", "＋１購入")) & "のために捨て札にするカードを選択してください", "", SelectPlace.Hands, useIndex, False, False)
                                Do
                                    'プレイヤーの返答があるまで待機
                                Loop While _return.GetReturn(ret) = False

                                ' Unlike the batched discards of Followers and HorseTraders, this
                                ' card is discarded at once after being taken out of hand.
                                handCard = _player(useIndex).Hands(ret)
                                _player(useIndex).RemoveHands(handCard)

                                DiscardCard(useIndex, handCard, True)

                                If j = 0 Then
                                    _CntAction += 1
                                Else
                                    _CntBuy += 1
                                End If
                                ' Counters are sent right after each bonus. A line naming the
                                ' bonus is appended to viewCard.ChoiceString, so taking both
                                ' bonuses leaves two lines.
                                SendGameInfo()

                                'カードの説明
                                viewCard.ChoiceString &= If(j = 0, "1ｱｸｼｮﾝ", "１購入") & vbCrLf

                                '手札の表示
                                SendPlayCards()
                            End If
                        Next

                    ' Reveals up to four cards, shows them together, adds coins from their count
                    ' of different cards, then discards all of them.
                    Case clsCard.CardNo.Harvest
                        '収穫
                        '山札から４枚めくる。それらの異なるカード１種類につき +1 コインを得る。
                        'その後、それらのカードを捨て札にする。
                        '--------------------------------------------------------

                        Dim revealList As List(Of clsCard)
                        Dim revealCard As clsCard
                        Dim ret As Integer

                        revealList = _player(useIndex).Draw(4, True)
                        ' When Draw returns nothing, no prompt is shown and no coins are gained.
                        If revealList.Count > 0 Then
                            clsMakeSelectorStr.Init(4, useIndex, "公開したカード", "OK")
                            For Each revealCard In revealList
                                clsMakeSelectorStr.AddCard(revealCard.No)
                            Next
                            SendDataSelect(playingCard, "山札" & revealList.Count.ToString & "枚を公開しました", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            SendSound(clsSound.SoundType.Coin)
                            ' The coin bonus is what GetDifferentCardCnt returns for the revealed
                            ' cards. By the card text above, Copper, Copper, Estate, Silver would
                            ' give +3.
                            _CntCoinPlus += GetDifferentCardCnt(revealList)

                            For Each revealCard In revealList
                                DiscardCard(useIndex, revealCard)
                            Next
                        End If
                        revealList.Clear()

                    ' The +1 buy and +3 coins are applied and sent before the player must discard
                    ' two cards.
                    Case clsCard.CardNo.HorseTraders
                        '競り市場
                        '+3 コイン
                        '+1 購入
                        'カードを２枚捨て札にする。

                        _CntBuy += 1
                        _CntCoinPlus += 3
                        SendGameInfo()

                        'あなたの手札からカードを２枚捨て札にする。


                        Dim handCard As clsCard, ret As Integer, discardList As New List(Of clsCard)

                        ' Repeats until two cards are chosen or the hand runs out. A reply of -1
                        ' discards nothing and the same prompt is sent again, so the discard
                        ' cannot be skipped while cards remain. With only one card in hand, just
                        ' that one is discarded.
                        Do While _player(useIndex).Hands.Count <> 0 AndAlso discardList.Count < 2
                            SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - discardList.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False)
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            If ret <> -1 Then

                                handCard = _player(useIndex).Hands(ret)
                                _player(useIndex).RemoveHands(handCard)

                                discardList.Add(handCard)
                                SendDiscardAnime(useIndex, handCard.No)
                            End If
                        Loop

                        ' As with Followers, the chosen cards are discarded together only after
                        ' selection ends.
                        For Each handCard In discardList
                            DiscardCard(useIndex, handCard)
                        Next

                        discardList.Clear()


                    Case clsCard.CardNo.HuntingParty
                        '狩りの一団
                        '+1 カード
                        '+1 アクション
                        '手札にないカードが出るまで、山札からカードを１枚ずつめくっていく。
                        'そしてそのカードを自分の手札に加える。
                        'めくった残りは捨て札にする。
                        '------------------------------------------------
                        Dim topCardList As List(Of clsCard)

                        '+1 アクション
                        _CntAction += 1
                        SendGameInfo()

                        ' 1枚 引く
                        _player(useIndex).DrawToHands(1)

                        'あなたの手札（これから加えたカードは公開しません）は公開する
                        _player(useIndex).SendHandReveal()

                        ' Reveals one card at a time until one whose card number is not in the
                        ' hand. That card joins the hand, and the cards passed over are discarded.
                        topCardList = New List(Of clsCard)
                        Dim skippedList As New List(Of clsCard)
                        Dim skippedCard As clsCard
                        Dim ret As Integer
                        Do
                            topCardList = _player(useIndex).Draw(1)

                            ' If the deck yields nothing, revealing stops and no card is added to
                            ' hand.
                            If topCardList.Count = 0 Then
                                Exit Do
                            End If

                            clsMakeSelectorStr.Init(1, useIndex, "公開中")
                            clsMakeSelectorStr.AddCard(topCardList(0).No, "OK", "")
                            SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            ' The match is by card number against the hand as it is now, which
                            ' includes the card drawn above. Example: with Copper and Village in
                            ' hand, a revealed Copper is skipped and a revealed Silver is taken.
                            If _player(useIndex).Hands.Exists(Function(card As clsCard) card.No = topCardList(0).No) Then
                                SendSound(clsSound.SoundType.Cancel)
                                skippedList.Add(topCardList(0))
                            Else
                                SendSound(clsSound.SoundType.Draw)
                                _player(useIndex).AddHands(topCardList)
                                Exit Do
                            End If

                            topCardList.Clear()

                        Loop

                        For Each skippedCard In skippedList
                            DiscardCard(useIndex, skippedCard)
                        Next

                        topCardList.Clear()
                        skippedList.Clear()

                    Case clsCard.CardNo.Jester
                        '道化師
                        '+2 コイン
                        '他の各プレイヤーは、山札の一番上のカードを捨て札にする。
                        'それが勝利点カードなら、そのプレイヤーは呪いを獲得する。
                        'そうでなければ、あなたかそのプレイヤーの（あなたが選ぶ）どちらかが、そのカードと同じカード１枚を獲得する。

                        '---------------------------------------------------------------------


                        '+2 コイン
                        _CntCoinPlus += 2
                        SendGameInfo()

                        '他の各プレイヤーは、-------------------------------------------------

                        Dim attackedUserIndexes() As Integer = GetAnotherIndex(useIndex)
                        Dim index As Integer
                        Dim ret As Integer

                        ' Each unguarded other player loses the top card of their deck. The player
                        ' of Jester then decides the result.
                        For index = 0 To attackedUserIndexes.Count - 1

                            'マスト, 門番, コージ, 小作人, メイジ,
                            'タウンの特殊機能を無効化する.
                            If (viewCard.IsGuard(attackedUserIndexes(index))) Then Continue For

                            With _player(attackedUserIndexes(index))

                                .IsAttacked = True
                                SendPlayerList()

                                'カードを１枚引く
                                '-----------------------------------------------------------
                                Dim fromList As List(Of clsCard) = .Draw(1)
                                ' A player with no card to draw is passed over: nothing is
                                ' discarded and nothing is gained.
                                If fromList.Count > 0 Then

                                    ' Whether the drawn card is a Victory card decides both the
                                    ' buttons shown and the outcome below.
                                    Dim isVictory As Boolean = fromList(0).IsType(clsCard.CardType.Victory)

                                    '捨て札にする
                                    DiscardCard(attackedUserIndexes(index), fromList(0))

                                    'あなたかそのプレイヤーが、
                                    'その公開したカードと同じカード１枚を獲得する。
                                    '-----------------------------------------------------------
                                    clsMakeSelectorStr.Init(1, attackedUserIndexes(index), .Name & " の捨てたカード", (If(isVictory, "OK", "")))
                                    ' For a non-Victory card the selector offers two buttons.
                                    ' Reply 0 gives the copy to the player of Jester, and any
                                    ' other reply gives it to the attacked player. For a Victory
                                    ' card only OK is shown, the reply is ignored, and the
                                    ' attacked player gains a Curse.
                                    If isVictory = False Then
                                        clsMakeSelectorStr.AddCard(fromList(0).No, "獲得する", "獲得させる")
                                    Else
                                        clsMakeSelectorStr.AddCard(fromList(0).No)
                                    End If

                                    ' The prompt goes to useIndex, because the Jester's player
                                    ' makes the choice for every target.
                                    SendDataSelect(playingCard, .Name & " の捨てたカードと同じカードを獲得するか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                    Do
                                        'プレイヤーの返答があるまで待機
                                    Loop While _return.GetReturn(ret) = False

                                    If isVictory Then
                                        GainCard(attackedUserIndexes(index), clsCard.CardNo.Curse, GainPosition.Discard)
                                    Else
                                        If ret = 0 Then
                                            GainCard(useIndex, fromList(0).No, GainPosition.Discard)
                                        Else
                                            GainCard(attackedUserIndexes(index), fromList(0).No, GainPosition.Discard)
                                        End If
                                    End If

                                    fromList.Clear()

                                End If
                                '-----------------------------------------------------------

                                .IsAttacked = False
                            End With
                            '-------------------------------------------------

                        Next index
                        SendPlayerList()

                    ' The +1 action is not sent here; it reaches clients through the SendGameInfo
                    ' after the inner Select.
                    Case clsCard.CardNo.Menagerie
                        '獣舎
                        '＋1 アクション
                        'あなたの手札を公開する。
                        'それが異なるカードで構成されるなら、カードを３枚引く。
                        'そうでなければ、カードを１枚引く。
                        '----------------------------

                        '＋1 アクション
                        _CntAction += 1

                        'あなたの手札を公開する。
                        _player(useIndex).SendHandReveal()

                        'それが異なるカードで構成されるなら、カードを３枚引く。
                        If _player(useIndex).Hands.Count = GetDifferentCardCnt(_player(useIndex).Hands) Then
                            ' Three cards are drawn when the hand size equals GetDifferentCardCnt
                            ' of the hand, which is checked after the hand has been revealed;
                            ' otherwise one card is drawn.
                            _player(useIndex).DrawToHands(3)
                        Else
                            _player(useIndex).DrawToHands(1)
                        End If


                    ' Only the +1 buy is applied on play. The cost reduction is registered under
                    ' the InPlay trigger below.
                    Case clsCard.CardNo.Princess
                        '褒賞-プリンセス
                        '+1 購入
                        'このカードが場に出ている間、カードのコストは２少なくなる。
                        '----------------------------

                        '+1 購入
                        _CntBuy += 1

                    Case clsCard.CardNo.Remake
                        '造り直し
                        'これを２回行う：
                        'あなたの手札からカードを１枚廃棄し、
                        'そのカードよりちょうど１コスト高いカードを１枚獲得する。
                        '------------------------------------------------------

                        Dim handCard As clsCard, ret As Integer
                        Dim retCard As clsCard.CardNo

                        'あなたの手札からカードを１枚廃棄する。
                        'それにより、そのカード＋１コストのカードを１枚獲得する
                        For j As Integer = 1 To 2
                            ' A round is skipped once the hand is empty, so with one card in hand
                            ' only one trash and gain happen.
                            If _player(useIndex).Hands.Count = 0 Then Exit For

                            SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False, False)
                            SendErrPrompt(cErrPrompt, useIndex)
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            ' The reply is used directly as a hand index. The card is trashed
                            ' before the gain and stays trashed even when nothing can be gained.
                            handCard = _player(useIndex).Hands(ret)
                            _player(useIndex).RemoveHands(handCard)

                            TrashCard(useIndex, handCard)

                            ' The target cost is the trashed card's coin cost plus one, with the
                            ' same potion cost. Example: trashing a 3-coin card offers cards
                            ' costing 4. The final True is passed the same way to both
                            ' IsCanGainCost and WaitSupplySelect.
                            If IsCanGainCost(handCard.Coin + 1, handCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                '獲得可能なカード ( クリックで獲得) <= (+1 コイン)
                                retCard = WaitSupplySelect(playingCard, useIndex, vbTab, , handCard.Coin + 1, handCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True, False, False)
                                GainCard(useIndex, retCard, GainPosition.Discard)
                            End If
                        Next

                    ' Gives +1 action, lets the player reveal a Province for a prize or Duchy,
                    ' then polls the other players. A draw and coin bonus follow only if none of
                    ' them reveals.
                    Case clsCard.CardNo.Tournament
                        '馬上槍試合
                        '+1 アクション
                        '各プレイヤーは属州を公開しても良い。
                        'あなたが公開した場合、それを捨て札にし、
                        '褒賞カード または 公領を 獲得して山札の上に置く。
                        '他に誰も公開しなかった場合、

                        '**+1 カード, +1 コイン。

                        '----------------------------
                        Dim ret As Integer
                        Dim handCard As clsCard
                        Dim prizeNo As clsCard.CardNo
                        Dim isExistsPrizeCard As Boolean
                        Dim isExistsDuchy As Boolean
                        Dim prizeMaxCount As Integer

                        '+1 アクション
                        _CntAction += 1
                        SendGameInfo()


                        '- あなたが公開できるカード

                        'あなたは属州を公開しても良い
                        handCard = _player(useIndex).Hands.Find(AddressOf IsProvince)

                        '実行チェック (公開する.. 公開しない..) 対象ユーザー, 公開する(除けカード)
                        ret = SendRevealSetting(useIndex, clsCard.CardNo.Tournament, clsCard.CardNo.Province, handCard)
                        ' A negative result from SendRevealSetting means the player must be asked.
                        ' Any other value is used as the answer, with 0 meaning reveal.
                        If ret < 0 Then
                            ' Choosing to reveal without a Province sets cErrPrompt and asks
                            ' again. The loop ends on a reveal that has a Province, or on
                            ' declining.
                            Do

                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Province) & "を公開しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Province) & "を公開する？", New String() {"公開する", "公開しない"})
                                SendErrPrompt(cErrPrompt, useIndex)

                                Do
                                    'プレイヤーの返答があるまで待機
                                Loop While _return.GetReturn(ret) = False

                                If ret = 0 Then
                                    If handCard Is Nothing Then
                                        cErrPrompt = clsCard.Name(clsCard.CardNo.Province) & "を持っていません"
                                    Else
                                        Exit Do
                                    End If
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If
                            Loop
                        End If
                        '公開する
                        If ret = 0 Then
                            ' The revealed Province is removed from hand and discarded.
                            SendRevealAnime(useIndex, clsCard.CardNo.Province)
                            _player(useIndex).RemoveHands(handCard)
                            DiscardCard(useIndex, handCard)


                            '褒賞カード または 公領を 獲得する。
                            '---------------------------------------------

                            '公領が残っているか
                            isExistsDuchy = (_supply(clsSupplyData.SupplyIndex.Duchy).Count > 0)
                            '褒賞カードがあるか
                            isExistsPrizeCard = _supply(clsSupplyData.SupplyIndex.Prize) IsNot Nothing
                            ' A prize or Duchy is offered only if a Duchy remains in the supply,
                            ' or the prize supply exists and some prize slot passes IsCardNoSet.
                            If isExistsDuchy OrElse (isExistsPrizeCard AndAlso _supplyPrize.Exists(AddressOf IsCardNoSet)) Then

                                'セレクター
                                clsMakeSelectorStr.Init(6, useIndex, "褒賞カード または 公領 を獲得してください")
                                ' Prize slots are listed first and the Duchy after them, so
                                ' prizeMaxCount marks where the Duchy starts. It is the real prize
                                ' count, or 5 when five blank None slots stand in for a missing
                                ' prize supply.
                                prizeMaxCount = 5
                                If isExistsPrizeCard Then
                                    prizeMaxCount = _supplyPrize.Count

                                    '獲得できる褒賞カード
                                    For Each prizeNo In _supplyPrize
                                        clsMakeSelectorStr.AddCard(prizeNo, "獲得")
                                    Next prizeNo
                                Else
                                    '褒賞カードが無い場合は空欄
                                    For j As Integer = 1 To 5
                                        clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "獲得")
                                    Next
                                End If

                                '公領
                                If isExistsDuchy Then _
                                clsMakeSelectorStr.AddCard(clsCard.CardNo.Duchy, "獲得")

                                '公開中の表示
                                SendDataSelect(playingCard, "獲得する 褒賞カード または 公領 を選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do
                                    'プレイヤーの返答があるまで待機
                                Loop While _return.GetReturn(ret) = False
                                ' The reply is halved with integer division to get the slot index.
                                ' Example with five prize slots: reply 4 gives slot 2, a prize;
                                ' reply 10 gives 5, which is not below prizeMaxCount, so the Duchy
                                ' is gained.
                                ret \= 2

                                If prizeMaxCount <= ret Then
                                    '公領を獲得する
                                    GainCard(useIndex, clsCard.CardNo.Duchy, GainPosition.DeckTop)

                                Else
                                    '褒賞カードを獲得する
                                    Dim prizeCard As New clsCard(_supplyPrize(ret))
                                    ' Only when GainCard reports success is the slot cleared to
                                    ' None and the prize supply count lowered and resent, so a
                                    ' taken prize is not offered again.
                                    If GainCard(useIndex, prizeCard.No, GainPosition.DeckTop, prizeCard) Then
                                        _supplyPrize(ret) = clsCard.CardNo.None

                                        _supply(clsSupplyData.SupplyIndex.Prize).Count -= 1
                                        SendSupplyCount()
                                        SendPrizeSupply()
                                    End If
                                End If
                            End If

                        End If
                        '-----------------------------------------------------------

                        '他の各プレイヤーは手札に属州カードがあるなら、
                        '-----------------------------------------------------------
                        Dim attackedUserIndexes() As Integer = GetAnotherIndex(useIndex)
                        Dim index As Integer, isReveal As Boolean

                        ' isReveal becomes True if any other player reveals, which cancels the
                        ' bonus below. It does not depend on whether the current player revealed.
                        isReveal = False
                        ' No IsGuard check is made here, and another player's revealed Province
                        ' stays in that player's hand.
                        For index = 0 To attackedUserIndexes.Count - 1

                            With _player(attackedUserIndexes(index))

                                '-----------------------------------------------------------
                                handCard = .Hands.Find(AddressOf IsProvince)

                                '実行チェック (公開する.. 公開しない..)
                                ret = SendRevealSetting(attackedUserIndexes(index), clsCard.CardNo.Tournament, clsCard.CardNo.Province, handCard)
                                If ret < 0 Then

                                    ' IsReaction marks the player being asked in the player list
                                    ' until their answer is settled.
                                    .IsReaction = True : SendPlayerList()
                                    Dim isFirst As Boolean = True
                                    Do
                                        If isFirst Then SendSound(clsSound.SoundType.Turn, .ClientHandleSelect)
                                        isFirst = False

                                        SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Province) & "を公開しますか？", attackedUserIndexes(index), attackedUserIndexes(index), 1, clsCard.Name(clsCard.CardNo.Province) & "を公開する？", New String() {"公開する", "公開しない"})
                                        SendErrPrompt(cErrPrompt, attackedUserIndexes(index))

                                        Do
                                            'プレイヤーの返答があるまで待機
                                        Loop While _return.GetReturn(ret) = False

                                        If ret = 0 Then
                                            If handCard Is Nothing Then
                                                cErrPrompt = clsCard.Name(clsCard.CardNo.Province) & "を持っていません"
                                            Else
                                                Exit Do
                                            End If
                                        Else
                                            SendSound(clsSound.SoundType.Cancel)
                                            Exit Do

                                        End If

                                    Loop
                                End If

                                '属州を公開した
                                If ret = 0 Then
                                    SendRevealAnime(attackedUserIndexes(index), clsCard.CardNo.Province)
                                    isReveal = True
                                End If
                                .IsReaction = False
                                '-----------------------------------------------------------

                            End With

                        Next index
                        SendPlayerList()

                        ' Example: if no other player reveals, the current player draws one card
                        ' and gets +1 coin, whether or not they revealed their own Province.
                        If isReveal = False Then
                            'カードを１枚引く
                            _player(useIndex).DrawToHands(1)

                            '+1 コイン
                            _CntCoinPlus += 1
                        End If

                    Case clsCard.CardNo.TrustySteed
                        '信頼できる軍馬
                        'あなたは次の効果から２種類選び、１回ずつ実行する。
                        '**+2 カード, +2 アクション, +2 コイン, 銀貨４枚を獲得し、
                        '自分の山札をすべて捨て札に置く。
                        '----------------------------------------------------


                        'あなたは次の効果から２種類選び、１回ずつ実行する。
                        '**+2 カード, +2 アクション, +2 コイン, 銀貨４枚を獲得し山札を捨て札に置く
                        SendDataChoice(playingCard, "効果を２つ選択してください", useIndex, useIndex, 2, "２つ選ぶ", New String() {"＋２ドロー", "＋２アクション", "＋２コイン", clsCard.Name(clsCard.CardNo.Silver) & "４枚"})
                        ' Two picks are requested, and the reply arrives as a list of choice
                        ' indexes, applied in list order: 0 draws two, 1 adds two actions, 2 adds
                        ' two coins, and 3 gains four Silvers and then moves the deck to the
                        ' discards.
                        Dim ret As New List(Of Integer)
                        Do
                            'プレイヤーの返答があるまで待機
                        Loop While _return.GetReturn(ret) = False
                        SendSound(clsSound.SoundType.Cancel)

                        Dim cardInfo As String = String.Empty
                        For index As Integer = 0 To ret.Count - 1
                            Select Case ret(index)
                                Case 0 '+2 カード
                                    _player(useIndex).DrawToHands(2)
                                    cardInfo &= "２ドロー"

                                Case 1  '+2アクション
                                    _CntAction += 2
                                    cardInfo &= "2ｱｸｼｮﾝ"

                                Case 2  '+2コイン
                                    _CntCoinPlus += 2
                                    cardInfo &= "２コイン"

                                Case 3  '銀貨４枚を獲得し、

                                    For j = 1 To 4
                                        GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Discard)
                                    Next

                                    '自分の山札をすべて捨て札に置く。
                                    With _player(useIndex)
                                        ' The Silvers are gained before the move. The whole deck
                                        ' is appended to the discards and cleared, then player
                                        ' info and the discard top are resent.
                                        .Discards.AddRange(.Decks)
                                        .Decks.Clear()
                                        .SendPlayerInfo()
                                        .SendDiscardTop()
                                    End With

                                    cardInfo &= clsCard.Name(clsCard.CardNo.Silver) & "獲得"


                            End Select
                            cardInfo &= vbCrLf
                        Next
                        ' Each picked effect adds one line, so ChoiceString lists the two effects
                        ' in the order they were applied.
                        viewCard.ChoiceString = cardInfo

                        ret.Clear()

                        '手札の表示
                        SendPlayCards()


                    Case clsCard.CardNo.YoungWitch
                        '呪い術士
                        '２枚引く。
                        'あなたは手札から２枚捨て札にする。
                        '他の各プレイヤーは災いカードを公開しない限り、呪いを１枚獲得する。

                        Dim handCard As clsCard, ret As Integer, baneCard As clsCard
                        Dim discardList As New List(Of clsCard)

                        '< 2枚引く >
                        _player(useIndex).DrawToHands(2)

                        '< 捨てる >
                        Do While _player(useIndex).Hands.Count <> 0 AndAlso discardList.Count < 2

                            ' The same forced two-card discard as HorseTraders, done after drawing
                            ' two: a reply of -1 repeats the prompt, and an empty hand ends it
                            ' early.
                            SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - discardList.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False)
                            Do
                                'プレイヤーの返答があるまで待機
                            Loop While _return.GetReturn(ret) = False

                            If ret <> -1 Then

                                handCard = _player(useIndex).Hands(ret)

                                _player(useIndex).RemoveHands(handCard)

                                discardList.Add(handCard)

                                SendDiscardAnime(useIndex, handCard.No)
                            End If
                        Loop

                        '捨て札にする
                        For Each handCard In discardList
                            DiscardCard(useIndex, handCard)
                        Next

                        discardList.Clear()

                        '攻撃している場合
                        '----------------------------------------------------------------


                        Dim attackedUserIndexes() As Integer = GetAnotherIndex(useIndex)
                        Dim index As Integer

                        ' Guarded players are skipped before any question about a bane card.
                        For index = 0 To attackedUserIndexes.Count - 1

                            'マスト, 門番, コージ, 小作人, メイジ,
                            'タウンの特殊機能を無効化する.
                            If (viewCard.IsGuard(attackedUserIndexes(index))) Then Continue For

                            With _player(attackedUserIndexes(index))

                                ' baneCard is the hand card found by IsBaneCard, or Nothing. The
                                ' bane card number sent to SendRevealSetting is None when the Bane
                                ' supply slot is Nothing.
                                baneCard = .Hands.Find(AddressOf IsBaneCard)
                                '他の各プレイヤーは---------------------
                                ret = SendRevealSetting(attackedUserIndexes(index), clsCard.CardNo.YoungWitch, If(_supply(clsSupplyData.SupplyIndex.Bane) Is Nothing, clsCard.CardNo.None, _supply(clsSupplyData.SupplyIndex.Bane).No), baneCard)
                                '---------------------------------------

                                If ret < 0 Then

                                    ' Unlike the Tournament prompt, this one flags the player with
                                    ' IsAttacked while they decide.
                                    .IsAttacked = True : SendPlayerList()
                                    Do
                                        SendDataChoice(playingCard, "災いカードを公開しますか？", attackedUserIndexes(index), attackedUserIndexes(index), 1, "災いカードを公開する？", New String() {"公開する", "公開しない"})
                                        SendErrPrompt(cErrPrompt, attackedUserIndexes(index))

                                        Do
                                            'プレイヤーの返答があるまで待機
                                        Loop While _return.GetReturn(ret) = False

                                        If ret = 0 Then
                                            '公開する
                                            If baneCard Is Nothing Then
                                                cErrPrompt = "災いカードを持っていません"
                                            Else
                                                Exit Do
                                            End If
                                        Else
                                            SendSound(clsSound.SoundType.Cancel)
                                            Exit Do
                                        End If
                                    Loop
                                    .IsAttacked = False
                                End If

                                ' A value of 0, from SendRevealSetting or from the prompt, means
                                ' the bane card was revealed and no Curse is gained; any other
                                ' value gains the Curse. The prompt loop only exits on 0 when
                                ' baneCard is set.
                                If ret = 0 Then
                                    '＃＃＃ 災いカードを公開しました ＃＃＃＃＃＃＃＃＃
                                    SendRevealAnime(attackedUserIndexes(index), baneCard.No)
                                Else
                                    '＃＃＃ 呪い[カード]を獲得してください ＃＃＃＃＃＃＃＃＃
                                    GainCard(attackedUserIndexes(index), clsCard.CardNo.Curse, GainPosition.Discard)
                                End If
                            End With
                        Next index
                        SendPlayerList()

                End Select

                'プレイヤー情報の更新
                SendGameInfo()

            ' Treasure effects; counters are resent after the inner Select.
            Case clsCard.ActionType.Treasure

                Select Case playingCard.No

                    ' Unused actions are read from _CntAction at the moment of play. Example: with
                    ' 3 actions left the card adds 3 + 2 = 5 coins, and with none left it adds 2.
                    Case clsCard.CardNo.Diadem
                        '王冠
                        '+2 コイン
                        '追加 +1 コイン (未使用のアクション１つにつき)
                        '-------------------------------------------------------

                        _CntCoinPlus += (_CntAction + 2)

                    Case clsCard.CardNo.HornOfPlenty
                        '豊穣の角
                        '場に出ている異なるカード１種類につき１コストまでのカードを１枚獲得する。
                        'それが勝利点カードなら、このカードを廃棄する。
                        '--------------------------------------------
                        Dim retCard As clsCard.CardNo, pos As Integer

                        'カードセレクター

                        Dim cost As Integer = GetDifferentCardCnt(_player(useIndex).Plays)
                        ' The gain limit is GetDifferentCardCnt of the cards in play, with a
                        ' potion cost of 0. If IsCanGainCost finds nothing at that cost, no prompt
                        ' appears and nothing is gained.
                        If IsCanGainCost(cost, 0, clsCard.CardType.System, clsCard.CardType.System, False) Then

                            retCard = WaitSupplySelect(playingCard, useIndex, vbTab, , cost, 0, clsCard.CardType.System, clsCard.CardType.System, False, False, False)
                            GainCard(useIndex, retCard, GainPosition.Discard)

                            'それが 勝利カードならば
                            If clsCard.IsType(retCard, clsCard.CardType.Victory) Then
                                ' After a Victory card is gained, the played card is looked up in
                                ' Plays. Only if it is found is it removed, trashed, flagged
                                ' IsTrash on both the card and its view, and the play area resent.
                                pos = _player(useIndex).Plays.IndexOf(playingCard)

                                '存在する場合
                                If pos >= 0 Then
                                    _player(useIndex).Plays.RemoveAt(pos)
                                    TrashCard(useIndex, playingCard, False)

                                    viewCard.IsTrash = True
                                    playingCard.IsTrash = True

                                    SendPlayCards()

                                End If

                            End If

                        End If
                        '------------------------------------------------

                End Select


                SendGameInfo()


                '勝利点
                '------------------------------------------------
            Case clsCard.ActionType.GameEnd

                Select Case playingCard.No
                    ' Game-end scoring adds victory points from GetDifferentCardCnt of the
                    ' player's Decks.
                    Case clsCard.CardNo.Fairgrounds
                        '大博覧会
                        '得点計算時、異なるカード５種類につき２勝利点を得る
                        '---------------------------------------

                        '異なるカードが５枚につき
                        '追加で２勝利点を（得点計算時に）得る
                        '---------------------------------------
                        With _player(useIndex)
                            ' Integer division drops partial groups: 12 different cards give 12 \
                            ' 5 = 2 groups, so +4 victory points, and 4 different cards give 0.
                            .Victory += (GetDifferentCardCnt(.Decks) \ 5) * 2
                        End With

                End Select


                '攻撃カード
                '------------------------------------------------
            Case clsCard.ActionType.Attacked

                Select Case playingCard.No
                    ' The card is revealed, taken out of hand and set aside by card number through
                    ' AddAside, so it is out of the hand when the attack resolves.
                    Case clsCard.CardNo.HorseTraders
                        '競り市場
                        '他のプレイヤーがアタックカードを使用したとき、
                        'あなたはこのカードを手札から公開して脇に置いても良い。
                        'そうした場合、次のあなたのターンの開始時、手札に戻してカードを１枚引く。
                        '-----------------------------------------------

                        '札を開示
                        SendRevealAnime(useIndex, playingCard.No)

                        _player(useIndex).RemoveHands(playingCard)
                        _player(useIndex).AddAside(playingCard.No, False)

                End Select

                '脇から出すとき
                '------------------------------------------------
            Case clsCard.ActionType.FromAside

                Select Case playingCard.No
                    ' This branch only draws one card; it does nothing with the set-aside card
                    ' itself.
                    Case clsCard.CardNo.HorseTraders
                        '競り市場
                        '次のあなたのターンの開始時、カードを１枚引く

                        '------------------------------------------------
                        _player(useIndex).DrawToHands(1)

                End Select

                '場に出ている時
                '---------------------------------------------
            Case clsCard.ActionType.InPlay

                Select Case playingCard.No
                    ' The decrease is registered through the shared clsCard.SetDecreaseCost with 2
                    ' coins and 0 potions, passing TurnPhase.EndGame and the Princess as the
                    ' source card.
                    Case clsCard.CardNo.Princess
                        '褒賞-プリンセス
                        '２コスト減らす
                        '---------------------------------------------

                        'カードコスト - 2
                        clsCard.SetDecreaseCost(2, 0, clsCard.CardType.System, TurnPhase.EndGame, clsCard.CardNo.None, playingCard)


                End Select

        End Select


    End Sub

End Class
