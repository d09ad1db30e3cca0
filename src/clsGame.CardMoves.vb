' Moves cards between the supply, players' hands, decks, discards, play areas and the trash, and
' resolves the reactions that follow a buy, a gain or a trash. GainCard takes a card from a supply
' pile, or uses a given card, lets a Trader in hand replace the gain, places the card by
' GainPosition and then calls PlayGainAction. PlayBuyAction, PlayGainAction and TrashCard share
' one pattern: collect clsStackEffect entries for which IsEffectOccur is true, and play them one
' at a time. When GetStackSendStr reports more than one distinct choice, they ask the player
' through SendStackChoice and block on _return.GetReturn. After each play they recheck the
' remaining entries. The methods share _player, _supply, _trash, _turn and _CntTRToken, and they
' broadcast every change with the Send* calls.
Option Strict On

Imports System.Threading
Imports System.Windows.Threading

Partial Public Class clsGame

#Region "フィールド"

#End Region



#Region "カードを獲得する"

    ''' <summary>
    ''' カード獲得処理
    ''' </summary>
    ''' <param name="playerIdx">獲得するプレイヤー番号</param>
    ''' <param name="no">獲得カード番号</param>
    ''' <param name="pos">獲得したカードの移動場所</param>
    ''' <param name="card">NULL以外ならば指定カードを獲得。</param>
    ''' <param name="retGain">出力。獲得したカードを返す</param>
    ''' <returns>獲得出来た場合、TRUEを返す</returns>
    Private Function GainCard(ByVal playerIdx As Integer, _
                              ByVal no As clsCard.CardNo, _
                              Optional ByVal pos As GainPosition = GainPosition.Discard, _
                              Optional ByVal card As clsCard = Nothing, _
                              Optional ByRef retGain As clsCard = Nothing _
                              ) As Boolean

        ' ret becomes False only when the gain is replaced through PlayTrader. A replaced gain
        ' still places the replacement card, but the caller is told that the requested card was
        ' not gained.
        Dim ret As Boolean = True

        Dim gainedCard As clsCard
        Dim replaced As Boolean = False
        Dim possession As Boolean = False
        ' In a Possession turn the gain goes to the index returned by GetPrevIndex. The possession
        ' flag later forces that gain into the discard, whatever pos was asked for.
        If Me._player(playerIdx).NowTurnType = clsPlayerData.TurnType.Possession Then
            playerIdx = Me.GetPrevIndex(playerIdx)
            possession = True
        End If


        ' When a specific card is passed, it becomes the result and sd stays Nothing. In that case
        ' no supply pile is checked or decremented, unless a Trader replacement looks a pile up
        ' below.
        retGain = card
        Dim sd As clsSupplyData
        Dim gainPlayer As clsPlayerData
        gainPlayer = Me._player(playerIdx)
        sd = Nothing

        If card Is Nothing Then

            '遺跡、騎士の場合
            Select Case no

                ' The Ruins pile sits at a fixed supply index. no takes the pile's number so that
                ' later steps work on that pile.
                Case clsCard.CardNo.Ruins
                    sd = Me._supply(clsSupplyData.SupplyIndex.Ruins)
                    If sd Is Nothing Then Return False
                    no = sd.No

                Case clsCard.CardNo.Knights
                    ' The first non-empty supply slot whose number is of Knight type is used as
                    ' the Knights pile.
                    sd = Array.Find(Of clsSupplyData)(Me._supply, Function(c) c IsNot Nothing AndAlso clsCard.IsType(c.No, clsCard.CardType.Knight))
                    If sd Is Nothing Then Return False
                    no = sd.No

                Case Else
                    ' The pile is found by the requested number. Supply_* pile numbers are then
                    ' mapped to the card that is actually handed out. For example, Supply_Spoils
                    ' finds the Supply_Spoils pile, and the card created below is Spoils, while sd
                    ' still points at the pile.
                    sd = Array.Find(Of clsSupplyData)(Me._supply, Function(c) c IsNot Nothing AndAlso c.No = no)
                    Select Case no
                        Case clsCard.CardNo.Supply_Madman
                            no = clsCard.CardNo.Madman
                        Case clsCard.CardNo.Supply_Mercenary
                            no = clsCard.CardNo.Mercenary
                        Case clsCard.CardNo.Supply_Spoils
                            no = clsCard.CardNo.Spoils
                        Case clsCard.CardNo.Supply_Conscripts
                            no = clsCard.CardNo.EnterPrise_Conscripts
                    End Select

            End Select

            ' A missing or empty pile ends the gain here, before any count change, message or
            ' Trader check.
            If sd Is Nothing Then Return False
            If sd.Count = 0 Then Return False

        End If

        ' The Trader replacement is only offered when a Trader is in hand. Only PlayTrader can
        ' set replaced.
        If gainPlayer.Hands.Exists(AddressOf IsTrader) Then
            'トレードに置き換え手が可能ならば
            Me.PlayTrader(playerIdx, no, pos, replaced)
        End If

        'カードの移動場所決定の時にトレードに置き換え
        If replaced = True Then
            ' After a replacement, the pile is looked up again from no. If that pile is missing or
            ' empty, the method returns False without gaining anything.
            retGain = Nothing
            ret = False
            sd = Array.Find(Of clsSupplyData)(Me._supply, Function(c) c IsNot Nothing AndAlso c.No = no)
            If sd Is Nothing Then Return False
            If sd.Count = 0 Then Return False
        End If


        If sd IsNot Nothing Then
            ' A TR token on the pile moves to the game counter once, because it is cleared on the
            ' pile at the same time. A game info broadcast follows.
            sd.Count -= 1
            If sd.IsTRToken = True Then
                Me._CntTRToken += 1
                sd.IsTRToken = False
                Me.SendGameInfo(-1)
            End If
            ' Ruins and Knights piles hold different cards, so the concrete card comes from
            ' GetRuinsCard rather than from no. SendSupplyNo is broadcast as well.
            If sd.Card.No = clsCard.CardNo.Ruins OrElse _
               sd.Card.No = clsCard.CardNo.Knights Then
                If sd.Card.No = clsCard.CardNo.Ruins AndAlso _
                   playerIdx <> Me._turn Then
                    '手番プレイヤー以外が遺跡を獲得するならば、スリープ
                    System.Threading.Thread.Sleep(500)
                End If
                retGain = New clsCard(sd.GetRuinsCard)
                Me.SendSupplyNo(-1)
            Else
                ' For ordinary piles, no already holds the mapped card number, for example Spoils
                ' rather than Supply_Spoils.
                retGain = New clsCard(no)
            End If
            Me.SendSupplyCount(-1)
        End If

        ' A new clsCard built from retGain is what gets placed. The instance handed back in
        ' retGain is therefore not the one put into a pile.
        gainedCard = New clsCard(retGain)
        ' The gain message is tab separated: the player index, then the numeric card number. -1 is
        ' used for both targets.
        Me.SendData("MEGGAIN" & vbTab & playerIdx.ToString & vbTab & CInt(gainedCard.No).ToString, -1, -1)

        'カードを手もとに置く処理
        If Me._turn = playerIdx Then
            ' AddGain is recorded only for the player whose turn it is. MayGain is called for
            ' every gainer.
            gainPlayer.AddGain(gainedCard.No)
        End If
        gainPlayer.MayGain(gainedCard.No)
        ' GainPosition.Other skips ChangeGainPos here and PlayGainAction below. The Select also
        ' has no Other case, so such a gain is placed nowhere by this method.
        If pos <> GainPosition.Other Then
            Me.ChangeGainPos(gainedCard.No, pos)
        End If

        ' This override comes after ChangeGainPos, so a Possession gain always ends in the
        ' discard. PlayGainAction then receives Discard as the position.
        If possession = True Then
            pos = GainPosition.Discard
        End If

        Select Case pos
            Case GainPosition.Discard
                gainPlayer.Discards.Add(gainedCard)
                gainPlayer.SendDiscardTop(-1)

            Case GainPosition.DeckTop
                ' Index 0 of Decks is the top of the deck. PutDeckTopCard uses the same
                ' convention.
                gainPlayer.Decks.Insert(0, gainedCard)

            Case GainPosition.Hand
                gainPlayer.AddHands(gainedCard)

            Case GainPosition.Trash
                ' A gain to the trash goes through TrashCard, so trash reactions and the trash
                ' message happen too.
                Me.TrashCard(playerIdx, gainedCard)

        End Select

        If pos <> GainPosition.Other Then
            ' Gain reactions run only after the card has been placed.
            Me.PlayGainAction(playerIdx, gainedCard, pos)
        End If

        gainPlayer.SendPlayerInfo(-1)
        gainPlayer = Nothing

        Return ret

    End Function

    ''' <summary>
    ''' 呪いトークンを獲得する
    ''' </summary>
    ''' <param name="playerIdx"></param>
    ''' <param name="gainCount"></param>
    ''' <remarks></remarks>
    Private Sub GainSinToken(ByVal playerIdx As Integer, ByVal gainCount As Integer)

        ' Each positive token request becomes a Crusader gain when any player has Crusader in
        ' play. Otherwise gainCount is added to the Sin token count.
        Dim p As clsPlayerData
        p = Me._player(playerIdx)

        If gainCount > 0 Then

            '誰かが範囲攻撃をプレイ済みならば、代わりにそのカードを獲得する
            For Each pp As clsPlayerData In Me._player

                ' If any player has Crusader in play, each requested token becomes one
                ' Crusader gained to discard, and no token is added. Only the first such player
                ' is checked, since the method returns there.
                If pp.Plays.Exists(AddressOf IsCrusader) = True Then

                    For seq As Integer = 1 To gainCount
                        ' The GainCard result is not checked. If the Crusader pile is empty, that
                        ' iteration gains nothing, and the token is still not added because the
                        ' method returns.
                        Me.GainCard(playerIdx, clsCard.CardNo.Salvation_Crusader, GainPosition.Discard)

                    Next

                    Return
                End If

            Next


        End If

        ' A gainCount of zero or less never looks for Crusader in play (IsCrusader) and is added
        ' to the token count directly.
        p(clsPlayerData.TokenType.Sin) += gainCount
        p.SendPlayerInfo(-1)
        p = Nothing
    End Sub

#End Region


#Region "購入する"

    ''' <summary>
    ''' 購入アクションを行う
    ''' </summary>
    ''' <param name="playerIdx"></param>
    ''' <remarks></remarks>
    Private Sub PlayBuyAction(ByVal playerIdx As Integer, _
                              ByVal card As clsCard, _
                              ByVal embargoToken As Integer)


        ' The stack is filled in this order: the bought card's BuyThis, cards in hand, cards in
        ' play, then one EmbargoToken entry per token. firstIS records whether a non-turn player
        ' has already been flagged as reacting.
        Dim stack As New List(Of clsStackEffect)
        Dim firstIS As Boolean = True

        Dim p As clsPlayerData
        p = Me._player(playerIdx)

        If Me.IsEffectOccur(playerIdx, card, card, GainPosition.Discard, clsCard.ActionType.BuyThis) = True Then
            stack.Add(New clsStackEffect(card, clsCard.ActionType.BuyThis))
        End If

        For Each c As clsCard In p.Hands
            If Me.IsEffectOccur(playerIdx, c, card, GainPosition.Discard, clsCard.ActionType.BuyInHand) = True Then
                stack.Add(New clsStackEffect(c, clsCard.ActionType.BuyInHand))
            End If
        Next

        For Each c As clsCard In p.Plays
            If Me.IsEffectOccur(playerIdx, c, card, GainPosition.Discard, clsCard.ActionType.BuyInPlay) = True Then
                stack.Add(New clsStackEffect(c, clsCard.ActionType.BuyInPlay))
            End If
        Next

        ' Embargo entries are added without an IsEffectOccur check. For example, embargoToken 2
        ' adds two BuyThis entries; 0 or a negative value adds none.
        For i As Integer = 0 To embargoToken - 1
            stack.Add(New clsStackEffect( _
                      New clsCard(clsCard.CardNo.EmbargoToken), _
                      clsCard.ActionType.BuyThis))
        Next


        '先発動系の処理
        For Each e As clsStackEffect In stack
            ' Auto-occurring effects are played once each, in stack order and without a choice,
            ' before the player chooses anything.
            If e.IsPlay = True Then Continue For

            If Me.IsAutoOccur(playerIdx, e.Card, card, GainPosition.Discard, e.Type) = True Then
                e.IsPlay = True
                Me.PlayCard(playerIdx, e.Card, e.Type, _
                        False, False, card, GainPosition.Other, "", _
                        False, True, False, Nothing)
            End If

        Next


        ' GetStackSendStr replaces selectIdx on every pass, so this initial one-slot array is only
        ' a placeholder.
        Dim selectIdx(0) As Integer

        ' An entry leaves the loop only when it is marked played, either because it was chosen or
        ' because the recheck found it no longer occurs. The loop therefore ends once no entry can
        ' fire.
        While stack.Exists(Function(c) c.IsPlay = False)

            Dim LastStackStr As String
            LastStackStr = Me.GetStackSendStr(stack, selectIdx)

            ' Only the first choice by a non-turn player sets IsReaction and broadcasts the player
            ' list. The flag is reset after the loop. firstIS is also reused by the loop over
            ' other players below.
            If firstIS = True AndAlso _
               Me._turn <> playerIdx AndAlso _
               p.IsReaction = False Then
                '手番プレイヤー以外の最初の選択時ならば

                p.IsReaction = True
                Me.SendPlayerList(-1)
                firstIS = False

            End If

            Dim stackIdx As Integer
            ' An empty string means at most one distinct choice, so the first unplayed entry is
            ' taken without asking. The loop condition guarantees that FindIndex finds one.
            If String.IsNullOrEmpty(LastStackStr) = True Then
                stackIdx = stack.FindIndex(Function(c) c.IsPlay = False)
            Else
                Me.SendStackChoice(StackType.Buy, card, playerIdx, LastStackStr)
                Dim i As Integer
                Do
                    i = 0
                    ' Blocks until GetReturn answers with an index below selectIdx.Count - 1. The
                    ' last slot of selectIdx is never a choice, and out-of-range answers are
                    ' ignored.
                    If Me._return.GetReturn(stackIdx, i) = True AndAlso _
                       stackIdx >= 0 AndAlso stackIdx < selectIdx.Count - 1 Then Exit Do
                Loop
                ' The answer is an index into the offered choices. selectIdx maps it back to a
                ' stack position.
                stackIdx = selectIdx(stackIdx)
            End If

            ' The entry is marked played before PlayCard runs. Buy effects are played with
            ' GainPosition.Other.
            With stack(stackIdx)
                .IsPlay = True
                Me.PlayCard(playerIdx, .Card, .Type, _
                            False, False, card, GainPosition.Other, "", _
                            False, True, False, Nothing)
            End With

            '使用後の再処理
            For Each c As clsStackEffect In stack
                If c.IsPlay = True Then Continue For
                ' Unplayed entries whose effect no longer occurs after this play are marked
                ' played. They are never offered again, even if they would occur later.
                c.IsPlay = Not Me.IsEffectOccur(playerIdx, c.Card, card, GainPosition.Discard, c.Type)
            Next

        End While

        If firstIS = False AndAlso _
           Me._turn <> playerIdx Then

            p.IsReaction = False
            Me.SendPlayerList(-1)

        End If

        p = Nothing


        '他プレイヤーの手札数が増えるカードは複数の場合もあるのでそこを考慮
        Dim anIdx() As Integer = Me.GetAnotherIndex(playerIdx)
        ' Each other player's BuyAnother cards in play are collected and resolved in the same way.
        ' IsEffectOccur and PlayCard receive the buyer's index playerIdx, while the choice is sent
        ' to anIdx(seq).
        For seq As Integer = 0 To anIdx.Count - 1

            Dim ap As clsPlayerData
            ap = Me._player(anIdx(seq))

            stack.Clear()
            For Each c As clsCard In ap.Plays
                ' IsPlayed is cleared on that player's cards in play before their BuyAnother
                ' effects are collected.
                c.IsPlayed = False
            Next


            Dim useIdx As Integer = anIdx(seq)
            Dim firstAnother As Boolean = True
            For Each c As clsCard In ap.Plays
                If Me.IsEffectOccur(playerIdx, c, card, GainPosition.Discard, clsCard.ActionType.BuyAnother) = True Then
                    stack.Add(New clsStackEffect(c, clsCard.ActionType.BuyAnother))
                End If
            Next

            Dim selectAnIdx(0) As Integer

            While stack.Exists(Function(c) c.IsPlay = False)

                Dim anotherStackStr As String
                anotherStackStr = Me.GetStackSendStr(stack, selectAnIdx)

                If firstIS = True AndAlso _
                   Me._turn <> anIdx(seq) AndAlso _
                   ap.IsReaction = False Then
                    '手番プレイヤー以外の最初の選択時ならば

                    ap.IsReaction = True
                    Me.SendPlayerList(-1)
                    firstIS = False

                End If

                Dim anotherStackIdx As Integer
                If String.IsNullOrEmpty(anotherStackStr) = True Then
                    anotherStackIdx = stack.FindIndex(Function(c) c.IsPlay = False)
                Else
                    Me.SendStackChoice(StackType.Buy, card, anIdx(seq), anotherStackStr)
                    Dim i As Integer
                    Do
                        i = 0
                        If Me._return.GetReturn(anotherStackIdx, i) = True AndAlso _
                           anotherStackIdx >= 0 AndAlso anotherStackIdx < selectAnIdx.Count - 1 Then Exit Do
                    Loop
                    anotherStackIdx = selectAnIdx(anotherStackIdx)
                End If

                With stack(anotherStackIdx)
                    .IsPlay = True
                    Me.PlayCard(playerIdx, .Card, .Type, _
                                False, False, card, GainPosition.Other, "", _
                                False, True, False, Nothing)
                End With

                '使用後の再処理
                For Each c As clsStackEffect In stack
                    If c.IsPlay = True Then Continue For
                    c.IsPlay = Not Me.IsEffectOccur(playerIdx, c.Card, card, GainPosition.Discard, c.Type)
                Next

            End While

            If firstIS = False AndAlso Me._turn <> anIdx(seq) Then

                ap.IsReaction = False
                Me.SendPlayerList(-1)

            End If

            ap = Nothing

        Next


    End Sub

