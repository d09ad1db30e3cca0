' Resolves the effects of Alchemy kingdom cards for the player at useIndex, choosing the branch
' first by the ActionType of the play (action, treasure, game-end scoring or clean-up discard) and
' then by card number. Each interactive step builds a card list with clsMakeSelectorStr or names a
' place, sends it with SendDataSelect or SendDataChoice, and then spins on _return.GetReturn until
' a response value arrives. That value is read as a card position, a button index or a negative
' cancel/auto signal. Action and treasure branches change the shared turn counters _CntAction,
' _CntBuy and _CntCoinPlus and finish with SendGameInfo so clients see the new totals. Golem
' re-enters PlayCard for the actions it reveals.
Partial Public Class clsGame

	''' <summary>アクションカードをプレイ</summary>
	''' <param name="useIndex">使用者</param>
	''' <param name="playingCard">プレイカード</param>
	''' <param name="type">アクション種類</param>
	''' <remarks>キングダムカードで錬金術の場合のみ</remarks>
	Private Sub PlayCardAlchemy(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard)
		Dim ret As Integer
		Dim s As Integer
		Dim playIndex As Integer
		Dim errMsg As String = String.Empty
		Dim use As clsPlayerData = _player(useIndex)

		Select Case type
			Case clsCard.ActionType.Action								'アクション
				Select Case playingCard.No
					Case clsCard.CardNo.Alchemist	'錬金術師✚✚
						use.DrawToHands(2)
						_CntAction += 1

					Case clsCard.CardNo.Apothecary	'薬剤師✚✚
						Dim card As clsCard
						Dim cards As List(Of clsCard)
						use.DrawToHands(1)
						_CntAction += 1
						SendGameInfo()
						cards = use.Draw(4, True)
						' Each pass of the loop below moves any Copper or Potion into the hand and
						' blanks its slot, counts the cards still to return in s, and ends once
						' none remain. Blanked slots stay in the list so positions keep matching
						' the selector.
						If cards.Count > 0 Then
							clsMakeSelectorStr.Init(4, useIndex, "公開したカード", "OK")
							For Each card In cards
								clsMakeSelectorStr.AddCard(card.No)
							Next
							SendDataSelect(playingCard, "山札" & cards.Count.ToString & "枚を公開しました", "", useIndex, clsMakeSelectorStr.GetStr)
							Do
							Loop While Not _return.GetReturn(ret)                  'レスポンス待ち
							SendSound(clsSound.SoundType.Cancel)
							Dim toHand As New List(Of clsCard)
							Do
								s = 0
								clsMakeSelectorStr.Init(4, useIndex, "公開した銅貨とポーション以外のカードを山札に戻してください", "自動")
								For i As Integer = 0 To cards.Count - 1
									If cards(i) Is Nothing Then
										clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
									ElseIf cards(i).No = clsCard.CardNo.Copper OrElse cards(i).No = clsCard.CardNo.Potion Then				'銅貨 or ポーションは手札に戻す
										clsMakeSelectorStr.AddCard(clsCard.CardNo.None)
										toHand.Add(cards(i))
										cards(i) = Nothing
									Else
										s += 1
										clsMakeSelectorStr.AddCard(cards(i).No, "戻す")
									End If
								Next
								If toHand.Count > 0 Then
									use.AddHands(toHand)
									toHand.Clear()
								End If
								If s <= 0 Then Exit Do		'戻すカードが無い場合

								SendDataSelect(playingCard, "公開した銅貨とポーション以外のカードを山札に戻してください", "", useIndex, clsMakeSelectorStr.GetStr)
								Do
								Loop While Not _return.GetReturn(ret)                  'レスポンス待ち
								' A negative response means "自動": every card still held goes onto
								' the deck top in list order.
								If ret < 0 Then					'自動の場合
									For Each card In cards
										If card Is Nothing Then Continue For
										PutDeckTopCard(useIndex, card)	'山札に戻す
									Next
									Exit Do					'ループ抜ける
								End If
								' The response is halved to get the list position, e.g. a response
								' of 5 selects cards(2). An out-of-range or already returned
								' position is ignored and the prompt is shown again.
								ret = ret \ 2
								If ret >= cards.Count OrElse cards(ret) Is Nothing Then Continue Do
								PutDeckTopCard(useIndex, cards(ret))	'山札に戻す
								cards(ret) = Nothing
							Loop
							use.SendPlayerInfo()
							toHand.Clear()
							cards.Clear()
						End If
					Case clsCard.CardNo.Apprentice		'見習い✚✚
						Dim card As clsCard
						_CntAction += 1
						If use.Hands.Count > 0 Then
							SendGameInfo()
							' The prompt repeats until the response is a valid hand position, so a
							' negative (cancel) response cannot skip the trash.
							Do
								SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)	'廃棄するカード選択
								Do
								Loop While Not _return.GetReturn(ret)						'レスポンス待ち
							Loop While ret < 0 OrElse ret >= use.Hands.Count
							card = use.Hands(ret)
							use.RemoveHands(card)					'手札削除
							TrashCard(useIndex, card)														'廃棄
							' Draws the trashed card's Coin value plus 2 when its Potion value is
							' above zero, e.g. Coin 3 and Potion 1 draws 5, and Coin 2 with no
							' Potion draws 2.
							use.DrawToHands(card.Coin + If(card.Potion > 0, 2, 0))			'カードを引く
						End If

					Case clsCard.CardNo.Familiar			'使い魔✚✚
						use.DrawToHands(1)
						_CntAction += 1
						Dim otherIndexes() As Integer = GetAnotherIndex(useIndex)
						For i As Integer = 0 To otherIndexes.Count - 1
							' Players protected according to viewCard.IsGuard are skipped and gain
							' no Curse.
							If viewCard.IsGuard(otherIndexes(i)) Then Continue For
							GainCard(otherIndexes(i), clsCard.CardNo.Curse)
						Next
						otherIndexes = Nothing

					Case clsCard.CardNo.Golem		'ゴーレム✚✚
						Dim nonActions, drawn, actions As New List(Of clsCard)
						Dim sc As clsCard
						' Reveals one card at a time until two actions other than Golem are found
						' or the deck cannot supply a card. Each reveal waits for the player's OK.
						Do
							drawn = use.Draw(1, False)
							If drawn.Count = 0 Then Exit Do		'引けなかった場合抜ける
							clsMakeSelectorStr.Init(1, useIndex, "公開中")
							clsMakeSelectorStr.AddCard(drawn(0).No, "OK")
							SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr)
							Do
							Loop While Not _return.GetReturn(ret)
							SendSound(clsSound.SoundType.Cancel)
							If drawn(0).IsType(clsCard.CardType.Action) AndAlso drawn(0).No <> clsCard.CardNo.Golem Then
								actions.Add(drawn(0))			'アクションの場合プレイ用
							Else
								nonActions.Add(drawn(0))				'アクション以外は捨てる
							End If
							drawn.Clear()
						Loop While actions.Count < 2
						' Non-action reveals are discarded only after revealing ends. The actions
						' are never discarded here because they go to PlayCard instead.
						For Each sc In nonActions
							DiscardCard(useIndex, sc, False)	'捨てる
						Next
						drawn.Clear()
						nonActions.Clear()
						use.SendPlayerInfo()
						Select Case actions.Count
							Case 0											'プレイ出来る物がなかった
							Case 1											'プレイ出来るのが１つの場合
								PlayCard(useIndex, actions(0), clsCard.ActionType.Action, False)
							Case 2											'プレイ出来るのが２つの場合
								clsMakeSelectorStr.Init(2, useIndex, "どっちから使う？")
								For Each sc In actions
									clsMakeSelectorStr.AddCard(sc.No, "使う")
								Next
								SendDataSelect(playingCard, "公開した先に使用するアクションカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr)
								Do
								Loop While Not _return.GetReturn(s)
								' A response of 0 plays the first revealed action first; any other
								' response plays the two in reverse order.
								If s = 0 Then
									PlayCard(useIndex, actions(0), clsCard.ActionType.Action, False)	'アクション１をプレイ
									PlayCard(useIndex, actions(1), clsCard.ActionType.Action, False)	'アクション２をプレイ
								Else
									PlayCard(useIndex, actions(1), clsCard.ActionType.Action, False)	'アクション２をプレイ
									PlayCard(useIndex, actions(0), clsCard.ActionType.Action, False)	'アクション１をプレイ
								End If
						End Select
						actions.Clear()

					Case clsCard.CardNo.Herbalist	'薬草採取者✚✚✚✚
						_CntBuy += 1
						_CntCoinPlus += 1

					Case clsCard.CardNo.Possession		'憑依✚✚
						Dim nextIndex As Integer = GetNextIndex(useIndex)
						Dim nextPlayer As clsPlayerData = _player(nextIndex)
						' Only the counter on the player after useIndex is raised, as chosen by
						' GetNextIndex.
						nextPlayer.PossessionCnt += 1

					Case clsCard.CardNo.ScryingPool	'水晶の泉✚✚
						Dim otherIndexes() As Integer
						Dim card As List(Of clsCard)
						_CntAction += 1
						SendGameInfo()
						card = use.Draw(1, True)
						If card.Count > 0 Then
							clsMakeSelectorStr.Init(1, useIndex, "あなたのカード")
							clsMakeSelectorStr.AddCard(card(0).No, "捨てる", "戻す")
							SendDataSelect(playingCard, " あなたの山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr)
							Do
							Loop While Not _return.GetReturn(ret)
							' Response 0 matches the first button "捨てる" (discard); any other value
							' puts the card back on top.
							If ret = 0 Then
								DiscardCard(useIndex, card(0), True)		'捨てる
							Else
								PutDeckTopCard(useIndex, card(0))	'山札に戻す
							End If
						End If
						otherIndexes = GetAnotherIndex(useIndex)
						For i As Integer = 0 To otherIndexes.Count - 1
							' Guarded players are skipped. Each other player is marked IsAttacked
							' only while their top card is decided, and SendPlayerList shows the
							' flag on and again off.
							If viewCard.IsGuard(otherIndexes(i)) Then Continue For
							Dim victim As clsPlayerData = _player(otherIndexes(i))
							victim.IsAttacked = True					'攻撃された
							SendPlayerList()
							card = victim.Draw(1, True)
							If card.Count > 0 Then
								clsMakeSelectorStr.Init(1, otherIndexes(i), victim.Name & " のカード")
								clsMakeSelectorStr.AddCard(card(0).No, "捨てる", "戻す")
								' The choice for the victim's card is sent to the user, not the
								' victim, so the user decides it.
								SendDataSelect(playingCard, victim.Name & " の山札の１番上のカードを捨てるか山札に戻すか選択してください", "", useIndex, clsMakeSelectorStr.GetStr)
								Do
								Loop While Not _return.GetReturn(s)
								If s = 0 Then
									DiscardCard(otherIndexes(i), card(0), True)		'捨てる
								Else
									PutDeckTopCard(otherIndexes(i), card(0))	'山札に戻す
								End If
							End If
							victim.IsAttacked = False				'攻撃された解除
							victim = Nothing
						Next
						otherIndexes = Nothing
						SendPlayerList()

						card.Clear()
						' Cards are revealed and added to the hand one by one. The first
						' non-action card also goes to the hand before the loop stops, and the
						' loop stops early if the deck cannot supply a card.
						Do
							card = use.Draw(1, False)
							If card.Count = 0 Then Exit Do		'引けなかった場合抜ける
							clsMakeSelectorStr.Init(1, useIndex, "公開中")
							clsMakeSelectorStr.AddCard(card(0).No, "OK")
							SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr)
							Do
							Loop While Not _return.GetReturn(ret)
							SendSound(clsSound.SoundType.Draw, -1)
							use.AddHands(card(0))
							If Not card(0).IsType(clsCard.CardType.Action) Then Exit Do		'アクション以外の場合は抜ける
							card.Clear()
						Loop

					Case clsCard.CardNo.Transmute		'変成✚✚
						Dim card As clsCard
						If use.Hands.Count > 0 Then
							SendGameInfo()
							Do
								SendDataSelect(playingCard, "廃棄するカードを選択してください", "", SelectPlace.Hands, useIndex)	'廃棄するカード選択
								Do
								Loop While Not _return.GetReturn(ret)						'レスポンス待ち
							Loop While ret < 0 OrElse ret >= use.Hands.Count
							card = use.Hands(ret)
							use.RemoveHands(card)					'手札削除
							TrashCard(useIndex, card)														'廃棄
							' Each type is checked separately, so a Treasure that is also a
							' Victory card gains both a Transmute and a Gold.
							If card.IsType(clsCard.CardType.Action) Then GainCard(useIndex, clsCard.CardNo.Duchy)					'公領獲得
							If card.IsType(clsCard.CardType.Treasure) Then GainCard(useIndex, clsCard.CardNo.Transmute)				'変成獲得
							If card.IsType(clsCard.CardType.Victory) Then GainCard(useIndex, clsCard.CardNo.Gold)					'金貨獲得
						End If


					Case clsCard.CardNo.University		'大学✚✚
						Dim gainNo As clsCard.CardNo
						_CntAction += 2
						SendGameInfo()
						' The prompt is offered only when something costing up to 5 coins and no
						' potion is gainable. Choosing "獲得しない" returns None and gains nothing.
						If IsCanGainCost(5, 0, clsCard.CardType.Action, clsCard.CardType.System, False) Then			'獲得出来る場合
							gainNo = WaitSupplySelect(playingCard, useIndex, vbTab, "獲得しない", 5, 0, clsCard.CardType.Action, clsCard.CardType.System)
							If gainNo <> clsCard.CardNo.None Then
								GainCard(useIndex, gainNo)
							Else
								SendSound(clsSound.SoundType.Cancel)
							End If
						End If
				End Select
				SendGameInfo()

			Case clsCard.ActionType.Treasure					'財宝
				Select Case playingCard.No
					Case clsCard.CardNo.PhilsStone	'賢者の石✚✚
						' Adds one coin per full five cards across deck and discard pile, e.g. 12
						' + 9 = 21 cards gives 4.
						_CntCoinPlus += ((use.Decks.Count + use.Discards.Count) \ 5)
				End Select
				SendGameInfo()

			Case clsCard.ActionType.GameEnd					'ゲーム終了時
				Select Case playingCard.No
					Case clsCard.CardNo.Vineyard	'ぶどう園✚✚
						With use
							' One point per full three Action cards found in Decks, e.g. 7 actions
							' give 2 points.
							.Victory += .Decks.FindAll(Function(x) (x.IsType(clsCard.CardType.Action))).Count \ 3
						End With
				End Select

			Case clsCard.ActionType.CleanUpDiscard           'クリーンアップ時
				Select Case playingCard.No
					Case clsCard.CardNo.Alchemist
						' Offered only when a Potion is among the played cards.
						If use.Plays.Exists(AddressOf IsPotionCard) Then
							SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.Alchemist) & "を山札の上に戻すかかどうかを選択してください", useIndex, useIndex, 1, "山札の上に...", "戻す", "戻さない")
							Do
							Loop While Not _return.GetReturn(ret)
							' Response 0 is "戻す". The played card is removed, a fresh clsCard
							' built from No_Exact goes on the deck top, and the original is
							' flagged IsBack so the play area shows it as returned.
							If ret = 0 Then
								RemovePlayedCard(useIndex, playingCard)
								PutDeckTopCard(useIndex, New clsCard(playingCard.No_Exact), clsCard.CardNo.Alchemist)
								playingCard.IsBack = True					'山札の上に戻す
								SendPlayCards()
							Else
								SendSound(clsSound.SoundType.Cancel)
							End If
						End If

					Case clsCard.CardNo.Herbalist		'山札の一番上に財宝を戻す
						Dim userPlayReal As clsCard
						' The choice is offered only when a Treasure is among the played cards. A
						' negative response declines it.
						If use.Plays.Exists(AddressOf IsTreasureCard) Then
							Do
								SendDataSelect(playingCard, "山札の一番上に置く財宝カードを選択してください", "選択しない", SelectPlace.Play, useIndex)	'財宝カード選択
								' errMsg holds the reason the previous pick was rejected, so it is
								' shown with the next prompt. It starts empty.
								SendErrPrompt(errMsg, useIndex)
								Do
								Loop While Not _return.GetReturn(playIndex)						'レスポンス待ち
								If playIndex < 0 Then
									SendSound(clsSound.SoundType.Cancel)
									Exit Do
								ElseIf playIndex >= _playView.Count Then
									errMsg = "場に存在するカードを選択してください"
								Else
									userPlayReal = _playView(playIndex)
									' Entries of _playView flagged as returned, trashed, multi or
									' not existing cannot be picked, so the same played Treasure
									' cannot be put back twice.
									If userPlayReal.IsBack OrElse userPlayReal.IsTrash OrElse userPlayReal.IsMulti OrElse userPlayReal.IsNotExist Then
										errMsg = "場に存在するカードを選択してください"
									ElseIf userPlayReal.IsType(clsCard.CardType.Treasure) Then
										' The card is removed from play and marked IsBack before
										' the fresh copy is placed on the deck top, matching the
										' Alchemist branch.
										RemovePlayedCard(useIndex, userPlayReal)
										userPlayReal.IsBack = True					'山札の上に戻す
										SendPlayCards()
										PutDeckTopCard(useIndex, New clsCard(userPlayReal.No_Exact), userPlayReal.No)
										Exit Do
									Else
										errMsg = "財宝カードを選択してください"
									End If
								End If
							Loop
						End If
				End Select
		End Select
		use = Nothing
	End Sub

End Class
