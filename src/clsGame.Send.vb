' Builds tab-separated protocol messages, each starting with a tag such as "MEGSELE" or "MEFTRS",
' and hands them to SendData for one client or for all of them. Prompts that need an answer take
' an index from GetSelIndex and register it with _return.WaitReturn. SendRevealSetting and
' SendUseCoinToken then poll _return.GetReturn until the answer arrives. Several senders also
' store the message in each player's PrevSendData and in _prevSendAnother, so each player's last
' view can be sent again. PlayCard registers a played card, runs the action-use and
' attack-reaction phases, hands off to the handler for the card's set, and then settles
' post-attack draws and guard flags.
Partial Public Class clsGame

#Region "メンバー変数"
    '各プレイヤーのデータ
    'ゲームの状態
    '【固有設定変数】
    '初手の設定
    '【ゲームの状態】
    '【共通の変数】
    'ターンプレイヤ－番号
    '進捗状況
    '廃棄カード
#End Region

#Region "サーバー→クライアント通信関数"

#Region "選択要求通信"

    '《概要》効果を処理する順番の選択要求通信関数
    Private Sub SendStackChoice(ByVal type As StackType, ByVal targetCard As clsCard, ByVal target As Integer, ByVal choice As String)
        Dim choicePrompt, prompt, phaseName As String
        Dim input As String
        Dim i As Integer
        Dim segSendData() As String

        ' All three strings start empty. If the StackType matches none of the five cases, the
        ' message still goes out, with an empty phase name and a bare suffix as the list caption.
        phaseName = String.Empty
        choicePrompt = String.Empty
        prompt = String.Empty

        Select Case type
            Case StackType.Buy
                phaseName = "購入"
                ' Only the Buy, Gain and Trash prompts read targetCard.Name. DisCard and
                ' UseAcntion never touch targetCard, so it may be Nothing for those types.
                prompt = targetCard.Name + " を購入したので、購入時効果を順番に選択してください"
            Case StackType.Gain
                phaseName = "獲得"
                prompt = targetCard.Name + " を獲得したので、獲得時効果を順番に選択してください"
            Case StackType.DisCard
                phaseName = "捨て札"
                prompt = "プレイ場から捨て札に移動する時の効果を順番に選択してください"
            Case StackType.UseAcntion
                phaseName = "ｱｸｼｮﾝ使用"
                prompt = "アクションが使用されたので効果を順番に選択してください"
            Case StackType.Trash
                phaseName = "廃棄"
                prompt = targetCard.Name + " を廃棄したので、廃棄時効果を順番に選択してください"
        End Select

        ' The list caption must be built from the bare phase name before the next line adds the
        ' suffix. For example, "購入" gives the caption "購入時効果があるｶｰﾄﾞ" and the title "購入時効果", a line
        ' break, then "選択中".
        choicePrompt = phaseName + "時効果があるｶｰﾄﾞ"
        phaseName += "時効果" & vbCrLf & "選択中"
        '最終的に確認用のindexを送っていただく
        input = GetSelIndex()

        ' The target player's message carries the selection index, the phase number, the title,
        ' the prompt, a constant "6", the target index, a constant "1", the list caption and the
        ' choice string.
        segSendData = {"MEGSELE", _
        input, _
        CInt(_phase).ToString, _
        phaseName, _
        prompt, _
        "6", _
        target.ToString, _
        "1", _
        choicePrompt, _
        choice}

        _player(target).PrevSendData = Join(segSendData, vbTab)

        ' Every other player gets "Err" in place of the selection index and 0 in place of the "6".
        ' The title's line break becomes "を", so "購入時効果" plus line break plus "選択中" reads
        ' "購入時効果を選択中".
        segSendData = {"MEGSELE", _
        "Err", _
        CInt(_phase).ToString, _
        phaseName, _
        Replace(phaseName, vbCrLf, "を"), _
        0.ToString, _
        target.ToString}
        _prevSendAnother = Join(segSendData, vbTab)

        ' SendData receives both messages and the target's send client, so the target and everyone
        ' else get different texts.
        SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)

        ' Each non-target player's PrevSendData is overwritten with the waiting message, so a
        ' resend shows each player the view they were last given.
        For i = 0 To _player.Count - 1
            If target <> i Then
                _player(i).PrevSendData = _prevSendAnother
            End If
        Next

        ' The pending answer is registered under the target's index. Unlike SendRevealSetting and
        ' SendUseCoinToken, this method does not poll GetReturn itself.
        Me._return.WaitReturn(target, input)

        SendShowClickMe(target)
    End Sub

    Private Sub SendGameInfo(Optional ByVal cl As Integer = -1)

        Dim sendStr As String
        ' The fields are, in order: remaining actions, buys, coins, potions and the TR token
        ' count. As in the other Send* helpers, cl is passed straight through to SendData.
        sendStr = "MEGGMIF"
        sendStr += vbTab & Me._CntAction.ToString
        sendStr += vbTab & Me._CntBuy.ToString
        sendStr += vbTab & Me.CoinCount.ToString
        sendStr += vbTab & Me._CntPotion.ToString
        sendStr += vbTab & Me._CntTRToken.ToString
        SendData(sendStr, cl, -1)

    End Sub

    Private Sub SendPlayerList(Optional ByVal cl As Integer = -1)
        Dim sendStr As String
        Dim i As Integer
        sendStr = "MEGPLYL"

        '状態を表す数字
        'デフォルト:1,着席済:2,プレイ中:3 
        '>>プレイ中はターンのプレイヤー:4,追加ターンのプレイヤー:5,憑依中のプレイヤー:6,攻撃を受けたプレイヤー:7,リアクション待ち:8
        If _gamePhase <> GamePhase.Start Then 'ゲームが始まっていれば特殊処理

            ' After the start phase, exactly four slots are always written. A slot with no player
            ' gives an empty name and state 0, because the opening tab plus the tab before 0 make
            ' "\t\t0".
            For i = 0 To 3
                sendStr += vbTab
                If i < _player.Count Then
                    sendStr += _player(i).Name & vbTab
                    ' Only the turn player gets 4, 5 or 6, according to NowTurnType. A turn type
                    ' outside these three cases appends no state at all.
                    If i = _turn Then
                        '現在プレイ中なので細かい区別をする
                        Select Case _player(_turn).NowTurnType
                            Case clsPlayerData.TurnType.Normal
                                sendStr += 4.ToString
                            Case clsPlayerData.TurnType.Add
                                sendStr += 5.ToString
                            Case clsPlayerData.TurnType.Possession
                                sendStr += 6.ToString
                        End Select
                    Else
                        ' Reaction wait (8) is checked first, so a player who is both attacked and
                        ' reacting is reported as 8, not 7.
                        If _player(i).IsReaction Then
                            sendStr += 8.ToString
                        ElseIf _player(i).IsAttacked Then
                            sendStr += 7.ToString
                        Else
                            sendStr += 3.ToString
                        End If
                    End If
                Else
                    sendStr += vbTab & 0.ToString
                End If
            Next

        Else 'ゲームが始まっていない場合の処理

            ' Before the game starts, the slot count follows _sitDown rather than a fixed four. An
            ' empty seat gives an empty name and 0, and a seated player gives 2 when IsGameOK is
            ' set, else 1.
            For i = 0 To _sitDown.Count - 1
                sendStr += vbTab
                If _sitDown(i) Is Nothing Then
                    sendStr += vbTab & 0.ToString
                Else
                    sendStr += _sitDown(i).Name & vbTab _
                     & IIf(_sitDown(i).IsGameOK, 2, 1).ToString
                End If
            Next

        End If

        SendData(sendStr, cl, -1)

    End Sub


    Private Sub SendSupplyNo(Optional ByVal cl As Integer = -1)

        Dim i As Integer
        Dim sendStr As String
        sendStr = "MEGSPIN"
        ' The first field is 202 when _isUseShelter is set, otherwise 0. The supply numbers follow
        ' it.
        sendStr += vbTab & IIf(_isUseShelter, 202, 0).ToString
        For i = 0 To _supply.Count - 1
            If _supply(i) Is Nothing Then
                sendStr += vbTab & CStr(0)
            Else
                ' These four supply card numbers are sent as the fixed codes 207, 210, 230 and
                ' 297. Every other card is sent as its own CardNo value.
                Select Case _supply(i).No
                    Case clsCard.CardNo.Supply_Madman 'マッドマン
                        sendStr += vbTab & CStr(207)
                    Case clsCard.CardNo.Supply_Mercenary 'マーセナリー
                        sendStr += vbTab & CStr(210)
                    Case clsCard.CardNo.Supply_Spoils 'スポイル 
                        sendStr += vbTab & CStr(230)
                    Case clsCard.CardNo.Supply_Conscripts '徴集兵団
                        sendStr += vbTab & CStr(297)
                    Case Else
                        sendStr += vbTab & CStr(_supply(i).No)
                End Select

            End If
        Next
        SendData(sendStr, cl, -1)

    End Sub

    Private Sub SendSupplyCount(Optional ByVal cl As Integer = -1)

        Dim sendStr As String
        Dim i As Integer
        sendStr = "MEGSPCT"

        For i = 0 To _supply.Count - 1
            ' Slot 23 always reports the size of _supplyBlackMarket, whatever _supply(23) holds.
            If i = 23 Then
                sendStr += vbTab & _supplyBlackMarket.Count.ToString
            ElseIf Not _supply(i) Is Nothing Then
                With _supply(i)
                    ' Each pile is the count, then "T" if it carries a TR token, then "N" if it
                    ' cannot be bought, then "*" and the embargo token count. For example, 8 cards
                    ' with a TR token and one embargo gives "8T*1".
                    sendStr += String.Concat(vbTab, CStr(.Count), _
                                If(.IsTRToken, "T", ""), _
                                If(.IsNotBuy, "N", ""), _
                                "*", .EmbargoToken.ToString)
                End With
            Else
                sendStr += vbTab & 0.ToString
            End If
        Next
        SendData(sendStr, cl, -1)

    End Sub

    Private Sub SendSeatOrder(Optional ByVal cl As Integer = -1)

        Dim sendStr As String
        sendStr = "MEGSTOR"
        '{0:"MEGSTOR", 1:Me._isSeatOrderFix, 2:Me._firstHand}
        sendStr += vbTab & IIf(Me._isSeatOrderFix, "1", "0")
        sendStr += vbTab & CStr(Me._firstHand)
        SendData(sendStr, cl, -1)

    End Sub


    Private Sub SendSupplySetting(Optional ByVal onlyCombo As Boolean = False, Optional ByVal cl As Integer = -1)
        Dim i As Integer
        Dim sendStr As System.Text.StringBuilder
        Dim segSendData() As String

        ' The header holds the colony, potion-cost, bane, shelter, supply-change and fan settings,
        ' in that order. The next field is the preset description.
        sendStr = New System.Text.StringBuilder("MEGSTSP" & vbTab & Me._supplyColony.ToString _
                            & vbTab & Me._supplyPotionCost.ToString _
                            & vbTab & CStr(Me._supplyBane) _
                            & vbTab & Me._supplyShelter.ToString _
                            & vbTab & Me._isSupplyChange.ToString _
                            & vbTab & Me._isUseFan.ToString _
                            & vbTab)

        Dim comboText2() As String

        ' The preset text is built only when a preset name is set. A name equal to vbVerticalTab
        ' marks the previous game's supply and gets a leading "*".
        If (Not String.IsNullOrEmpty(Me._supplyPresetName)) Then

            sendStr.Append(IIf(Me._supplyPresetName = vbVerticalTab, _
                                            "*  ＜前回のサプライ＞", _
                                             "  ＜プリセット ： " + Me._supplyPresetName + "＞") + vbCrLf + vbCrLf)


            ' _supplyPreset is read at indices 0 to 12, so it needs at least 13 entries. Entries
            ' 0–9 are listed by name, 10 is shown as the bane only when not None, 11 chooses
            ' between "使用" and "使用しない", and 12 chooses between shelters and estates.
            ReDim comboText2(9)
            For i = 0 To 9
                comboText2(i) = clsCard.Name(Me._supplyPreset(i))
            Next
            sendStr.Append(Join(comboText2, " , ") + vbCrLf)

            If Me._supplyPreset(10) <> clsCard.CardNo.None Then
                sendStr.Append(vbCrLf & "災い：" + clsCard.Name(Me._supplyPreset(10)))
            End If

            sendStr.Append(vbCrLf & "植民地・白金貨：" + _
                            IIf(Me._supplyPreset(11) <> clsCard.CardNo.None, "使用", _
                                                                              "使用しない"))

            sendStr.Append(vbCrLf & "初期デッキ：" + _
                            IIf(Me._supplyPreset(12) <> clsCard.CardNo.None, "避難所", _
                                                                              "屋敷"))
        End If

        ' This tab closes the preset field even when it is empty, so the fields that follow keep
        ' their positions.
        sendStr.Append(vbTab)

        'セット解禁毎の入力欄
        If Not onlyCombo Then

            'サプライ範囲:サプライ使用・除外指定
            ReDim segSendData(System.Enum.GetValues(GetType(clsCard.CardSets)).Length - 1)

            For i = 0 To segSendData.Count - 1
                '1-2,2-3
                segSendData(i) = Me._supplyMin(i).ToString + "-" + Me._supplyMax(i).ToString

            Next
            sendStr.Append(Join(segSendData, ",") & vbTab)

            ' ReDim with Length as the upper bound makes Length+1 slots, indexed by CardNo value.
            ' Each CardNo in _supplyUse or _supplyIgnore must therefore be no larger than the
            ' enum's member count.
            ReDim segSendData(System.Enum.GetValues(GetType(clsCard.CardNo)).Length)

            For i = 0 To segSendData.Count - 1
                segSendData(i) = "0"
            Next


            For Each c As clsCard.CardNo In Me._supplyUse
                segSendData(c) = "1"
            Next

            ' Ignore marks are written after use marks, so a card in both lists ends up as "2".
            For Each c As clsCard.CardNo In Me._supplyIgnore
                segSendData(c) = "2"
            Next

            sendStr.Append(Join(segSendData, ","))

        End If

        SendData(sendStr.ToString, cl, -1)

    End Sub

    Private Sub SendDiscardAnime(ByVal playerIdx As Integer, ByVal no As clsCard.CardNo)

        ' This and the two sends below broadcast a player index and a card number with -1, -1 as
        ' the SendData targets.
        SendData("MEGDISC" & vbTab & playerIdx.ToString & vbTab & CStr(no), -1, -1)

    End Sub

    Private Sub SendRevealAnime(ByVal playerIdx As Integer, ByVal no As clsCard.CardNo)

        SendData("MEGREVE" & vbTab & playerIdx.ToString & vbTab & CStr(no), -1, -1)

    End Sub

    Private Sub SendBackCard(ByVal playerIdx As Integer, Optional ByVal no As clsCard.CardNo = clsCard.CardNo.Back)

        SendData("MEGBACK" & vbTab & playerIdx.ToString & vbTab & CStr(no), -1, -1)

    End Sub

    Private Sub SendErrPrompt(ByRef err As String, ByVal playerIdx As Integer)
        ' Nothing or an empty string sends nothing. Because err is ByRef, it is cleared after
        ' sending, so calling again with the same variable will not resend the error.
        If String.IsNullOrEmpty(err) Then
            Return
        End If
        _player(playerIdx).SendDataSitei("MEGERR-" + vbTab + err, False)
        err = String.Empty
    End Sub

    Private Sub SendPlayCards(Optional ByVal cl As Integer = -1)

        Dim sendStr As String
        sendStr = "MEGPLSE" + vbTab
        ' The flag is True only while the first card is being written, so a comma goes before
        ' every card except the first. An empty _playView sends only the tag and a tab.
        Dim notFirst As Boolean = True

        Dim playedCard As clsCard
        For Each playedCard In Me._playView
            If Not notFirst Then
                sendStr += ","
            End If
            sendStr += playedCard.GetSendStr
            notFirst = False
        Next

        SendData(sendStr, cl, -1)
    End Sub

    Private Sub SendEndGame()

        'MEGGMED,%(記録内容),%(勝者プレイヤー),%(敗者プレイヤー)([プレイヤー名,ターン数,点数,カードリスト]×プレイ人数)

        Dim sed As String = "MEGGMED" + vbTab
        Dim kibun As String = String.Empty
        Dim ranks As String
        Dim scores As Integer() = Nothing
        Dim clients As New List(Of IntPtr)

        ' ReDim with _player.Count as the upper bound leaves one slot more than there are players.
        ReDim scores(_player.Count)
        ' Every player's score is measured against player 0's turn count.
        Dim endTurn = _player(0).Turn

        ranks = "MEGCHAT" + vbTab + "●"
        For i = 0 To _player.Count - 1

            With _player(i)
                .CalcVictoryCard(Nothing)
                ' Doubling the victory points makes a one-point lead outweigh a one-turn
                ' difference. For example, with endTurn 15, 30 VP over 15 turns scores 60 and 30
                ' VP over 14 turns scores 61, so the faster player ranks first.
                scores(i) = .SumVictory * 2 + endTurn - .Turn
            End With
        Next


        Dim rank As New Integer

        For i = 0 To _player.Count - 1

            ' A rank is 1 plus the number of players with a strictly higher score, so ties share a
            ' rank. For example, scores 61, 61 and 50 give ranks 1, 1 and 3.
            rank = 1

            For j = 0 To _player.Count - 1

                If i <> j AndAlso scores(i) < scores(j) Then
                    rank += 1
                End If
            Next

            With _player(i)
                .Order = rank
                ranks += Space(1) & .Name & "：" & .Order.ToString & "位：" & .SumVictory.ToString & "点  "
            End With
        Next

        ' Four slots are always written, and a slot with no player is just a tab. Only existing
        ' players' client handles are collected for the final send.
        For j As Integer = 0 To 3
            kibun += vbTab
            If _player.Count > j Then

                With _player(j)
                    ' GetEndGameCard is appended directly after the rank, with no separator added
                    ' here.
                    kibun += .Name & "," & .Turn.ToString _
                        & "," & .SumVictory.ToString _
                        & "," & .Order.ToString & .GetEndGameCard
                    clients.Add(.ClientHandle)
                End With
            End If
        Next

        ' Each player's stored copy includes "リセットOK", while _prevSendAnother keeps the version
        ' without it.
        For Each p In _player
            p.PrevSendData = sed + "リセットOK" + kibun
        Next

        _prevSendAnother = sed + kibun

        ' The ranking chat line is broadcast before the end-game message.
        SendData(ranks, -1, -1)
        SendData(sed + "リセットOK" + kibun, sed + kibun, clients)
    End Sub

    Private Sub SendIndex()

        Dim playerIdx As Integer
        For playerIdx = 0 To _player.Count - 1
            ' Only players with a nonzero client handle are told their seat index. The handle
            ' itself, cast to Integer, is used as the SendData target.
            If _player(playerIdx).ClientHandle <> IntPtr.Zero Then
                SendData("MEGINDX" + vbTab + playerIdx.ToString,
                             CInt(_player(playerIdx).ClientHandle), -1)
            End If
        Next

    End Sub

    Private Sub SendPrizeSupply(Optional ByVal cl As Integer = -1)
        Dim sendStr As String
        ' Nothing is sent when the prize list is Nothing. Entries equal to None are skipped, so
        ' only real prize cards are listed.
        If _supplyPrize Is Nothing Then
            Exit Sub
        End If
        sendStr = "MEFSPPZ"

        For Each no As clsCard.CardNo In Me._supplyPrize
            If no <> clsCard.CardNo.None Then
                sendStr += vbTab & CStr(no)
            End If
        Next
        SendData(sendStr, cl, -1)
    End Sub
    Private Sub SendBMSupply(Optional ByVal cl As Integer = -1)
        ' _bmList already holds a complete message and is sent unchanged. When it is empty,
        ' nothing is sent.
        If String.IsNullOrEmpty(_bmList) Then Exit Sub
        SendData(_bmList, cl, -1)
    End Sub

    Private Sub SendTrashCards(Optional ByVal cl As Integer = -1)
        Dim sendStr As String
        Dim notFirst As Boolean
        sendStr = "MEFTRS" + vbTab
        notFirst = True
        ' An empty trash is sent as the single fixed entry "4*0". Otherwise each entry is a card
        ' number, "*", and its count, separated by commas.
        If Me._trash.Count = 0 Then
            sendStr += 4.ToString + "*0"
        Else

            For Each c In Me._trash
                If Not notFirst Then
                    sendStr += ","
                End If
                sendStr += CStr(c.No) + "*" + c.Count.ToString
                notFirst = False
            Next
        End If
        SendData(sendStr, cl, -1)
    End Sub