#End Region

#Region "獲得する"

    ''' <summary>
    ''' 獲得以降を行う。
    ''' </summary>
    ''' <param name="playerIdx"></param>
    ''' <param name="card"></param>
    ''' <remarks></remarks>
    Private Sub PlayGainAction(ByVal playerIdx As Integer, _
                              ByVal card As clsCard, _
                              ByVal pos As GainPosition)


        ' Unlike the buy path, there is no auto-occur pass. The stack is filled from the gained
        ' card's GainThis, the gainer's hand, the gainer's cards in play and non-empty supply
        ' piles, then resolved by choice and recheck.
        Dim stack As New List(Of clsStackEffect)
        Dim firstIS As Boolean = True

        Dim p As clsPlayerData
        p = Me._player(playerIdx)

        If Me.IsEffectOccur(playerIdx, card, card, pos, clsCard.ActionType.GainThis) = True Then
            stack.Add(New clsStackEffect(card, clsCard.ActionType.GainThis))
        End If

        For Each c As clsCard In p.Hands
            ' A card gained to the hand is already on the stack as GainThis. Comparing by
            ' reference keeps it from being added again as GainInHand.
            If stack.Exists(Function(e) e.Card Is c) = True Then Continue For

            If Me.IsEffectOccur(playerIdx, c, card, pos, clsCard.ActionType.GainInHand) = True Then
                stack.Add(New clsStackEffect(c, clsCard.ActionType.GainInHand))
            End If
        Next

        For Each c As clsCard In p.Plays
            If Me.IsEffectOccur(playerIdx, c, card, pos, clsCard.ActionType.GainInPlay) = True Then
                stack.Add(New clsStackEffect(c, clsCard.ActionType.GainInPlay))
            End If
        Next

        ' System-type piles and empty piles never react. A reacting pile is represented by a new
        ' clsCard of its number, not by sd.Card.
        For Each sd As clsSupplyData In Me._supply
            If sd Is Nothing Then Continue For
            If clsCard.IsType(sd.No, clsCard.CardType.System) = True Then Continue For

            If sd.Count <> 0 Then
                If Me.IsEffectOccur(playerIdx, sd.Card, card, pos, clsCard.ActionType.GainInSupply) = True Then
                    stack.Add(New clsStackEffect(New clsCard(sd.No), clsCard.ActionType.GainInSupply))
                End If
            End If
        Next


        Dim selectIdx(0) As Integer

        While stack.Exists(Function(c) c.IsPlay = False)

            Dim LastStackStr As String
            LastStackStr = Me.GetStackSendStr(stack, selectIdx)

            If firstIS = True AndAlso _
               Me._turn <> playerIdx AndAlso _
               p.IsReaction = False Then
                '手番プレイヤー以外の最初の選択時ならば

                p.IsReaction = True
                Me.SendPlayerList(-1)
                firstIS = False

            End If

            Dim stackIdx As Integer
            If String.IsNullOrEmpty(LastStackStr) = True Then
                stackIdx = stack.FindIndex(Function(c) c.IsPlay = False)
            Else
                Me.SendStackChoice(StackType.Gain, card, playerIdx, LastStackStr)
                Dim i As Integer
                Do
                    i = 0
                    If Me._return.GetReturn(stackIdx, i) = True AndAlso _
                       stackIdx >= 0 AndAlso stackIdx < selectIdx.Count - 1 Then Exit Do
                Loop
                stackIdx = selectIdx(stackIdx)
            End If

            With stack(stackIdx)
                .IsPlay = True
                ' The gain position pos is passed through to PlayCard. The buy and trash paths
                ' pass Other instead.
                Me.PlayCard(playerIdx, .Card, .Type, _
                            False, False, card, pos, "", _
                            False, True, False, Nothing)
            End With

            '使用後の再処理
            For Each c As clsStackEffect In stack
                If c.IsPlay = True Then Continue For
                c.IsPlay = Not Me.IsEffectOccur(playerIdx, c.Card, card, pos, c.Type)
            Next

        End While

        If firstIS = False AndAlso Me._turn <> playerIdx Then

            p.IsReaction = False
            Me.SendPlayerList(-1)

        End If

        p = Nothing



        '他プレイヤーの手札数が増えるカードは複数の場合もあるのでそこを考慮
        Dim anIdx() As Integer = Me.GetAnotherIndex(playerIdx)
        ' Other players get no stack or choice. Every card in each of their hands is offered
        ' GainAnother with that player's own index, with firstchk passed to PlayCard.
        For seq As Integer = 0 To anIdx.Count - 1

            For Each h As clsCard In Me._player(anIdx(seq)).Hands
                h.IsPlayed = False
            Next

            Dim useIdx As Integer = anIdx(seq)
            Dim firstchk As Boolean = True

            While True
                Dim c As clsCard
                ' Find rescans the hand on every pass. The loop ends only when no card in that
                ' hand still has IsPlayed False, including cards that arrive during a play.
                c = Me._player(useIdx).Hands.Find(Function(hand) hand.IsPlayed = False)
                If c Is Nothing Then Exit While

                c.IsPlayed = True
                Me.PlayCard(anIdx(seq), c, clsCard.ActionType.GainAnother, _
                            False, False, card, GainPosition.Other, "", firstchk, True, False, Nothing)
            End While

        Next

    End Sub

