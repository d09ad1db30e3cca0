' Resolves the effects of the Fantasy set's cards for clsGame. It first branches on the kind of
' trigger: played action, treasure, being attacked, returning from aside, game-end scoring, before
' a shuffle, turn start while in play, or a reaction from hand. It then branches on the card
' number. Each interactive step follows one pattern: send a select or choice prompt to a client,
' send any pending error line, spin on _return.GetReturn until a reply arrives, then validate it
' and re-prompt if it is rejected. Effects change the shared turn counters _CntAction and
' _CntCoinPlus and the player's tokens, hands, discards and decks, followed by Send* broadcasts so
' clients see the new state. Attacks walk the players from GetAnotherIndex, skip any whose
' viewCard.IsGuard flag is set, and flag the target with IsAttacked while it is prompted.
Partial Public Class clsGame

    ''' <summary>
    ''' useIndex is the player whose effect is resolved and playingCard's number picks the branch.
    ''' viewCard is the card shown in play, carrying ChoiceString labels and per-player guard flags.
    ''' firstCall is ByRef so the reaction branch can clear it and play its turn sound only once
    ''' across calls that share the flag.
    ''' </summary>
    Private Sub PlayCardFantasy(ByVal useIndex As Integer, ByVal playingCard As clsCard, _
            ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal targetCard As clsCard, ByRef firstCall As Boolean)

        ' errStr is the error line that SendErrPrompt sends with the next prompt. Once a choice
        ' has been rejected it stays set until SendErrPrompt sends and clears it.
        Dim errStr As String = String.Empty
        ' The outer With binds _player(useIndex); the inner With blocks rebind to a target, so a
        ' leading dot inside them refers to that opponent, not the user.
        With _player(useIndex)
        Select Case type
        '****************************************************************************************
        ' アクション
        '****************************************************************************************
        Case clsCard.ActionType.Action
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_AssassinsGuild
                ' One extra action; SendGameInfo pushes the new count before any attack prompt is
                ' shown.
                _CntAction += 1
                SendGameInfo(-1)

                Dim otherIndex As Integer() = GetAnotherIndex(useIndex)
                For n As Integer = 0 To otherIndex.Count - 1

                    ' A player whose guard flag is set on viewCard is skipped without any reveal
                    ' or prompt.
                    If viewCard.IsGuard(otherIndex(n)) = True Then
                        Continue For
                    End If

                    With _player(otherIndex(n))
                        ' Opponents holding fewer than 3 cards are unaffected; for example, a
                        ' 2-card hand jumps straight to CONTINUE_NEXT without being revealed or
                        ' flagged.
                        If .Hands.Count < 3 Then GoTo CONTINUE_NEXT

                        ' With no action card in hand, the hand is revealed instead of prompted.
                        ' This check also ensures the re-prompt loop below has a card that can end
                        ' it.
                        If Not .Hands.Exists(AddressOf IsActionCard) Then
                            .SendHandReveal()
                            GoTo CONTINUE_NEXT
                        End If

                        ' IsAttacked is set before SendPlayerList so the list shows who is being
                        ' prompted; it is cleared only after a valid discard ends the loop.
                        .IsAttacked = True
                        SendPlayerList(-1)
                        SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                        Dim selCardIndex As Integer
                        Dim selCard As clsCard
                        Do
                            SendDataSelect(playingCard, _
                                "捨て札にするアクションカードを選択してください", _
                                "", clsGame.SelectPlace.Hands, otherIndex(n), False, True, "")
                            SendErrPrompt(errStr, otherIndex(n))
                            ' Spins here until GetReturn reports the client's reply in
                            ' selCardIndex.
                            Do
                            Loop Until _return.GetReturn(selCardIndex, 0)

                            ' An out-of-range index or a non-action card falls through to the
                            ' error line and re-prompts; the loop ends only when an action card is
                            ' removed and discarded.
                            If selCardIndex >= 0 AndAlso selCardIndex < .Hands.Count Then
                                selCard = .Hands.Item(selCardIndex)
                                If selCard.IsType(clsCard.CardType.Action) Then
                                    .RemoveHands(selCard)
                                    DiscardCard(otherIndex(n), selCard, True)
                                    Exit Do
                                End If
                            End If
                            errStr = "アクションカードを選択してください"
                        Loop
                        .IsAttacked = False
                    End With
CONTINUE_NEXT:
                Next n
                otherIndex = Nothing

                SendPlayerList(-1)