#End Region

#End Region

#Region "暴く通信"
    Private Function SendRevealSetting(ByVal targetIdx As Integer, _
                                     ByVal no As clsCard.CardNo, ByVal targetNo As clsCard.CardNo, targetCard As clsCard) As Integer

        Dim segSend() As String
        Dim input As String = GetSelIndex()

        segSend = {"MEGAREVA",
                   input,
                   CStr(no)}

        With _player(targetIdx)
            ' ClientHandleSelect is preferred, and ClientHandle is the fallback. If both are zero,
            ' nothing is sent and -1 is returned.
            Dim num As Integer = CInt(.ClientHandleSelect)
            If num = 0 Then
                num = CInt(.ClientHandle)
            End If
            If num = 0 Then
                Return -1
            End If
            .PrevSendData = Join(segSend, vbTab)
            SendData(.PrevSendData, num, -1)
        End With

        ' The answer is registered under -1 rather than targetIdx. The loop below then spins on
        ' GetReturn until an answer is present.
        Me._return.WaitReturn(-1, input)

        Dim output As Integer
        While Not _return.GetReturn(output, 0)
        End While

        ' The answer is mapped to -1, 0 or 1. Answer 1 returns 1 when IsAllMayGain is false, else
        ' it falls through to -1. Answer 2 does the same with the target's IsMayGain. Answers 3 to
        ' 5 return 1 when targetCard is Nothing. After that check, 3 gives -1, 4 gives 0 for a
        ' non-turn player or -1 for the turn player, and 5 gives 0. Answer 0 gives -1, and any
        ' other value gives 0.
        Select Case output
            Case 0
                Return -1
            Case 1
                If Not Me.IsAllMayGain(targetNo) Then
                    Return 1
                End If

            Case 2
                If Not _player(targetIdx).IsMayGain(targetNo) Then
                    Return 1
                End If

            Case 3

                If targetCard Is Nothing Then
                    Return 1
                End If


            Case 4
                If targetCard Is Nothing Then
                    Return 1
                End If
                If Me._turn <> targetIdx Then
                    '敵対プレイヤーは選択できない
                    Return 0
                End If
            Case 5
                If targetCard Is Nothing Then
                    Return 1
                End If
                Return 0
            Case Else
                Return 0
        End Select

        Return -1

    End Function