#End Region


#Region "スタック選択文字列"

    ''' <summary>
    ''' スタックの選択肢を送信用文字列にする
    ''' </summary>
    ''' <param name="stacks"></param>
    ''' <param name="selectIdx">出力。選択肢ごとのスタック番号</param>
    ''' <returns>選択肢が１つ以下ならば空文字</returns>
    ''' <remarks></remarks>
    Private Function GetStackSendStr(ByVal stacks As List(Of clsStackEffect), _
                                     ByRef selectIdx() As Integer) As String

        ' Builds a tab-separated list of card names: one per distinct card number among the
        ' unplayed entries. selectIdx maps each listed choice back to its position in the stack.
        Dim idx As Integer
        Dim chk() As Boolean
        Dim ret As String = String.Empty

        ' There is one flag per card number, indexed by CInt of the number. New Boolean(n) yields
        ' n + 1 elements, where n is the count of CardNo values.
        chk = New Boolean([Enum].GetValues(GetType(clsCard.CardNo)).Length) {}
        ' The initial single slot is the trailing padding slot. Each listed choice fills the last
        ' slot and then grows the array by one.
        selectIdx = New Integer(0) {}
        idx = -1

        For Each s As clsStackEffect In stacks
            idx += 1
            ' The duplicate check comes before the IsPlay check, but a flag is set only for
            ' unplayed entries. Played entries therefore never hide a later unplayed entry with
            ' the same number.
            If chk(CInt(s.Card.No)) = True Then Continue For
            If s.IsPlay = True Then Continue For

            chk(CInt(s.Card.No)) = True
            If String.IsNullOrEmpty(ret) = False Then
                ret &= vbTab
            End If
            ' Example: unplayed stack A, B, A gives "A<tab>B" and selectIdx {0, 1, 0}. Choice i
            ' maps to selectIdx(i), and the last slot is only padding.
            selectIdx(selectIdx.Count - 1) = idx
            ReDim Preserve selectIdx(selectIdx.Count)
            ret &= s.Card.Name
        Next

        ' A Count of 2 or less means at most one choice plus the padding slot. For example, a
        ' single choice gives selectIdx {k, 0}. The empty result then tells callers to skip the
        ' prompt.
        If selectIdx.Count <= 2 Then
            ret = String.Empty
        End If

        Return ret

    End Function

#End Region


#Region "カードを捨てる"

    ''' <summary>
    ''' カードを捨てる（カード効果以外の捨てる）
    ''' </summary>
    ''' <param name="playerIdx"></param>
    ''' <param name="card"></param>
    ''' <param name="anime"></param>
    ''' <remarks></remarks>
    Private Sub DiscardCard(ByVal playerIdx As Integer, _
                            ByVal card As clsCard, _
                            Optional ByVal anime As Boolean = False)

        '捨てた時にしか発動できない効果の反応を発生
        Me.PlayCard(playerIdx, card, clsCard.ActionType.Discard, _
                    False, False, Nothing, GainPosition.Other, "", _
                    False, True, False, Nothing)

        ' The Discard reaction runs through PlayCard before the card is added to Discards.
        Dim p As clsPlayerData
        p = Me._player(playerIdx)

        p.Discards.Add(card)
        p.SendPlayerInfo(-1)

        If anime = True Then
            Me.SendDiscardAnime(playerIdx, card.No)
        End If

        ' The discard top is sent whether or not the animation was requested.
        p.SendDiscardTop(-1)
        p = Nothing

    End Sub

