' Resolves the play-time, game-end, attacked-while-in-play and clean-up effects of one set of
' cards, branching first on the action type and then on the card number. Interactive steps share
' one pattern: send a prompt with SendDataSelect, SendDataChoice or WaitSupplySelect, spin on
' _return.GetReturn until it reports True, then check the reply before acting on it. Immediate
' bonuses go into the shared turn counters _CntAction, _CntCoinPlus and _CntBuy, and next-turn
' bonuses go into the player's Next* fields. Attack branches skip any target whose
' viewCard.IsGuard flag is set, and the AttackedInPlay branch for Lighthouse sets that flag.
' Clients are kept current through the various Send* calls after each state change.
Option Strict On
Option Explicit On
Option Infer On


Imports Dominion.clsCard.CardNo

Partial Public Class clsGame

#Region "カード固有処理(プレイ)"

    ''' <summary>
    ''' カード固有の処理を行う(プレイするカード選択後)
    ''' </summary>
    ''' <param name="useIndex">使用者</param>
    ''' <param name="playingCard">プレイするカード</param>
    ''' <param name="type">アクションタイプ</param>
    ''' <param name="viewCard">見せたいカード</param>
    Private Sub PlayCardSeaside(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard)

        ' Starts empty and is set only by the Explorer branch, which uses it to carry an error
        ' message into the next pass of its prompt loop.
        Dim strError As String = String.Empty

        ' Inside this block a leading dot means the playing player; the nested With blocks in the
        ' attack branches switch it to the current target.
        With _player(useIndex)
            ' Only Action, GameEnd, AttackedInPlay and CleanUpDiscard are handled; any other
            ' action type, or any card number without a Case, falls through with no effect.
            Select Case type
                Case clsCard.ActionType.Action

                    Select Case playingCard.No
                        ' Nothing happens at all if the hand is empty, because a card must be
                        ' revealed before anything is returned or gained.
                        Case clsCard.CardNo.Ambassador

                            If _player(useIndex).Hands.Count > 0 Then

                                '公開するカード選択
                                Dim revealCard As clsCard = Nothing
                                Dim selectNo As Integer
                                ' The outer loop re-sends the prompt until the reply is a valid
                                ' hand index, so this choice cannot be cancelled.
                                Do
                                    SendDataSelect(playingCard, "公開するカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)
                                Loop Until selectNo >= 0 AndAlso selectNo < _player(useIndex).Hands.Count

                                ' The card is only looked at here; it stays in hand until it is
                                ' returned in the loop below.
                                revealCard = _player(useIndex).Hands(selectNo)

                                '公開
                                SendRevealAnime(useIndex, revealCard.No)

                                'サプライの中で存在するサプライNo検索
                                Dim revealNo As clsCard.CardNo = revealCard.No
                                ' Ruins and Knight cards belong to combined piles, so the lookup
                                ' uses the pile number instead of the card's own number; for
                                ' example, any Ruins card is matched against the pile numbered
                                ' Ruins.
                                If revealCard.IsType(clsCard.CardType.Ruins) Then revealNo = clsCard.CardNo.Ruins
                                If revealCard.IsType(clsCard.CardType.Knight) Then revealNo = clsCard.CardNo.Knights
                                ' FindIndex returns -1 when no pile has that number, which skips
                                ' both the return step and the gain by the other players.
                                Dim supplyIdx As Integer = Array.FindIndex(_supply, Function(sp) sp IsNot Nothing AndAlso sp.No = revealNo)

                                If supplyIdx >= 0 Then

                                    '手札にあるカードの枚数を検索
                                    Dim cards As List(Of clsCard) = _player(useIndex).Hands.FindAll(Function(p) p.No = revealCard.No)
                                    Dim CntReturn As Integer
                                    ' With one copy in hand the player gets two options, and with
                                    ' two or more copies they get three. Only two copies can be
                                    ' returned, however many copies are held.
                                    If cards.Count = 1 Then
                                        SendDataChoice(playingCard, "公開した " & revealCard.Name & " をサプライに戻すかどうかを選択してください", useIndex, useIndex, 1, "サプライに戻す？", "戻さない", "１枚戻す")
                                    Else
                                        SendDataChoice(playingCard, "公開した " & revealCard.Name & " をサプライに戻すかどうかを選択してください", useIndex, useIndex, 1, "サプライに戻す？", "戻さない", "１枚戻す", "２枚戻す")
                                    End If
                                    Do
                                    Loop Until _return.GetReturn(CntReturn, 0)
                                    ' Clamps the reply to 0 through the number of matching copies.
                                    ' For example, a reply of 2 with one copy becomes Min(2, 1) =
                                    ' 1, and a negative reply becomes 0.
                                    CntReturn = Math.Max(0, Math.Min(CntReturn, cards.Count))

                                    ' The returned cards are the matching copies taken in hand
                                    ' order, which need not include the exact card object that was
                                    ' revealed.
                                    For i As Integer = 0 To CntReturn - 1
                                        _player(useIndex).RemoveHands(cards(i))

                                        ' Combined piles take the specific card number back
                                        ' through AddRuinsCard and then have their pile numbers
                                        ' re-sent. Ordinary piles only have their count raised.
                                        If revealNo = clsCard.CardNo.Ruins OrElse revealNo = clsCard.CardNo.Knights Then
                                            _supply(supplyIdx).AddRuinsCard(revealCard.No)
                                            SendSupplyNo(-1)
                                        Else
                                            _supply(supplyIdx).Count += 1
                                        End If
                                        TrashCard(useIndex, cards(i), True, False)
                                    Next
                                    ' Pile counts are sent once after the loop, including when no
                                    ' card was returned.
                                    SendSupplyCount(-1)

                                    '他プレイヤーも カードを 獲得
                                    Dim targetIndex() As Integer = GetAnotherIndex(useIndex)
                                    ' Every other player who is not guarded gains a copy of the
                                    ' revealed card to their discard pile. This happens even when
                                    ' the player chose to return zero cards.
                                    For i As Integer = 0 To targetIndex.Count - 1
                                        If viewCard.IsGuard(targetIndex(i)) = True Then Continue For '見張り 稼働中なら効果無しにする

                                        With _player(targetIndex(i))
                                            GainCard(targetIndex(i), revealCard.No, GainPosition.Discard, Nothing, Nothing)
                                        End With
                                    Next
                                    SendPlayerList(-1)

                                End If

                            End If

                        ' A simple card: one card drawn, two actions and one coin added to this
                        ' turn's counters.
                        Case clsCard.CardNo.Bazaar
                            .DrawToHands(1)
                            _CntAction += 2
                            _CntCoinPlus += 1
                        ' Gives a card and an action now, and adds one to NextDraw so that another
                        ' card comes at the start of the next turn.
                        Case clsCard.CardNo.Caravan
                            .DrawToHands(1)
                            _CntAction += 1
                            .NextDraw += 1 '次ターン開始時に１枚ドロー
                        ' Coins are added before the attack, so the bonus stands even if every
                        ' opponent is guarded.
                        Case clsCard.CardNo.Cutpurse
                            _CntCoinPlus += 2

                            '相手全員 銅貨がある場合は捨てる それ以外は手札を公開
                            Dim targetIndex() As Integer = GetAnotherIndex(useIndex)
                            For i As Integer = 0 To targetIndex.Count - 1
                                If viewCard.IsGuard(targetIndex(i)) = True Then Continue For '見張り 稼働中なら効果無しにする

                                With _player(targetIndex(i))
                                    ' Find takes the first Copper in hand order, and only that
                                    ' one is discarded.
                                    Dim treasure As clsCard = .Hands.Find(AddressOf IsCopper)
                                    ' A target with no Copper shows their hand instead, so they
                                    ' lose nothing.
                                    If treasure Is Nothing Then
                                        .SendHandReveal()
                                    Else
                                        .RemoveHands(treasure)
                                        DiscardCard(targetIndex(i), treasure, True)
                                    End If
                                End With

                            Next
                        ' Sending the game info here updates the coin display before the supply
                        ' prompt below.
                        Case clsCard.CardNo.Embargo
                            _CntCoinPlus += 2
                            SendGameInfo(-1)

                            '廃棄する
                            Dim idx As Integer = .Plays.IndexOf(playingCard)
                            ' The card removes itself from play and trashes itself only if it is
                            ' still found in Plays. IsTrash marks the object for whoever later
                            ' reads the play area.
                            If idx >= 0 Then
                                .Plays.RemoveAt(idx)
                                TrashCard(useIndex, playingCard, False, False)
                                playingCard.IsTrash = True
                                SendPlayCards(-1)
                            End If

                            '禁止コマを置くサプライを選択
                            Dim embargoNo As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, clsCard.Name(clsCard.CardNo.EmbargoToken) & "を置くサプライを選択してください", "", Integer.MaxValue, Integer.MaxValue, clsCard.CardType.System, clsCard.CardType.System, False, True, False, Nothing)
                            ' WaitSupplySelect returns a card number, so the pile index is looked
                            ' up again. If no pile matches, no token is placed and no sound plays.
                            idx = Array.FindIndex(_supply, Function(sp) sp IsNot Nothing AndAlso sp.No = embargoNo)
                            If idx >= 0 Then
                                '禁止コマを置く
                                SendSound(clsSound.SoundType.Put, -1)
                                _supply(idx).EmbargoToken += 1
                                SendSupplyCount(-1)
                            End If

                        ' Find returns Nothing when no Province is in hand; that case is handled
                        ' only if the player later asks to reveal one.
                        Case clsCard.CardNo.Explorer
                            '公開するカードを 探す
                            Dim provinceCard As clsCard = .Hands.Find(Function(p) p.No = clsCard.CardNo.Province)
                            ' A negative result from SendRevealSetting means the player must be
                            ' asked. A result of zero or more skips the prompt and is used
                            ' directly as the choice.
                            Dim ret As Integer = SendRevealSetting(useIndex, clsCard.CardNo.Explorer, clsCard.CardNo.Province, provinceCard)

                            ' Reply 0 means reveal and any other reply means decline. Asking to
                            ' reveal without holding a Province sets strError and loops back, and
                            ' SendErrPrompt shows that error after the next prompt.
                            If ret < 0 Then
                                While True
                                    '公開するかどうか選択
                                    SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Province) & "を公開しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Province) & "を公開する？", "公開する", "公開しない")

                                    ' On the first pass strError is still at its initial value;
                                    ' later passes show the message set when the player had no
                                    ' Province.
                                    SendErrPrompt(strError, useIndex)
                                    Do
                                    Loop Until _return.GetReturn(ret, 0)

                                    If ret = 0 Then
                                        If provinceCard Is Nothing Then
                                            strError = clsCard.Name(clsCard.CardNo.Province) & "を持っていません"
                                        Else
                                            Exit While
                                        End If
                                    Else
                                        SendSound(clsSound.SoundType.Cancel, -1)
                                        Exit While
                                    End If
                                End While
                            End If

                            ' A result of 0 from either path reveals a Province and puts a Gold
                            ' into the hand. Any other result gives a Silver, also to the hand,
                            ' with no reveal.
                            If ret = 0 Then
                                viewCard.ChoiceString = clsCard.Name(clsCard.CardNo.Gold) & "獲得"
                                SendRevealAnime(useIndex, clsCard.CardNo.Province)
                                GainCard(useIndex, clsCard.CardNo.Gold, GainPosition.Hand, Nothing, Nothing)
                            Else
                                viewCard.ChoiceString = clsCard.Name(clsCard.CardNo.Silver) & "獲得"
                                GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Hand, Nothing, Nothing)
                            End If

                            SendPlayCards(-1)
                        ' Gives two actions and one coin now, and queues one action and one coin
                        ' for the next turn.
                        Case clsCard.CardNo.FishingVillage
                            _CntAction += 2
                            _CntCoinPlus += 1
                            .NextAction += 1 '次ターン開始時にアクション + 1
                            .NextCoin += 1 '次ターン開始時にコイン + 1

                        ' The player draws two cards first; then each unguarded opponent with more
                        ' than three cards in hand puts cards onto their deck until three are
                        ' left.
                        Case clsCard.CardNo.GhostShip
                            .DrawToHands(2)

                            '他プレイヤー 山札を見て好きなカードを山札に戻させる
                            Dim targetIndex() As Integer = GetAnotherIndex(useIndex)
                            For i As Integer = 0 To targetIndex.Count - 1
                                If viewCard.IsGuard(targetIndex(i)) = True Then Continue For '見張り 稼働中なら効果無しにする

                                With _player(targetIndex(i))

                                    '手札が３になるまで山札に好きなカードを戻せる
                                    Dim first As Boolean = True
                                    ' IsAttacked stays set while this target makes their choices,
                                    ' and the player list is sent so clients can show who is being
                                    ' attacked.
                                    .IsAttacked = True
                                    SendPlayerList(-1)
                                    While True
                                        ' The target's hand count is checked again on each pass,
                                        ' so a target with three or fewer cards is never prompted.
                                        ' For example, a hand of 5 takes two placements before the
                                        ' loop ends.
                                        If .Hands.Count <= 3 Then Exit While
                                        ' The turn sound goes to the target's client only once,
                                        ' before their first prompt.
                                        If first = True Then SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                                        first = False

                                        Dim selectNo As Integer
                                        SendDataSelect(playingCard, "手札が３枚になるまで山札に戻してください", "", SelectPlace.Hands, targetIndex(i), False, True, "")
                                        Do
                                        Loop Until _return.GetReturn(selectNo, 0)

                                        ' A reply of -1 ends the loop for this target even if they
                                        ' still hold more than three cards.
                                        If selectNo = -1 Then Exit While
                                        ' Any other out-of-range reply just prompts again, without
                                        ' changing the hand.
                                        If selectNo < 0 OrElse selectNo >= .Hands.Count Then Continue While

                                        Dim card As clsCard = .Hands(selectNo)
                                        .RemoveHands(card)
                                        PutDeckTopCard(targetIndex(i), card, clsCard.CardNo.None, True) '山札の一番上に置く
                                    End While
                                    .IsAttacked = False

                                End With

                            Next
                            SendPlayerList(-1)

                        ' Draws a card and gives an action. When the hand is then non-empty, a
                        ' card must be set aside, and it cannot be cancelled.
                        Case clsCard.CardNo.Haven
                            .DrawToHands(1)
                            _CntAction += 1

                            If .Hands.Count > 0 Then
                                SendGameInfo(-1)

                                '脇に置くカードを選択
                                Dim selectNo As Integer
                                Do
                                    SendDataSelect(playingCard, "脇に置くカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)
                                Loop Until selectNo >= 0 AndAlso selectNo < .Hands.Count
                                SendSound(clsSound.SoundType.Cancel, -1)
                                Dim card As clsCard = .Hands(selectNo)

                                '脇に置く
                                .RemoveHands(card)
                                ' Only the card number is kept on the aside area, and the
                                ' animation shows a card back, so the chosen card is not shown.
                                .AddAside(card.No, True)
                                SendDiscardAnime(useIndex, clsCard.CardNo.Back)
                            End If

                        ' The played card moves from play onto the Island mat, using its No_Exact.
                        ' IsNotExist marks the card object as no longer in the play area.
                        Case clsCard.CardNo.Island
                            '廃棄する
                            Dim IslandIdx As Integer = .Plays.IndexOf(playingCard)
                            If IslandIdx >= 0 Then
                                .Plays.RemoveAt(IslandIdx)
                                playingCard.IsNotExist = True
                                SendPlayCards(-1)
                                SendDiscardAnime(useIndex, playingCard.No_Exact)
                                .AddIslandMat(playingCard.No_Exact)
                            End If

                            ' If the hand is empty, only the Island itself goes to the mat;
                            ' otherwise one hand card must also be placed there.
                            If .Hands.Count > 0 Then
                                Dim selectNo As Integer
                                Do
                                    SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.Island) & "マットに置くカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)
                                Loop Until selectNo >= 0 AndAlso selectNo < .Hands.Count
                                Dim card As clsCard = .Hands(selectNo)
                                .RemoveHands(card)
                                SendDiscardAnime(useIndex, card.No)
                                .AddIslandMat(card.No)
                            End If

                        ' Gives one action and one coin now, and one more coin next turn. Its
                        ' protection is handled in the AttackedInPlay branch.
                        Case clsCard.CardNo.Lighthouse
                            _CntAction += 1
                            _CntCoinPlus += 1
                            .NextCoin += 1 '次のターン開始時にコイン+1

                        ' Looks at up to three cards from the deck: one is trashed, one is
                        ' discarded, and any card left goes back on the deck. Trashed and
                        ' discarded slots are set to Nothing, so the list keeps its length.
                        Case clsCard.CardNo.Lookout
                            _CntAction += 1
                            SendGameInfo(-1)

                            ' Draw may return fewer than three cards, so each later step is
                            ' bounded by lookout.Count and not by 3.
                            Dim lookout As List(Of clsCard) = .Draw(3, True)
                            If lookout.Count > 0 Then

                                clsMakeSelectorStr.Init(3, useIndex, "山札" & CStr(lookout.Count) & "枚のカード", "", "", False)
                                Dim card As clsCard
                                For Each card In lookout
                                    clsMakeSelectorStr.AddCard(card.No, clsCard.CardNo.Back, "廃棄", "")
                                Next

                                '廃棄するカードを選択
                                Dim selectNo As Integer
                                Do
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)
                                    ' The reply is integer-divided by 2 before it is used as a
                                    ' card index; for example, replies 4 and 5 both select
                                    ' lookout(2).
                                    selectNo \= 2
                                Loop Until selectNo >= 0 AndAlso selectNo < lookout.Count

                                '廃棄
                                TrashCard(useIndex, lookout(selectNo), False, False)
                                lookout(selectNo) = Nothing

                                ' With one card, trashing it ends the effect. With two cards, one
                                ' is trashed and the other is discarded, and nothing goes back on
                                ' the deck.
                                If lookout.Count > 1 Then
                                    '捨て札にするカードを選択
                                    clsMakeSelectorStr.Init(3, useIndex, "山札" & CStr(lookout.Count) & "枚のカード", "", "", False)
                                    For Each card In lookout
                                        If card Is Nothing Then
                                            ' Used slots are added as None placeholders, so each
                                            ' remaining card keeps its position and the halved
                                            ' reply still lines up with lookout.
                                            clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "", "")
                                        Else
                                            clsMakeSelectorStr.AddCard(card.No, clsCard.CardNo.Back, "捨てる", "")
                                        End If
                                    Next

                                    Do
                                        SendDataSelect(playingCard, "捨て札にするカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                        Do
                                        Loop Until _return.GetReturn(selectNo, 0)
                                        ' Besides the range check, the loop also rejects the slot
                                        ' of the card that was already trashed.
                                        selectNo \= 2
                                    Loop Until selectNo >= 0 AndAlso selectNo < lookout.Count AndAlso lookout(selectNo) IsNot Nothing

                                    DiscardCard(useIndex, lookout(selectNo), True)
                                    lookout(selectNo) = Nothing

                                    '山札に戻す
                                    For Each card In lookout
                                        ' At most one card is left here, because three cards minus
                                        ' one trashed and one discarded leaves one; it goes onto
                                        ' the deck top.
                                        If card Is Nothing Then Continue For
                                        PutDeckTopCard(useIndex, card, clsCard.CardNo.None, True) '山札の一番上に戻す
                                    Next
                                End If

                            End If

                        ' Gives two coins now and two more at the start of the next turn through
                        ' NextCoin.
                        Case clsCard.CardNo.MerchantShip
                            _CntCoinPlus += 2
                            .NextCoin += 2 '次のターン開始時にコイン+2
                        ' Reply 0 sends the top deck card to the Native Village mat. Any other
                        ' reply moves the whole mat into the hand.
                        Case clsCard.CardNo.NativeVillage
                            _CntAction += 2
                            SendGameInfo(-1)

                            '効果を１つ選択
                            Dim selectNo As Integer
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "マットへ送る", "回収")
                            Do
                            Loop Until _return.GetReturn(selectNo, 0)
                            SendSound(clsSound.SoundType.Cancel, -1)

                            If selectNo = 0 Then
                                'マットに送る
                                Dim cards As List(Of clsCard) = .Draw(1, True)
                                ' If the deck gives no card, the mat is unchanged, but the choice
                                ' text still shows the send option.
                                If cards.Count > 0 Then
                                    .AddNativeVillageMat(cards(0).No)
                                End If
                                viewCard.ChoiceString = "送る"
                            Else
                                'マットにあるカードを手札に加える
                                Dim addList As New List(Of clsCard)
                                Dim card As clsGame.clsCardCount

                                ' Each mat entry holds a card number with a count and is expanded
                                ' into that many new card objects; for example, an entry with No X
                                ' and Count 2 adds two X cards.
                                For Each card In .NativeVillageMatCards
                                    For cnt As Integer = 1 To card.Count
                                        addList.Add(New clsCard(card.No))
                                    Next
                                Next
                                ' The mat is emptied and sent before the cards reach the hand, so
                                ' each mat card is added to the hand once.
                                .NativeVillageMatCards.Clear()
                                .SendNativeVillageMat(-1)

                                .AddHands(addList)
                                addList.Clear()
                                viewCard.ChoiceString = "回収"
                            End If

                            SendPlayCards(-1)
                        ' Gives two coins, then looks at up to five deck cards. The player either
                        ' discards them all, or puts them back on the deck one at a time in an
                        ' order they choose.
                        Case clsCard.CardNo.Navigator
                            _CntCoinPlus += 2
                            SendGameInfo(-1)

                            Dim navigator As List(Of clsCard) = .Draw(5, True)
                            If navigator.Count > 0 Then
                                SendGameInfo(-1)

                                'どのカードを捨て札にするかを選択
                                clsMakeSelectorStr.Init(5, useIndex, .Name & " の山札５枚のカード", "捨てる", "戻す", False)
                                Dim card As clsCard
                                For Each card In navigator
                                    clsMakeSelectorStr.AddCard(card.No, clsCard.CardNo.Back, "", "")
                                Next

                                Dim selectNo As Integer
                                SendDataSelect(playingCard, navigator.Count.ToString & "枚のカードを捨て札にするか山札に戻すかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                Do
                                Loop Until _return.GetReturn(selectNo, 0)
                                SendSound(clsSound.SoundType.Cancel, -1)

                                ' -1 means discard all of them. Any other reply leads into the
                                ' reordering loop.
                                If selectNo = -1 Then
                                    '全部捨て札にする
                                    For Each card In navigator
                                        DiscardCard(useIndex, card, True)
                                    Next
                                Else
                                    '選択してもらう
                                    While True
                                        ' last counts the cards not yet put back. When it reaches
                                        ' 0 the loop ends; each pass rebuilds the selector with
                                        ' None in the used slots, so the halved reply still
                                        ' matches navigator.
                                        Dim last As Integer = 0
                                        clsMakeSelectorStr.Init(5, useIndex, "順番に山札へカードを戻してください", "自動", "", False)
                                        clsMakeSelectorStr.InitAnother(5, useIndex, .Name & " の山札５枚のカード", "", "")
                                        For Each card In navigator
                                            If card Is Nothing Then
                                                clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "", "")
                                            Else
                                                clsMakeSelectorStr.AddCard(card.No, clsCard.CardNo.Back, "戻す", "")
                                                last += 1
                                            End If
                                        Next
                                        ' The check comes after the selector is rebuilt, so a pass
                                        ' with no cards left exits without sending a prompt.
                                        If last = 0 Then Exit While

                                        SendDataSelect(playingCard, "順番に山札に戻すカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                        Do
                                        Loop Until _return.GetReturn(selectNo, 0)

                                        ' A negative reply puts every remaining card on the deck
                                        ' top in list order, so the last of them ends up on top.
                                        If selectNo < 0 Then
                                            'キャンセル
                                            For Each card In navigator
                                                If card Is Nothing Then Continue For
                                                PutDeckTopCard(useIndex, card, clsCard.CardNo.None, True) '山札の一番上に戻す
                                            Next
                                            Exit While
                                        End If

                                        ' Each chosen card goes onto the top, so the card chosen
                                        ' last ends up on top. For example, choosing A and then B
                                        ' leaves B above A.
                                        selectNo \= 2
                                        If selectNo >= navigator.Count OrElse navigator(selectNo) Is Nothing Then Continue While
                                        PutDeckTopCard(useIndex, navigator(selectNo), clsCard.CardNo.None, True) '山札の一番上に戻す
                                        navigator(selectNo) = Nothing
                                    End While
                                End If

                            End If

                        ' Playing this only sets the player's ThisDraw to 3 and raises IsOutPost;
                        ' the card does nothing else during the play itself.
                        Case clsCard.CardNo.Outpost
                            .ThisDraw = 3
                            .IsOutPost = True

                        ' Draws a card and gives an action, then takes the bottom deck card and
                        ' lets the player move it to the top.
                        Case clsCard.CardNo.PearlDiver
                            .DrawToHands(1)
                            _CntAction += 1

                            ' DrawBottom may return Nothing when there is no card to take, in
                            ' which case no prompt is sent.
                            Dim pearl As clsCard = .DrawBottom(False)
                            If pearl IsNot Nothing Then
                                SendGameInfo(-1)
                                clsMakeSelectorStr.Init(1, useIndex, "山札の一番下のカード", "", "", False)
                                clsMakeSelectorStr.InitAnother(1, useIndex, .Name & " のカード", "", "")
                                clsMakeSelectorStr.AddCard(pearl.No, clsCard.CardNo.Back, "上に置く", "そのまま")

                                '山札の一番上に置くか選択
                                Dim selectNo As Integer
                                SendDataSelect(playingCard, "山札の一番下のカードを山札の一番上に置くかどうかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother())
                                Do
                                Loop Until _return.GetReturn(selectNo, 0)
                                SendSound(clsSound.SoundType.Cancel, -1)

                                Dim str As String = String.Empty
                                ' Reply 0 puts the card on top. Any other reply, including a
                                ' cancel, appends the card back to Decks.
                                If selectNo = 0 Then
                                    str = "上に置く"
                                    PutDeckTopCard(useIndex, pearl, clsCard.CardNo.None, False) '山札の一番上に置く
                                Else
                                    str = "そのまま"
                                    .Decks.Add(pearl) '山札の元々の位置に戻す
                                End If
                                .SendPlayerInfo(-1)
                                viewCard.ChoiceString = str
                                SendPlayCards(-1)
                            End If

                        ' Reply 0 attacks the opponents' treasures. Any other reply adds coins
                        ' equal to the player's Pirate token count.
                        Case clsCard.CardNo.PirateShip
                            '効果を選択

                            Dim selectNo As Integer
                            SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "財宝破棄", "コイン発生")
                            Do
                            Loop Until _return.GetReturn(selectNo, 0)

                            If selectNo = 0 Then
                                '財宝を破棄

                                viewCard.ChoiceString = "財宝廃棄"
                                SendPlayCards(-1)

                                ' Set when any target loses a card, so that a token is added once
                                ' after the loop.
                                Dim IsTrash As Boolean = False

                                Dim targetIndex() As Integer = GetAnotherIndex(useIndex) '相手全員
                                For i As Integer = 0 To targetIndex.Count - 1
                                    If viewCard.IsGuard(targetIndex(i)) = True Then Continue For '見張り 稼働中なら効果無しにする

                                    With _player(targetIndex(i))
                                        Dim cards As List(Of clsCard)
                                        Dim IsTreasure As Boolean
                                        .IsAttacked = True
                                        SendPlayerList(-1)

                                        ' Each unguarded target draws up to two cards into a
                                        ' temporary list; whatever is not trashed is discarded
                                        ' afterwards.
                                        cards = .Draw(2, True)
                                        If cards.Count > 0 Then
                                            IsTreasure = cards.Exists(Function(p) p.IsType(clsCard.CardType.Treasure))
                                            ' The OK button is offered only when none of the
                                            ' revealed cards is a Treasure. Only treasures get a
                                            ' trash label.
                                            clsMakeSelectorStr.Init(2, targetIndex(i), .Name & " のカード", If(IsTreasure = True, "", "OK"), "", False)
                                            Dim card As clsCard
                                            For Each card In cards
                                                clsMakeSelectorStr.AddCard(card.No, If(card.IsType(clsCard.CardType.Treasure) = True, "廃棄", ""), "")
                                            Next

                                            ' The prompt goes to the attacking player, so the
                                            ' attacker chooses which of the target's cards is
                                            ' trashed.
                                            SendDataSelect(playingCard, .Name & " の廃棄する財宝カードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr(), vbTab)
                                            Do
                                            Loop Until _return.GetReturn(selectNo, 0)
                                            ' A reply of 2 when only one card was drawn would
                                            ' point past the list, so it is turned into 1, which
                                            ' trashes nothing.
                                            If selectNo = 2 AndAlso cards.Count < 2 Then selectNo = 1

                                            ' 0 trashes the first card and 2 trashes the second.
                                            ' Every other reply, including cancels, trashes
                                            ' nothing.
                                            Select Case selectNo
                                                Case 0
                                                    '１枚目を廃棄
                                                    TrashCard(targetIndex(i), cards(0), False, False)
                                                    cards.RemoveAt(0)
                                                    IsTrash = True
                                                Case 2
                                                    '２枚目を廃棄
                                                    TrashCard(targetIndex(i), cards(1), False, False)
                                                    cards.RemoveAt(1)
                                                    IsTrash = True
                                                Case Else 'case 1
                                                    '廃棄しない
                                                    SendSound(clsSound.SoundType.Cancel, -1)
                                            End Select

                                            ' The cards left over, one or two, go to the target's
                                            ' discard pile.
                                            For Each card In cards
                                                DiscardCard(targetIndex(i), card, False)
                                            Next
                                        End If

                                        .IsAttacked = False
                                    End With
                                Next
                                SendPlayerList(-1)

                                ' This line is outside the inner With, so .Token belongs to the
                                ' playing player. Only one token is added per play, however many
                                ' treasures were trashed across all opponents.
                                If IsTrash = True Then
                                    '海賊船トークンを１つ追加
                                    .Token(clsPlayerData.TokenType.Pirate) += 1
                                    .SendPlayerInfo(-1)
                                End If

                            Else
                                'ｺｲﾝ発生
                                SendSound(clsSound.SoundType.Coin, -1)
                                viewCard.ChoiceString = "ｺｲﾝ発生"
                                SendPlayCards(-1)
                                ' The coin bonus equals the token count at this moment, so tokens
                                ' from earlier plays count too.
                                _CntCoinPlus += .Token(clsPlayerData.TokenType.Pirate)
                            End If
                        ' Gives one buy. If the hand is non-empty, a card must be trashed, with no
                        ' cancel, and its Coin value is added to this turn's coins.
                        Case clsCard.CardNo.Salvager
                            _CntBuy += 1
                            If .Hands.Count > 0 Then
                                SendGameInfo(-1)

                                Dim selectNo As Integer
                                Do
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)
                                Loop Until selectNo >= 0 AndAlso selectNo < .Hands.Count
                                Dim card As clsCard = .Hands(selectNo)
                                .RemoveHands(card)
                                TrashCard(useIndex, card, False, False)
                                ' Uses the trashed card's Coin value; for example, trashing a card
                                ' whose Coin is 4 adds 4.
                                _CntCoinPlus += card.Coin
                            End If

                        ' Each unguarded opponent discards their top deck card, if any, then gains
                        ' a Curse onto their deck.
                        Case clsCard.CardNo.SeaHag
                            '他プレイヤー 山札の一番上を捨てる && 呪い
                            Dim targetIndex() As Integer = GetAnotherIndex(useIndex) '相手全員
                            For i As Integer = 0 To targetIndex.Count - 1
                                If viewCard.IsGuard(targetIndex(i)) = True Then Continue For '見張り 稼働中なら効果無しにする

                                With _player(targetIndex(i))
                                    .IsAttacked = True
                                    SendPlayerList(-1)

                                    '山札の一番上を捨てる
                                    Dim cards As List(Of clsCard) = .Draw(1, False)
                                    ' The target's client gets the turn sound, because the next
                                    ' prompt is sent to the target rather than the attacker.
                                    SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))

                                    clsMakeSelectorStr.Init(1, targetIndex(i), .Name & " の捨てたカード", "", "", False)
                                    ' With an empty deck the selector shows None, so the target
                                    ' still sees the notice and must confirm it.
                                    clsMakeSelectorStr.AddCard(If(cards.Count > 0, cards(0).No, clsCard.CardNo.None), "OK", "")

                                    Dim selectNo As Integer
                                    SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.SeaHag) & "により あなたの山札の一番上のカードを捨て札にしました", "", targetIndex(i), clsMakeSelectorStr.GetStr(), vbTab)
                                    Do
                                    Loop Until _return.GetReturn(selectNo, 0)

                                    ' The discard comes before the gain, so the Curse ends up as
                                    ' the new top card.
                                    If cards.Count > 0 Then DiscardCard(targetIndex(i), cards(0), True)

                                    ' The Curse is gained even when there was no card to discard.
                                    GainCard(targetIndex(i), clsCard.CardNo.Curse, GainPosition.DeckTop, Nothing, Nothing) '呪いカード獲得
                                    .IsAttacked = False
                                End With
                            Next
                            SendPlayerList(-1)
                        ' Builds the list of supply indices the player may not choose, then passes
                        ' it to WaitSupplySelect.
                        Case clsCard.CardNo.Smugglers
                            '右隣りのプレイヤーが獲得できるコスト６以下のカードを獲得
                            Dim previous As Integer = GetPrevIndex(useIndex)
                            Dim list As New List(Of Integer)
                            Dim IsCanGain As Boolean = False

                            ' The list starts with every non-empty supply slot except the Prize
                            ' pile.
                            For cnt As Integer = 0 To _supply.Count - 1 Step +1
                                If _supply(cnt) Is Nothing Then Continue For
                                If _supply(cnt).No = clsCard.CardNo.Prize Then Continue For
                                list.Add(cnt)
                            Next

                            ' The previous player's recent gains decide which piles become
                            ' selectable.
                            For Each gain As clsGame.clsCardCount In _player(previous).PrevGain
                                Dim gainNo As clsCard.CardNo = gain.No
                                ' A pile is allowed only if that card's Coin is 6 or less and its
                                ' Potion is 0 or less. The pile must also still have cards.
                                If clsCard.Coin(gainNo) <= 6 AndAlso clsCard.Potion(gainNo) <= 0 Then
                                    Dim n As Integer = Array.FindIndex(_supply, Function(sp) sp IsNot Nothing AndAlso sp.No = gainNo) '条件に合うサプライ
                                    If n >= 0 AndAlso _supply(n).Count > 0 Then
                                        ' Remove works by value and does nothing if the index is
                                        ' already gone, so a card gained twice is handled safely.
                                        list.Remove(n)
                                        IsCanGain = True
                                    End If
                                End If
                            Next

                            ' If no pile qualified, the extra option label shows that nothing can
                            ' be gained. A None result means nothing was chosen and gives a cancel
                            ' sound.
                            Dim No As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, "右隣のプレイヤーが前のターンに獲得したコストが６以下のカードを選択してください", If(IsCanGain = True, "", "獲得なし"), Integer.MaxValue, Integer.MaxValue, clsCard.CardType.System, clsCard.CardType.System, False, False, False, list)
                            If No = clsCard.CardNo.None Then
                                SendSound(clsSound.SoundType.Cancel, -1)
                            Else
                                GainCard(useIndex, No, GainPosition.Discard, Nothing, Nothing)
                            End If

                            list.Clear()

                        ' With cards in hand, the whole hand is discarded and one action, one buy
                        ' and five cards are queued for the next turn. With an empty hand the card
                        ' is flagged instead.
                        Case clsCard.CardNo.Tactician
                            If .Hands.Count > 0 Then
                                '＋１アクション、＋１購入、＋５カード。手札を捨てる。
                                .NextAction += 1
                                .NextBuy += 1
                                .NextDraw += 5

                                Dim cards As New List(Of clsCard)
                                ' The hand is copied and cleared first, so DiscardCard never runs
                                ' while Hands is being changed.
                                cards.AddRange(.Hands)
                                .Hands.Clear()

                                For Each hand As clsCard In cards
                                    DiscardCard(useIndex, hand, True)
                                Next
                                cards.Clear()
                                cards = Nothing
                                .SendHandCards(0)
                                .SendPlayerInfo(-1)
                            Else
                                ' Nothing is queued in this case, and IsNotDurationEffect is set
                                ' on the played card.
                                playingCard.IsNotDurationEffect = True
                            End If

                        ' The played map trashes itself from play. A second Treasure Map in hand
                        ' is then trashed as well.
                        Case clsCard.CardNo.TreasureMap
                            '廃棄する
                            Dim mapIdx As Integer = .Plays.IndexOf(playingCard)
                            If mapIdx >= 0 Then
                                .Plays.RemoveAt(mapIdx)
                                TrashCard(useIndex, playingCard, False, False)
                                playingCard.IsTrash = True
                                SendPlayCards(-1)
                            End If

                            ' Only the first matching copy in hand is trashed; any further copies
                            ' stay.
                            Dim otherMap As clsCard = .Hands.Find(Function(p) p.No = clsCard.CardNo.TreasureMap)
                            If otherMap IsNot Nothing Then
                                .RemoveHands(otherMap)
                                TrashCard(useIndex, otherMap, False, False)

                                '金貨を４枚山札の上に獲得
                                If mapIdx >= 0 Then
                                    ' Four Golds go onto the deck top, but only when both the
                                    ' played map and a second map were trashed.
                                    For cnt As Integer = 1 To 4 Step +1
                                        GainCard(useIndex, clsCard.CardNo.Gold, GainPosition.DeckTop, Nothing, Nothing)
                                    Next
                                End If
                            End If

                        ' Gives a card, an action and a coin. Its return to the deck is handled in
                        ' the CleanUpDiscard branch.
                        Case clsCard.CardNo.Treasury
                            .DrawToHands(1)
                            _CntAction += 1
                            _CntCoinPlus += 1
                        ' Draws three cards and gives an action, then asks for discards one at a
                        ' time until three are chosen or the hand is empty.
                        Case clsCard.CardNo.Warehouse
                            .DrawToHands(3)
                            _CntAction += 1
                            SendGameInfo(-1)

                            '捨て札にするカードを選択
                            Dim discardList As New List(Of clsCard)
                            ' The count check stops at three even with cards left. An empty hand
                            ' stops earlier; for example, if two cards are left after drawing,
                            ' only two prompts are sent.
                            While .Hands.Count <> 0 AndAlso discardList.Count < 3
                                Dim selectNo As Integer
                                SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (3 - discardList.Count).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False, "")
                                Do
                                Loop Until _return.GetReturn(selectNo, 0)
                                ' Out-of-range replies re-prompt without counting, so this step
                                ' cannot be cancelled.
                                If selectNo < 0 OrElse selectNo >= .Hands.Count Then Continue While
                                Dim card As clsCard = .Hands(selectNo)
                                .RemoveHands(card)
                                ' Chosen cards leave the hand at once but are kept in discardList,
                                ' so all of them are discarded together after the loop.
                                discardList.Add(card)
                                SendDiscardAnime(useIndex, card.No)
                            End While

                            '捨てる
                            For Each card As clsCard In discardList
                                ' All chosen cards are discarded together here, after every choice
                                ' has been made.
                                DiscardCard(useIndex, card, False)
                            Next

                        ' Gives two cards and a buy now, and the same again at the start of the
                        ' next turn.
                        Case clsCard.CardNo.Wharf
                            .DrawToHands(2)
                            _CntBuy += 1
                            .NextDraw += 2
                            .NextBuy += 1

                    End Select

                    ' Sent after every Action case, so counter changes reach clients even in cases
                    ' that send nothing themselves.
                    SendGameInfo(-1)

                ' At game end each Island handled here adds 2 to the owner's Victory total.
                Case clsCard.ActionType.GameEnd
                    Select Case playingCard.No
                        Case clsCard.CardNo.Island
                            .Victory += 2
                    End Select

                ' A Lighthouse in play when an attack arrives sets the guard flag for its owner.
                ' The attack branches above check that flag and skip the guarded player.
                Case clsCard.ActionType.AttackedInPlay
                    Select Case playingCard.No
                        Case clsCard.CardNo.Lighthouse
                            ' Both the per-player flag on viewCard and the player's own IsGuard
                            ' are set, and player info is sent so clients show the guard.
                            viewCard.IsGuard(useIndex) = True
                            .IsGuard = True
                            .SendPlayerInfo(-1)
                    End Select

                ' At clean-up, a played Treasury may be put back on the deck top.
                Case clsCard.ActionType.CleanUpDiscard
                    Select Case playingCard.No
                        Case clsCard.CardNo.Treasury
                            ' Offered only if no Victory card was bought this turn.
                            If .BuyThisTurn.Exists(AddressOf IsVictoryCard) = False Then
                                '勝利点カードを一枚も買っていない場合
                                '山札の上に戻すかを選択できる
                                Dim selectNo As Integer
                                ' Reply 0 puts it back. Any other reply leaves it in play and
                                ' plays the cancel sound.
                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Treasury) & "を山札の上に戻すかどうかを選択してください", useIndex, useIndex, 1, "山札の上に...", "戻す", "戻さない")
                                Do
                                Loop Until _return.GetReturn(selectNo, 0)

                                If selectNo = 0 Then
                                    '戻す
                                    .Plays.Remove(playingCard)
                                    PutDeckTopCard(useIndex, playingCard, clsCard.CardNo.Treasury, True) '山札の一番上に戻す
                                    ' The card leaves Plays before it is placed on the deck, and
                                    ' IsBack marks the object so the play area can show that it
                                    ' went back.
                                    playingCard.IsBack = True
                                    SendPlayCards(-1)
                                Else
                                    SendSound(clsSound.SoundType.Cancel, -1)
                                End If
                            End If

                    End Select
            End Select
        End With
    End Sub

#End Region

End Class