#End Region

#Region "コイントークン使用通信"
    Private Function SendUseCoinToken(ByVal targetIdx As Integer, ByVal lackValue As Integer) As Boolean
        '帰り値は使用で真,不使用で偽
        Dim output As Integer  'クライアントからの戻り値を受け取る奴
        Dim num As Integer     'クライアントの番号
        Dim input As String
        Dim sendStr() As String

        With _player(targetIdx)
            num = CInt(.ClientHandleSelect)
            If num = 0 Then
                num = CInt(.ClientHandle)
            End If
            ' A client is asked directly only when it has a positive handle. An answer of 1
            ' returns True at once. Any other answer, or no client at all, falls through to the
            ' choice dialog below.
            If num > 0 Then
                input = GetSelIndex()
                sendStr = {"MEGATCOTN",
                          input}
                .PrevSendData = Join(sendStr, vbTab)
                SendData(.PrevSendData, num, -1)
                Me._return.WaitReturn(-1, input)
                While Not Me._return.GetReturn(output, 0)
                End While
                If output = 1 Then Return True
            End If
        End With
        ' The amount is shown in full-width digits. "使用する" is the first option, so an answer of 0
        ' means use and makes the method return True.
        SendDataChoice(New clsCard(clsCard.CardNo.AbandonedMine),
                       "コイントークンを" & StrConv(lackValue.ToString, VbStrConv.Wide) & "枚使用しますか？",
                       targetIdx, targetIdx, 1,
                       StrConv(lackValue.ToString, VbStrConv.Wide) & "コイントークンを",
                       {"使用する", "使用しない"})

        While Not _return.GetReturn(output, 0)
        End While

        Return output = 0
    End Function