#End Region

#Region "山札の一番上に置く"

    ''' <summary>
    ''' Puts the card at index 0 of Decks, which is the top of the deck. With anime set, animeNo
    ''' None shows a card back. Any other animeNo shows card.No, not animeNo itself.
    ''' </summary>
    Private Sub PutDeckTopCard(ByVal playerIdx As Integer, _
                               ByVal card As clsCard, _
                               Optional ByVal animeNo As clsCard.CardNo = clsCard.CardNo.None, _
                               Optional ByVal anime As Boolean = True)

        Dim p As clsPlayerData
        p = Me._player(playerIdx)
        p.Decks.Insert(0, card)
        p.SendPlayerInfo(-1)

        If anime = True Then
            If animeNo = clsCard.CardNo.None Then
                Me.SendBackCard(playerIdx, clsCard.CardNo.Back)
            Else
                Me.SendBackCard(playerIdx, card.No)
            End If
        End If

        p = Nothing

    End Sub


#End Region


#Region "プレイ済みのカードを除外する"

    ''' <summary>
    ''' プレイ済みのカードをボード上から取り除く。常駐カードならいつ取り除いても良い。<para></para>
    ''' ただし、他のフェイズに移ってからする時は、後処理が失われる（節制など）場合もあるので<para></para>
    ''' 要注意。
    ''' </summary>
    ''' <param name="card">ボードから取り除くカードインスタンス</param>
    ''' <returns>取り除けた場合TRUE。プレイしていなかった等で失敗したら、FALSE</returns>
    ''' <remarks></remarks>
    Private Function RemovePlayedCard(ByVal playerIdx As Integer, _
                                      ByVal card As clsCard _
                                      ) As Boolean

        ' Removal is by instance. A card that is not in Plays returns False and changes nothing.
        Dim ret As Boolean = False
        Dim pc As clsCardCount
        Dim p As clsPlayerData
        p = Me._player(playerIdx)

        ret = p.Plays.Remove(card)
        If ret = True Then

            ' Any cost decrease on the card is cleared only when the removal succeeded.
            clsCard.ClearDecreaseCost(card)

            If card.IsType(clsCard.CardType.Permanent) = True Then
                '常駐カードならば、カード枚数を減らす
                pc = p.PermanentCards.Find(Function(c) c.No = card.No_Exact)
                ' Permanent cards are counted by No_Exact. The entry is dropped and broadcast only
                ' when its count reaches zero. A missing entry leaves PermanentCards unchanged.
                If pc IsNot Nothing Then

                    pc.Count -= 1
                    If pc.Count = 0 Then
                        p.PermanentCards.Remove(pc)
                        p.SendPermanentCard(-1)
                    End If
                End If
            End If

        End If

        p = Nothing


        Return ret

    End Function

