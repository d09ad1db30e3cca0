' Decides whether a card's triggered effect applies to an event and carries out a few card
' effects. The trigger checks look first at the action type, then at where the checked card sits:
' in the player's play area, in their hand, or among this turn's buys. Gain-related triggers call
' IsExistGain to confirm the gained card is still where it was placed. The play routines add to
' the shared coin and potion counters or to a player's Victory total. The clean-up routine loops
' with a client prompt, polling _return for each answer. All of them read the player list _player
' by useIndex.
Partial Public Class clsGame
#Region "カード効果判定"
    ''' <summary>
    ''' Returns True only when target.No has a case below and actType matches. Unlisted numbers fall
    ''' through to False. Where a case uses Plays.Contains(target) or Hands.Contains(target), the
    ''' list must hold this exact card instance, not just any card with the same number.
    ''' </summary>
    Private Function IsEffectOccur(ByVal useIndex As Integer, _
                                   ByVal target As clsCard, _
                                   ByVal gain As clsCard, _
                                   ByVal gainPos As GainPosition, _
                                   ByVal actType As clsCard.ActionType _
                                   ) As Boolean
        ' pl is the player the event belongs to, picked by useIndex rather than by whose turn it
        ' is.
        Dim pl As clsPlayerData = _player(useIndex)
        Select Case target.No
            Case clsCard.CardNo.EmbargoToken
                ' The embargo token reacts only to BuyThis, the event where the checked card
                ' itself is bought.
                Return actType = clsCard.ActionType.BuyThis
            '捨て札にする代わりに山札に戻す
            Case clsCard.CardNo.BackInsteadDiscard
                ' This uses the same IsBackInsteadDiscard test that keeps PlayCardSystem's prompt
                ' loop running, so the effect is offered only when that loop has at least one card
                ' to act on.
                Return actType = clsCard.ActionType.CleanUpDiscard AndAlso pl.Plays.Exists(AddressOf IsBackInsteadDiscard)
            '金庫
            Case clsCard.CardNo.Treasury
                ' Only if no Victory card was bought this turn and this Treasury itself is in play.
                Return actType = clsCard.ActionType.CleanUpDiscard _
                    AndAlso Not pl.BuyThisTurn.Exists(AddressOf IsVictoryCard) _
                    AndAlso pl.Plays.Contains(target)

            'Alchemy Expansion
            '錬金術士
            Case clsCard.CardNo.Alchemist
                ' Needs this Alchemist and a Potion in play.
                Return actType = clsCard.ActionType.CleanUpDiscard _
                    AndAlso pl.Plays.Contains(target) _
                    AndAlso pl.Plays.Exists(AddressOf IsPotionCard)
            '漢方薬
            Case clsCard.CardNo.Herbalist
                ' No location check is made here, so any CleanUpDiscard event for a Herbalist
                ' qualifies.
                Return actType = clsCard.ActionType.CleanUpDiscard
            'Prosperity Expansion
            '手下
            Case clsCard.CardNo.Goons
                ' Goons also appears in IsAutoOccur, so once this passes, its effect runs without
                ' asking the player.
                Return actType = clsCard.ActionType.BuyInPlay _
                    AndAlso pl.Plays.Contains(target)
            'Hoard
            '宝物庫
            Case clsCard.CardNo.Hoard
                ' The bought card (gain) must be a Victory card, and this Hoard instance must be
                ' in play.
                Return actType = clsCard.ActionType.BuyInPlay _
                    AndAlso gain.IsType(clsCard.CardType.Victory) _
                    AndAlso pl.Plays.Contains(target)
            '貨幣鋳造所
            Case clsCard.CardNo.Mint
                Return actType = clsCard.ActionType.BuyThis
            '王室の印章
            Case clsCard.CardNo.RoyalSeal
                ' If the gained card has already left gainPos, IsExistGain returns False and no
                ' trigger fires.
                Return actType = clsCard.ActionType.GainInPlay _
                    AndAlso Me.IsExistGain(useIndex, gain, gainPos) _
                    AndAlso pl.Plays.Contains(target)
            '護符
            Case clsCard.CardNo.Talisman
                ' Example: a non-Victory card costing 4 coins and 0 potions passes. A card costing
                ' 5 coins, or any card with a potion cost, fails.
                Return actType = clsCard.ActionType.BuyInPlay _
                    AndAlso Not gain.IsType(clsCard.CardType.Victory) _
                    AndAlso gain.Coin < 5 _
                    AndAlso gain.Potion = 0 _
                    AndAlso pl.Plays.Contains(target)
            '監視塔
            Case clsCard.CardNo.Watchtower
                ' Unlike the in-play triggers, Watchtower must be in the player's hand, and the
                ' gained card must still be at gainPos.
                Return actType = clsCard.ActionType.GainInHand _
                    AndAlso pl.Hands.Contains(target) _
                    AndAlso Me.IsExistGain(useIndex, gain, gainPos)
            'Hinterlands Expansion
            '国境の村
            Case clsCard.CardNo.BorderVillage
                ' GainThis cases fire only when the checked card is itself the one being gained.
                Return actType = clsCard.ActionType.GainThis
            '埋蔵宝
            Case clsCard.CardNo.Cache
                Return actType = clsCard.ActionType.GainThis
            '貴婦人
            Case clsCard.CardNo.Duchess
                ' The Duchess reacts when a Duchy is gained from the supply; no location check is
                ' made on the Duchess itself.
                Return actType = clsCard.ActionType.GainInSupply _
                    AndAlso gain.No = clsCard.CardNo.Duchy
            '大使館
            Case clsCard.CardNo.Embassy
                Return actType = clsCard.ActionType.GainThis
            '愚者の黄金
            Case clsCard.CardNo.FoolsGold
                ' This fires only when a Province, another card, is gained.
                Return actType = clsCard.ActionType.GainAnother _
                    AndAlso gain.No = clsCard.CardNo.Province
            '値切屋
            Case clsCard.CardNo.Haggler
                Return actType = clsCard.ActionType.BuyInPlay _
                    AndAlso pl.Plays.Contains(target)
            '不正利得
            Case clsCard.CardNo.IllGottenGains
                Return actType = clsCard.ActionType.GainThis
            '宿屋
            Case clsCard.CardNo.Inn
                Return actType = clsCard.ActionType.GainThis
            '高官
            Case clsCard.CardNo.Mandarin
                Return actType = clsCard.ActionType.GainThis

            Case clsCard.CardNo.NobleBrigand
                Return actType = clsCard.ActionType.BuyThis
            '最果ての耕作地
            Case clsCard.CardNo.Farmland
                Return actType = clsCard.ActionType.BuyThis

            Case clsCard.CardNo.Catacombs
                ' TrashThis cases fire only when the checked card is itself trashed.
                Return actType = clsCard.ActionType.TrashThis
            '狂信者
            Case clsCard.CardNo.Cultist
                Return actType = clsCard.ActionType.TrashThis
            '葬儀車
            Case clsCard.CardNo.DeathCart
                Return actType = clsCard.ActionType.GainThis
            Case clsCard.CardNo.Feodum
                Return actType = clsCard.ActionType.TrashThis
            '要塞
            Case clsCard.CardNo.Fortress
                Return actType = clsCard.ActionType.TrashThis
            '隠者
            Case clsCard.CardNo.Hermit
                ' An empty BuyThisTurn list, meaning nothing was bought this turn, is the only
                ' extra condition.
                Return actType = clsCard.ActionType.CleanUpDiscard _
                    AndAlso pl.BuyThisTurn.Count = 0
            '掘っ建て小屋
            Case clsCard.CardNo.Hovel
                ' The gained card is tested through the shared clsCard.IsType on its number, and
                ' the Hovel must be in hand.
                Return actType = clsCard.ActionType.BuyInHand _
                    AndAlso pl.Hands.Contains(target) _
                    AndAlso clsCard.IsType(gain.No, clsCard.CardType.Victory)
            '狩場
            Case clsCard.CardNo.HuntingGrounds
                Return actType = clsCard.ActionType.TrashThis
            Case clsCard.CardNo.MarketSquare
                ' Market Square must be in hand at the moment another trash-from-hand event is
                ' checked.
                Return actType = clsCard.ActionType.TrashInHand _
                    AndAlso pl.Hands.Contains(target)
            '過成長した邸宅
            Case clsCard.CardNo.OvergrownEstate
                Return actType = clsCard.ActionType.TrashThis
            '鼠
            Case clsCard.CardNo.Rats
                Return actType = clsCard.ActionType.TrashThis
            'バンダー卿
            Case clsCard.CardNo.SirVander
                Return actType = clsCard.ActionType.TrashThis
            '徒弟
            Case clsCard.CardNo.Squire
                Return actType = clsCard.ActionType.TrashThis
            '浮浪児
            Case clsCard.CardNo.Urchin
                ' Reference inequality stops the Urchin from reacting to its own play when it is
                ' the Attack being used.
                Return actType = clsCard.ActionType.UseAction _
                    AndAlso gain.IsType(clsCard.CardType.Attack) _
                    AndAlso target IsNot gain
            'Guilds Expansion
            '医者
            Case clsCard.CardNo.Doctor
                Return actType = clsCard.ActionType.BuyThis
            Case clsCard.CardNo.Herald
                Return actType = clsCard.ActionType.BuyThis
            '逸品
            Case clsCard.CardNo.Masterpiece
                Return actType = clsCard.ActionType.BuyThis
            '商人組合
            Case clsCard.CardNo.MerchantGuild
                Return actType = clsCard.ActionType.BuyInPlay _
                    AndAlso pl.Plays.Contains(target)
            '石工
            Case clsCard.CardNo.Stonemason
                Return actType = clsCard.ActionType.BuyThis

            '救賀・カルティスト
            Case clsCard.CardNo.Salvation_Cultist
                ' Fires when the used action's card number is one of this card's sub numbers, as
                ' tested by IsExistSubNo.
                Return actType = clsCard.ActionType.UseAction _
                    AndAlso target.IsExistSubNo(gain.No)

            Case clsCard.CardNo.Salvation_Edict
                Return actType = clsCard.ActionType.UseAction _
                    AndAlso target.IsExistSubNo(gain.No)
            Case clsCard.CardNo.Salvation_Prophet
                ' Same sub-number test as the two cases above, but also requires this instance to
                ' be in play.
                Return actType = clsCard.ActionType.UseActionAnother _
                    AndAlso pl.Plays.Contains(target) _
                    AndAlso target.IsExistSubNo(gain.No)

            '幻想・歩哨
            Case clsCard.CardNo.Fantasy_Sentry
                ' This reads the current-turn player _player(_turn), not pl. It fires only from
                ' that player's third action onward, when UseActionCnt is at least 3.
                Return actType = clsCard.ActionType.UseActionAnotherInHand _
                    AndAlso _player(_turn).UseActionCnt > 2

            'エンタープライズ
            Case clsCard.CardNo.EnterPrise_Floodgate
                Return actType = clsCard.ActionType.GainThis
            ' Any card number without its own case falls through to the final Return False.
            Case Else
                'Default
        End Select
        pl = Nothing
        Return False
    End Function
    ''' <summary>
    ''' The result depends only on target.No: the listed numbers return True whatever the action
    ''' type, gain or position.
    ''' </summary>
    Private Function IsAutoOccur(ByVal useIndex As Integer, _
                                   ByVal target As clsCard, _
                                   ByVal gain As clsCard, _
                                   ByVal gainPos As GainPosition, _
                                   ByVal actType As clsCard.ActionType _
                                   ) As Boolean
        Dim pl As clsPlayerData = _player(useIndex)
        Select Case target.No
            '手下、商人組合、救賀・十字軍、救賀・カルティスト、救賀・勅命、救賀・預言者
            Case clsCard.CardNo.Goons, _
                 clsCard.CardNo.MerchantGuild, _
                 clsCard.CardNo.Salvation_Crusader, _
                 clsCard.CardNo.Salvation_Cultist, _
                 clsCard.CardNo.Salvation_Edict, _
                 clsCard.CardNo.Salvation_Prophet

                Return True
            Case Else
                'Default
        End Select
        pl = Nothing
        Return False
    End Function
    ''' <summary>
    ''' DeckTop means the first card of Decks, Discard the last of Discards, and Hand any position
    ''' in Hands. With remove set, the card is removed from wherever it sits in the list, and the
    ''' result tells whether it was found.
    ''' </summary>
    Private Function IsExistGain(ByVal useIndex As Integer, _
                                 ByVal target As clsCard, _
                                 ByVal pos As GainPosition, _
                                 Optional ByVal remove As Boolean = False) As Boolean
        Dim pl As clsPlayerData = _player(useIndex)
        Select Case pos
            Case GainPosition.DeckTop
                ' The empty check comes before First or Last, which would throw on an empty
                ' sequence.
                If pl.Decks.Count = 0 Then Return False
                If remove Then
                    Return pl.Decks.Remove(target)
                Else
                    ' Is compares references, so a different card with the same number does not
                    ' match.
                    Return pl.Decks.First Is target
                End If
            Case GainPosition.Discard
                If pl.Discards.Count = 0 Then Return False
                If remove Then
                    Return pl.Discards.Remove(target)
                Else
                    Return pl.Discards.Last Is target
                End If
            Case GainPosition.Hand
                If pl.Hands.Count = 0 Then Return False
                If remove Then
                    ' Removal from the hand goes through RemoveHands rather than Hands.Remove, and
                    ' its return value is passed straight back.
                    Return pl.RemoveHands(target)
                Else
                    Return pl.Hands.Contains(target)
                End If
            Case Else
                'Default
        End Select
        ' Any other position returns False, whether or not remove was requested.
        Return False
    End Function
    ''' <summary>
    ''' pos is passed ByRef: a NomadCamp redirects the gain to the top of the deck, and any other
    ''' card leaves pos unchanged.
    ''' </summary>
    Private Sub ChangeGainPos(ByVal no As clsCard.CardNo, ByRef pos As GainPosition)
        Select Case no
            Case clsCard.CardNo.NomadCamp
                pos = GainPosition.DeckTop

            Case Else
                'Default
        End Select
    End Sub