#End Region

#Region "時勢＝恥辱クリア通信"
    Private Sub SendSoloPlay()

        ' Only player 0's score and turn count are reported.
        Dim sum As Integer = _player(0).CalcSoloVictory()
        With _player(0)
            ' Space(10 - length) right-aligns each number in ten columns. For example, a score of
            ' 42 is preceded by eight spaces.
            SendData("MEGCHAT" + vbTab + "○" & .Name & Space(10 - sum.ToString.Length) & sum.ToString & "点" & Space(10 - .Turn.ToString.Length) & .Turn.ToString & "ターン終了時" _
                     , -1, -1)
        End With
    End Sub
#End Region

#Region "効果音ID送信"
    Private Sub SendSound(ByVal type As clsSound.SoundType, Optional ByVal cl As Integer = -1)
        ' A client value of 0 sends nothing. The default of -1 is passed on to SendData.
        If cl = 0 Then
            Return
        End If
        SendData("MEGSOUD" & vbTab & CStr(type), cl, -1)
    End Sub
#End Region

#Region "何も選択していない場合それ要求"
    '《概要》選択待ちのプレイヤーを知らせる
    '《目的》targetIdx:=>対象のプレイヤー
    Private Sub SendShowClickMe(ByVal targetIdx As Integer)
        ' This does nothing unless a possession client exists. It also does nothing when the
        ' target already has its own select handle, and a negative targetIdx skips that handle
        ' check.
        If _possessionCL = IntPtr.Zero Then
            Return
        End If
        If targetIdx >= 0 AndAlso _player(targetIdx).ClientHandleSelect <> IntPtr.Zero Then
            Return
        End If

        Dim sendStr As String()
        sendStr = {"MEGVICM",
                   targetIdx.ToString}
        ' The hint goes only to the possession client, never to the target player.
        SendData(Join(sendStr, vbTab), CInt(_possessionCL), -1)

    End Sub
