' Runs the clean-up, end-of-game, attack-reaction and action-played steps of the turn, plus the
' game-end and buy checks. Each phase walks the players' card lists and hands the work to
' PlayCard. Triggered effects are gathered into a list of clsStackEffect and resolved one at a
' time. When a choice is needed, it is sent to the client and the method spins on
' _return.GetReturn until the answer arrives. The phases share _turn, _player, _possessionCL and
' _playView, and PhaseCleanUp checks IsGameEnd before it moves _turn and the possession seat.
Option Explicit On
Option Strict On

Partial Public Class clsGame

#Region "メンバ変数"
	'ゲームフェイズ
	'サプライ情報
	'プレイヤー情報
	'現在のプレイヤー
	'現在の手番種類
	'返答受信クラス
#End Region

#Region "クリーンナップフェイズ"
	''' <summary>
	''' クリーンナップフェイズ
	''' </summary>
	Private Function PhaseCleanUp() As Boolean
		' This flag is never assigned in this method, so it stays False wherever it is passed
		' below.
		Dim isBackInsteadDiscardUsed As Boolean
		Dim stackList As New List(Of clsStackEffect)
		'フェイズ設定
		_phase = TurnPhase.CleanUp

		'手番プレイヤー情報取得
		Dim player As clsPlayerData = _player(_turn)
		'プレイカードから誓約カード回収
		Dim oathCard As clsCard
		Dim oathPlayer As clsPlayerData
		' Each pass removes one card matching IsTrashCleanUpCard from Plays and trashes it, so the
		' loop ends once none remain. Every player index listed on that card gains one sin token
		' and draws one card; for example, PlayerIdx {0,2} gives players 0 and 2 one each.
		Do
			oathCard = player.Plays.Find(AddressOf IsTrashCleanUpCard)
			If oathCard Is Nothing Then Exit Do
			player.Plays.Remove(oathCard)
			oathCard.IsTrash = True
			SendPlayCards(-1)
			TrashCard(_turn, oathCard, False, False)
			For Each i As Integer In oathCard.PlayerIdx
				oathPlayer = _player(i)

				GainSinToken(i, 1)
				oathPlayer.DrawToHands(1)
				oathPlayer = Nothing
			Next
		Loop

		'バックインスタントディスカードの設定
		For i As Integer = 0 To player.SchemeCnt - 1
			' Each counted use replays its effect at clean-up, and both counts are zeroed
			' afterwards so the next turn starts from zero.
			PlayScheme(_turn, clsCard.CardNo.Scheme)
		Next
		For i As Integer = 0 To player.MausoleumCnt - 1
			PlayScheme(_turn, clsCard.CardNo.Salvation_Mausoleum)
		Next
		player.MausoleumCnt = 0
		player.SchemeCnt = 0
		For Each card As clsCard In player.Plays
			card.IsPlayed = False
		Next
		'ディスプレーなどの表向きカードを戻す
		Dim card_ As clsCard
		Do
			card_ = player.Plays.Find(AddressOf IsNotPlayed)
			If card_ Is Nothing Then Exit Do
			card_.IsPlayed = True
			' IsPlayed is set before the play, so IsNotPlayed does not find the same card again.
			PlayCard(_turn, card_, clsCard.ActionType.CleanUpStart, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
		Loop

		Dim isBackInsteadDiscard As Boolean = False
		'ディスカード先の設定
		'①ディスカードされた場合、捨て札の代わりに山札に戻す
		'　ディスカード先指定先がプレイヤーの手番に一任
		'②山札の一番上に置く、山札の一番下に置く、庭に置く
		'　カード処理に委託
		player.Discards.AddRange(player.Hands)
		Dim durationList As New List(Of clsCard)

		' Permanents and durations still waiting to fire stay in play and are skipped. A duration
		' whose IsDuration is already True has finished and is treated like any other card.
		For Each card As clsCard In player.Plays
			If card.IsType(clsCard.CardType.Permanent) Then Continue For
			If ((card.IsType(clsCard.CardType.Duration) AndAlso card.IsNotDurationEffect = False) OrElse card.IsMultiDuration) AndAlso card.IsDuration = False Then Continue For

			' Only one BackInsteadDiscard entry is added, however many such cards are in play.
			If isBackInsteadDiscard = False AndAlso card.IsBackInsteadDis Then
				stackList.Add(New clsStackEffect(New clsCard(clsCard.CardNo.BackInsteadDiscard), clsCard.ActionType.CleanUpDiscard))
				isBackInsteadDiscard = True
			End If
			If IsEffectOccur(_turn, card, Nothing, GainPosition.Other, clsCard.ActionType.CleanUpDiscard) = True Then
				stackList.Add(New clsStackEffect(card, clsCard.ActionType.CleanUpDiscard))
			End If
		Next
		' When that entry is the only effect, there is nothing to choose. The marked cards are
		' pulled from play and fresh copies go to the deck top in BackInsteadDisIndex order.
		If isBackInsteadDiscard AndAlso stackList.Count = 1 Then
			' The array bound is inclusive, so a count of 2 makes slots 0 to 2; unfilled slots are
			' skipped below.
			Dim cards() As clsCard = New clsCard(player.GetBackInsteadDisCount()) {}
			Dim backCard As clsCard = Nothing
			Do
				backCard = player.Plays.Find(AddressOf clsGame.IsBackInsteadDiscard)
				If backCard Is Nothing Then Exit Do

				RemovePlayedCard(_turn, backCard)
				cards(backCard.BackInsteadDisIndex) = backCard
			Loop
			For i As Integer = 0 To cards.Count - 1
				If cards(i) Is Nothing Then Continue For
				PutDeckTopCard(_turn, New clsCard(cards(i).No_Exact), clsCard.CardNo.None, True)
			Next i
			cards = Nothing
		Else
			' stackView is passed to GetStackSendStr and then used to turn the client's answer
			' into a stackList index. An empty string means no choice is needed, and the first
			' pending entry is resolved directly.
			Dim stackView() As Integer = {0}

			Do While stackList.Exists(AddressOf IsNotPlayEffect)
				Dim str As String = GetStackSendStr(stackList, stackView)

				Dim index As Integer
				If String.IsNullOrEmpty(str) Then
					index = stackList.FindIndex(AddressOf IsNotPlayEffect)
				Else
					SendStackChoice(StackType.DisCard, Nothing, _turn, str)
					' Busy-waits for the client's answer. An index outside stackView goes back
					' through Continue Do and re-sends the same choice, since nothing has changed.
					Do While _return.GetReturn(index) = False
					Loop
					If index < 0 OrElse index >= stackView.Length Then Continue Do
					SendSound(clsSound.SoundType.Cancel, -1)

					index = stackView(index)
				End If

				With stackList(index)
					' IsPlay takes isBackInsteadDiscardUsed, which stays False. The entry
					' therefore leaves the loop only when the re-check below finds that
					' IsEffectOccur no longer holds for it.
					PlayCard(_turn, .Card, .Type, False, False, Nothing, GainPosition.Other, "", False, isBackInsteadDiscardUsed, False, Nothing)
					.IsPlay = isBackInsteadDiscardUsed
				End With
				' After each resolution, every unresolved entry is re-checked because the effect
				' just played can stop others from applying. An entry that no longer applies is
				' marked played and drops out.
				For Each stack_ As clsStackEffect In stackList
					If stack_.IsPlay Then Continue For
					stack_.IsPlay = IsEffectOccur(_turn, stack_.Card, Nothing, GainPosition.Other, stack_.Type) = False
				Next
			Loop
		End If


		'永続カードと継続カードを戻す
		Dim durationCardList As New List(Of clsCard)
		' PermanentCards is rebuilt from the permanents found in play, so it matches Plays after
		' clean-up.
		player.PermanentCards.Clear()
		For Each card As clsCard In player.Plays
			If card.IsType(clsCard.CardType.Permanent) Then
				durationCardList.Add(card)
				'永続カードを場所として扱うものがあるかもしれないので、追加しておく
				player.AddPermanent(card.No)
				Continue For
			End If
			' A duration is kept through one clean-up. The first time, IsDuration is set and the
			' card stays; at the next clean-up it falls through and is discarded.
			If (card.IsType(clsCard.CardType.Duration) AndAlso card.IsNotDurationEffect = False) OrElse card.IsMultiDuration Then
				If card.IsDuration = False Then
					card.IsDuration = True
					player.AddDuration(card.No)
					durationList.Add(card)
					Continue For
				End If
			End If
			' The RemoveInPlay effect fires before the card moves to Discards. Cost reductions and
			' flags are then cleared on it.
			PlayCard(_turn, card, clsCard.ActionType.RemoveInPlay, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
			player.Discards.Add(card)
			clsCard.ClearDecreaseCost(card)
			card.ClearFlg()
		Next
		player.Hands.Clear()
		player.Plays.Clear()
		' Plays is rebuilt with permanents first, then the durations kept this turn.
		player.Plays.AddRange(durationCardList)
		player.Plays.AddRange(durationList)
		durationList.Clear()

		player.SendDurationCard(-1)
		player.SendPermanentCard(-1)

		For Each card As clsCard In player.Discards
			card.RestoreBandOfMisfits()
		Next
		For Each card As clsCard In player.Decks
			card.RestoreBandOfMisfits()
		Next

		player.SendDiscardTop(-1)
		player.SendHandCards(0)
		SendData("MEGPLSE" & vbTab, -1, -1)
		_playView.Clear()
		player.SendPlayerInfo(-1)
		clsCard.ClearNotBuy()
		SendSupplyCount(-1)
		clsCard.ClearDecreaseCostAll()
		_coppersmithCount = 0

		'手札を5枚に補充
		player.DrawToHands(player.ThisDraw)
		' ThisDraw sets the size of this refill and is reset to 5 afterwards, so a change made
		' during the turn affects only this draw.
		player.ThisDraw = 5
		'プレイデータクリア
		Call player.GainFix()
		player.SendPrevGain(-1)
		player.BackPossessionTrash()

		'ゲーム終了判定
		If IsGameEnd() Then
			' False ends the game without passing the turn; True means play continues.
			Return False
		End If
		If _player.Count = 1 Then
			SendSoloPlay()
		End If

		'次の人に手番 
		Dim indexP As Integer = GetPrevIndex(_turn)
		' An outpost grants an extra turn only while TurnCount is at most 1. A player already in
		' an extra turn (TurnCount 2) passes on. The same player keeps the turn and any possession
		' seat is handed back.
		If player.IsOutPost And player.TurnCount <= 1 Then
			If _possessionCL <> Nothing Then
				ChangeSeat(CInt(_possessionCL), indexP)
				'ビジブルクリックミーの表示
				SendShowClickMe(-1)
				_possessionCL = Nothing
			End If
			player.NowTurnType = clsPlayerData.TurnType.Add
			player.ClientHandleSelect = player.ClientHandle
		Else
			' The turn only advances when no possession is pending and the current player has
			' already had their normal turn. Example: player 0 ends, and player 1 has
			' PossessionCnt 1. The turn moves to 1 and the flag is set, so player 1's possessed
			' turn runs first. At its clean-up the count is 0 but the flag is still True, so
			' player 1 keeps the turn and plays normally.
			If player.PossessionCnt = 0 AndAlso player.IsNormalTurnPlayYet = False Then
				SendShowClickMe(-1)
				_turn = _turn + 1
				If _turn >= _player.Count Then
					_turn = 0
				End If
				player.TurnCount = 0
				indexP = GetPrevIndex(_turn)
				_player(_turn).IsNormalTurnPlayYet = True
			End If
			Dim playerP As clsPlayerData = _player(_turn)
			If playerP.PossessionCnt > 0 Then
				'憑依がある場合、操る人を決定させる
				playerP.PossessionCnt -= 1
				' _possessionCL holds the client of the player at GetPrevIndex(_turn), who
				' controls this turn. ChangeSeat gives them the seat, and the stored handle is
				' used later to give it back.
				_possessionCL = _player(indexP).ClientHandle
				playerP.NowTurnType = clsPlayerData.TurnType.Possession
				ChangeSeat(CInt(_possessionCL), _turn)

			Else
				If _possessionCL <> Nothing Then
					'操られている人が居る場合
					ChangeSeat(CInt(_possessionCL), indexP)
					'ビジブルクリックミーの表示
					SendShowClickMe(-1)
					_possessionCL = Nothing
				End If
				playerP.NowTurnType = clsPlayerData.TurnType.Normal
				playerP.ClientHandleSelect = playerP.ClientHandle
				playerP.IsNormalTurnPlayYet = False
			End If
			playerP = Nothing
		End If

		' _turn now points at whoever plays next. TurnCount counts their consecutive turns and is
		' reset to 0 only when the turn passes away from a player.
		player = _player(_turn)
		player.TurnCount += 1
		player.IsOutPost = False
		player = Nothing
		Return True
	End Function
#End Region

#Region "終了時フェイズ"
	''' <summary>
	''' 終了時フェイズ
	''' </summary>
	Private Sub PhaseGameEndPrev()
		Dim isEndPrev As Boolean
		Dim player As clsPlayerData
		Dim useIndex As Integer
		Dim isFirst As Boolean
		Dim useCard As clsCard

		' EndGame runs on every player before the check. If no deck holds an end-of-game card,
		' nothing else happens.
		For Each player In _player
			player.EndGame()
			If player.Decks.Exists(AddressOf HasGameEndPrev) Then isEndPrev = True
		Next
		If isEndPrev = False Then
			Return
		End If

		'カード選択
		'カード実行
		'終了時フェイズ破棄
		'次カードへ

		'憑依の制御を行っているプレイヤー
		useIndex = GetPrevIndex(_turn)

		' The possession seat is returned, and the turn player's screen is set to the Add view
		' before the end-of-game choices start.
		player = _player(_turn)
		If _possessionCL <> Nothing Then ChangeSeat(CInt(_possessionCL), useIndex)
		_possessionCL = Nothing

		'通常の画面表示
		player.NowTurnType = clsPlayerData.TurnType.Add
		player.ClientHandleSelect = player.ClientHandle
		player = Nothing
		_phase = TurnPhase.EndGame
		_gamePhase = GamePhase.GameEndPrev
		SendGamePhase(-1)
		For i As Integer = 0 To _player.Count - 1
			' _turn is moved to each player in order, so the prompt and player list target them.
			_turn = i
			SendPlayerList(-1)
			player = _player(i)
			'ソートとデータの送信
			player.Decks.Sort(AddressOf clsCard.SortCardNo)
			player.SendPlayerInfo(-1)

			'カードを使用する
			isFirst = True
			Do While player.Decks.Exists(AddressOf HasGameEndPrevNotPlaying)
				player.SendEndPrevCards(True, isFirst)
				If isFirst Then
					SendSound(clsSound.SoundType.Turn, CInt(player.ClientHandleSelect))
				End If
				SendDataSelect("使用する終了時効果カードを選択してください", "使用する終了時カードを選択中", "", SelectPlace.Hands, _turn, False, False)
				Dim returnIndex As Integer
				Do While _return.GetReturn(returnIndex) = False
				Loop

				' Out-of-range picks, or cards lacking a usable GameEndPrev effect, are ignored.
				' The prompt repeats while any unplayed end-of-game card remains.
				If returnIndex >= 0 AndAlso returnIndex < player.Decks.Count Then
					useCard = player.Decks(returnIndex)

					' Requiring PlayingState Yet ensures each end-of-game card is used once. The
					' loop continues while any card still matches HasGameEndPrevNotPlaying.
					If useCard(clsCard.ActionType.GameEndPrev) AndAlso useCard.PlayingState = clsCard.PlayState.Yet Then
						useCard.PlayingState = clsCard.PlayState.Playing
						player.SendEndPrevCards(False, False)
						SendSound(clsSound.SoundType.Action, -1)
						PlayCard(_turn, useCard, clsCard.ActionType.GameEndPrev, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
						useCard.PlayingState = clsCard.PlayState.Played
					End If
				End If
				isFirst = False
			Loop
			player = Nothing
		Next i

	End Sub
#End Region

#Region "アタックリアクションフェイズ"
	''' <summary>
	'''アタックリアクションフェイズ
	''' </summary>
	''' <param name="useIndex">カード使用プレイヤー</param>
	''' <param name="playingCard">使用カード</param>
	Private Sub PhaseAttackReact(ByVal useIndex As Integer, ByVal playingCard As clsCard)
		' Guard flags are cleared so that each target's guard is recorded afresh for this attack.
		playingCard.ClearGuard()
		Dim anotherIndex() As Integer = GetAnotherIndex(useIndex)

		For Each index As Integer In anotherIndex
			Dim player As clsPlayerData = _player(index)

			For Each card As clsCard In player.Plays
				' AttackedInPlay effects of cards already in play fire before any reaction is
				' offered.
				If card(clsCard.ActionType.AttackedInPlay) Then
					PlayCard(index, card, clsCard.ActionType.AttackedInPlay, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
				End If
			Next
			If player.Hands.Exists(AddressOf HasAttacked) Then
				player.IsReaction = True
				SendPlayerList(-1)
				SendSound(clsSound.SoundType.Turn, CInt(player.ClientHandleSelect))
				Dim returnIndex As Integer
				' Re-prompts until the player picks the finish button (-1) or no reaction card
				' remains in hand. Invalid indexes, or cards without an Attacked effect, just
				' repeat the prompt.
				Do
					SendDataSelect("使用するリアクションカードを選択してください", "使用するリアクションカードを選択中", "終了", SelectPlace.Hands, index, False, False)
					Do While _return.GetReturn(returnIndex) = False
					Loop
					Select Case returnIndex
						Case -1
							SendSound(clsSound.SoundType._Next, -1)
							Exit Do
						Case Else
							If returnIndex >= 0 AndAlso player.Hands.Count > returnIndex Then
								If player.Hands(returnIndex)(clsCard.ActionType.Attacked) Then PlayCard(index, player.Hands(returnIndex), clsCard.ActionType.Attacked, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
							End If
					End Select
				Loop While player.Hands.Exists(AddressOf HasAttacked)
				player.IsReaction = False
				SendPlayerList(-1)
			End If
			' The target's guard state after reacting is stored on the playing card under that
			' target's index.
			If player.IsGuard Then
				playingCard.IsGuard(index) = True
			End If
			player = Nothing
		Next
		' Draws owed through DrawBeforeAttack happen in a second pass, after every target has
		' reacted, and the owed count is then reset.
		For Each index As Integer In anotherIndex
			Dim player As clsPlayerData = _player(index)
			If player.DrawBeforeAttack > 0 Then
				player.DrawToHands(player.DrawBeforeAttack)
			End If
			player.DrawBeforeAttack = 0
			player = Nothing
		Next
	End Sub
#End Region

#Region "アクション使用フェイズ"
	''' <summary>
	''' アクション使用フェイズ
	''' </summary>
	Private Sub PhaseActionUse(ByVal useIndex As Integer, ByVal playingCard As clsCard)
		Dim stackList As New List(Of clsStackEffect)
		Dim stackView() As Integer = {0}

		'アクション使用時のイベント
		'選択する
		'カード効果を解決する
		'次カードへ
		Dim player As clsPlayerData = _player(useIndex)
		' The user's own in-play effects are resolved before any other player's.
		For Each card As clsCard In player.Plays
			If IsEffectOccur(useIndex, card, playingCard, GainPosition.Other, clsCard.ActionType.UseAction) Then
				stackList.Add(New clsStackEffect(card, clsCard.ActionType.UseAction))
			End If
		Next
		Do While stackList.Exists(AddressOf IsNotPlayEffect)
			'スタック送信用選択表示
			Dim str As String = GetStackSendStr(stackList, stackView)
			'使用するカードが１枚じゃない場合
			Dim index As Integer
			If String.IsNullOrEmpty(str) Then
				'１枚だけなら強制発動
				index = stackList.FindIndex(AddressOf IsNotPlayEffect)
			Else
				'選択して使用する場合
				SendStackChoice(StackType.UseAcntion, playingCard, useIndex, str)
				Do While _return.GetReturn(index) = False
				Loop
				If index < 0 OrElse index >= stackView.Length Then Continue Do

				index = stackView(index)
			End If

			With stackList(index)
				' IsPlay is set before PlayCard, so this entry cannot be picked again even if the
				' re-check still finds it applicable.
				.IsPlay = True
				PlayCard(useIndex, .Card, .Type, False, False, playingCard, GainPosition.Other, "", False, True, False, Nothing)
			End With
			For Each stack_ As clsStackEffect In stackList
				If stack_.IsPlay Then Continue For
				stack_.IsPlay = IsEffectOccur(useIndex, stack_.Card, playingCard, GainPosition.Other, stack_.Type) = False
			Next
		Loop
		player = Nothing

		Dim index_ As Integer
		Dim anotherPlayerIndex() As Integer = GetAnotherIndex(useIndex)
		For Each index_ In anotherPlayerIndex
			player = _player(index_)
			stackList.Clear()

			' For each other player, a card in play gets a UseAction entry if that applies,
			' otherwise a UseActionAnother entry, never both.
			For Each card As clsCard In player.Plays
				If IsEffectOccur(index_, card, playingCard, GainPosition.Other, clsCard.ActionType.UseAction) Then
					stackList.Add(New clsStackEffect(card, clsCard.ActionType.UseAction))
				ElseIf IsEffectOccur(index_, card, playingCard, GainPosition.Other, clsCard.ActionType.UseActionAnother) Then
					stackList.Add(New clsStackEffect(card, clsCard.ActionType.UseActionAnother))
				End If
			Next
			For Each card As clsCard In player.Hands
				If IsEffectOccur(index_, card, playingCard, GainPosition.Other, clsCard.ActionType.UseActionAnotherInHand) Then
					stackList.Add(New clsStackEffect(card, clsCard.ActionType.UseActionAnotherInHand))
				End If
			Next
			'スタックを解決する
			Dim isCancel As Boolean = True
			Dim anotherStackView() As Integer = {0}
			Do While stackList.Exists(AddressOf IsNotPlayEffect)
				Dim str As String = GetStackSendStr(stackList, anotherStackView)
				Dim index As Integer
				If String.IsNullOrEmpty(str) Then
					index = stackList.FindIndex(AddressOf IsNotPlayEffect)
				Else
					SendStackChoice(StackType.UseAcntion, playingCard, index_, str)
					Do While _return.GetReturn(index) = False
					Loop
					If index < 0 OrElse index >= anotherStackView.Length Then Continue Do
					index = anotherStackView(index)
				End If

				With stackList(index)
					.IsPlay = True
					PlayCard(index_, .Card, .Type, False, False, playingCard, GainPosition.Other, "", isCancel, True, False, Nothing)
				End With
				'手札にある間の能力の場合
				'①スタックに載せるカードは無くなったが手札にあるため、スタックに載せる
				'②すでに使用解決を行っているため、２度使えない
				For Each card As clsCard In player.Hands
					' The hand is rescanned after each resolution because the effect may have
					' changed it. The reference check stops a card already listed from being added
					' twice, so each hand card resolves at most once.
					If IsEffectOccur(index_, card, playingCard, GainPosition.Other, clsCard.ActionType.UseActionAnotherInHand) AndAlso stackList.Exists(Function(s) s.Card Is card) = False Then
						stackList.Add(New clsStackEffect(card, clsCard.ActionType.UseActionAnotherInHand))
					End If
				Next
				For Each stack_ As clsStackEffect In stackList
					If stack_.IsPlay Then Continue For
					stack_.IsPlay = IsEffectOccur(index_, stack_.Card, playingCard, GainPosition.Other, stack_.Type) = False
				Next
			Loop
			player = Nothing
		Next
	End Sub
#End Region

#Region "サプライ・購入"
	''' <summary>
	''' ゲーム終了判定
	''' </summary>
	Private Function IsGameEnd() As Boolean
		' The game ends when the Province pile is empty, or when a Colony pile exists and is
		' empty.
		If _supply(clsSupplyData.SupplyIndex.Province).Count = 0 Then
			Return True
		End If

		If _supply(clsSupplyData.SupplyIndex.Colony) IsNot Nothing Then
			If _supply(clsSupplyData.SupplyIndex.Colony).Count = 0 Then Return True
		End If

		' Only non-null piles with IsSupply set are counted. For example, three such piles at 0
		' end the game, while two do not.
		Dim emptyCount As Integer = 0
		For Each supply As clsSupplyData In _supply
			If supply Is Nothing Then Continue For
			If supply.IsSupply = False Then Continue For
			If supply.Count <= 0 Then
				emptyCount += 1
			End If
		Next
		If emptyCount >= 3 Then
			Return True
		End If
		Return False
	End Function

	Private Function IsCanBuy(ByVal supply As clsSupplyData, ByRef err As String) As Boolean
		' Grand Market is refused while any copper is in the current player's play area, before
		' the other checks.
		If supply.No = clsCard.CardNo.GrandMarket Then
			If _player(_turn).Plays.Exists(AddressOf IsCopper) Then
				err = "このカードは購入できません"
				Return False
			End If
		End If
		' The checks run in order: not buyable, then empty pile, then coin and potion cost. err is
		' set only when False is returned.
		If supply.IsNotBuy Then
			err = "このカードは購入できません"
		ElseIf supply.Count = 0 Then
			err = "カードがありません"
		ElseIf supply.Coin <= CoinCount AndAlso supply.Potion <= _CntPotion Then
			Return True
		Else
			err = "コストが足りません"
		End If
		Return False
	End Function
#End Region

#Region "効果処理"
	''' <summary>
	''' プレイゾーンにカードを追加
	''' </summary>
	''' <param name="player">プレイ者</param>
	''' <param name="card">プレイカード</param>
	Private Sub AddPlays(ByVal player As Integer, ByVal card As clsCard, ByVal dummy As Boolean, ByRef viewCard As clsCard, ByVal actType As clsCard.ActionType)
		Dim sendStr As String = "MEGPLAD"
		' With dummy, no card moves; the viewCard passed in is shown again and marked IsMulti.
		' Otherwise the card becomes viewCard for the caller, joins _playView and Plays, and its
		' InPlay effect fires.
		If dummy Then
			_playView.Add(viewCard)
			viewCard.IsMulti = True
		Else
			card.ClearFlg()
			viewCard = card
			_playView.Add(card)
			_player(player).Plays.Add(card)
			PlayCard(player, card, clsCard.ActionType.InPlay, False, False, Nothing, GainPosition.Other, "", False, True, False, Nothing)
		End If

		'プレイゾーンにカードを移動する際の音声を再生
		Select Case actType
			Case clsCard.ActionType.Action
				SendSound(clsSound.SoundType.Action, -1)
			Case clsCard.ActionType.Treasure
				SendSound(clsSound.SoundType.Coin, -1)
		End Select
		' The message is built from viewCard, so the dummy and real paths send the same form to
		' every client.
		sendStr &= vbTab & viewCard.GetSendStr
		SendData(sendStr, -1, -1)
	End Sub
#End Region


End Class