Case clsCard.CardNo.Fantasy_Castle
    ' Two actions and one card drawn into hand, with no choices.
    _CntAction += 2
    .DrawToHands(1)

Case clsCard.CardNo.Fantasy_EnchantedArtifact
    .SendHandReveal()
    ' VP tokens equal the number of hand cards matched by IsPotionCard. The hand
    ' is revealed even when that count is 0.
    Dim vic As Integer = .Hands.FindAll(AddressOf IsPotionCard).Count
    If vic > 0 Then
        ' VP tokens go through the player's token indexer; for example, 2 matching cards add 2
        ' tokens and label the played card "+2VP".
        _player(useIndex)(clsPlayerData.TokenType.Victory) += vic
        viewCard.ChoiceString = "+" & vic.ToString & "VP"
        SendPlayCards(-1)
        .SendPlayerInfo(-1)
    End If

Case clsCard.CardNo.Fantasy_Fairy
    ' Only the next player from GetNextIndex is affected, and no guard flag is checked.
    Dim otherIndex As Integer = GetNextIndex(useIndex)
    ' Draw(1, True) gives a list that is empty when nothing could be drawn, and then the whole
    ' effect is skipped.
    Dim drawCard As List(Of clsCard) = _player(otherIndex).Draw(1, True)
    If drawCard.Count > 0 Then
        ' A gain is allowed when the card costs at most 4 coins and no potion; for example, Coin 4
        ' with Potion 0 allows it, Coin 3 with Potion 1 does not. The card is discarded either
        ' way.
        Dim isGain As Boolean = If(drawCard(0).Coin <= 4 AndAlso drawCard(0).Potion = 0, True, False)
        DiscardCard(otherIndex, drawCard(0), False)
        ' When no gain is possible the selector carries only an "OK" button, so the reply is just
        ' an acknowledgement; otherwise the card offers gain and skip buttons.
        clsMakeSelectorStr.Init(1, otherIndex, _player(otherIndex).Name & " の捨てたカード", If(isGain = False, "OK", ""), "", False)
        If isGain Then
            clsMakeSelectorStr.AddCard(drawCard(0).No, "獲得する", "獲得しない")
        Else
            clsMakeSelectorStr.AddCard(drawCard(0).No, "", "")
        End If

        Dim sel As Integer
        SendDataSelect(playingCard, _player(otherIndex).Name & " の捨てたカードと同じカードを獲得するか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
        Do
        Loop Until _return.GetReturn(sel, 0)
        ' A reply of 0 is the gain button. GainCard takes the card number, so a new copy is gained
        ' while the discarded card stays with the opponent.
        If isGain = True AndAlso sel = 0 Then
            GainCard(useIndex, drawCard(0).No)
        End If
    End If
    drawCard.Clear()

Case clsCard.CardNo.Fantasy_ForestVillage
    _CntAction += 1
    ' One action and two coins; its later effects live in the TurnStartInPlay and ShufflePrev
    ' branches.
    _CntCoinPlus += 2

Case clsCard.CardNo.Fantasy_Ogre
    ' The user draws first, then each unguarded opponent must discard a treasure; unlike the
    ' action-discard attack above there is no minimum hand size.
    .DrawToHands(1)

    Dim otherIndex As Integer() = GetAnotherIndex(useIndex)
    For n As Integer = 0 To otherIndex.Count - 1

        If viewCard.IsGuard(otherIndex(n)) = True Then
            Continue For
        End If

        With _player(otherIndex(n))
            If Not .Hands.Exists(AddressOf IsTreasureCard) Then
                .SendHandReveal()
                GoTo CONTINUE_NEXT_OGRE
            End If

            .IsAttacked = True
            SendPlayerList(-1)
            SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
            Dim selCardIndex As Integer
            Dim selCard As clsCard
            Do
                SendDataSelect(playingCard, "捨て札にする財宝カードを選択してください", "", clsGame.SelectPlace.Hands, otherIndex(n), False, True, "")
                SendErrPrompt(errStr, otherIndex(n))
                Do
                Loop Until _return.GetReturn(selCardIndex, 0)

                ' The same validation as the action-discard loop: the loop ends only when a
                ' treasure is removed and discarded, and a hand without treasure was already
                ' revealed and skipped.
                If selCardIndex >= 0 AndAlso selCardIndex < .Hands.Count Then
                    selCard = .Hands.Item(selCardIndex)
                    If selCard.IsType(clsCard.CardType.Treasure) Then
                        .RemoveHands(selCard)
                        DiscardCard(otherIndex(n), selCard, True)
                        Exit Do
                    End If
                End If
                errStr = "財宝カードを選択してください"
            Loop
            .IsAttacked = False
        End With
CONTINUE_NEXT_OGRE:
    Next n
    otherIndex = Nothing
    SendPlayerList(-1)

Case clsCard.CardNo.Fantasy_PotionShop
    ' The three listed options map to replies 0, 1 and 2 in the Select Case below.
    SendDataChoice(playingCard, _
        "効果を１つ選択してください", _
        useIndex, useIndex, 1, "１つ選ぶ", "ポーション獲得", "ポーション廃棄", "呪い撒き")

    Dim sel As Integer
    Do
    Loop Until _return.GetReturn(sel, 0)
    SendSound(clsSound.SoundType.Cancel, -1)

    Select Case sel
    Case 0
        viewCard.ChoiceString = "Ｐ獲得"
        SendPlayCards(-1)

        ' Potion is gained only when a hand card satisfies IsPotionCard. Otherwise this
        ' choice only sets the label.
        If .Hands.Exists(AddressOf IsPotionCard) Then
            SendRevealAnime(useIndex, clsCard.CardNo.Potion)
            GainCard(useIndex, clsCard.CardNo.Potion)
        End If

    Case 1
        viewCard.ChoiceString = "Ｐ廃棄"
        SendPlayCards(-1)

        ' The first hand card accepted by IsPotionCard is trashed with no choice
        ' offered. The +4 coins is given only when such a card was found.
        Dim selCard As clsCard = .Hands.Find(AddressOf IsPotionCard)
        ' Find returns Nothing when no hand card matches; then no card is trashed and no coins are
        ' added.
        If selCard IsNot Nothing Then
            .RemoveHands(selCard)
            TrashCard(useIndex, selCard, False, False)
            _CntCoinPlus += 4
        End If

    Case 2
        viewCard.ChoiceString = "呪い撒き"
        SendPlayCards(-1)

        ' Every unguarded opponent gains a Curse; no IsAttacked flag is set and no prompt is shown
        ' to them.
        Dim otherIndex As Integer() = GetAnotherIndex(useIndex)
        For n As Integer = 0 To otherIndex.Count - 1
            If viewCard.IsGuard(otherIndex(n)) = True Then
                Continue For
            End If

            With _player(otherIndex(n))
                GainCard(otherIndex(n), clsCard.CardNo.Curse)
            End With
        Next n
        otherIndex = Nothing

    End Select

Case clsCard.CardNo.Fantasy_Riot
    ' Three phases run in order: the user's own top card, each opponent's top card, then revealing
    ' until an attack card is found and played.
    Dim drawCard As List(Of clsCard) = .Draw(1, True)
    If drawCard.Count > 0 Then
        ' Trashing is offered only for cards costing at most 3 coins and no potion; any other card
        ' gets just an "OK" and is discarded.
        Dim isTrash As Boolean = If(drawCard(0).Coin <= 3 AndAlso drawCard(0).Potion = 0, True, False)
        clsMakeSelectorStr.Init(1, useIndex, "あなたのカード", If(isTrash = False, "OK", ""), "", False)
        If isTrash Then
            clsMakeSelectorStr.AddCard(drawCard(0).No, "廃棄", "捨てる")
        Else
            clsMakeSelectorStr.AddCard(drawCard(0).No, "", "")
        End If

        Dim sel As Integer
        SendDataSelect(playingCard, "あなたの山札の１番上のカードを廃棄するかどうかを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
        Do
        Loop Until _return.GetReturn(sel, 0)
        SendSound(clsSound.SoundType.Cancel, -1)

        ' Only reply 0 on an eligible card trashes; every other reply, or an ineligible card,
        ' discards it.
        If isTrash AndAlso sel = 0 Then
            TrashCard(useIndex, drawCard(0), False, False)
        Else
            DiscardCard(useIndex, drawCard(0), True)
        End If
    End If
    drawCard.Clear()

    Dim otherIndex As Integer() = GetAnotherIndex(useIndex)
    For n As Integer = 0 To otherIndex.Count - 1
        If viewCard.IsGuard(otherIndex(n)) = True Then
            Continue For
        End If

        With _player(otherIndex(n))
            ' The opponent is flagged while their top card is decided, then unflagged after it is
            ' trashed or discarded.
            .IsAttacked = True
            SendPlayerList(-1)
            drawCard = .Draw(1, True)
            If drawCard.Count > 0 Then
                Dim isTrash As Boolean = If(drawCard(0).Coin <= 3 AndAlso drawCard(0).Potion = 0, True, False)
                clsMakeSelectorStr.Init(1, otherIndex(n), .Name & " のカード", If(isTrash = False, "OK", ""), "", False)
                If isTrash Then
                    clsMakeSelectorStr.AddCard(drawCard(0).No, "廃棄", "捨てる")
                Else
                    clsMakeSelectorStr.AddCard(drawCard(0).No, "", "")
                End If

                Dim sel As Integer
                ' The selector for the opponent's card is sent to useIndex, so the user, not the
                ' opponent, decides whether it is trashed.
                SendDataSelect(playingCard, .Name & " の山札の１番上のカードを廃棄するかどうか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                Do
                Loop Until _return.GetReturn(sel, 0)
                SendSound(clsSound.SoundType.Cancel, -1)

                If isTrash AndAlso sel = 0 Then
                    TrashCard(otherIndex(n), drawCard(0), False, False)
                Else
                    DiscardCard(otherIndex(n), drawCard(0), True)
                End If
            End If
            drawCard.Clear()
            .IsAttacked = False
        End With
    Next n
    otherIndex = Nothing
    SendPlayerList(-1)

    Dim aside As New List(Of clsCard), playCard As New List(Of clsCard)
    ' Cards come one at a time from Draw(1, False), and each must be acknowledged. The first
    ' attack card other than Riot itself is kept to play and the rest go aside; for example, a
    ' normal card, then a victory card, then an attack puts two aside and plays the third.
    Do
        drawCard = .Draw(1, False)
        ' An empty draw ends the search with nothing to play, and the cards put aside are still
        ' discarded.
        If drawCard.Count = 0 Then Exit Do

        clsMakeSelectorStr.Init(1, useIndex, "公開中", "", "", False)
        clsMakeSelectorStr.AddCard(drawCard(0).No, "OK", "")
        SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
        Dim sel As Integer
        Do
        Loop Until _return.GetReturn(sel, 0)
        SendSound(clsSound.SoundType.Cancel, -1)

        If drawCard(0).IsType(clsCard.CardType.Attack) AndAlso drawCard(0).No <> clsCard.CardNo.Fantasy_Riot Then
            playCard.Add(drawCard(0))
        Else
            aside.Add(drawCard(0))
        End If
        drawCard.Clear()
    Loop Until playCard.Count >= 1
    ' Set-aside cards are discarded only after the search ends, before the found card is played.
    For Each card As clsCard In aside
        DiscardCard(useIndex, card, False)
    Next card
    drawCard.Clear()
    aside.Clear()
    .SendPlayerInfo(-1)

    If playCard.Count > 0 Then
        ' The found card was never put into hand, so it goes straight to PlayCard with no
        ' RemoveHands.
        Me.PlayCard(useIndex, playCard(0), clsCard.ActionType.Action, False, False, Nothing, clsGame.GainPosition.Hand, "", False, True, False, Nothing)
    End If
    playCard.Clear()

Case clsCard.CardNo.Fantasy_Scribe
    ' The top card is revealed and put into hand, then up to three separate bonuses may apply: a
    ' VP token if it is a victory card, a gain if it is cheap enough, and a play if it is an
    ' action.
    Dim drawCard As List(Of clsCard) = .Draw(1, True)
    If drawCard.Count > 0 Then
        ' The number is kept so the gain below can create a new copy by card number.
        Dim drawNo As clsCard.CardNo = drawCard(0).No
        clsMakeSelectorStr.Init(1, useIndex, "山札の一番上のカード", "OK", "", False)
        clsMakeSelectorStr.AddCard(drawNo, "", "")
        SendDataSelect(playingCard, " あなたの山札の１番上のカードを公開しました", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)

        Dim sel As Integer
        Do
        Loop Until _return.GetReturn(sel, 0)

        ' The card is in hand before the bonuses; if it is played later it is removed from hand
        ' first.
        .AddHands(drawCard(0))
        SendSound(clsSound.SoundType.Draw, -1)

        If drawCard(0).IsType(clsCard.CardType.Victory) Then
            ' For example, a victory card costing 2 coins gets one VP token here and also passes
            ' the cost check below for a gain offer.
            _player(useIndex)(clsPlayerData.TokenType.Victory) += 1
            .SendPlayerInfo(-1)
        End If

        If drawCard(0).Coin <= 4 AndAlso drawCard(0).Potion = 0 Then
            clsMakeSelectorStr.Init(1, useIndex, "公開したカード", "", "", False)
            clsMakeSelectorStr.AddCard(drawCard(0).No, "獲得する", "獲得しない")
            SendDataSelect(playingCard, " 公開したカードを同じカードを獲得するか選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
            Do
            Loop Until _return.GetReturn(sel, 0)
            If sel = 0 Then
                GainCard(useIndex, drawNo)
            Else
                SendSound(clsSound.SoundType.Cancel, -1)
            End If
        End If

        If drawCard(0).IsType(clsCard.CardType.Action) Then
            SendDataChoice(playingCard, _
                "公開したカードを使用しますか？", _
                useIndex, useIndex, 1, drawCard(0).Name & "を...", _
                "使用する", "使用しない")
            Dim selUse As Integer
            Do
            Loop Until _return.GetReturn(selUse, 0)

            If selUse = 0 Then
                .RemoveHands(drawCard(0))
                PlayCard(useIndex, drawCard(0), clsCard.ActionType.Action, False, False, Nothing, clsGame.GainPosition.Hand, "", False, True, False, Nothing)
            Else
                SendSound(clsSound.SoundType.Cancel, -1)
            End If
        End If

        SendGameInfo(-1)
    End If
    drawCard.Clear()

Case clsCard.CardNo.Fantasy_Summon
    ' Revealing a Potion removes the 5-coin, no-potion cost cap on the action card taken from the
    ' discard pile.
    Dim isNoLimit As Boolean = False
    Dim potionCard As clsCard = .Hands.Find(AddressOf IsPotionCard)
    ' A negative result from SendRevealSetting means the player is asked below; a result of 0
    ' reveals without asking.
    Dim isReveal As Integer = SendRevealSetting(useIndex, clsCard.CardNo.Fantasy_Summon, clsCard.CardNo.Potion, potionCard)
    If isReveal < 0 Then
        Do
            SendDataChoice(playingCard, _
                clsCard.Name(clsCard.CardNo.Potion) & "を公開しますか？", _
                useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Potion) & "を公開する？", _
                "公開する", "公開しない")
            SendErrPrompt(errStr, useIndex)
            Do
            Loop Until _return.GetReturn(isReveal, 0)

            ' Choosing to reveal without a potion in hand sets the error and asks again; declining
            ' ends the loop with isReveal not 0.
            If isReveal = 0 Then
                If potionCard IsNot Nothing Then
                    Exit Do
                Else
                    errStr = clsCard.Name(clsCard.CardNo.Potion) & "を持っていません"
                End If
            Else
                SendSound(clsSound.SoundType.Cancel, -1)
                Exit Do
            End If
        Loop
    End If
    If isReveal = 0 Then
        SendRevealAnime(useIndex, clsCard.CardNo.Potion)
        isNoLimit = True
    End If

    If .Discards.Count > 0 Then
        ' This is true only if some discard is an action card within the limit; for example,
        ' without a reveal, a 5-coin action qualifies but a 6-coin or potion-cost one does not.
        Dim isActionExist As Boolean = .Discards.Exists(Function(card As clsCard) card.IsType(clsCard.CardType.Action) AndAlso _
            (isNoLimit OrElse card.Coin <= 5 AndAlso card.Potion <= 0))
        Dim actionIndex As Integer
        Dim actionCard As clsCard
        Do
            SendDataSelectCards(playingCard, _
                "手札に加える" & If(isNoLimit = True, "", "コスト５コイン以下の") & _
                "アクションカードを捨て札から選択してください", _
                useIndex, "", "あなたの捨て札のカード", .Discards, _
                If(isActionExist = True, "", "OK"), False)
            SendErrPrompt(errStr, useIndex)
            Do
            Loop Until _return.GetReturn(actionIndex, 0)
            ' Any negative reply plays the cancel sound and jumps to SUMMON_END, so nothing is
            ' moved or played.
            If actionIndex < 0 Then
                SendSound(clsSound.SoundType.Cancel, -1)
                GoTo SUMMON_END
            End If

            If isActionExist = True Then
                ' An out-of-range index, a non-action card or a card over the cost cap each set a
                ' specific error and re-prompt.
                If actionIndex >= .Discards.Count Then
                    errStr = "アクションカードを選択してください"
                Else
                    actionCard = .Discards.Item(actionIndex)
                    If actionCard.IsType(clsCard.CardType.Action) = False Then
                        errStr = "アクションカードを選択してください"
                    ElseIf isNoLimit = True OrElse _
                            actionCard.Coin <= 5 AndAlso actionCard.Potion <= 0 Then
                        Exit Do
                    Else
                        errStr = "コストが５コイン以下のカードを選択してください"
                    End If
                End If
            End If
        Loop
        SendSound(clsSound.SoundType.Cancel, -1)

        ' The chosen card moves from discards to hand, both views are refreshed, and then the
        ' player is offered to play it.
        .Discards.Remove(actionCard)
        .AddHands(actionCard)
        .SendPlayerInfo(-1)
        .SendDiscardTop(-1)
        SendDataChoice(playingCard, _
            "手札に加えたカードを使用しますか？", _
            useIndex, useIndex, 1, actionCard.Name & "を...", _
            "使用する", "使用しない")
        Dim sel As Integer
        Do
        Loop Until _return.GetReturn(sel, 0)
        If sel = 0 Then
            ' Playing removes the card from hand first so PlayCard does not find it in two places.
            .RemoveHands(actionCard)
            PlayCard(useIndex, actionCard, clsCard.ActionType.Action, False, False, Nothing, clsGame.GainPosition.Hand, "", False, True, False, Nothing)
        End If
SUMMON_END:
    End If

Case clsCard.CardNo.Fantasy_Trap
    _CntAction += 1
    SendGameInfo(-1)

    ' With an empty hand there is nothing to trash, so only the extra action applies.
    If .Hands.Count > 0 Then
        SendGameInfo(-1)

        SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", clsGame.SelectPlace.Hands, useIndex, False, False, "")
        Dim selCardIndex As Integer
        Do
        Loop Until _return.GetReturn(selCardIndex, 0)

        ' A negative or out-of-range reply means the player declined, using the "don't trash"
        ' button.
        If selCardIndex < 0 OrElse selCardIndex >= .Hands.Count Then
            SendSound(clsSound.SoundType.Cancel, -1)
        Else
            Dim selCard As clsCard = .Hands.Item(selCardIndex)
            .RemoveHands(selCard)

            TrashCard(useIndex, selCard, False, False)
        End If
    End If

Case clsCard.CardNo.Fantasy_Watermill
    ' Two actions, then a choice between adding Mill tokens and spending them.
    _CntAction += 2
    SendGameInfo(-1)

    SendDataChoice(playingCard, _
        "効果を１つ選択してください", _
        useIndex, useIndex, 1, "１つ選ぶ", "トークン＋", "ドロー")
    Dim answer As Integer
    Do
    Loop Until _return.GetReturn(answer, 0)
    SendSound(clsSound.SoundType.Cancel, -1)

    If answer = 0 Then
        viewCard.ChoiceString = "ﾄｰｸﾝ+"
        SendPlayCards(-1)

        Dim potionCard As clsCard = .Hands.Find(AddressOf IsPotionCard)
        Dim isReveal As Integer = SendRevealSetting(useIndex, clsCard.CardNo.Fantasy_Watermill, clsCard.CardNo.Potion, potionCard)
        If isReveal < 0 Then
            Do
                SendDataChoice(playingCard, _
                    clsCard.Name(clsCard.CardNo.Potion) & "を公開しますか？", _
                    useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Potion) & "を公開する？", _
                    "公開する", "公開しない")
                SendErrPrompt(errStr, useIndex)
                Do
                Loop Until _return.GetReturn(isReveal, 0)

                If isReveal = 0 Then
                    If potionCard IsNot Nothing Then
                        Exit Do
                    Else
                        errStr = clsCard.Name(clsCard.CardNo.Potion) & "を持っていません"
                    End If
                Else
                    SendSound(clsSound.SoundType.Cancel, -1)
                    Exit Do
                End If
            Loop
        End If
        ' A revealed Potion gives 2 Mill tokens, otherwise 1.
        If isReveal = 0 Then
            SendRevealAnime(useIndex, clsCard.CardNo.Potion)
            _player(useIndex)(clsPlayerData.TokenType.Mill) += 2
        Else
            _player(useIndex)(clsPlayerData.TokenType.Mill) += 1
        End If

    Else
        viewCard.ChoiceString = "ﾄﾞﾛｰ"
        SendPlayCards(-1)
        ' All Mill tokens are spent at once; for example, 3 tokens draw 3 cards and reset the
        ' count to 0.
        .DrawToHands(_player(useIndex)(clsPlayerData.TokenType.Mill))
        _player(useIndex)(clsPlayerData.TokenType.Mill) = 0
    End If

    .SendPlayerInfo(-1)

Case clsCard.CardNo.Fantasy_Windmill
    ' This mirrors Watermill, but spends the tokens as coins; both cards read and write
    ' TokenType.Mill, so tokens from one can be spent by the other.
    _CntAction += 2
    SendGameInfo(-1)

    SendDataChoice(playingCard, _
        "効果を１つ選択してください", _
        useIndex, useIndex, 1, "１つ選ぶ", "トークン＋", "コイン")
    Dim answer As Integer
    Do
    Loop Until _return.GetReturn(answer, 0)
    SendSound(clsSound.SoundType.Cancel, -1)

    If answer = 0 Then
        viewCard.ChoiceString = "ﾄｰｸﾝ+"
        SendPlayCards(-1)

        Dim potionCard As clsCard = .Hands.Find(AddressOf IsPotionCard)
        Dim isReveal As Integer = SendRevealSetting(useIndex, clsCard.CardNo.Fantasy_Windmill, clsCard.CardNo.Potion, potionCard)
        If isReveal < 0 Then
            Do
                SendDataChoice(playingCard, _
                    clsCard.Name(clsCard.CardNo.Potion) & "を公開しますか？", _
                    useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Potion) & "を公開する？", _
                    "公開する", "公開しない")
                SendErrPrompt(errStr, useIndex)
                Do
                Loop Until _return.GetReturn(isReveal, 0)

                If isReveal = 0 Then
                    If potionCard IsNot Nothing Then
                        Exit Do
                    Else
                        errStr = clsCard.Name(clsCard.CardNo.Potion) & "を持っていません"
                    End If
                Else
                    SendSound(clsSound.SoundType.Cancel, -1)
                    Exit Do
                End If
            Loop
        End If
        If isReveal = 0 Then
            SendRevealAnime(useIndex, clsCard.CardNo.Potion)
            _player(useIndex)(clsPlayerData.TokenType.Mill) += 2
        Else
            _player(useIndex)(clsPlayerData.TokenType.Mill) += 1
        End If

    Else
        viewCard.ChoiceString = "ｺｲﾝ"
        SendPlayCards(-1)
        ' For example, 3 Mill tokens add 3 coins and reset the count to 0.
        _CntCoinPlus += _player(useIndex)(clsPlayerData.TokenType.Mill)
        _player(useIndex)(clsPlayerData.TokenType.Mill) = 0
    End If

    .SendPlayerInfo(-1)

            End Select

            ' After any action branch, game info is resent so the counters changed above reach
            ' every client.
            SendGameInfo(-1)

        '****************************************************************************************
        ' 財宝
        '****************************************************************************************
        Case clsCard.ActionType.Treasure
            Select Case playingCard.No

            ' No Fantasy treasure has an effect here; only the game info is resent.
            Case Else

            End Select
            SendGameInfo(-1)

        '****************************************************************************************
        ' アタックもしくはリアクションを受けた
        '****************************************************************************************
        Case clsCard.ActionType.Attacked
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_MageTower
                ' The reaction card leaves the hand for the discard pile, and the guard is set on
                ' both viewCard and the player before one card is drawn.
                .RemoveHands(playingCard)
                DiscardCard(useIndex, playingCard, True)
                viewCard.IsGuard(useIndex) = True
                .IsGuard = True
                .SendPlayerInfo(-1)
                .DrawToHands(1)

            Case clsCard.CardNo.Fantasy_Sentry
                ' Unlike the tower, this card stays in hand; it is only revealed and sets the
                ' guard.
                SendRevealAnime(useIndex, playingCard.No)
                viewCard.IsGuard(useIndex) = True
                .IsGuard = True
                .SendPlayerInfo(-1)

            Case clsCard.CardNo.Fantasy_Trap
                ' This reaction sets no guard; the card is moved aside, and its reward comes from
                ' the FromAside branch.
                SendRevealAnime(useIndex, playingCard.No)
                .RemoveHands(playingCard)
                .AddAside(playingCard.No, False)

            End Select

        '****************************************************************************************
        ' 別場所に移動したカード(APやNAをもらった時)
        '****************************************************************************************
        Case clsCard.ActionType.FromAside
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_Trap
                ' A card coming back from aside gives one VP token and draws one card.
                _player(useIndex)(clsPlayerData.TokenType.Victory) += 1
                .DrawToHands(1)

            End Select

        '****************************************************************************************
        ' ゲーム終了時得点になるカード
        '****************************************************************************************
        Case clsCard.ActionType.GameEnd
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_EnchantedArtifact
                ' A flat 2 points at game end.
                .Victory += 2

            Case clsCard.CardNo.Fantasy_EnchantedForest
                ' Integer division gives 2 points per full set of 5 matching cards; for example,
                ' 12 matches give 12 \ 5 = 2 sets, so 4 points, and 4 matches give none.
                .Victory += (.Decks.FindAll(AddressOf IsVictoryCostUpTo5).Count \ 5) * 2

            ' Listed with no code, so these cards add no end-game points.
            Case clsCard.CardNo.Fantasy_Fairy, clsCard.CardNo.Fantasy_ForestVillage

            Case clsCard.CardNo.Fantasy_MageTower
                ' Scores 2 VP plus 1 per card matched by IsPotionCard. For
                ' example, 3 matches give 5 VP.
                .Victory += 2 + .Decks.FindAll(AddressOf IsPotionCard).Count

            End Select

        '****************************************************************************************
        ' 手札以外の場所に移動する部分
        '****************************************************************************************
        Case clsCard.ActionType.ShufflePrev
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_Castle
                ' Before a shuffle the card is removed from play, marked IsNotExist and shown
                ' going to the discard, and a new card built from No_Exact is added to Decks.
                RemovePlayedCard(useIndex, playingCard)
                playingCard.IsNotExist = True
                SendPlayCards(-1)
                SendDiscardAnime(useIndex, clsCard.CardNo.Fantasy_Castle)

                .Decks.Add(New clsCard(playingCard.No_Exact))

            Case clsCard.CardNo.Fantasy_ForestVillage
                RemovePlayedCard(useIndex, playingCard)
                SendDiscardAnime(useIndex, clsCard.CardNo.Fantasy_ForestVillage)
                playingCard.IsNotExist = True
                SendPlayCards(-1)

                ' The same move as Castle, but here the discard animation is sent before the card
                ' is marked IsNotExist.
                .Decks.Add(New clsCard(playingCard.No_Exact))

            Case clsCard.CardNo.Fantasy_EnchantedArtifact, clsCard.CardNo.Fantasy_EnchantedForest, clsCard.CardNo.Fantasy_Fairy

            End Select

        '****************************************************************************************
        ' ターン開始時に発動する部分・場にある時に修了し効果を発揮する
        '****************************************************************************************
        Case clsCard.ActionType.TurnStartInPlay
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_Castle
                ' While this card is in play at turn start, the player's next draw grows by one;
                ' the forest village adds one to the next action count instead.
                .NextDraw += 1

            Case clsCard.CardNo.Fantasy_ForestVillage
                .NextAction += 1

            Case clsCard.CardNo.Fantasy_EnchantedArtifact, clsCard.CardNo.Fantasy_EnchantedForest, clsCard.CardNo.Fantasy_Fairy

            End Select

        '****************************************************************************************
        ' 手札にある時、アクションが発動している場合こっちを発動するやつ
        '****************************************************************************************
        Case clsCard.ActionType.UseActionAnotherInHand
            Select Case playingCard.No
            Case clsCard.CardNo.Fantasy_Sentry
                ' IsReaction marks the player in the list while they decide, and is cleared after
                ' the choice.
                .IsReaction = True
                SendPlayerList(-1)
                ' The turn sound goes to the reacting player only on the first call; firstCall is
                ' then cleared for the caller.
                If firstCall Then SendSound(clsSound.SoundType.Turn, CInt(.ClientHandleSelect))
                firstCall = False

                Dim sel As Integer = 0
                SendDataChoice(playingCard, _
                    clsCard.Name(clsCard.CardNo.Fantasy_Sentry) & "を捨て札にしますか？", _
                    useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Fantasy_Sentry) & "を...", _
                    "捨てる", "捨てない")
                Do
                Loop Until _return.GetReturn(sel, 0)
                SendSound(clsSound.SoundType.Cancel, -1)

                ' Reply 0 discards this card from hand and draws 3; any other reply keeps it in
                ' hand.
                If sel = 0 Then
                    .RemoveHands(playingCard)
                    DiscardCard(useIndex, playingCard, True)

                    .DrawToHands(3)
                End If

                .IsReaction = False
                SendPlayerList(-1)

            End Select
        End Select
        End With
    End Sub

End Class