#End Region

#Region "カードプレイ関数"

#Region "プレイカード親関数"
    Private Sub PlayCard(ByVal useIndex As Integer, _
                         ByVal playCard As clsCard, _
                         ByVal type As clsCard.ActionType, _
                         Optional ByVal dummy As Boolean = False, _
                         Optional ByVal notView As Boolean = False, _
                         Optional ByRef targetCard As clsCard = Nothing, _
                         Optional ByVal gainPos As clsGame.GainPosition = GainPosition.Other, _
                         Optional ByVal data As String = "", _
                         Optional ByRef first As Boolean = False, _
                         Optional ByRef isPlayed As Boolean = True, _
                         Optional ByRef isTrashCancel As Boolean = False, _
                         Optional viewCardInstead As clsCard = Nothing)

#Region "初期設定"
        '内部処理用に仮のものをコピーして使用
        Dim viewCard As clsCard

        ' isPlayed is set to True before the guard, so the caller sees True even when the card
        ' refuses this action type and the method returns early.
        isPlayed = True
        If Not playCard(type) Then
            Return
        End If


        ' Unless viewCardInstead is supplied, viewCard is a new clsCard built from playCard. This
        ' viewCard is what gets registered, reacted to and passed to the set handlers.
        If viewCardInstead Is Nothing Then
            viewCard = New clsCard(playCard)
        Else
            viewCard = viewCardInstead
        End If