#End Region


#Region "トラッシュする"

    ''' <summary>
    ''' 単能なトラッシュ処理
    ''' </summary>
    ''' <param name="playerIdx"></param>
    ''' <param name="card"></param>
    ''' <remarks></remarks>
    Private Sub TrashCard(ByVal playerIdx As Integer, _
                          ByVal card As clsCard, _
                          Optional ByVal animeOnly As Boolean = False, _
                          Optional ByVal notAnime As Boolean = False _
                          )


        ' notAnime suppresses only the message. animeOnly sends the message and skips every
        ' reaction and all trash bookkeeping.
        If notAnime = False Then
            Me.SendData("MEGTRAS" & vbTab & playerIdx.ToString & vbTab & CInt(card.No).ToString, -1, -1)
        End If

        If animeOnly = False Then
            ' first is passed to every PlayCard call below, and its value after the loop decides
            ' whether the trash is updated.
            Dim first As Boolean = False
            Dim stack As New List(Of clsStackEffect)

            For Each c As clsCard In Me._player(playerIdx).Hands
                If Me.IsEffectOccur(playerIdx, c, card, GainPosition.Other, clsCard.ActionType.TrashInHand) = True Then
                    stack.Add(New clsStackEffect(c, clsCard.ActionType.TrashInHand))
                End If
            Next

            If Me.IsEffectOccur(playerIdx, card, card, GainPosition.Other, clsCard.ActionType.TrashThis) = True Then
                stack.Add(New clsStackEffect(card, clsCard.ActionType.TrashThis))
            End If

            Dim selectIdx(0) As Integer

            While stack.Exists(Function(c) c.IsPlay = False)

                Dim LastStackStr As String
                LastStackStr = Me.GetStackSendStr(stack, selectIdx)

                Dim stackIdx As Integer
                If String.IsNullOrEmpty(LastStackStr) = True Then
                    '発動できるカードが１つしかなかった場合は、次の処理
                    stackIdx = stack.FindIndex(Function(c) c.IsPlay = False)
                Else
                    Me.SendStackChoice(StackType.Trash, card, playerIdx, LastStackStr)
                    Dim i As Integer
                    Do
                        i = 0
                        If Me._return.GetReturn(stackIdx, i) = True AndAlso _
                           stackIdx >= 0 AndAlso stackIdx < selectIdx.Count - 1 Then Exit Do
                    Loop
                    ' The Cancel sound is sent only after a prompted choice, not when a single
                    ' entry resolves automatically.
                    Me.SendSound(clsSound.SoundType.Cancel, -1)
                    stackIdx = selectIdx(stackIdx)
                End If

                ' Here PlayCard runs before the entry is marked played; the buy and gain paths use
                ' the opposite order.
                With stack(stackIdx)
                    Me.PlayCard(playerIdx, .Card, .Type, _
                                False, False, Nothing, GainPosition.Other, "", _
                                False, True, first, Nothing)
                    .IsPlay = True
                End With

                '使用後の再処理
                For Each c As clsCard In Me._player(playerIdx).Hands
                    If Me.IsEffectOccur(playerIdx, c, card, GainPosition.Other, clsCard.ActionType.TrashInHand) = True Then
                        If stack.Exists(Function(cc) cc.Card Is c) = False Then
                            stack.Add(New clsStackEffect(c, clsCard.ActionType.TrashInHand))
                        End If
                    End If
                Next

                For Each c As clsStackEffect In stack
                    If c.IsPlay = True Then Continue For
                    c.IsPlay = Not Me.IsEffectOccur(playerIdx, c.Card, card, GainPosition.Other, c.Type)
                Next

            End While


            '先発動系カード効果で１つもトラッシュされなかった場合、トラッシュゲット
            If first = False Then

                ' In a Possession turn, the trashed card goes to AddPossessionTrash instead of the
                ' shared _trash list, and no trash broadcast is sent.
                If Me._player(playerIdx).NowTurnType = clsPlayerData.TurnType.Possession Then
                    Me._player(playerIdx).AddPossessionTrash(card.No_Exact)
                Else

                    'カウントアップ
                    Dim sc As clsCardCount
                    ' _trash is kept sorted by card number with one count per number. A new number
                    ' is inserted before the first larger one, or appended. For example, with
                    ' entries 3 and 7, number 5 goes to index 1.
                    sc = Me._trash.Find(Function(c) c.No = card.No_Exact)
                    If sc Is Nothing Then
                        sc = New clsCardCount
                        sc.No = card.No_Exact
                        sc.Count = 1

                        Dim seq As Integer
                        seq = Me._trash.FindIndex(Function(c) c.No > sc.No)

                        If seq < 0 Then
                            Me._trash.Add(sc)
                        Else
                            Me._trash.Insert(seq, sc)
                        End If

                    Else
                        sc.Count += 1
                    End If

                    Me.SendTrashCards(-1)
                End If
            End If

        End If

    End Sub

