' Applies the effects of one card family for the player at useIndex: a single method branches
' first on the ActionType (action play, treasure play, game end, being gained, being attacked) and
' then on the card number. Every interactive step follows the same order: send a prompt to the
' client, spin on _return.GetReturn until a reply arrives that passes the range checks, and only
' then change the game state. State is shared through the turn counters _CntAction, _CntBuy and
' _CntCoinPlus, the _supply piles, and each clsPlayerData's Hands, Plays, Decks and Discards. The
' various Send* calls push every change to the clients.
Option Strict On
Option Explicit On


Partial Public Class clsGame


#Region "エンタープライズ"

	''' <summary>
	''' viewCard is the play-area card whose ChoiceString label shows the chosen option and whose
	''' IsGuard tells which opponents are skipped by attacks. selText carries an error message into
	''' the next SendErrPrompt after an invalid pick.
	''' </summary>
	Private Sub PlayCardEnterPrise(ByVal useIndex As Integer, ByVal playingCard As clsCard, ByVal type As clsCard.ActionType, ByVal viewCard As clsCard, ByVal targetCard As clsCard, ByRef firstCall As Boolean)

		Dim cnt As Integer
		Dim selText As String = String.Empty
		Dim retPlace As Integer

		Dim player As clsPlayerData = _player(useIndex)
		Select Case type
			'アクション
			Case clsCard.ActionType.Action
				Select Case playingCard.No
					Case clsCard.CardNo.EnterPrise_Barracks			'兵舎
						'アクション＋１
						_CntAction += 1
						SendGameInfo()

						'効果を選択
						Dim sw As Integer
						' Reply 0 gains a card from the Supply_Conscripts pile, and any other
						' reply starts the reveal search below; GetReturn returns False until the
						' client answers, so the empty loop blocks this thread.
						SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", clsCard.Name(clsCard.CardNo.EnterPrise_Conscripts) & "獲得", "アタック公開")
						Do Until _return.GetReturn(sw)
						Loop
						SendSound(clsSound.SoundType.Cancel)
						viewCard.ChoiceString = If(sw = 0, "獲得", "アタック")
						SendPlayCards()
						If sw = 0 Then
							GainCard(useIndex, clsCard.CardNo.Supply_Conscripts)
						Else
							'アタックなら、アタックが見えるまで山札を公開して捨て札にする
							Dim revealedCards As New List(Of clsCard)
							Dim firsts As New List(Of clsCard)
							' Reveals one card at a time until an Attack appears or Draw returns
							' nothing. Only the Attack goes to hand, and every card revealed
							' before it is kept in revealedCards.
							Do
								firsts = player.Draw(1)
								If firsts.Count = 0 Then Exit Do
								clsMakeSelectorStr.Init(1, useIndex, "公開中", "", "")
								clsMakeSelectorStr.AddCard(firsts(0).No, "OK", "")
								' Each revealed card is shown with a single OK button, and the
								' reply only pauses the search until the player acknowledges it;
								' the returned value is not used.
								SendDataSelect(playingCard, "山札を公開中", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
								Do Until _return.GetReturn(sw)
								Loop
								SendSound(clsSound.SoundType.Cancel)
								If firsts(0).IsType(clsCard.CardType.Attack) Then
									player.AddHands(firsts)
									Exit Do
								Else
									revealedCards.Add(firsts(0))
									firsts.Clear()
								End If
							Loop

							' Non-Attack cards are discarded only after the search ends, so if the
							' deck runs out every revealed card lands in the discard pile.
							For Each revealedCard In revealedCards
								DiscardCard(useIndex, revealedCard, False)
							Next revealedCard
							firsts.Clear()
							revealedCards.Clear()

							player.SendPlayerInfo()
						End If

					Case clsCard.CardNo.EnterPrise_Clerk							' 事務員
						'銀貨を獲得
						GainCard(useIndex, clsCard.CardNo.Silver)


						'捨て札からデッキの上に戻す
						If player.Discards.Count > 0 Then
							SendDataSelectCards(playingCard, "山札の上に置くカードを捨て札から選択してください", useIndex, "", "あなたの捨て札のカード", player.Discards)
							SendErrPrompt(selText, useIndex)
							' Besides waiting for a reply, the loop rejects any index outside the
							' discard pile, because player.Discards(cnt) is read right after.
							Do Until _return.GetReturn(cnt, retPlace) AndAlso cnt >= 0 AndAlso cnt < player.Discards.Count
							Loop
							Dim cardSelected As clsCard = player.Discards(cnt)
							' The card is taken out of the discard pile before PutDeckTopCard, so
							' it is never held in both places.
							player.Discards.Remove(cardSelected)
							player.SendPlayerInfo()
							player.SendDiscardTop()
							'デッキの上に戻す
							PutDeckTopCard(useIndex, cardSelected)
						End If


					Case clsCard.CardNo.EnterPrise_Conscripts						'徴募兵
						Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
						' The card resolves only if it is still in Plays and a supply pile
						' matching IsConscriptsSupply exists. It is then trashed, marked
						' IsNotExist, and that pile's count goes up by one.
						Dim sd As clsSupplyData = Array.Find(_supply, AddressOf IsConscriptsSupply)
						If nPosit >= 0 AndAlso sd IsNot Nothing Then
							player.Plays.RemoveAt(nPosit)
							TrashCard(useIndex, playingCard)
							playingCard.IsNotExist = True
							SendPlayCards()
							sd.Count += 1
							SendSupplyCount()

							Dim slts As List(Of Integer)		' 選んだインデックス
							SendDataChoice(playingCard, "効果を２つ選択してください", useIndex, useIndex, 2, "２つ選ぶ", "＋３コイン", clsCard.Name(clsCard.CardNo.Gold) & "獲得", "呪い撒き", "アタック使用")
							slts = Nothing
							' slts is set to Nothing first, and the loop ends once GetReturn fills
							' it with the chosen option indexes.
							Do Until _return.GetReturn(slts)
							Loop
							SendSound(clsSound.SoundType.Cancel)
							Dim msg As String = String.Empty
							' Builds the label one line per chosen option, in the same order the
							' effects are applied below; for example, picks {0, 3} give a two-line
							' label.
							For i As Integer = 0 To slts.Count - 1
								Select Case slts(i)
									Case 0 : msg &= "３コイン"
									Case 1 : msg &= "金貨獲得"
									Case 2 : msg &= "呪い撒き"
									Case 3 : msg &= "アタック"
								End Select
								msg &= vbCrLf
							Next i
							viewCard.ChoiceString = msg
							SendPlayCards()
							For i As Integer = 0 To slts.Count - 1
								Select Case slts(i)
									Case 0
										'＋３コイン
										_CntCoinPlus += 3
									Case 1
										'金貨獲得
										GainCard(useIndex, clsCard.CardNo.Gold)

									Case 2
										'呪い撒き
										Dim anIndex() As Integer = GetAnotherIndex(useIndex)
										For anLp As Integer = 0 To anIndex.Count - 1
											'ガード
											If viewCard.IsGuard(anIndex(anLp)) Then
												Continue For
											End If

											Dim target As clsPlayerData = _player(anIndex(anLp))
											GainCard(anIndex(anLp), clsCard.CardNo.Curse)
											target = Nothing
										Next anLp
										anIndex = Nothing
									Case 3
										'アタック実行
										Dim nCard As clsCard
										' The prompt repeats until an Attack from hand is chosen
										' or a negative reply cancels. The chosen card leaves the
										' hand before PlayCard runs its Action effect.
										If player.Hands.Exists(Function(c) c.IsType(clsCard.CardType.Attack)) = True Then
											Do
												SendDataSelect(playingCard, "使用するアタックカードを選択してください", "", clsGame.SelectPlace.Hands, useIndex, False, False, "")
												SendErrPrompt(selText, useIndex)
												Do Until _return.GetReturn(cnt) AndAlso cnt < player.Hands.Count
												Loop
												If cnt < 0 Then
													SendSound(clsSound.SoundType.Cancel)
													Exit Do
												End If

												nCard = player.Hands(cnt)
												If nCard.IsType(clsCard.CardType.Attack) Then
													player.RemoveHands(nCard)
													PlayCard(useIndex, nCard, clsCard.ActionType.Action, False, False, Nothing, clsGame.GainPosition.Other)
													Exit Do
												End If
												' A non-Attack pick keeps the loop going, and this
												' message is shown by SendErrPrompt on the next
												' prompt.
												selText = "アタックカードを選択してください"
											Loop
										End If
								End Select
							Next i
							SendPlayCards()
							slts.Clear()
						End If

					Case clsCard.CardNo.EnterPrise_Enforcer					'執行官
						'アクション＋１+２ドロー
						_CntAction += 1
						player.DrawToHands(2)

						'財宝カードを捨てる
						Dim treasureDiscarded As Boolean = False
						' A negative reply means the player chose not to discard, and so does
						' having no Treasure in hand; either way treasureDiscarded stays False.
						If player.Hands.Exists(Function(c) c.IsType(clsCard.CardType.Treasure)) = True Then
							Do
								SendDataSelect(playingCard, "捨て札にする財宝カードを選択してください", "捨てない", clsGame.SelectPlace.Hands, useIndex, False, False, "")
								SendErrPrompt(selText, useIndex)
								Do Until _return.GetReturn(cnt) AndAlso cnt < player.Hands.Count
								Loop
								If cnt < 0 Then
									'捨てないなら終了
									SendSound(clsSound.SoundType.Cancel)
									Exit Do
								Else
									Dim nCard As clsCard = player.Hands(cnt)
									If nCard.IsType(clsCard.CardType.Treasure) Then
										player.RemoveHands(nCard)
										DiscardCard(useIndex, nCard)
										treasureDiscarded = True
										Exit Do
									Else
										selText = "財宝カードを選択してください"
									End If
								End If
							Loop
						End If

						'財宝カードを捨てなかったなら廃棄（直接プレイカードの配列から削除）
						Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
						' This card is trashed only when no Treasure was discarded and it is still
						' in Plays.
						If treasureDiscarded = False AndAlso nPosit >= 0 Then
							player.Plays.RemoveAt(nPosit)
							TrashCard(useIndex, playingCard, False)
							playingCard.IsTrash = True
							SendPlayCards()
						End If

						'アタック
						Dim anIndex() As Integer = GetAnotherIndex(useIndex)
						Dim change As New List(Of clsCard)
						For anLp As Integer = 0 To anIndex.Count - 1
							'ガード
							If viewCard.IsGuard(anIndex(anLp)) Then
								Continue For
							End If

							Dim target As clsPlayerData = _player(anIndex(anLp))
							change.Clear()
							'山札から２枚引いてみる
							Dim firsts As List(Of clsCard) = target.Draw(2, True)
							If firsts.Count > 0 Then
								target.IsAttacked = True		'攻撃対象
								SendPlayerList()
								clsMakeSelectorStr.Init(2, anIndex(anLp), target.Name & " のカード", "", "")
								For Each drawnCard In firsts
									clsMakeSelectorStr.AddCard(drawnCard.No, "捨てる", "")
								Next drawnCard
								SendDataSelect(playingCard, target.Name & " の捨て札にするカードを選択してください", "", useIndex, clsMakeSelectorStr.GetStr, vbTab)
								' The reply is twice the card's index plus a button offset, so
								' integer division by 2 recovers the card; for example, reply 3
								' selects firsts(1).
								Do Until _return.GetReturn(cnt) AndAlso cnt >= 0 AndAlso cnt \ 2 < firsts.Count
								Loop
								cnt \= 2
								DiscardCard(anIndex(anLp), firsts(cnt))
								' The chosen card is discarded, and any card left goes back on top
								' of the target's deck, so with only one card taken nothing is
								' returned.
								firsts.RemoveAt(cnt)
								If firsts.Count > 0 Then
									PutDeckTopCard(anIndex(anLp), firsts(0))
								End If
								change.Clear()
								target.IsAttacked = False
							End If
							target = Nothing
						Next anLp
						SendPlayerList()

					Case clsCard.CardNo.EnterPrise_Exchange							'交換
						_CntAction += 1
						SendGameInfo()

						'このカードを廃棄
						Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
						' The card is trashed from play before the hand picks, so it is never
						' among the up to two trashed cards.
						If nPosit >= 0 Then
							player.Plays.RemoveAt(nPosit)
							TrashCard(useIndex, playingCard, False)
							playingCard.IsTrash = True
							SendPlayCards()
						End If
						Dim trashedCards As New List(Of clsCard)
						' Stops after two trashes or an empty hand; a reply of -1 loops again
						' without trashing, and the -2 budget only counts real trashes.
						Do While player.Hands.Count <> 0 AndAlso trashedCards.Count < 2
							SendDataSelect(playingCard, "廃棄するカードを選択してください （あと" & (2 - trashedCards.Count).ToString() & "枚）", "", clsGame.SelectPlace.Hands, useIndex, False, False, "")
							Do Until _return.GetReturn(cnt) AndAlso cnt >= -1 AndAlso cnt < player.Hands.Count
							Loop
							If cnt <> -1 Then
								Dim trashedCard As clsCard
								trashedCard = player.Hands(cnt)
								player.RemoveHands(trashedCard)
								TrashCard(useIndex, trashedCard)
								trashedCards.Add(trashedCard)
							End If
						Loop
						' After all picks, each trashed card goes through TrashCard a second time
						' with extra flags.
						For Each trashedCard In trashedCards
							TrashCard(useIndex, trashedCard, False, True)
						Next trashedCard

						'コイン＋２のカードを獲得する
						For Each trashedCard In trashedCards
							' Each trashed card opens its own supply pick, with a coin limit two
							' above its cost and the same potion cost; for example, trashing a
							' cost-3 card passes 5. If IsCanGainCost finds nothing, that card
							' gives no gain.
							If IsCanGainCost(trashedCard.Coin + 2, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
								Dim nCard As clsCard.CardNo
								nCard = WaitSupplySelect(playingCard, useIndex, vbTab, "", trashedCard.Coin + 2, trashedCard.Potion, clsCard.CardType.System, clsCard.CardType.System)
								GainCard(useIndex, nCard)
							End If
						Next trashedCard
						trashedCards.Clear()

					Case clsCard.CardNo.EnterPrise_Gambler							'ギャンブラー
						'アクション＋１＋１ドロー
						_CntAction += 1
						player.DrawToHands(1)

						'デッキから１枚めくって見る
						Dim firsts As List(Of clsCard) = player.Draw(1, True)
						' With an empty deck nothing is peeked, and only the extra action and the
						' draw apply.
						If firsts.Count > 0 Then
							SendGameInfo()
							clsMakeSelectorStr.Init(1, useIndex, "山札の一番上のカード", "", "")
							clsMakeSelectorStr.InitAnother(1, useIndex, player.Name & " のカード", "", "")
							' One selector pairs the peeked card with a face-down card. Reply 0
							' trashes the peeked card; any other reply puts it into hand and
							' trashes this card from play.
							clsMakeSelectorStr.AddCard(firsts(0).No, clsCard.CardNo.Back, "これを廃棄", clsCard.Name(clsCard.CardNo.EnterPrise_Gambler) & "廃棄")
							SendDataSelect(playingCard, "山札の一番上のカードを見て処理を選択してください", "", useIndex, clsMakeSelectorStr.GetStr, clsMakeSelectorStr.GetStrAnother)
							Dim sw As Integer		'選択したボタンのインデックス
							Do Until _return.GetReturn(sw)
							Loop
							SendSound(clsSound.SoundType.Cancel)
							Dim msg As String = String.Empty
							If sw = 0 Then
								msg = "公開廃棄"
								'カードを廃棄
								TrashCard(useIndex, firsts(0), False)
							Else
								msg = clsCard.Name(clsCard.CardNo.EnterPrise_Gambler) & "廃棄"
								player.AddHands(firsts)

								'廃棄
								Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
								If nPosit >= 0 Then
									player.Plays.RemoveAt(nPosit)
									TrashCard(useIndex, playingCard, False)
									playingCard.IsTrash = True
								End If
							End If
							player.SendPlayerInfo()
							viewCard.ChoiceString = msg
							SendPlayCards()
						End If
						firsts.Clear()

					Case clsCard.CardNo.EnterPrise_Inventor							'発明家
						Dim st As Integer
						' Option 0 gives +1 Buy and three draws; any other reply gives +1 Action
						' and moves this card into the deck.
						SendDataChoice(playingCard, "効果を１つ選択してください", useIndex, useIndex, 1, "１つ選ぶ", "＋３ドロー" & vbCr & "＋１購入", "＋１アクション" & vbCr & "デッキに入れる")
						Do Until _return.GetReturn(st)
						Loop
						SendSound(clsSound.SoundType.Cancel)
						viewCard.ChoiceString = If(st = 0, "ﾄﾞﾛｰ購入", vbCrLf & "ｱｸ戻す")
						SendPlayCards()
						If st = 0 Then
							_CntBuy += 1
							player.DrawToHands(3)
						Else
							'アクション＋１戻す
							_CntAction += 1
							SendGameInfo()
							Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
							If nPosit >= 0 Then
								player.Plays.RemoveAt(nPosit)
								playingCard.IsBack = True
								SendPlayCards()

								' Positions run from 1 (top) to deck size + 1 (bottom); for
								' example, with 4 cards in the deck, reply 5 inserts at index 4,
								' below all of them.
								Dim nExistsDeck As Integer = player.Decks.Count
								SendDataCount(playingCard, clsCard.Name(clsCard.CardNo.EnterPrise_Inventor) & "を置く位置を選択してください", useIndex,
												  "山札作成中", clsCard.CardNo.EnterPrise_Inventor, String.Empty, "上から", "枚目に置く", 1, nExistsDeck + 1)
								' st is reused for the position reply, and the range is checked
								' against the current deck size.
								Do Until _return.GetReturn(st) AndAlso st >= 1 AndAlso st <= player.Decks.Count + 1
								Loop

								'山札に追加
								SendBackCard(useIndex, clsCard.CardNo.EnterPrise_Inventor)
								' A new clsCard built from No_Exact is inserted, while the played
								' instance is only removed from Plays and flagged IsBack.
								player.Decks.Insert(st - 1, New clsCard(playingCard.No_Exact))
							End If
						End If


					Case clsCard.CardNo.EnterPrise_MillTown							'製粉所
						'＋１ドロー
						player.DrawToHands(1)

						'アクション＋２
						_CntAction += 2
						SendGameInfo()

						'手札を捨てる
						Dim sw As Integer
						If player.Hands.Count > 0 Then
							SendDataSelect(playingCard, "捨て札にするカードを選択してください", "", clsGame.SelectPlace.Hands, useIndex, False, False, "")
							' No cancel is accepted here: the reply must be a valid hand index, so
							' one card is always discarded when the hand is not empty.
							Do Until _return.GetReturn(sw) AndAlso sw >= 0 AndAlso sw < player.Hands.Count
							Loop
							Dim nCard As clsCard = player.Hands(sw)
							player.RemoveHands(nCard)
							DiscardCard(useIndex, nCard)
						End If

						'手札を公開し、条件に合うカードの枚数以下のコストのカードを獲得
						If player.Hands.Count > 0 Then
							' The reveal question is asked only if cards remain in hand after the
							' discard; reply 0 reveals.
							SendDataChoice(playingCard, "手札を公開しますか？", useIndex, useIndex, 1, "手札を...", "公開する", "公開しない")
							Do Until _return.GetReturn(sw)
							Loop
							SendSound(clsSound.SoundType.Cancel)
							If sw = 0 Then
								'確認のため手札を公開
								player.SendHandReveal()
								' The gain needs at least 3 cards of Gold, and their
								' count is used as the cost. Example: 4 such cards open a pick at
								' cost 4.
								Dim goldCount As Integer = player.Hands.FindAll(Function(c) c.No = clsCard.CardNo.Gold).Count
								If goldCount >= 3 AndAlso IsCanGainCost(goldCount, 0, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
									Dim gainNo As clsCard.CardNo
									' The player may decline, in which case WaitSupplySelect
									' returns CardNo.None and nothing is gained.
									gainNo = WaitSupplySelect(playingCard, useIndex, vbTab, "獲得しない", goldCount, 0, clsCard.CardType.System, clsCard.CardType.System)
									If gainNo <> clsCard.CardNo.None Then
										'カードを獲得
										GainCard(useIndex, gainNo)
									End If
								End If
							End If
						End If

					Case clsCard.CardNo.EnterPrise_Surveyor							'測量士
						'２ドロー
						player.DrawToHands(2)

						'勝利点ではないカードを捨てる
						If player.Hands.Exists(Function(c) c.IsType(clsCard.CardType.Victory) = False) Then
							Dim nCard As clsCard
							Do
								SendDataSelect(playingCard, "捨て札にする勝利点でないカードを選択してください", "捨てない", clsGame.SelectPlace.Hands, useIndex, False, False, "")
								SendErrPrompt(selText, useIndex)
								Do Until _return.GetReturn(cnt) AndAlso cnt < player.Hands.Count
								Loop
								If cnt < 0 Then
									'捨てないなら終了
									SendSound(clsSound.SoundType.Cancel)
									' Exit Select leaves the whole Surveyor case, so cancelling
									' also skips trashing this card and the gain below.
									Exit Select
								Else
									nCard = player.Hands(cnt)
									If nCard.IsType(clsCard.CardType.Victory) = False Then
										player.RemoveHands(nCard)
										DiscardCard(useIndex, nCard)
										Exit Do
									Else
										selText = "勝利点ではないカードを選択してください"
									End If
								End If
							Loop

							'このカードを廃棄
							Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
							If nPosit >= 0 Then
								player.Plays.RemoveAt(nPosit)
								TrashCard(useIndex, playingCard)
								playingCard.IsTrash = True
								SendPlayCards()
							End If

							'捨てたものと同じカードを獲得
							GainCard(useIndex, nCard.No)
						End If

					Case clsCard.CardNo.EnterPrise_TaxCollector						'徴税吏
						'＋２コイン
						_CntCoinPlus += 2
						SendGameInfo()

						'アタック
						Dim anIndex() As Integer = GetAnotherIndex(useIndex)
						For anLp As Integer = 0 To anIndex.Count - 1
							'ガード
							If viewCard.IsGuard(anIndex(anLp)) Then
								Continue For
							End If

							Dim target As clsPlayerData = _player(anIndex(anLp))
							'手札５以上の場合
							If target.Hands.Count >= 5 Then
								Dim nCard As clsCard
								'コストが２コイン以上のカードがない場合
								If target.Hands.Exists(Function(c) c.Coin >= 2) = False Then
									'手札を公開し終了
									target.SendHandReveal()
									Continue For
								End If
								target.IsAttacked = True				'攻撃対象
								SendPlayerList()
								'手番を鳴らす
								SendSound(clsSound.SoundType.Turn, CInt(target.ClientHandleSelect))
								Do
									' The target chooses from its own hand and cannot cancel; the
									' loop repeats until a card costing 2 coins or more is picked.
									SendDataSelect(playingCard, "廃棄するコストが２コイン以上のカードを選択してください", "", clsGame.SelectPlace.Hands, anIndex(anLp), False, True, "")
									SendErrPrompt(selText, anIndex(anLp))
									Do Until _return.GetReturn(cnt) AndAlso cnt >= 0 AndAlso cnt < target.Hands.Count
									Loop
									nCard = target.Hands(cnt)
									If nCard.Coin >= 2 Then Exit Do
									selText = "コストが２コイン以上のカードを選択してください"
								Loop
								target.RemoveHands(nCard)
								TrashCard(anIndex(anLp), nCard, False)

								' The target may then gain a card with a coin limit one below the
								' trashed card's cost and the same potion cost; for example,
								' trashing a cost-5 card passes 4.
								If IsCanGainCost(nCard.Coin - 1, nCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False) = True Then
									SendSound(clsSound.SoundType.Turn, CInt(target.ClientHandleSelect))
									Dim nGain As clsCard.CardNo = WaitSupplySelect(playingCard, anIndex(anLp), vbTab, "獲得しない", nCard.Coin - 1, nCard.Potion, clsCard.CardType.System, clsCard.CardType.System, False, False, True)
									If nGain <> clsCard.CardNo.None Then
										'カードを獲得
										GainCard(anIndex(anLp), nGain)
									Else
										SendSound(clsSound.SoundType.Cancel)
									End If
								End If

								' IsAttacked is cleared only for targets that went through the
								' trash step, and SendPlayerList after the loop refreshes every
								' player's state.
								target.IsAttacked = False		'防御解除
								target = Nothing
							End If
						Next anLp
						SendPlayerList()
						anIndex = Nothing
				End Select
				' Runs after every Action case, so counter changes made without their own
				' SendGameInfo still reach the clients.
				SendGameInfo()

			Case clsCard.ActionType.Treasure
				Select Case playingCard.No
					Case clsCard.CardNo.EnterPrise_Fund				'基金
						'コイン＋２
						_CntCoinPlus += 2
						SendGameInfo()

						Dim nPosit As Integer = player.Plays.IndexOf(playingCard)
						' The trash question is asked only while the card is still in Plays.
						' Answering 0 trashes it for +1 Buy and a Silver gained straight to hand.
						If nPosit >= 0 Then
							SendGameInfo()
							Dim sw As Integer
							SendDataChoice(playingCard, clsCard.Name(clsCard.CardNo.EnterPrise_Fund) & "を廃棄しますか？", useIndex, useIndex, 1, clsCard.Name(clsCard.CardNo.EnterPrise_Fund) & "を...", "廃棄する", "廃棄しない")
							Do Until _return.GetReturn(sw)
							Loop
							If sw = 0 Then
								player.Plays.RemoveAt(nPosit)
								TrashCard(useIndex, playingCard, False)
								playingCard.IsTrash = True
								SendPlayCards()
								'購入＋１
								_CntBuy += 1
								SendGameInfo()
								'銀貨を手札に獲得
								GainCard(useIndex, clsCard.CardNo.Silver, GainPosition.Hand)
							Else
								SendSound(clsSound.SoundType.Cancel)
							End If
						End If
				End Select


			Case clsCard.ActionType.GameEnd
				Select Case playingCard.No
					Case clsCard.CardNo.EnterPrise_Floodgate		'水門
						' In the GameEnd step this card adds 2 to the owner's victory points.
						player.Victory += 2
				End Select

			Case clsCard.ActionType.GainThis
				Select Case playingCard.No
					Case clsCard.CardNo.EnterPrise_Floodgate		'水門
						Dim cnt2 As Integer
						' Up to five hand cards can be set aside, one per prompt, and the loop
						' stops early on a negative reply or an empty hand.
						For cnt2 = 0 To 4
							If player.Hands.Count <= 0 Then Exit For
							SendGameInfo()
							SendDataSelect(playingCard, "脇に置くカードを選択してください", "終了", clsGame.SelectPlace.Hands, useIndex, False, False, "")
							Dim sw As Integer
							Do Until _return.GetReturn(sw) AndAlso sw < player.Hands.Count
							Loop
							SendSound(clsSound.SoundType.Cancel)
							If sw < 0 Then
								SendSound(clsSound.SoundType.Cancel)
								Exit For
							End If
							Dim asideCard As clsCard
							asideCard = player.Hands(sw)
							player.RemoveHands(asideCard)
							' The card is recorded by number with AddAside, and the animation
							' shows only a card back, so the other players never see which card it
							' was.
							player.AddAside(asideCard.No, True)
							SendDiscardAnime(useIndex, clsCard.CardNo.Back)
						Next cnt2
				End Select

			Case clsCard.ActionType.Attacked
				Select Case playingCard.No
					Case clsCard.CardNo.EnterPrise_Clerk						'事務員
						' Reacting to an attack, the owner reveals this card and then trashes any
						' number of hand cards until a negative reply or an empty hand.
						SendRevealAnime(useIndex, clsCard.CardNo.EnterPrise_Clerk)
						Dim trashedCards As New List(Of clsCard)
						Do While player.Hands.Count > 0
							SendGameInfo()
							SendDataSelect(playingCard, "廃棄するカードを選択してください", "終了", clsGame.SelectPlace.Hands, useIndex, False, False, "")
							Dim sw As Integer
							Do Until _return.GetReturn(sw) AndAlso sw < player.Hands.Count
							Loop
							If sw < 0 Then
								SendSound(clsSound.SoundType.Cancel)
								Exit Do
							End If
							Dim nCard As clsCard = player.Hands(sw)
							player.RemoveHands(nCard)
							trashedCards.Add(nCard)
							TrashCard(useIndex, nCard)
						Loop
						' As with the Exchange case, each trashed card goes through TrashCard a
						' second time, with extra flags, once the picking ends.
						For Each trashedCard In trashedCards
							TrashCard(useIndex, trashedCard, False, True)
						Next trashedCard
						trashedCards.Clear()
				End Select

		End Select


		player = Nothing


	End Sub

#End Region

End Class