#Region "共通情報登録<プレイされた>"
        'プレイされたカード
        If Not notView Then
            ' Only Action and Treasure plays are registered through AddPlays, and only when
            ' notView is False.
            Select Case type
                Case clsCard.ActionType.Action, clsCard.ActionType.Treasure
                    With _player(useIndex)
                        Me.AddPlays(useIndex, playCard, dummy, viewCard, type)
                    End With
            End Select
        End If


        '秘策をアクションとして使う時用
        If type = clsCard.ActionType.Action AndAlso playCard.No = clsCard.CardNo.BandOfMisfits Then
            ' BandOfMisfits is handled before the action count and the action-use listeners run.
            PlayBandOfMisfits(useIndex, playCard, viewCard)
        End If

        '↑アクションの場合アクションリスナーカードに反応
        If type = clsCard.ActionType.Action Then
            With _player(useIndex)
                ' The action count is raised before PhaseActionUse, so listeners see the updated
                ' count.
                .UseActionCnt += 1
            End With
            PhaseActionUse(useIndex, playCard)
        End If

        ' ↑攻撃カードの場合攻撃反応者に無効化を行うか聞く
        If type = clsCard.ActionType.Action AndAlso playCard.IsType(clsCard.CardType.Attack) Then
            ' Attack reactions are resolved before the set handler applies the attack's effects.
            PhaseAttackReact(useIndex, viewCard)
        End If


