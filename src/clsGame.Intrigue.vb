' Resolves the effects of one group of cards for the game. PlayCardIntrigue branches first on how
' the card is used: played as an action, played as a treasure, revealed when attacked, or scored
' at game end. It then branches on the card number. Effects change the shared turn counters
' _CntAction, _CntBuy and _CntCoinPlus or the per-player data in _player, and they move cards with
' DiscardCard, TrashCard, GainCard and PutDeckTopCard. When a player must decide, the method sends
' a SendDataChoice or SendDataSelect prompt to that player's client and then waits on
' _return.GetReturn before acting on the answer. Attacks walk the other players returned by
' GetAnotherIndex, skip any for which viewCard.IsGuard is true, and set IsAttacked or IsReaction
' on the current target around SendPlayerList calls.
Partial Public Class clsGame
    ''' <summary>
    ''' useIndex is the acting player's index into _player. viewCard is the card whose ChoiceString
    ''' records the chosen effect for display and whose IsGuard decides which opponents an attack
    ''' skips. The answer read from _return is usually an index into the prompted player's Hands, or
    ''' -1 when the prompt's extra button was pressed.
    ''' </summary>
    Private Sub PlayCardIntrigue(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard)
        Dim PlayerInf As clsPlayerData = _player(useIndex)
        ' errStr is used only by the Baron prompt loop. It stays empty until the player asks to
        ' discard an Estate they do not hold, and it is then shown on the next prompt.
        Dim errStr As String = String.Empty
        Select Case type
            Case clsCard.ActionType.Action
                Select Case playingCard.No
                    Case clsCard.CardNo.Baron
                        '男爵_Intrigue
                        _CntBuy += 1
                        SendGameInfo()
                        Dim item As clsCard = PlayerInf.Hands.Find(AddressOf IsEstate)
                        ' SendRevealSetting may settle the choice without asking. A non-negative
                        ' result skips the prompt and is used as the answer directly: 0 discards
                        ' the Estate, and any other value gains one. A negative result means the
                        ' player must be asked.
                        Dim ret As Integer = SendRevealSetting(useIndex, clsCard.CardNo.Baron, clsCard.CardNo.Estate, item)
                        If ret < 0 Then
                            Do
                                SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Estate) & "を捨て札にしますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.Estate) & "を...", New String() {"捨てる", "捨てない"})
                                SendErrPrompt(errStr, useIndex)
                                ' Spins until GetReturn reports an answer from the client, then
                                ' the choice is read from ret. Every empty Do/Loop Until below
                                ' waits the same way and blocks this method meanwhile.
                                Do
                                Loop Until _return.GetReturn(ret, 0)
                                ' Choosing to discard with no Estate in hand does not end the
                                ' loop. It sets errStr and asks again, so the loop exits only with
                                ' a real Estate to discard (ret = 0) or with the decline answer.
                                If ret = 0 Then
                                    If item IsNot Nothing Then
                                        Exit Do
                                    Else
                                        errStr = clsCard.Name(clsCard.CardNo.Estate) & "を持っていません"
                                    End If
                                Else
                                    SendSound(clsSound.SoundType.Cancel)
                                    Exit Do
                                End If
                            Loop While True
                        End If
                        ' ret = 0 is only reached with item set, either from the loop above or
                        ' from SendRevealSetting.
                        If ret = 0 Then
                            PlayerInf.RemoveHands(item)
                            DiscardCard(useIndex, item)
                            _CntCoinPlus += 4
                            viewCard.ChoiceString = "４コイン"
                        Else
                            GainCard(useIndex, clsCard.CardNo.Estate)
                            viewCard.ChoiceString = clsCard.Name(clsCard.CardNo.Estate) & "獲得"
                        End If
                        SendPlayCards()
                    Case clsCard.CardNo.Bridge
                        '橋_Intrigue
                        _CntBuy += 1
                        _CntCoinPlus += 1
                        clsCard.SetDecreaseCost(1, 0, clsCard.CardType.System, TurnPhase.EndGame)
                    Case clsCard.CardNo.Conspirator
                        '陰謀家_Intrigue
                        _CntCoinPlus += 2
                        If PlayerInf.UseActionCnt > 2 Then
                            PlayerInf.DrawToHands(1)
                            _CntAction += 1
                        End If
                    Case clsCard.CardNo.Coppersmith
                        '銅細工師_Intrigue
                        _coppersmithCount += 1
                    Case clsCard.CardNo.Courtyard
                        '中庭_Intrigue
                        PlayerInf.DrawToHands(3)
                        If PlayerInf.Hands.Count > 0 Then
                            Dim ret As Integer
                            SendDataSelect(playingCard, "山札の上に置くカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            Dim selCard As clsCard = PlayerInf.Hands(ret)
                            PlayerInf.RemoveHands(selCard)
                            PutDeckTopCard(useIndex, selCard)
                        End If
                    Case clsCard.CardNo.GreatHall
                        '大広間_Intrigue
                        PlayerInf.DrawToHands(1)
                        _CntAction += 1
                    Case clsCard.CardNo.Ironworks
                        '鋳物師_Intrigue
                        If IsCanGainCost(4, 0, clsCard.CardType.System, clsCard.CardType.System, False) Then
                            Dim gainNo As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", 4, 0, clsCard.CardType.System, clsCard.CardType.System, False, False, False)
                            If GainCard(useIndex, gainNo) Then
                                If clsCard.IsType(gainNo, clsCard.CardType.Action) Then _CntAction += 1
                                If clsCard.IsType(gainNo, clsCard.CardType.Treasure) Then _CntCoinPlus += 1
                                If clsCard.IsType(gainNo, clsCard.CardType.Victory) Then PlayerInf.DrawToHands(1)
                            End If
                        End If
                    Case clsCard.CardNo.Masquerade
                        '仮面舞踏会
                        PlayerInf.DrawToHands(2)
                        Dim otherSelCard(_player.Count - 1) As clsCard
                        If PlayerInf.Hands.Count > 0 Then
                            Dim sel As Integer
                            SendDataSelect(playingCard, "左隣のプレイヤーに渡すカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(sel, 0)
                            SendSound(clsSound.SoundType.Cancel)
                            otherSelCard(useIndex) = PlayerInf.Hands(sel)
                            PlayerInf.RemoveHands(otherSelCard(useIndex))
                        End If
                        ' Opponents choose one at a time in GetAnotherIndex order. IsReaction
                        ' marks whose turn it is to choose in the player list.
                        Dim ids() As Integer = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To ids.Count - 1
                            Dim otherPInf As clsGame.clsPlayerData = _player(ids(i))
                            otherPInf.IsReaction = True
                            SendPlayerList()
                            If otherPInf.Hands.Count > 0 Then
                                Dim sel As Integer
                                SendSound(clsSound.SoundType.Turn, otherPInf.ClientHandleSelect)
                                SendDataSelect(playingCard, "左隣のプレイヤーに渡すカードを選択してください", "", SelectPlace.Hands, ids(i), False, False, "")
                                Do
                                Loop Until _return.GetReturn(sel, 0)
                                SendSound(clsSound.SoundType.Cancel)
                                otherSelCard(ids(i)) = otherPInf.Hands(sel)
                                otherPInf.RemoveHands(otherSelCard(ids(i)))
                            End If
                            otherPInf.IsReaction = False
                            otherPInf = Nothing
                        Next i
                        ids = Nothing
                        SendPlayerList()
                        ' Player i receives the card picked by player i-1, and player 0 receives
                        ' the last player's card. With three players, 0 passes to 1, 1 passes to
                        ' 2, and 2 passes to 0. A player who had no cards passes nothing.
                        For i As Integer = 0 To _player.Count - 1
                            Dim otherCard As clsCard
                            If i = 0 Then
                                otherCard = otherSelCard(otherSelCard.Count - 1)
                            Else
                                otherCard = otherSelCard(i - 1)
                            End If
                            If otherCard IsNot Nothing Then _player(i).AddHands(otherCard)
                        Next i
                        SendSound(clsSound.SoundType.Draw)
                        ' After the exchange, only the acting player may trash one card. The
                        ' answer -1 comes from the "don't trash" button.
                        If PlayerInf.Hands.Count > 0 Then
                            Dim sel As Integer
                            SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(sel, 0)
                            If sel = -1 Then
                                SendSound(clsSound.SoundType.Cancel)
                            Else
                                Dim selCard As clsCard = PlayerInf.Hands(sel)
                                PlayerInf.RemoveHands(selCard)
                                TrashCard(useIndex, selCard)
                            End If
                        End If
                    Case clsCard.CardNo.MiningVillage
                        '鉱山村_Intrigue
                        _CntAction += 2
                        PlayerInf.DrawToHands(1)
                        Dim playIndex As Integer = PlayerInf.Plays.IndexOf(playingCard)
                        If playIndex >= 0 Then
                            SendGameInfo()
                            Dim ret As Integer
                            SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.MiningVillage) & "を廃棄しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.MiningVillage) & "を...", New String() {"廃棄する", "廃棄しない"})
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            If ret = 0 Then
                                ' The card is removed from Plays by its position before it is
                                ' trashed, and IsTrash is set so the play area shown by
                                ' SendPlayCards no longer treats it as in play.
                                PlayerInf.Plays.RemoveAt(playIndex)
                                TrashCard(useIndex, playingCard)
                                playingCard.IsTrash = True
                                SendPlayCards()
                                _CntCoinPlus += 2
                                viewCard.ChoiceString = "２コイン"
                                SendPlayCards()
                            Else
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                        End If
                    Case clsCard.CardNo.Minion
                        '相棒_Intrigue
                        _CntAction += 1
                        SendGameInfo()
                        Dim ret As Integer
                        SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {"＋２コイン", "４枚ドロー"})
                        Do
                        Loop Until _return.GetReturn(ret, 0)
                        If ret = 0 Then
                            SendSound(clsSound.SoundType.Coin)
                            _CntCoinPlus += 2
                            viewCard.ChoiceString = "２コイン"
                        Else
                            SendSound(clsSound.SoundType.Draw)
                            viewCard.ChoiceString = "手札入替"
                            ' The hand is copied first because DiscardCard is called while Hands
                            ' is emptied. Passing False to DiscardCard is done for every card, and
                            ' SendHandCards sends the now-empty hand before the 4 new cards are
                            ' drawn.
                            Dim nowHand As New List(Of clsCard)
                            nowHand.AddRange(PlayerInf.Hands)
                            PlayerInf.Hands.Clear()
                            For Each c As clsCard In nowHand
                                DiscardCard(useIndex, c, False)
                            Next
                            nowHand.Clear()
                            PlayerInf.SendHandCards()
                            PlayerInf.DrawToHands(4)

                            '他の全員のプレイヤーで手札が5枚以上の時に全て捨てて4枚引く
                            Dim otherID() As Integer = GetAnotherIndex(useIndex)
                            For i As Integer = 0 To otherID.Count - 1
                                If viewCard.IsGuard(otherID(i)) Then Continue For
                                Dim otherPinf As clsGame.clsPlayerData = _player(otherID(i))
                                ' Only opponents holding 5 or more cards are hit, so a 4-card hand
                                ' is left alone. nowHand is reused as the temporary copy for each
                                ' opponent.
                                If otherPinf.Hands.Count >= 5 Then
                                    nowHand.Clear()
                                    nowHand.AddRange(otherPinf.Hands)
                                    otherPinf.Hands.Clear()
                                    For Each c As clsCard In nowHand
                                        DiscardCard(otherID(i), c, False)
                                    Next
                                    nowHand.Clear()
                                    otherPinf.SendHandCards()
                                    otherPinf.DrawToHands(4)
                                End If
                                otherPinf = Nothing
                            Next
                            otherID = Nothing
                        End If
                        SendPlayCards()
                    Case clsCard.CardNo.Nobles
                        '貴族_Intrigue
                        Dim ret As Integer
                        SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {"＋３ドロー", "＋２アクション"})
                        Do
                        Loop Until _return.GetReturn(ret, 0)
                        SendSound(clsSound.SoundType.Cancel)
                        If ret = 0 Then
                            PlayerInf.DrawToHands(3)
                            viewCard.ChoiceString = "３ドロー"
                        Else
                            _CntAction += 2
                            viewCard.ChoiceString = "2ｱｸｼｮﾝ"
                        End If
                        SendPlayCards()
                    Case clsCard.CardNo.Pawn
                        '従者_Intrigue
                        Dim ret As List(Of Integer)
                        SendDataChoice(playingCard, "効果を２つ選択してください", useIndex, useIndex, 2, "２つ選ぶ", New String() {"＋１ドロー", "＋１アクション", "＋１購入", "＋１コイン"})
                        Do
                        Loop Until _return.GetReturn(ret, 0)
                        SendSound(clsSound.SoundType.Cancel)
                        ' Each chosen bonus label is followed by a line break. Picks {0, 3} give
                        ' "１ドロー", a break, "１コイン", and a break.
                        Dim viewStr As String = String.Empty
                        For i As Integer = 0 To ret.Count - 1
                            Select Case ret(i)
                                Case 0
                                    PlayerInf.DrawToHands(1)
                                    viewStr &= "１ドロー"
                                Case 1
                                    _CntAction += 1
                                    viewStr &= "1ｱｸｼｮﾝ"
                                Case 2
                                    _CntBuy += 1
                                    viewStr &= "１購入"
                                Case 3
                                    _CntCoinPlus += 1
                                    viewStr &= "１コイン"
                            End Select
                            viewStr &= vbCrLf
                        Next
                        viewCard.ChoiceString = viewStr
                        SendPlayCards()
                        ret.Clear()
                    Case clsCard.CardNo.Saboteur
                        '妨害工作員
                        Dim ids() As Integer = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To ids.Count - 1
                            If viewCard.IsGuard(ids(i)) Then Continue For
                            Dim otherPInf As clsGame.clsPlayerData = _player(ids(i))
                            otherPInf.IsAttacked = True
                            SendPlayerList()
                            Dim draw As New List(Of clsCard)
                            Dim discard As New List(Of clsCard)
                            ' isFirstReveal makes the turn sound play only on the first revealed card
                            ' for this opponent.
                            Dim isFirstReveal As Boolean = True
                            Do
                                ' An empty draw means the deck and whatever Draw refills it from
                                ' are exhausted. The loop then ends with nothing trashed.
                                draw = otherPInf.Draw(1)
                                If draw.Count = 0 Then Exit Do
                                If isFirstReveal Then SendSound(clsSound.SoundType.Turn, otherPInf.ClientHandleSelect)
                                isFirstReveal = False
                                clsMakeSelectorStr.Init(1, ids(i), otherPInf.Name & " のカード", , , False)
                                clsMakeSelectorStr.AddCard(draw(0).No, "OK")
                                SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.Saboteur) & "により あなたの山札を公開しています", "", ids(i), clsMakeSelectorStr.GetStr, vbTab)
                                Dim ret As Integer
                                Do
                                Loop Until _return.GetReturn(ret, 0)
                                ' Cards costing under 3 are set aside in discard and only
                                ' discarded after the search, so they cannot be drawn again during
                                ' this loop.
                                If draw(0).Coin < 3 Then
                                    SendSound(clsSound.SoundType.Cancel)
                                    discard.Add(draw(0))
                                    draw.Clear()
                                    Continue Do
                                End If
                                '廃棄
                                TrashCard(ids(i), draw(0))
                                If IsCanGainCost(draw(0).Coin - 2, draw(0).Potion, clsCard.CardType.System, clsCard.CardType.System, False) Then
                                    SendSound(clsSound.SoundType.Turn, otherPInf.ClientHandleSelect)
                                    Dim gainNo As clsCard.CardNo = WaitSupplySelect(playingCard, ids(i), vbTab, "獲得しない", draw(0).Coin - 2, draw(0).Potion, clsCard.CardType.System, clsCard.CardType.System, False, False, True)
                                    If gainNo <> clsCard.CardNo.None Then
                                        GainCard(ids(i), gainNo)
                                    Else
                                        SendSound(clsSound.SoundType.Cancel)
                                    End If
                                End If
                                ' Only one card is ever trashed per opponent. Exit Do leaves the
                                ' search after the first hit.
                                Exit Do
                            Loop While True
                            For Each c As clsCard In discard
                                DiscardCard(ids(i), c, False)
                            Next
                            draw.Clear()
                            discard.Clear()
                            otherPInf.IsAttacked = False
                            otherPInf = Nothing
                        Next
                        ids = Nothing
                        SendPlayerList()
                    Case clsCard.CardNo.Scout
                        '斥候
                        _CntAction += 1
                        SendGameInfo()
                        Dim revealCards As List(Of clsCard) = PlayerInf.Draw(4, True)
                        If revealCards.Count > 0 Then
                            clsMakeSelectorStr.Init(4, useIndex, "公開したカード", "OK")
                            For Each c As clsCard In revealCards
                                clsMakeSelectorStr.AddCard(c.No)
                            Next
                            SendDataSelect(playingCard, "山札" & revealCards.Count.ToString & "枚を公開しました", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Dim ret As Integer
                            Do
                            Loop Until _return.GetReturn(ret, 0)

                            Dim victoryCards As New List(Of clsCard)
                            ' Each pass rebuilds the selector from revealCards. A Nothing slot is
                            ' a card already handled, and it shows as CardNo.None. Victory cards
                            ' go to hand on the first pass and their slots are cleared, so later
                            ' passes only list the cards still waiting to go back.
                            Do
                                '勝利点カードではないカード枚数調べる
                                Dim otherCount As Integer = 0
                                clsMakeSelectorStr.Init(4, useIndex, "公開した勝利点以外のカードを山札に戻してください", "自動")
                                For i As Integer = 0 To revealCards.Count - 1
                                    If revealCards(i) Is Nothing Then
                                        clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
                                    ElseIf revealCards(i).IsType(clsCard.CardType.Victory) Then
                                        clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
                                        victoryCards.Add(revealCards(i))
                                        revealCards(i) = Nothing
                                    Else
                                        otherCount += 1
                                        clsMakeSelectorStr.AddCard(revealCards(i).No, "戻す")
                                    End If
                                Next
                                '勝利点は手札に
                                If victoryCards.Count > 0 Then
                                    PlayerInf.AddHands(victoryCards)
                                    victoryCards.Clear()
                                End If
                                If otherCount <= 0 Then Exit Do
                                '操作
                                SendDataSelect(playingCard, "公開した勝利点以外のカードを山札に戻してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
                                Do
                                Loop Until _return.GetReturn(ret, 0)
                                ' A negative answer comes from the "自動" button. It puts back every
                                ' remaining card in list order and ends the loop.
                                If ret < 0 Then
                                    '左のカードから返す
                                    For Each c As clsCard In revealCards
                                        If c Is Nothing Then Continue For
                                        PutDeckTopCard(useIndex, c)
                                    Next
                                    Exit Do
                                Else
                                    '選択したカードを返す
                                    ret \= 2
                                    PutDeckTopCard(useIndex, revealCards(ret))
                                    revealCards(ret) = Nothing
                                End If
                            Loop
                            victoryCards.Clear()
                            PlayerInf.SendPlayerInfo()
                            revealCards.Clear()
                        End If
                    Case clsCard.CardNo.SecretChamber
                        '秘密の部屋_Intrigue
                        Dim discards As New List(Of clsCard)
                        Do
                            If PlayerInf.Hands.Count = 0 Then Exit Do
                            Dim ret As Integer
                            SendDataSelect(playingCard, "捨て札にするカードを選択してください", "終了", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            If ret = -1 Then
                                SendSound(clsSound.SoundType.Cancel)
                                Exit Do
                            Else
                                Dim selCard As clsCard = PlayerInf.Hands(ret)
                                PlayerInf.RemoveHands(selCard)
                                discards.Add(selCard)
                                ' Only the discard animation is sent during selection. The cards
                                ' reach the discard pile through DiscardCard after the loop ends.
                                SendDiscardAnime(useIndex, selCard.No)
                            End If
                        Loop
                        For Each c As clsCard In discards
                            DiscardCard(useIndex, c, False)
                        Next
                        _CntCoinPlus += discards.Count
                    Case clsCard.CardNo.ShantyTown
                        '掘っ立て小屋_Intrigue
                        _CntAction += 2
                        PlayerInf.SendHandReveal()
                        If PlayerInf.Hands.Exists(Function(m) m.IsType(clsCard.CardType.Action)) = False Then
                            SendSound(clsSound.SoundType.Draw)
                            PlayerInf.DrawToHands(2)
                        End If
                    Case clsCard.CardNo.Steward
                        '執事_Intrigue
                        Dim ret As Integer
                        SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", New String() {"＋２ドロー", "＋２コイン", "２枚廃棄"})
                        Do
                        Loop Until _return.GetReturn(ret, 0)
                        SendSound(clsSound.SoundType.Cancel)
                        Select Case ret
                            Case 0
                                PlayerInf.DrawToHands(2)
                                viewCard.ChoiceString = "２ドロー"
                            Case 1
                                _CntCoinPlus += 2
                                viewCard.ChoiceString = "２コイン"
                            Case 2
                                viewCard.ChoiceString = "２廃棄"
                                SendPlayCards()
                                Dim trashedCards As New List(Of clsCard)
                                Dim cnt As Integer = 0
                                ' The trash loop ends after two trashes or when the hand is empty.
                                ' A -1 answer is ignored and the player is asked again, so with
                                ' two or more cards exactly two are trashed.
                                Do Until PlayerInf.Hands.Count = 0 Or cnt >= 2
                                    SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (2 - cnt).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False, "")
                                    Do
                                    Loop Until _return.GetReturn(ret, 0)
                                    If ret <> -1 Then
                                        Dim trash As clsCard = PlayerInf.Hands(ret)
                                        PlayerInf.RemoveHands(trash)
                                        ' Each trashed card goes through TrashCard twice: once as
                                        ' it is picked, with the third argument True, and again
                                        ' after the loop, with the fourth argument True. Trading
                                        ' Post follows the same two-step pattern.
                                        TrashCard(useIndex, trash, True)
                                        trashedCards.Add(trash)
                                        cnt += 1
                                    End If
                                Loop
                                For Each c As clsCard In trashedCards
                                    TrashCard(useIndex, c, , True)
                                Next
                                trashedCards.Clear()
                        End Select
                        SendPlayCards()
                    Case clsCard.CardNo.Swindler
                        '詐欺師_Intrigue
                        _CntCoinPlus += 2
                        SendGameInfo()
                        Dim ids() As Integer = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To ids.Count - 1
                            If viewCard.IsGuard(ids(i)) Then Continue For
                            Dim otherPinf As clsGame.clsPlayerData = _player(ids(i))
                            Dim topCards As List(Of clsCard) = otherPinf.Draw(1)
                            ' If the opponent has no card to draw, they are neither marked as
                            ' attacked nor prompted.
                            If topCards.Count > 0 Then
                                otherPinf.IsAttacked = True
                                SendPlayerList()
                                SendSound(clsSound.SoundType.Turn, otherPinf.ClientHandleSelect)
                                TrashCard(ids(i), topCards(0))
                                clsMakeSelectorStr.Init(1, ids(i), otherPinf.Name & " の廃棄したカード", , , False)
                                clsMakeSelectorStr.AddCard(topCards(0).No, "OK")
                                SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.Swindler) & "により あなたの山札の一番上のカードを廃棄しました", "", ids(i), clsMakeSelectorStr.GetStr, vbTab)
                                Dim ret As Integer
                                Do
                                Loop Until _return.GetReturn(ret, 0)
                                SendSound(clsSound.SoundType.Cancel)
                                ' The last argument True matches the calls in Upgrade, where the
                                ' gain cost is also taken from a trashed card. The prompt text
                                ' shows the coin cost and adds the potion cost only when it is
                                ' above 0.
                                If IsCanGainCost(topCards(0).Coin, topCards(0).Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                    Dim gainNo As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, _
                                                                              "コストが" & topCards(0).Coin.ToString & If(topCards(0).Potion <= 0, "", "（Ｐ：" & topCards(0).Potion.ToString & "）") & "の獲得させるカードを選択してください", , _
                                                                              topCards(0).Coin, topCards(0).Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                    GainCard(ids(i), gainNo)
                                End If
                            End If
                            otherPinf.IsAttacked = False
                            otherPinf = Nothing
                        Next
                        ids = Nothing
                        SendPlayerList()
                    Case clsCard.CardNo.Torturer
                        '拷問人_Intrigue
                        PlayerInf.DrawToHands(3)
                        Dim ids() As Integer = GetAnotherIndex(useIndex)
                        For i As Integer = 0 To ids.Count - 1
                            If viewCard.IsGuard(ids(i)) Then Continue For
                            Dim otherPinf As clsGame.clsPlayerData = _player(ids(i))
                            otherPinf.IsAttacked = True
                            SendPlayerList()
                            SendSound(clsSound.SoundType.Turn, otherPinf.ClientHandleSelect)
                            Dim ret As Integer
                            SendDataChoice(playingCard, "効果を選択してください", ids(i), ids(i), 1, "１つ選べ", New String() {"２枚捨てる", "呪い獲得"})
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            SendSound(clsSound.SoundType.Cancel)
                            If ret = 0 Then
                                Dim otherDiscards As New List(Of clsCard)
                                Do
                                    ' The victim discards until two are chosen or the hand runs
                                    ' out. This prompt passes True as its sixth argument, unlike
                                    ' the other hand prompts here, and the answer is always used
                                    ' as a hand index.
                                    If otherPinf.Hands.Count = 0 OrElse otherDiscards.Count >= 2 Then Exit Do
                                    SendDataSelect(playingCard, "捨て札にするカードを選択してください （あと" & (2 - otherDiscards.Count).ToString & "枚）", "", SelectPlace.Hands, ids(i), False, True, "")
                                    Do
                                    Loop Until _return.GetReturn(ret, 0)
                                    Dim selCard As clsCard = otherPinf.Hands(ret)
                                    otherPinf.RemoveHands(selCard)
                                    otherDiscards.Add(selCard)
                                    SendDiscardAnime(ids(i), selCard.No)
                                Loop
                                For Each c As clsCard In otherDiscards
                                    DiscardCard(ids(i), c, False)
                                Next
                                otherDiscards.Clear()
                            Else
                                ' The Curse goes straight to the hand (GainPosition.Hand), not to
                                ' the discard pile.
                                GainCard(ids(i), clsCard.CardNo.Curse, GainPosition.Hand)
                            End If
                            otherPinf.IsAttacked = False
                            otherPinf = Nothing
                        Next
                        ids = Nothing
                        SendPlayerList()
                    Case clsCard.CardNo.TradingPost
                        '交易所_Intrigue
                        Dim trashedCards As New List(Of clsCard)
                        Dim cnt As Integer = 0
                        Do Until PlayerInf.Hands.Count = 0 OrElse cnt >= 2
                            Dim ret As Integer
                            SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (2 - cnt).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            If ret <> -1 Then
                                Dim trash As clsCard = PlayerInf.Hands(ret)
                                PlayerInf.RemoveHands(trash)
                                TrashCard(useIndex, trash, True)
                                trashedCards.Add(trash)
                                cnt += 1
                            End If
                        Loop
                        For Each c As clsCard In trashedCards
                            TrashCard(useIndex, c, , True)
                        Next
                        trashedCards.Clear()
                        If cnt >= 2 Then GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Hand)
                    Case clsCard.CardNo.Tribute
                        '貢物_Intrigue
                        Dim nextIndex As Integer = GetNextIndex(useIndex)
                        Dim revealCards As List(Of clsCard) = _player(nextIndex).Draw(2, True)
                        If revealCards.Count > 0 Then
                            clsMakeSelectorStr.Init(2, nextIndex, _player(nextIndex).Name & " の捨てたカード", "OK")
                            For Each c As clsCard In revealCards
                                clsMakeSelectorStr.AddCard(c.No)
                            Next
                            _player(nextIndex).IsReaction = True
                            SendPlayerList()
                            SendSound(clsSound.SoundType.Turn, _player(nextIndex).ClientHandleSelect)
                            SendDataSelect(playingCard, clsCard.Name(clsCard.CardNo.Tribute) & "により あなたのの山札２枚が捨て札にされました", "", nextIndex, clsMakeSelectorStr.GetStr, vbTab)
                            Dim ret As Integer
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            For Each c As clsCard In revealCards
                                DiscardCard(nextIndex, c, False)
                            Next
                            SendSound(clsSound.SoundType.Cancel)
                            _player(nextIndex).IsReaction = False
                            SendPlayerList()

                            ' usedNo skips a card identical to the one before it, so two Coppers
                            ' give +2 coins once. With at most two cards, comparing with the
                            ' previous card is enough. Each type on a card adds its own bonus: an
                            ' Action–Treasure card gives both +2 actions and +2 coins.
                            Dim usedNo As clsCard.CardNo = clsCard.CardNo.None
                            For Each c As clsCard In revealCards
                                If c.No = usedNo Then Continue For
                                If c.IsType(clsCard.CardType.Action) Then _CntAction += 2
                                If c.IsType(clsCard.CardType.Treasure) Then _CntCoinPlus += 2
                                If c.IsType(clsCard.CardType.Victory) Then PlayerInf.DrawToHands(2)
                                usedNo = c.No
                            Next
                        End If
                    Case clsCard.CardNo.Upgrade
                        '増築_Intrigue
                        PlayerInf.DrawToHands(1)
                        _CntAction += 1
                        If PlayerInf.Hands.Count > 0 Then
                            SendGameInfo()
                            Dim ret As Integer
                            SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex, False, False, "")
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            Dim selCard As clsCard = PlayerInf.Hands(ret)
                            PlayerInf.RemoveHands(selCard)
                            TrashCard(useIndex, selCard)
                            If IsCanGainCost(selCard.Coin + 1, selCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True) Then
                                Dim gainNo As clsCard.CardNo = WaitSupplySelect(playingCard, useIndex, vbTab, "", selCard.Coin + 1, selCard.Potion, clsCard.CardType.System, clsCard.CardType.System, True)
                                GainCard(useIndex, gainNo)
                            End If
                        End If
                    Case clsCard.CardNo.WishingWell
                        '願いの井戸_Intrigue
                        PlayerInf.DrawToHands(1)
                        _CntAction += 1
                        SendGameInfo()
                        Dim name As clsCard.CardNo = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex, "", , clsCard.CardType.System, clsCard.CardType.System)
                        Dim topCards As List(Of clsCard) = PlayerInf.Draw(1)
                        clsMakeSelectorStr.Init(2, useIndex, "予想ｶｰﾄﾞ   公開ｶｰﾄﾞ", "OK")
                        clsMakeSelectorStr.AddCard(name)
                        ' With an empty deck, the NoCard slot is shown beside the named card and
                        ' nothing moves afterwards.
                        clsMakeSelectorStr.AddCard(If(topCards.Count = 0, clsCard.CardNo.NoCard, topCards(0).No))
                        SendDataSelect(playingCard, "山札の一番上を公開しました", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)

                        Dim ret As Integer
                        Do
                        Loop Until _return.GetReturn(ret, 0)

                        If topCards.Count > 0 Then
                            If topCards(0).No = name Then
                                PlayerInf.AddHands(topCards)
                                SendSound(clsSound.SoundType.Draw)
                            Else
                                PutDeckTopCard(useIndex, topCards(0))
                                SendSound(clsSound.SoundType.Cancel)
                            End If
                        End If
                End Select
                ' Every action branch ends with this SendGameInfo, so the counters changed above
                ' reach the clients.
                SendGameInfo()
            Case clsCard.ActionType.Treasure
                Select Case playingCard.No
                    Case clsCard.CardNo.Harem
                        'ハーレム_intrigue
                        _CntCoinPlus += 2
                End Select
                SendGameInfo()
            ' Attacked covers cards revealed in reaction to an attack. The owner is useIndex, not
            ' the attacker.
            Case clsCard.ActionType.Attacked
                Select Case playingCard.No
                    Case clsCard.CardNo.SecretChamber
                        '秘密の部屋
                        SendRevealAnime(useIndex, playingCard.No)
                        PlayerInf.DrawToHands(2)
                        Dim cnt As Integer = 0
                        Do Until PlayerInf.Hands.Count = 0 Or cnt >= 2
                            SendDataSelect(playingCard, "山札に戻すカードを選択してください （あと" & (2 - cnt).ToString & "枚）", "", SelectPlace.Hands, useIndex, False, False, "")
                            Dim ret As Integer
                            Do
                            Loop Until _return.GetReturn(ret, 0)
                            If ret <> -1 Then
                                Dim put As clsCard = PlayerInf.Hands(ret)
                                PlayerInf.RemoveHands(put)
                                PutDeckTopCard(useIndex, put)
                                cnt += 1
                            End If
                        Loop
                End Select
            ' GameEnd adds each card's victory points to PlayerInf.Victory.
            Case clsCard.ActionType.GameEnd
                Select Case playingCard.No
                    Case clsCard.CardNo.Duke
                        '公爵
                        PlayerInf.Victory += PlayerInf.Decks.FindAll(AddressOf IsDuchy).Count
                    Case clsCard.CardNo.GreatHall
                        '大広間_Intrigue
                        PlayerInf.Victory += 1
                    Case clsCard.CardNo.Harem
                        'ハーレム_intrigue
                        PlayerInf.Victory += 2
                    Case clsCard.CardNo.Nobles
                        '貴族_Intrigue
                        PlayerInf.Victory += 2
                End Select
        End Select
        PlayerInf = Nothing
    End Sub
End Class