#End Region
#Region "カードプレイ用"
    '特定のカードのプレイ処理（共通処理）
    Private Sub PlayCardSystem(ByVal useIndex As Integer, _
                               ByVal playingCard As clsCard, _
                               ByVal type As clsCard.ActionType, _
                               ByVal viewCard As clsCard, _
                               ByRef isPlayed As Boolean _
                               )
        ' errMsg starts empty and carries a rejection reason into the next prompt pass. isPlayed
        ' is written only in the BackInsteadDiscard branch, so other calls leave the caller's
        ' value as it was.
        Dim errMsg As String = String.Empty
        Dim user As clsPlayerData = _player(useIndex)
        Dim selectIndex As Integer

        Dim target As clsCard
        ' Only BuyThis with EmbargoToken and CleanUpDiscard with BackInsteadDiscard do work here;
        ' every other combination does nothing.
        Select Case type '処理対象アクション
            Case clsCard.ActionType.BuyThis
                Select Case playingCard.No
                    '邪魔をする
                    Case clsCard.CardNo.EmbargoToken
                        ' The buyer at useIndex gains a Curse straight into their discard pile.
                        GainCard(useIndex, _
                                 clsCard.CardNo.Curse, _
                                 GainPosition.Discard, _
                                 Nothing, _
                                 Nothing)

                    Case Else
                        'Default
                End Select
            Case clsCard.ActionType.CleanUpDiscard
                Select Case playingCard.No
                    '捨て札にする代わりに山札に戻す
                    Case clsCard.CardNo.BackInsteadDiscard
                        ' Keeps prompting while any played card satisfies IsBackInsteadDiscard. Each pass
                        ' moves at most one card, and an error set in a pass is shown by
                        ' SendErrPrompt at the start of the next.
                        Do While user.Plays.Exists(AddressOf IsBackInsteadDiscard)
                            ' The prompt lets the player pick a card from the play area or press
                            ' the "次へ" button to stop.
                            SendDataSelect(playingCard, _
                                           "捨て札にする代わりに山札に戻すプレイ場のカードを選択してください", _
                                           "次へ", _
                                           SelectPlace.Play, _
                                           useIndex, _
                                           False, _
                                           False, _
                                           "")
                            SendErrPrompt(errMsg, useIndex)
                            ' Spins until the client's answer for slot 0 arrives in selectIndex.
                            ' A negative index means the player pressed the button and ends the
                            ' loop.
                            Do Until _return.GetReturn(selectIndex, 0)
                            Loop
                            If selectIndex < 0 Then
                                SendSound(clsSound.SoundType._Next, -1)
                                Exit Do
                            End If
                            ' selectIndex indexes _playView, the display list, not user.Plays.
                            ' The check below rejects entries already sent back, trashed or
                            ' flagged multi.
                            target = _playView(selectIndex)
                            ' A card already marked IsBack, already trashed, or flagged IsMulti is
                            ' refused with the "select a card on the field" message.
                            If (target.IsBack OrElse _
                                target.IsTrash) Or _
                                target.IsMulti Then
                                errMsg = "場に存在するカードを選択してください"
                            Else
                                ' Two checks must pass. A card with BackInsteadDisIndex of 0 or
                                ' less gets the "select a card designated to return" error. A
                                ' designated card whose IsBackInsteadDis is False gets the "not
                                ' discarded this turn" error.
                                If target.BackInsteadDisIndex > 0 Then
                                    If target.IsBackInsteadDis Then
                                        ' IsBack is set before removal, so choosing the same
                                        ' display entry again is refused by the check above.
                                        target.IsBack = True
                                        RemovePlayedCard(useIndex, target)

                                        ' A new clsCard built from No_Exact goes to the deck top
                                        ' rather than the played instance itself. SendPlayCards
                                        ' then refreshes everyone's view of the play area.
                                        PutDeckTopCard(useIndex, New clsCard(target.No_Exact), _
                                                       clsCard.CardNo.None, True)

                                        SendPlayCards(-1)
                                    Else
                                        errMsg = "このターンに捨て札になるカードではありません"
                                    End If
                                Else
                                    errMsg = "山札に戻すことを指定したカードを選択してください"
                                End If
                            End If
                        Loop
                        ' True only when no such card is left in play. Stopping early with "next"
                        ' leaves it False.
                        isPlayed = Not user.Plays.Exists(AddressOf IsBackInsteadDiscard)

                    Case Else
                        'Default
                End Select
            Case Else
                'Default
        End Select
        user = Nothing
    End Sub
    '特定のカードのプレイ処理（カード毎）
    '下記以外のプレイ処理はここに記述する
    Private Sub PlayCardCommon(ByVal useIndex As Integer, _
                               ByVal playCard As clsCard, _
                               ByVal type As clsCard.ActionType, _
                               ByVal viewCard As clsCard)
        ' Treasure plays add to the turn-wide counters _CntCoinPlus and _CntPotion, which are not
        ' indexed by player. GameEnd adds the card's points to _player(useIndex).Victory. Either
        ' way, one card is scored per call.
        Select Case type
            Case clsCard.ActionType.Treasure
                Select Case playCard.No
                    '銅貨
                    Case clsCard.CardNo.Copper
                        ' Copper gives 1 plus _coppersmithCount. With _coppersmithCount at 2, each Copper
                        ' adds 3.
                        _CntCoinPlus += 1 + _coppersmithCount
                        '銀貨
                    Case clsCard.CardNo.Silver
                        ' Silver, Gold and Platinum give fixed amounts of 2, 3 and 5, with no
                        ' modifier like Copper's.
                        _CntCoinPlus += 2
                        '金貨
                    Case clsCard.CardNo.Gold
                        _CntCoinPlus += 3
                        'ポーション
                    Case clsCard.CardNo.Potion
                        ' Potion adds to its own counter and leaves the coin count unchanged.
                        _CntPotion += 1

                    'Prosperity Expansion
                    '白金貨
                    Case clsCard.CardNo.Platinum
                        _CntCoinPlus += 5

                    Case Else
                        'Default
                End Select

            Case clsCard.ActionType.GameEnd
                ' Example: scoring two Estates, a Duchy and a Curse, one call each, gives 1 + 1 +
                ' 3 − 1 = 4 Victory.
                With _player(useIndex)
                    Select Case playCard.No
                        Case clsCard.CardNo.Estate      '屋敷
                            .Victory += 1
                        Case clsCard.CardNo.Duchy       '公領
                            .Victory += 3
                        Case clsCard.CardNo.Province    '属領
                            .Victory += 6
                        Case clsCard.CardNo.Curse       '呪い
                            .Victory -= 1

                        'Prosperity Expansion
                        '植民地
                        Case clsCard.CardNo.Colony       '植民地
                            .Victory += 10

                        Case Else
                            'Default
                    End Select
                End With

            ' Any other action type leaves coins, potions and Victory unchanged.
            Case Else
                'Default
        End Select
    End Sub
#End Region
End Class