#End Region
#End Region

        ' The card is dispatched on its Sets value. Only some handlers receive targetCard,
        ' gainPos, first, isPlayed, isTrashCancel or data, and a set with no case here gets no
        ' effect.
        Select Case playCard.Sets

            '<基本処理>
            Case clsCard.CardSets.System '記録済み
                PlayCardSystem(useIndex, playCard, type, viewCard, isPlayed)

            Case clsCard.CardSets.Common 'なし

                PlayCardCommon(useIndex, playCard, type, viewCard)


            '<基本セット>
            Case clsCard.CardSets.Base '記録済み
                PlayCardBase(useIndex, playCard, type, viewCard)


            '<陰謀>
            Case clsCard.CardSets.Intrigue '記録済み
                PlayCardIntrigue(useIndex, playCard, type, viewCard)


            '<海辺>
            Case clsCard.CardSets.Seaside  '記録済み
                PlayCardSeaside(useIndex, playCard, type, viewCard)


            '<錬金術>
            Case clsCard.CardSets.Alchemy  '記録済み
                PlayCardAlchemy(useIndex, playCard, type, viewCard)


            '<繁栄>
            Case clsCard.CardSets.Prosperity  '記録済み
                'ターゲットカードと獲得位置は常に渡る
                PlayCardProsperity(useIndex, playCard, type, viewCard, targetCard, gainPos)


            '<収穫祭>
            Case clsCard.CardSets.Cornucopia  '記録済み
                PlayCardCornucopia(useIndex, playCard, type, viewCard)


            '<辺境>
            Case clsCard.CardSets.Hinterlands '記録済み
                PlayCardHinterlands(useIndex, playCard, type, viewCard, targetCard, gainPos, first)


            '<ギルド>
            Case clsCard.CardSets.Guilds '記録済み
                PlayCardGuilds(useIndex, playCard, type, viewCard)


            '<暗黒>
            Case clsCard.CardSets.DarkAges '記録済み
                PlayCardDarkAges(useIndex, playCard, type, viewCard, targetCard, gainPos, isTrashCancel)


            '<プロモ>
            Case clsCard.CardSets.Promo '記録済み
                PlayCardPromotion(useIndex, playCard, type, viewCard, data)


            '<救済>
            Case clsCard.CardSets.Salvation  '記録済み

                PlayCardSalvation(useIndex, playCard, type, viewCard, targetCard, first)


            '<幻想>
            Case clsCard.CardSets.Fantasy '記録済み
                PlayCardFantasy(useIndex, playCard, type, viewCard, targetCard, first)


            '<開拓>
            Case clsCard.CardSets.EnterPrise '記録済み
                PlayCardEnterPrise(useIndex, playCard, type, viewCard, targetCard, first)


        End Select