#End Region


#Region "カード判定"

    ''' <summary>
    ''' カードの種類数を返す
    ''' </summary>
    ''' <param name="cards"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDifferentCardCnt(ByVal cards As List(Of clsCard)) As Integer
        ' The count of distinct card numbers; an empty list gives 0.
        Return cards.Select(Function(c) c.No).Distinct().Count()
    End Function

    ''' <summary>
    ''' 指定コスト以内で獲得できるサプライがあるか
    ''' </summary>
    ''' <param name="coin"></param>
    ''' <param name="potion"></param>
    ''' <param name="type">System以外ならば、この種類のカードのみ</param>
    ''' <param name="typeNot">System以外ならば、この種類のカードを除く</param>
    ''' <param name="exact">TRUEならば、コストが一致するもののみ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsCanGainCost(ByVal coin As Integer, _
                                   ByVal potion As Integer, _
                                   Optional ByVal [type] As clsCard.CardType = clsCard.CardType.System, _
                                   Optional ByVal typeNot As clsCard.CardType = clsCard.CardType.System, _
                                   Optional ByVal exact As Boolean = False) As Boolean

        ' Returns True on the first pile that qualifies. Only piles with cards left that are
        ' supply piles and not of System type are considered.
        For Each sd As clsSupplyData In Me._supply
            If sd Is Nothing Then Continue For

            If sd.Count > 0 Then
                If sd.IsSupply = False Then Continue For
                If clsCard.IsType(sd.No, clsCard.CardType.System) = True Then Continue For
                ' System works as the "no filter" value for both type and typeNot, so neither can
                ' filter on System itself.
                If [type] <> clsCard.CardType.System AndAlso clsCard.IsType(sd.No, [type]) = False Then Continue For
                If typeNot <> clsCard.CardType.System AndAlso clsCard.IsType(sd.No, typeNot) = True Then Continue For

                If exact = True Then
                    ' exact needs both coin and potion costs to match; otherwise both must be
                    ' within the budget. For example, with coin 4 and potion 0, a pile costing 3
                    ' coin and 0 potion qualifies only when exact is False.
                    If sd.Coin = coin And sd.Potion = potion Then
                        Return True
                    End If
                ElseIf sd.Coin <= coin And sd.Potion <= potion Then
                    Return True
                End If
            End If
        Next

        ' Reached when no pile qualifies, including when every pile is empty.
        Return False

    End Function

#End Region

End Class
