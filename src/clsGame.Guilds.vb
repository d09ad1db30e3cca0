' Resolves what each card in this part of clsGame does when played as an action, played as a
' treasure, bought, or while in play during a buy, branching first on the action type and then on
' the card number. Every prompt follows the same pattern: build the choices with
' clsMakeSelectorStr or a Send* call, then spin on _return.GetReturn until the client's answer
' arrives. After that, the reply is range-checked, and cards are moved with DiscardCard,
' TrashCard, PutDeckTopCard, GainCard or the player's hand methods. Counters such as _CntAction,
' _CntBuy and _CntCoinPlus, and the player's coin tokens, are changed in place and then pushed to
' the clients with SendGameInfo or SendPlayerInfo.
Partial Public Class clsGame

#Region "カードの効果 (機能)"
    Private Sub PlayCardGuilds(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard)
        ' These three constants are the button labels passed to clsMakeSelectorStr, for the
        ' selector's extra button, the per-card discard button and the per-card return-to-deck
        ' button.
        Const Kotonaru As String = ""
        Const Huduki As String = "捨てる"
        Const BackDeck As String = "戻す"

        Dim target As Integer
        ' Draws, tokens and hand changes for the acting player all go through this reference,
        ' which is released at the end of the method.
        Dim p As clsPlayerData = Me._player(useIndex)
        Dim otherPlayer As clsPlayerData
        Dim otherIndex() As Integer

        Select Case type
            Case clsCard.ActionType.Action
                Select Case playingCard.No
                    Case clsCard.CardNo.Advisor
                        '相談役　アクション＋１
                        '  山札から３枚公開し、次のプレイヤーが選んだ１枚を捨て札にし、残りを手札に加える

                        Me._CntAction += 1
                        SendGameInfo()

                        '３枚公開
                        Dim advisor As List(Of clsCard)
                        Dim card As clsCard
                        Dim s As Integer
                        ' Draw can return fewer than three cards when the deck and discards run
                        ' short, and nothing at all means the effect simply ends.
                        advisor = p.Draw(3)
                        If advisor.Count <= 0 Then
                            Exit Select
                        End If
                        ' The player after the acting one chooses the card to discard, so that
                        ' player, not the owner, is flagged, prompted and sent the turn sound.
                        target = Me.GetNextIndex(useIndex)

                        ' IsReaction stays True only while the other player is deciding;
                        ' SendPlayerList shows the change and is sent again once the flag is
                        ' cleared below.
                        Me._player(target).IsReaction = True
                        SendPlayerList()

                        SendSound(clsSound.SoundType.Turn, Me._player(target).ClientHandleSelect)
                        clsMakeSelectorStr.Init(3, target, p.Name & " の公開したカード", Kotonaru, "", False)
                        For Each card In advisor
                            clsMakeSelectorStr.AddCard(card.No, Huduki)
                        Next
                        SendDataSelect(playingCard, p.Name & " の公開した" & advisor.Count.ToString & "枚から捨て札にするカードを選択してください", "", target, clsMakeSelectorStr.GetStr(), vbTab)
                        ' Spins until the client answers; the thread does nothing else meanwhile,
                        ' so every prompt in this method blocks the game until it is answered.
                        Do While Not Me._return.GetReturn(s)
                        Loop
                        ' The selector reply is halved to get the card position, so a reply of 4
                        ' picks advisor(2), the third revealed card.
                        s = s \ 2
                        ' Any answer that does not map to a revealed card falls back to the first
                        ' one, so one card is always discarded.
                        If s < 0 OrElse s >= advisor.Count Then
                            s = 0
                        End If
                        ' The chosen card goes to the owner's discard pile, the card is removed
                        ' from the list, and whatever is left, one or two cards, goes into the
                        ' owner's hand.
                        Me.DiscardCard(useIndex, advisor(s), True)
                        advisor.RemoveAt(s)
                        p.AddHands(advisor)

                        Me._player(target).IsReaction = False
                        SendPlayerList()

                    Case clsCard.CardNo.Baker
                        '製パン職人　カード＋１、アクション＋１
                        '  コイントークンを１つ置く

                        Me._CntAction += 1
                        ' The indexer on clsPlayerData reads and writes the player's token counts
                        ' by TokenType.
                        p(clsPlayerData.TokenType.Coin) += 1
                        p.DrawToHands(1)
                        SendGameInfo()

                    Case clsCard.CardNo.Butcher
                        '肉屋
                        '  コイントークンを２つ置く
                        '  １枚廃棄でき、その場合そのカードのコスト＋支払ったコイントークン数までのカードを獲得する

                        p(clsPlayerData.TokenType.Coin) += 2
                        ' The two tokens are added and shown before any choice, so they can be
                        ' spent at once in the payment prompt below.
                        p.SendPlayerInfo()

                        ' With an empty hand there is nothing to trash, and the player keeps the
                        ' two tokens.
                        If Not p.Hands.Count > 0 Then
                            Exit Select
                        End If

                        '0枚の可能性もある
                        SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", clsGame.SelectPlace.Hands, useIndex, False, False)
                        Dim butcher As Integer
                        Dim butcherCard As clsCard
                        Do While Not Me._return.GetReturn(butcher)
                        Loop
                        ' A negative reply, from the do-not-trash button, or a position past the
                        ' hand ends the effect with no gain and no tokens spent.
                        If butcher < 0 OrElse butcher >= p.Hands.Count Then
                            SendSound(clsSound.SoundType.Cancel)
                            Exit Select
                        End If
                        butcherCard = p.Hands(butcher)
                        p.RemoveHands(butcherCard)
                        Me.TrashCard(useIndex, butcherCard)
                        '０枚の可能性もある
                        Dim butcherCoin As Integer
                        ' The count prompt offers 0 up to the current token total, which already
                        ' includes the two just placed.
                        SendDataCount(playingCard, "支払うコイントークン数を選択してください", useIndex, "廃棄したカード", butcherCard.No, "トークン： " & p(clsPlayerData.TokenType.Coin).ToString, "", " トークン支払う", 0, p(clsPlayerData.TokenType.Coin))
                        Do While Not Me._return.GetReturn(butcherCoin)
                        Loop
                        ' The reply is clamped to that same range, so no more tokens are spent
                        ' than the player holds.
                        If butcherCoin < 0 Then
                            butcherCoin = 0
                        ElseIf butcherCoin > p(clsPlayerData.TokenType.Coin) Then
                            butcherCoin = p(clsPlayerData.TokenType.Coin)
                        End If
                        SendSound(clsSound.SoundType.Coin)
                        viewCard.ChoiceString = "＋" & butcherCoin.ToString & "金"
                        SendPlayCards()
                        ' Example: trashing a card of Coin 4 while paying 2 of 3 tokens leaves 1
                        ' token and sets a gain limit of 6 coins with the trashed card's Potion
                        ' cost.
                        p(clsPlayerData.TokenType.Coin) -= butcherCoin
                        p.SendPlayerInfo()
                        ' The gain is offered only if some card within the limit can be gained;
                        ' otherwise the tokens are still spent.
                        If Me.IsCanGainCost(butcherCard.Coin + butcherCoin, butcherCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False) Then
                            '獲得する山札はサプライ必ず存在するので強制
                            Me.GainCard(useIndex, Me.WaitSupplySelect(playingCard, useIndex, vbTab, "", butcherCard.Coin + butcherCoin, butcherCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False, False, False))
                        End If

                    Case clsCard.CardNo.CandlestickMaker
                        '蝋燭職人　アクション＋１、購入＋１、コイントークンを１つ置く
                        Me._CntAction += 1
                        Me._CntBuy += 1
                        SendGameInfo()
                        p(clsPlayerData.TokenType.Coin) += 1
                        p.SendPlayerInfo()

                    Case clsCard.CardNo.Doctor
                        '医者
                        '  １種類のカードを指名する。山札からカードを３枚公開し、指名したカードを廃棄する。残りは山札に戻す

                        Dim doctorName As clsCard.CardNo
                        Dim reveal As List(Of clsCard)

                        ' The card is named before the deck is revealed, and the acting player is
                        ' both chooser and viewer.
                        doctorName = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex)

                        ' Fewer than three cards may come back; with none, nothing is named
                        ' against and the effect ends.
                        reveal = p.Draw(3)
                        If reveal.Count <= 0 Then
                            Exit Select
                        End If

                        Me.SendGameInfo()
                        Dim card As clsCard
                        clsMakeSelectorStr.Init(3, useIndex, clsCard.Name(doctorName) & "を指定　　" & p.Name & " の山札３枚のカード", "OK", "", False)
                        For Each card In reveal
                            clsMakeSelectorStr.AddCard(card.No, "")
                        Next
                        SendDataSelect(playingCard, reveal.Count.ToString & "枚のカードを公開しました", "", useIndex, clsMakeSelectorStr.GetStr(), vbTab)
                        Dim doctorOk As Integer
                        Do While Not Me._return.GetReturn(doctorOk)
                        Loop
                        SendSound(clsSound.SoundType.Cancel)
                        Dim doctorTrash As Integer
                        Dim doctorOther As Integer
                        Dim discard As New List(Of clsCard)
                        ' Matching cards are trashed first, and their slots are set to Nothing so
                        ' later passes treat them as gone.
                        For doctorTrash = 0 To reveal.Count - 1
                            If reveal(doctorTrash).No = doctorName Then
                                Call Me.TrashCard(useIndex, reveal(doctorTrash))
                                reveal(doctorTrash) = Nothing
                            End If
                        Next

                        ' Each pass returns one chosen card to the deck, so the player controls
                        ' the order the cards go back in, one per prompt.
                        Do While True  '戻す制限がないため
                            doctorTrash = 0
                            clsMakeSelectorStr.Init(3, useIndex, "公開した残りのカードを山札に戻してください", "自動", "", False)
                            For doctorOther = 0 To reveal.Count - 1
                                If reveal(doctorOther) Is Nothing Then
                                    '既に返している
                                    clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "")
                                ElseIf reveal(doctorOther).No = doctorName Then
                                    clsMakeSelectorStr.AddCard(clsCard.CardNo.None, "")
                                    discard.Add(reveal(doctorOther))
                                    reveal(doctorOther) = Nothing
                                Else
                                    ' doctorTrash is reused here to count the cards still waiting
                                    ' to be returned in this pass.
                                    doctorTrash += 1
                                    clsMakeSelectorStr.AddCard(reveal(doctorOther).No, BackDeck, "")
                                End If
                            Next

                            For Each card In discard
                                Me.TrashCard(useIndex, card)
                            Next
                            discard.Clear()

                            ' Once every slot is Nothing, the loop ends without another prompt.
                            If doctorTrash <= 0 Then
                                Exit Do '全て山札に戻したので終了
                            End If


                            SendDataSelect(playingCard, "公開したアクション・財宝以外のカードを山札に戻してください", "", useIndex, clsMakeSelectorStr.GetStr(), vbTab)
                            Dim cncl As Integer
                            Do While Not Me._return.GetReturn(cncl)
                            Loop
                            ' A negative reply, from the automatic button, returns all remaining
                            ' cards at once in their revealed order.
                            If cncl < 0 Then


                                'キャンセル
                                For Each card In reveal
                                    If card Is Nothing Then
                                        '既に戻し終わっている
                                    Else
                                        Me.PutDeckTopCard(useIndex, card, clsCard.CardNo.None)
                                    End If
                                Next
                                Exit Do
                            End If

                            ' As with the other selectors, the reply is halved into a slot index,
                            ' and a slot that was already returned or is out of range is ignored,
                            ' so the same list is offered again.
                            cncl = cncl \ 2
                            If cncl < reveal.Count AndAlso Not reveal(cncl) Is Nothing Then
                                Me.PutDeckTopCard(useIndex, reveal(cncl))
                                reveal(cncl) = Nothing
                            End If
                        Loop

                        p.SendPlayerInfo()
                        reveal.Clear()

                    Case clsCard.CardNo.Herald
                        '使者
                        '  カード＋１、アクション＋１
                        '  山札の一番上を公開し、アクションカードなら場に出す、それ以外なら山札の一番上に戻す

                        Me._CntAction += 1
                        p.DrawToHands(1)
                        SendGameInfo()

                        '山札の一番上を公開
                        Dim herald As List(Of clsCard)
                        ' Only the top card is taken for the reveal, and only after the drawn card
                        ' is in hand and the action has been counted.
                        herald = p.Draw(1, False)
                        If herald.Count = 0 Then
                            Exit Select
                        End If

                        Dim heraldOk As Integer
                        clsMakeSelectorStr.Init(1, useIndex, "デッキの一番上", "OK", "", False)
                        clsMakeSelectorStr.AddCard(herald(0).No, "")
                        SendDataSelect(playingCard, "山札の一番上を公開しました", "", useIndex, clsMakeSelectorStr.GetStr(), vbTab)
                        Do While Not Me._return.GetReturn(heraldOk)
                            '公開
                        Loop
                        ' An action card is played at once through PlayCard, which can come back
                        ' into this method for its own effect before the Herald finishes; any
                        ' other card goes back on top.
                        If herald(0).IsType(clsCard.CardType.Action) Then
                            '場に出す
                            Call Me.PlayCard(useIndex, herald(0), clsCard.ActionType.Action)

                        Else
                            '戻す
                            Me.PutDeckTopCard(useIndex, herald(0))
                        End If
                        herald.Clear()

                    Case clsCard.CardNo.Journeyman
                        '旅職人
                        '  カードを１枚指定し、指定したカード以外のカードが３枚公開されるまで山札を公開し続ける
                        '  指定したカード以外は手札に加え、指定したカードは捨て札に置く

                        Dim jname As clsCard.CardNo
                        Dim reveal As List(Of clsCard)   '公開されたカード
                        Dim viewCnt As Integer
                        Dim deck As List(Of clsCard)
                        Dim card As clsCard
                        ' Cards are revealed one at a time until three that differ from the named
                        ' card are set aside or the deck and discards run out.
                        jname = WaitNameCard(playingCard, "指定するカードをサプライもしくはカード検索から選択してください", useIndex, useIndex)
                        reveal = Nothing
                        deck = New List(Of clsCard)
                        Dim discard As New List(Of clsCard)
                        Do
                            reveal = p.Draw(1, False)
                            If reveal.Count = 0 Then
                                Exit Do
                            End If
                            clsMakeSelectorStr.Init(1, useIndex, "指定：" & clsCard.Name(jname), "", "", False)
                            clsMakeSelectorStr.AddCard(reveal(0).No, "OK")
                            SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr(), vbTab)
                            Do While Not Me._return.GetReturn(viewCnt)
                            Loop
                            ' Example: naming card X and revealing X, A, B, X, C puts A, B and C
                            ' into the hand and both X cards into the discard pile.
                            If reveal(0).No <> jname Then
                                Me.SendSound(clsSound.SoundType.Draw)
                                deck.Add(reveal(0))
                            Else
                                Call Me.SendSound(clsSound.SoundType.Cancel)
                                discard.Add(reveal(0))
                            End If
                            reveal.Clear()
                        Loop While deck.Count < 3
                        p.AddHands(deck)
                        deck.Clear()
                        ' Named cards are discarded only after the hand has received its cards.
                        For Each card In discard
                            Call DiscardCard(useIndex, card, False)
                        Next

                        reveal.Clear()
                        discard.Clear()


                    Case clsCard.CardNo.MerchantGuild
                        '商人ギルド　購入＋１、コイン＋１
                        Me._CntBuy += 1
                        Me._CntCoinPlus += 1
                        SendGameInfo()

                    Case clsCard.CardNo.Plaza
                        '広場　カードを１枚引き　アクション＋２
                        '      財宝カードを捨て札にすればコイントークン＋１
                        Call p.DrawToHands(1)
                        Me._CntAction += 2
                        SendGameInfo()

                        ' The player is only prompted when some hand card passes
                        ' IsTreasureCard.
                        If Not p.Hands.Exists(AddressOf IsTreasureCard) Then
                            Exit Select
                        End If
                        Dim plaza As Integer
                        Dim plazaCard As clsCard
                        Dim strWarning As String = ""
                        ' The prompt repeats with a warning until a treasure in hand is chosen or
                        ' the player declines; declining skips both the token and the discard.
                        Do While True
                            SendDataSelect(playingCard, "捨て札にする財宝カードを選択してください", "捨てない", clsGame.SelectPlace.Hands, useIndex, False, False)
                            SendErrPrompt(strWarning, useIndex)
                            Do While Not Me._return.GetReturn(plaza)
                            Loop
                            If plaza < 0 Then
                                SendSound(clsSound.SoundType.Cancel)
                                Exit Select
                            End If
                            If plaza >= p.Hands.Count OrElse Not p.Hands(plaza).IsType(clsCard.CardType.Treasure) Then
                                strWarning = "財宝カードを選択してください"
                            Else
                                plazaCard = p.Hands(plaza)
                                p.RemoveHands(plazaCard)
                                ' The token is added before the discard, and SendPlayerInfo is not
                                ' called here.
                                p(clsPlayerData.TokenType.Coin) += 1
                                Call DiscardCard(useIndex, plazaCard)
                                Exit Do
                            End If
                        Loop


                    Case clsCard.CardNo.Soothsayer
                        '占い師
                        '  金貨１枚獲得
                        '  他のプレイヤーは呪いを１枚獲得し、獲得したプレイヤーはカードを１枚引く


                        '金貨獲得
                        Call Me.GainCard(useIndex, clsCard.CardNo.Gold)
                        Dim n As Integer
                        Dim gained() As Boolean
                        ' The other players' indices drive two passes: curses are handed out
                        ' first, and draws happen only afterwards.
                        otherIndex = Me.GetAnotherIndex(useIndex)
                        ' Because VB array bounds are inclusive, gained has one more slot than
                        ' there are other players; only the first Count slots are used.
                        ReDim gained(otherIndex.Count)

                        ' A guarded player is skipped and keeps gained False, so that player
                        ' neither gains a curse nor draws.
                        For n = 0 To otherIndex.Count - 1 Step 1
                            If viewCard.IsGuard(otherIndex(n)) Then
                                Continue For
                            End If
                            If Me.GainCard(otherIndex(n), clsCard.CardNo.Curse) Then
                                gained(n) = True
                            End If
                        Next
                        ' Only players whose GainCard returned True draw, so a player who got no
                        ' curse does not draw.
                        For n = 0 To otherIndex.Count - 1 Step 1
                            If Not gained(n) Then
                                Continue For
                            End If
                            Me._player(otherIndex(n)).DrawToHands(1)
                        Next

                        gained = Nothing
                        otherIndex = Nothing

                    Case clsCard.CardNo.Stonemason
                        '石工
                        '手札から１枚廃棄カードを選択(廃棄は０枚の可能性もあり)
                        If p.Hands.Count <= 0 Then
                            Exit Select
                        End If
                        ' Trashing is optional: the skip button or an out-of-range reply ends the
                        ' effect before any gain.
                        SendDataSelect(playingCard, "廃棄するカードを選択してください", "廃棄しない", clsGame.SelectPlace.Hands, useIndex, False, False)
                        Dim stonemason As Integer
                        Do While Not Me._return.GetReturn(stonemason)
                        Loop
                        If stonemason < 0 OrElse stonemason >= p.Hands.Count Then
                            SendSound(clsSound.SoundType.Cancel)
                            Exit Select
                        End If
                        Dim trashedCard As clsCard = p.Hands(stonemason)
                        p.RemoveHands(trashedCard)
                        Call Me.TrashCard(useIndex, trashedCard)

                        ' Two gains are offered, and the condition is checked again before each,
                        ' so the second is skipped if nothing within the limit remains.
                        For stonemason = 1 To 2 Step 1

                            '廃棄したカードよりコストの低いカードが獲得可能な場合、以下を行う
                            If Me.IsCanGainCost(trashedCard.Coin - 1, 0, clsCard.CardType.System, clsCard.CardType.System, False) Then
                                '獲得
                                Dim stoneCard As clsCard.CardNo = Me.WaitSupplySelect(playingCard, useIndex, vbTab, "", trashedCard.Coin - 1, 0, clsCard.CardType.System, clsCard.CardType.System, False, False, False)
                                Call Me.GainCard(useIndex, stoneCard)
                            End If
                        Next

                    Case clsCard.CardNo.Taxman
                        '収税人
                        '  手札の財宝カードを１枚廃棄
                        Dim n As Integer
                        Dim taxman As Integer
                        Dim strWarning As String = ""

                        Dim taxCard As clsCard
                        ' The player is only prompted when some hand card passes
                        ' IsTreasureCard, so taxCard is set before it is used below.
                        If Not p.Hands.Exists(AddressOf IsTreasureCard) Then
                            Exit Select
                        End If
                        ' The prompt repeats with a warning until a treasure is picked; declining
                        ' ends the whole effect, so the other players are not affected.
                        Do While True
                            SendDataSelect(playingCard, "廃棄する財宝カードを選択してください", "廃棄しない", clsGame.SelectPlace.Hands, useIndex, False, False)
                            SendErrPrompt(strWarning, useIndex)
                            Do While Not Me._return.GetReturn(taxman)
                            Loop
                            If taxman < 0 Then
                                SendSound(clsSound.SoundType.Cancel)
                                Exit Select
                            End If
                            If taxman >= p.Hands.Count OrElse Not p.Hands(taxman).IsType(clsCard.CardType.Treasure) Then
                                strWarning = "財宝カードを選択してください"
                            Else
                                taxCard = p.Hands(taxman)
                                p.RemoveHands(taxCard)
                                Call Me.TrashCard(useIndex, taxCard, False)
                                Exit Do
                            End If
                        Loop

                        ' Each unguarded opponent holding five or more cards loses the first hand
                        ' card with the same card number as taxCard, which is moved to that
                        ' player's discard pile; an opponent without a match has the hand revealed
                        ' instead.
                        otherIndex = Me.GetAnotherIndex(useIndex)
                        For n = 0 To otherIndex.Count - 1 Step 1
                            If viewCard.IsGuard(otherIndex(n)) Then
                                Continue For
                            End If
                            otherPlayer = Me._player(otherIndex(n))
                            If otherPlayer.Hands.Count >= 5 Then
                                Dim mustTrash As clsCard = otherPlayer.Hands.Find(Function(handCard) handCard.No = taxCard.No)
                                If mustTrash Is Nothing Then
                                    otherPlayer.SendHandReveal()
                                Else

                                    otherPlayer.RemoveHands(mustTrash)
                                    Me.DiscardCard(otherIndex(n), mustTrash)

                                End If
                                otherPlayer = Nothing
                            End If
                        Next
                        otherIndex = Nothing

                        ' The gain must be a treasure costing up to the trashed card's Coin plus 3
                        ' with the same Potion, and it is put into the hand. Example: trashing a
                        ' card of Coin 3 allows a treasure of Coin 6 or less.
                        If Me.IsCanGainCost(taxCard.Coin + 3, taxCard.Potion, clsCard.CardType.Treasure, clsCard.CardType.System, False) Then
                            Dim taxGain As clsCard.CardNo = Me.WaitSupplySelect(playingCard, useIndex, vbTab, "", taxCard.Coin + 3, taxCard.Potion, clsCard.CardType.Treasure, clsCard.CardType.System, False, False, False)
                            Me.GainCard(useIndex, taxGain, GainPosition.Hand)
                        End If


                End Select

            Case clsCard.ActionType.Treasure
                Select Case playingCard.No
                    Case clsCard.CardNo.Masterpiece
                        '親方作品　コイン＋１
                        Me._CntCoinPlus += 1
                        SendGameInfo()

                End Select

            Case clsCard.ActionType.BuyThis
                '購入
                Select Case playingCard.No
                    Case clsCard.CardNo.Masterpiece
                        '親方作品　過払いした分だけ銀貨を獲得する
                        Dim overpaid As Integer
                        Dim masterIdx As Integer
                        ' WaitOverpay gives the overpaid amount, and one Silver is gained per
                        ' unit; an amount of zero or less gains nothing.
                        overpaid = Me.WaitOverpay(playingCard, useIndex)
                        For masterIdx = 1 To overpaid Step 1
                            Me.GainCard(useIndex, clsCard.CardNo.Silver)
                        Next


                    Case clsCard.CardNo.Doctor
                        '医者
                        '  過払いした回数だけ山札の一番上を見て、廃棄・捨て札・戻すのいずれかを行う
                        Dim docCnt As Integer
                        Dim docLeft As Integer
                        Dim deck As List(Of clsCard)
                        Dim answer As Integer

                        ' One top card is handled for each unit of overpay, and the loop counts
                        ' down so the prompt can show how many remain.
                        docCnt = Me.WaitOverpay(playingCard, useIndex)
                        For docLeft = docCnt To 1 Step -1
                            deck = p.Draw(1, False)
                            If deck.Count = 0 Then
                                ' If the deck and discards are both empty, the remaining units are
                                ' lost.
                                Exit Select
                            End If
                            clsMakeSelectorStr.Init(1, useIndex, "デッキの一番上", "戻す", "", False)
                            clsMakeSelectorStr.AddCard(deck(0).No, clsCard.CardNo.Back, "破棄", "捨てる")
                            SendDataSelect(playingCard, "デッキの一番上のカードを如何様にするか選択してください （あと" & docLeft.ToString & "回）", "", useIndex, clsMakeSelectorStr.GetStr(), clsMakeSelectorStr.GetStrAnother)
                            Do While Not Me._return.GetReturn(answer)
                            Loop
                            ' Replies 0 and 1 are the two per-card buttons added just above
                            ' (trash, then discard); any other reply, including the selector's own
                            ' button, puts the card back on top.
                            Select Case answer
                                Case 0
                                    '破棄
                                    Me.TrashCard(useIndex, deck(0), False)
                                Case 1
                                    '捨て札
                                    Me.DiscardCard(useIndex, deck(0))
                                Case Else
                                    '戻す
                                    Me.PutDeckTopCard(useIndex, deck(0))
                            End Select
                            deck.Clear()
                        Next


                    Case clsCard.CardNo.Herald
                        '使者　過払いした回数だけ捨て札から山札の一番上にカードを置く
                        Dim tyuisi As Integer
                        Dim heraldCnt As Integer
                        Dim heraldLeft As Integer
                        Dim discard As clsCard
                        Dim retPlace As Integer
                        Dim strWarning As String = ""
                        ' One discard-pile card is moved to the top of the deck for each unit
                        ' overpaid, and the effect stops early when the discard pile is empty.
                        heraldCnt = Me.WaitOverpay(playingCard, useIndex)
                        For heraldLeft = heraldCnt To 1 Step -1
                            If p.Discards.Count = 0 Then
                                Exit Select
                            End If
                            ' The prompt repeats until the reply names a card in the discard pile;
                            ' strWarning is set after each answer, so only the repeat prompts show
                            ' it.
                            Do
                                SendDataSelectCards(playingCard, "山札の一番上に置くカードを捨て札から選択してください （あと" & heraldLeft.ToString & "回）", useIndex, String.Empty, "あなたの捨て札のカード", p.Discards)
                                Me.SendErrPrompt(strWarning, useIndex)
                                Do While Not Me._return.GetReturn(tyuisi, retPlace)
                                Loop
                                strWarning = "捨て札のカードを選択してください"
                            Loop While tyuisi < 0 OrElse tyuisi >= p.Discards.Count
                            strWarning = ""
                            discard = p.Discards(tyuisi)
                            ' The card is taken out of the discard pile before being placed on the
                            ' deck, and the client's view of the discard top is refreshed
                            ' afterwards.
                            p.Discards.Remove(discard)
                            Me.PutDeckTopCard(useIndex, discard)
                            p.SendDiscardTop()
                        Next


                    Case clsCard.CardNo.Stonemason
                        '石工　過払いした額と同じコストのアクションカードを２枚まで獲得できる
                        Dim purchased As Integer
                        ' The overpaid amount itself becomes the coin limit for the gains.
                        purchased = Me.WaitOverpay(playingCard, useIndex)
                        If purchased <= 0 Then
                            Exit Select
                        End If

                        Dim stoneLeft As Integer
                        ' Up to two action cards are gained, with no Potion; the loop stops as
                        ' soon as IsCanGainCost finds nothing to gain.
                        For stoneLeft = 1 To 2 Step 1
                            If Not Me.IsCanGainCost(purchased, 0, clsCard.CardType.Action, clsCard.CardType.System, True) Then
                                Exit For
                            End If
                            Dim stoneGain As clsCard.CardNo = Me.WaitSupplySelect(playingCard, useIndex, vbTab, "", purchased, 0, clsCard.CardType.Action, clsCard.CardType.System, True, False, False)
                            Call Me.GainCard(useIndex, stoneGain)
                        Next


                    Case clsCard.CardNo.Journeyman, clsCard.CardNo.MerchantGuild, clsCard.CardNo.Plaza, clsCard.CardNo.Soothsayer
                        '購入時の効果なし
                End Select

            Case clsCard.ActionType.BuyInPlay

                Select Case playingCard.No
                    ' This branch adds a coin token while a Merchant Guild is in play during a
                    ' buy, and the token is shown to the client immediately.
                    Case clsCard.CardNo.MerchantGuild
                        '商人ギルド　コイントークン＋１
                        p(clsPlayerData.TokenType.Coin) += 1
                        p.SendPlayerInfo()
                End Select



        End Select

        ' Only the local reference is released here, and the player's data is left unchanged.
        p = Nothing
    End Sub
#End Region

End Class