#Region "カードタイプ普遍情報(反応手番の都合)"
        ' After an attack action, each player first draws their deferred DrawAfterAttack cards,
        ' which is then reset to 0. Any guard flag is cleared and the player's info is resent.
        If type = clsCard.ActionType.Action And playCard.IsType(clsCard.CardType.Attack) Then
            For Each p In _player
                If p.DrawAfterAttack > 0 Then
                    p.DrawToHands(p.DrawAfterAttack)
                End If
                p.DrawAfterAttack = 0
                If Not p.IsGuard Then
                    Continue For
                End If
                p.IsGuard = False
                p.SendPlayerInfo(-1)
            Next
        End If
#End Region

    End Sub
#End Region

    Private Function IsTreasureInterrupt(ByVal no As clsCard.CardNo) As Boolean
        ' Returns True for exactly the eight card numbers listed, and False for everything else.
        Select Case no
            Case clsCard.CardNo.Contraband, clsCard.CardNo.Loan, clsCard.CardNo.Venture, _
                    clsCard.CardNo.HornOfPlenty, clsCard.CardNo.IllGottenGains, _
                    clsCard.CardNo.Counterfeit, clsCard.CardNo.Spoils, clsCard.CardNo.EnterPrise_Fund
                Return True
        End Select
        Return False
    End Function

#End Region

End Class
