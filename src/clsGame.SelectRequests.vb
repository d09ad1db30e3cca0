' Server-side helpers for one game that ask a single player to choose something and then wait for
' the answer. Each Wait function sends a request through one of the Send functions and busy-polls
' _return until a reply arrives. It then checks the reply and repeats the request with an error
' prompt until the reply is acceptable. Every Send function builds a tab-joined MEGSELE message
' for the target player and an "Err" variant for everyone else. It stores both in each player's
' PrevSendData and registers the expected selection id with _return. The region also writes the
' end-of-game log file and hands raw strings to the send delegates.
Imports Dominion.clsCard

Partial Public Class clsGame

  '送信デリゲート
  '送信デリゲート(個々に内容が違うデータ)

#Region "マルチ"
#Region "便利関数"
  '選択場所、おける場所一覧を渡しカードをプレイさせる
  Private Function WaitSupplySelect(playingCard As clsCard, target As Integer, Optional prompt As String = vbTab, Optional cancel As String = "",
                          Optional coin As Integer = Integer.MaxValue, Optional potion As Integer = 0,
                          Optional limitType As CardType = CardType.System,
                          Optional limitTypeNot As CardType = CardType.System,
                          Optional costExact As Boolean = False, Optional okZero As Boolean = False,
                          Optional attacked As Boolean = False, Optional ignoreCard As List(Of Integer) = Nothing) As CardNo
    ' vbTab is the sentinel for "no prompt given", so the prompt is built from the limits. For
    ' example, coin 4, potion 1 and costExact False give a cost of 4 (P:1) "まで", followed by the
    ' type names.
    If prompt = vbTab Then
      prompt = "コストが" & coin.ToString & If(potion > 0, "（Ｐ：" & potion.ToString & "）", "") & If(costExact, "", "まで") & "の獲得する" _
        & clsCard.GetTypeName(limitType) & If(limitTypeNot = CardType.System, "", clsCard.GetTypeName(limitTypeNot) & "でない") & "カードを選択してください"
    End If
    ' messErr starts empty, so the first request carries no error text; each rejected pick sets it
    ' and the loop resends with that text.
    Dim messErr As String = String.Empty
    Dim ignores As String = String.Empty
    ' The ignored supply indices are sent to the client as a comma-separated string, for example
    ' {3, 8} becomes "3,8"; they are still checked again on the server below.
    If ignoreCard IsNot Nothing Then
      For Each ignoreIndex In ignoreCard
        If Not String.IsNullOrEmpty(ignores) Then ignores += ","
        ignores += ignoreIndex.ToString
      Next
    End If
    Dim selectIndex As Integer
    Do
      SendDataSelect(playingCard, prompt, cancel, SelectPlace.Supply, target, False, attacked, ignores)
      SendErrPrompt(messErr, target)
      ' Spins until the target's reply has been registered; only the selected index is used here.
      Do While Not _return.GetReturn(selectIndex, 0)
      Loop
      ' Any negative index is treated as the cancel choice and yields CardNo.None.
      If selectIndex < 0 Then Return CardNo.None
      ' Checks run in this order: valid pile, required type, excluded type, cost, empty pile,
      ' ignore list. The first failing check decides the message shown.
      If selectIndex >= _supply.Length OrElse _supply(selectIndex) Is Nothing Then
        messErr = "そのカードは選択できません"
      ElseIf limitType <> CardType.System AndAlso Not clsCard.IsType(_supply(selectIndex).No, limitType) Then
        messErr = clsCard.GetTypeName(limitType) & "カードを選択してください"
      ElseIf limitTypeNot <> CardType.System AndAlso clsCard.IsType(_supply(selectIndex).No, limitTypeNot) Then
        messErr = clsCard.GetTypeName(limitTypeNot) & "ではないカードを選択してください"
      Else
        ' With costExact both coin and potion must match exactly; otherwise each must be at most
        ' the limit. The default coin of Integer.MaxValue makes the coin limit pass for any card.
        If costExact Then
          If _supply(selectIndex).Coin <> coin Or _supply(selectIndex).Potion <> potion Then
            messErr = "コストが" & coin.ToString & If(potion > 0, "（Ｐ：" & potion.ToString & "）", "") & "のカードを選択してください"
            Continue Do
          End If
        ElseIf _supply(selectIndex).Coin > coin Or _supply(selectIndex).Potion > potion Then
          messErr = "コストが" & coin.ToString & If(potion > 0, "（Ｐ：" & potion.ToString & "）", "") & "までのカードを選択してください"
          Continue Do
        End If
        ' Empty piles are rejected unless okZero is set.
        If (Not okZero) AndAlso _supply(selectIndex).Count = 0 Then
          messErr = "カードがありません"
        ElseIf ignoreCard IsNot Nothing AndAlso ignoreCard.Contains(selectIndex) Then
          messErr = "そのカードは選択できません"
        Else
          Exit Do
        End If
      End If
    Loop
    ' Reached only through Exit Do, so selectIndex is a checked supply index here.
    Return _supply(selectIndex).No
  End Function
  '任意のカードを１枚選択
  Private Function WaitNameCard(no As clsCard, prompt As String, target As Integer, targetIndex As Integer, Optional cancel As String = "",
                       Optional ByVal err As String = Nothing, Optional limitType As CardType = CardType.System,
                       Optional ignoreType As CardType = CardType.System) As CardNo
    ' The caller's err is kept as the message to show after any invalid pick; err itself is what
    ' gets sent each round.
    Dim messErr As String = err
    Dim selected As Integer
    Dim place As Integer
    Do
      SendDataCardNo(no, prompt, target, targetIndex, cancel, limitType, ignoreType)
      SendErrPrompt(err, target)
      Do While Not _return.GetReturn(selected, place)
      Loop
      SendSound(clsSound.SoundType.Cancel)
      ' Only a supply pick needs translating: any other place means the reply already is a card
      ' number and is cast directly.
      If place = SelectPlace.Supply Then
        If selected < 0 OrElse selected >= _supply.Length OrElse _supply(selected) Is Nothing Then
          err = messErr
          Continue Do
        End If
        Dim supplyNo As CardNo = _supply(selected).No
        ' Ruins and Knights piles cannot be named as a single card, so they are rejected. The
        ' three Supply_ piles are mapped to the card number they stand for.
        If supplyNo = CardNo.Ruins OrElse supplyNo = CardNo.Knights Then
          err = messErr
          Continue Do
        ElseIf supplyNo = CardNo.Supply_Madman Then
          Return CardNo.Madman
        ElseIf supplyNo = CardNo.Supply_Mercenary Then
          Return CardNo.Mercenary
        ElseIf supplyNo = CardNo.Supply_Spoils Then
          Return CardNo.Spoils
        End If
        Exit Do
      Else
        Return CType(selected, CardNo)
      End If
    Loop
    ' Reached only via Exit Do after a valid supply pick that needed no mapping.
    Return _supply(selected).No
  End Function
  '追加でコインを支払う処理
  Private Function WaitOverpay(no As clsCard, useIndex As Integer) As Integer
    Dim usePlayer As clsPlayerData = _player(useIndex)
    Dim chipCoin As Integer = usePlayer(clsPlayerData.TokenType.Coin)
    ' Nothing to pay with, so the player is not asked at all.
    If CoinCount + chipCoin <= 0 Then Return 0
    SendSound(clsSound.SoundType.Cancel)
    SendDataCount(no, "追加で支払うコイン数を選択してください", useIndex, "追加の支払い", no.No,
                  "残コイン：" & CoinCount.ToString & "、トークン： " & chipCoin.ToString, "追加で ", " 金支払う", 0, CoinCount + chipCoin)
    Dim payCoin As Integer
    Do While Not _return.GetReturn(payCoin, 0)
    Loop
    If payCoin = 0 Then
      SendSound(clsSound.SoundType.Cancel)
      Return 0
    End If
    SendSound(clsSound.SoundType.TradeCoin)
    ' Coins in play are spent first and tokens cover the rest. For example, CoinCount 3, tokens 2
    ' and payCoin 4 take 1 token and reduce _CntCoinPlus by 3.
    If CoinCount < payCoin Then
      usePlayer(clsPlayerData.TokenType.Coin) -= payCoin - CoinCount
      _CntCoinPlus -= CoinCount
      ' Player info is resent only when tokens changed; game info is resent in both cases.
      usePlayer.SendPlayerInfo()
    Else
      _CntCoinPlus -= payCoin
    End If
    SendGameInfo()
    Return payCoin
  End Function
  '誰かが獲得する可能性があるか
  Private Function IsAllMayGain(no As CardNo) As Boolean
    For Each pl As clsPlayerData In _player
      If pl.IsMayGain(no) Then Return True
    Next
    Return False
  End Function
  'プレイ可能なカードのインデックス一覧
  Private Function GetIndexCanPlay(target As List(Of clsCard), type As ActionType) As List(Of Integer)
    Dim ret As New List(Of Integer)
    For i As Integer = 0 To target.Count - 1
      If target(i)(type) Then ret.Add(i)
    Next
    Return ret
  End Function
  '自分以外のプレイヤーのインデックス（手番順）
  Private Function GetAnotherIndex(nowIndex As Integer) As Integer()
    Dim ret(_player.Count - 2) As Integer
    For i As Integer = 0 To _player.Count - 2
      nowIndex += 1
      If nowIndex >= _player.Count Then nowIndex = 0
      ret(i) = nowIndex
    Next
    Return ret
  End Function
  ''' <summary>
  ''' Next and previous seat with wrap-around at both ends of _player.
  ''' </summary>
  Private Function GetNextIndex(nowIndex As Integer) As Integer
    If nowIndex = _player.Count - 1 Then Return 0
    Return nowIndex + 1
  End Function
  Private Function GetPrevIndex(nowIndex As Integer) As Integer
    If nowIndex = 0 Then Return _player.Count - 1
    Return nowIndex - 1
  End Function

#End Region
#End Region

#Region "ログ・勝利点表示"
  '終了時のログ文字列作成
  Private Sub WriteLog()
    ' Logging is opt-in: without a Log folder in the current directory nothing is written.
    If Not System.IO.Directory.Exists(System.Environment.CurrentDirectory & "\Log\") Then Return
    Dim nowDate As Date = Now
    Dim txt As String = "開始：" & _startTime.ToString & vbTab & "終了：" & nowDate.ToString & vbCrLf & vbCrLf
    txt &= "サプライ" & vbCrLf
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Copper).No) & "：" & _supply(clsSupplyData.SupplyIndex.Copper).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Silver).No) & "：" & _supply(clsSupplyData.SupplyIndex.Silver).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Gold).No) & "：" & _supply(clsSupplyData.SupplyIndex.Gold).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Estate).No) & "：" & _supply(clsSupplyData.SupplyIndex.Estate).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Duchy).No) & "：" & _supply(clsSupplyData.SupplyIndex.Duchy).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Province).No) & "：" & _supply(clsSupplyData.SupplyIndex.Province).Count.ToString & " , "
    txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Curse).No) & "：" & _supply(clsSupplyData.SupplyIndex.Curse).Count.ToString & vbCrLf
    ' Supply indices 7 to 16 are written in two rows of five, with a line break after index 11 and
    ' no separator after 16.
    For i As Integer = 7 To 16
      txt &= clsCard.Name(_supply(i).No) & "：" & _supply(i).Count.ToString
      If i = 11 Then txt &= vbCrLf : Continue For
      If i <> 16 Then txt &= " , "
    Next
    txt &= vbCrLf & "ポーション"
    ' Optional piles may be Nothing in _supply, so each is checked before its count is read.
    If _supply(clsSupplyData.SupplyIndex.Potion) Is Nothing Then
      txt &= " , なし"
    Else
      txt &= "：" & _supply(clsSupplyData.SupplyIndex.Potion).Count.ToString
    End If
    txt &= vbCrLf & "災い , "
    If _supply(clsSupplyData.SupplyIndex.Bane) Is Nothing Then
      txt &= "なし"
    Else
      txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Bane).No) & "：" & _supply(clsSupplyData.SupplyIndex.Bane).Count.ToString
    End If
    txt &= vbCrLf & "白金貨・植民地 , "
    If _supply(clsSupplyData.SupplyIndex.Platinum) Is Nothing Then
      txt &= "なし"
    Else
      txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Platinum).No) & "：" & _supply(clsSupplyData.SupplyIndex.Platinum).Count.ToString & " , "
      txt &= clsCard.Name(_supply(clsSupplyData.SupplyIndex.Colony).No) & "：" & _supply(clsSupplyData.SupplyIndex.Colony).Count.ToString
    End If
    txt &= vbCrLf & "Ruins"
    If _supply(clsSupplyData.SupplyIndex.Ruins) Is Nothing Then
      txt &= " , なし"
    Else
      txt &= "：" & _supply(clsSupplyData.SupplyIndex.Ruins).Count.ToString
    End If
    txt &= vbCrLf
    For i As Integer = 0 To _player.Count - 1
      Dim pl As clsPlayerData = _player(i)
      txt &= vbCrLf & pl.Name & vbTab & "T：" & pl.Turn.ToString & vbTab & pl.Order.ToString & "位" & vbTab & pl.SumVictory.ToString & "点" & vbCrLf
      Dim anyTokens As Boolean = False
      ' Only token types with a positive count are listed, comma-separated, with a line break only
      ' if at least one was written.
      For Each tok As clsPlayerData.TokenType In [Enum].GetValues(GetType(clsPlayerData.TokenType))
        If pl(tok) > 0 Then
          If anyTokens Then
            txt &= " , "
          End If
          txt &= clsPlayerData.TokenTypeName(tok) & "：" & pl(tok).ToString
          anyTokens = True
        End If
      Next
      If anyTokens Then
        txt &= vbCrLf
      End If
      txt &= pl.GetEndGameCardLog & vbCrLf
    Next
    ' The file name combines the end time with the 1-based game index. Any exception while writing
    ' is caught, and then no chat message is sent.
    Try
      Dim logFile As String = nowDate.ToString("yyyyMMdd_HHmmss") & "_" & (_gameIndex + 1).ToString & ".txt"
      System.IO.File.WriteAllText(System.Environment.CurrentDirectory & "\Log\" & logFile, txt, System.Text.Encoding.GetEncoding("shift_jis"))
      SendData("MEGCHAT" & vbTab & "●ゲームログ " & logFile & " を出力しました")
    Catch ex As Exception
    End Try
  End Sub
  ''' <summary>
  ''' Produces the id that ties a request to its reply. It wraps from Integer.MaxValue to
  ''' Integer.MinValue instead of overflowing.
  ''' </summary>
  Private Function GetSelIndex() As String
    If _selIndex = Integer.MaxValue Then
      _selIndex = Integer.MinValue
    Else
      _selIndex += 1
    End If
    Return _selIndex.ToString
  End Function
#End Region

#Region "送信"
  ''' <summary>
  ''' sendCL and notSendCL default to -1 and are passed unchanged to the send delegate together with
  ''' this game's index.
  ''' </summary>
  Private Sub SendData(data As String, Optional sendCL As Integer = -1, Optional notSendCL As Integer = -1)
    _dlgSendData.Invoke(data, sendCL, notSendCL, _gameIndex)
  End Sub
  ''' <summary>
  ''' Sends data to the given client handles and passes dataOther along for the delegate to use for
  ''' the remaining clients.
  ''' </summary>
  Private Sub SendData(data As String, dataOther As String, target As List(Of IntPtr))
    _dlgSendDataMulti.Invoke(data, dataOther, target, _gameIndex)
  End Sub
  Private Sub SendGamePhase(Optional cl As Integer = -1)
    SendData("MEGVIEW" & vbTab & CInt(_gamePhase).ToString, cl)
    ' The game description follows only on a broadcast (cl < 0) and not in the GameEndPrev phase.
    If cl < 0 AndAlso _gamePhase <> GamePhase.GameEndPrev Then SendGameDescription()
  End Sub
  Private Sub SendDataGame(data As String, Optional sendCL As Integer = -1, Optional notSendCL As Integer = -1)
    SendData(data, sendCL, notSendCL)
  End Sub
  ''' <summary>
  ''' The phase value sent is switched to PlayReAction when the target is reacting, but the
  ''' displayed phase name is still taken from _phase.
  ''' </summary>
  Private Sub SendDataSelect(prompt As String, promptAnother As String, cancel As String, place As SelectPlace, target As Integer, Optional allPlay As Boolean = False, Optional isCoinToken As Boolean = False)
    Dim selIndexStr As String = GetSelIndex()
    Dim phase As TurnPhase = _phase
    If _player(target).IsReaction Then phase = TurnPhase.PlayReAction
    Dim phaseName As String = String.Empty
    Select Case _phase
      Case TurnPhase.PlayAction : phaseName = "アクション"
      Case TurnPhase.PlayReAction : phaseName = "リアクション"
      Case TurnPhase.PlayTreasure : phaseName = "財宝"
      Case TurnPhase.Buy : phaseName = "購入"
      Case TurnPhase.CleanUp : phaseName = "終了"
      Case TurnPhase.EndGame : phaseName = "ゲーム終了"
    End Select
    phaseName &= vbCrLf & "フェイズ"
    ' The last field carries the target's coin-token count only when isCoinToken is set and the
    ' count is positive; otherwise it is empty.
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(phase), phaseName, prompt, CStr(place),
                     "", cancel, If(allPlay, "1", ""), "", If(isCoinToken AndAlso _player(target)(clsPlayerData.TokenType.Coin) > 0, _player(target)(clsPlayerData.TokenType.Coin).ToString, "")}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(phase), phaseName, promptAnother, CStr(SelectPlace.None)}
    ' The target's PrevSendData holds the full request and every other player's holds the "Err"
    ' view, so each player's last message is kept.
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    ' Registers the id the reply must carry; the caller then polls _return.GetReturn for it.
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  Private Sub SendDataSelect(no As clsCard, prompt As String, cancel As String, place As SelectPlace, target As Integer,
                             Optional allPlay As Boolean = False, Optional attacked As Boolean = False, Optional ignoreCard As String = "")
    Dim selIndexStr As String = GetSelIndex()
    ' ignoreCard is the comma-separated index list built by WaitSupplySelect, and the attacked
    ' flag is sent as "1" or empty.
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(place),
                            ignoreCard, cancel, If(allPlay, "1", ""), If(attacked, "1", "")}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.None), ""}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  Private Sub SendDataSelect(no As clsCard, prompt As String, cancel As String, target As Integer, cardSelect As String,
      Optional cardSelectAnother As String = vbTab)
    Dim selIndexStr As String = GetSelIndex()
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(SelectPlace.Selector), cancel, cardSelect}
    ' Other players see the same card selection in view-only mode unless a separate
    ' cardSelectAnother is given; vbTab is the "not given" sentinel.
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.SelectorView), "", If(cardSelectAnother = vbTab, cardSelect, cardSelectAnother)}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  '選択 数字・付け札
  Private Sub SendDataChoice(no As clsCard, prompt As String, target As Integer, targetIndex As Integer, choiceCount As Integer, choicePrompt As String, ParamArray choice() As String)
    Dim selIndexStr As String = GetSelIndex()
    ' The choices are joined with tabs, so they become the trailing fields of the tab-separated
    ' message.
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(SelectPlace.Choice),
                           target.ToString, choiceCount.ToString, choicePrompt, String.Join(vbTab, choice)}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.None), targetIndex.ToString}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  ''' <summary>
  ''' 　　クライアントの選択モードを「数字選択」に設定する
  ''' </summary>
  ''' <param name="no">使用中カード</param>
  ''' <param name="prompt">上部プロンプト</param>
  ''' <param name="target">応答を求める対象のプレイヤー</param>
  Private Sub SendDataCount(no As clsCard, prompt As String, target As Integer, title As String, imageNo As CardNo, upperPrompt As String, lowerLeftPrompt As String, lowerRightPrompt As String, valueStart As Integer, valueEnd As Integer)
    Dim selIndexStr As String = GetSelIndex()

    ' The client shows a number picker over the range valueStart to valueEnd. WaitOverpay uses 0
    ' to coins plus tokens.
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(SelectPlace.CountChoice),
                          title, CInt(imageNo).ToString, upperPrompt, lowerLeftPrompt, lowerRightPrompt, valueStart.ToString, valueEnd.ToString}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.None)}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  ''' <summary>
  ''' 　　クライアントの選択モードを「カード名選択」に設定する
  ''' </summary>
  ''' <param name="no">使用中カード</param>
  ''' <param name="prompt">上部プロンプト</param>
  ''' <param name="target">応答を求める対象のプレイヤー</param>
  ''' <param name="targetIndex">応答の求め中であることを相手に示すメッセージ 主語：相手のプレイ中カードなど</param>
  ''' <param name="cancel">キャンセルテキスト</param>
  ''' <param name="limitType">ターゲットのカードに制限をかける場合のカードタイプ これによらない場合CardType.Systemを指定</param>
  ''' <param name="ignoreType">除外されるカードタイプ</param>
  Private Sub SendDataCardNo(no As clsCard, prompt As String, target As Integer, targetIndex As Integer, cancel As String,
               Optional limitType As CardType = CardType.System, Optional ignoreType As CardType = CardType.System)
    Dim selIndexStr As String = GetSelIndex()
    ' The fan-card setting is included so the client knows which card names to offer; the limit
    ' and ignore types are sent as their numeric values.
    Dim dataMain() As String = {"MEGSELE", selIndexStr, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(SelectPlace.CardNo),
                            target.ToString, cancel, _isUseFanInGame.ToString, CStr(limitType), CStr(ignoreType)}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.None), targetIndex.ToString}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndexStr)
    SendShowClickMe(target)
  End Sub
  Private Sub SendDataSelectCards(no As clsCard, prompt As String, target As Integer, cancel As String, title As String, cards As List(Of clsCard), Optional button As String = Nothing, Optional isSelectHand As Boolean = False)
    ' Cards are sent as their numeric card numbers joined with commas. isSelectHand switches the
    ' place between CardsHands and Cards.
    Dim selects(cards.Count - 1) As String
    For i As Integer = 0 To cards.Count - 1
      selects(i) = CStr(CInt(cards(i).No))
    Next
    Dim selIndex As String = GetSelIndex()
    Dim dataMain() As String = {"MEGSELE", selIndex, CStr(_phase), no.Name & vbCrLf & "プレイ中", prompt, CStr(If(isSelectHand, SelectPlace.CardsHands, SelectPlace.Cards)), cancel, title, Join(selects, ","), button}
    Dim dataAnother() As String = {"MEGSELE", "Err", CStr(_phase), no.Name & vbCrLf & "プレイ中", no.Name & "をプレイ中", CStr(SelectPlace.None), target.ToString}
    _player(target).PrevSendData = Join(dataMain, vbTab)
    _prevSendAnother = Join(dataAnother, vbTab)
    Erase selects
    SendData(_player(target).PrevSendData, _prevSendAnother, _player(target).GetSendClient)
    For i As Integer = 0 To _player.Count - 1
      If target <> i Then
        _player(i).PrevSendData = _prevSendAnother
      End If
    Next
    _return.WaitReturn(target, selIndex)
    SendShowClickMe(target)
  End Sub
#End Region
End Class
