' Shared, one-argument tests over cards, card numbers, supply piles, player data, stack effects
' and card counts, each shaped to fit a Predicate(Of T) or Func(Of T, TResult) delegate. Each
' reads only its argument and the shared lookups on clsCard, so results never depend on the state
' of any particular game. Card-number tests go through clsCard's shared Coin, Coin_Original,
' Potion and IsType, while card-instance tests read the same values from the instance. Only the
' supply predicates and IsActionCardNotNull return False for Nothing; every other test
' dereferences its argument directly.
Partial Public Class clsGame

    ''' <summary>
    ''' True only when the shared Potion lookup for this number is positive.
    ''' </summary>
    Private Shared Function HasPotionCost(ByVal no As clsCard.CardNo) As Boolean

        Return clsCard.Potion(no) > 0

    End Function


    Private Shared Function IsLooterNo(ByVal no As clsCard.CardNo) As Boolean

        Return clsCard.IsType(no, clsCard.CardType.Looter)

    End Function

    ''' <summary>
    ''' Reads Coin_Original, not Coin, so the limit is checked against that value. For example, coin
    ''' 3 with potion 0 gives True, coin 4 gives False, and coin 2 with potion 1 gives False.
    ''' </summary>
    Private Shared Function IsCostUnder4NoPotion(ByVal no As clsCard.CardNo) As Boolean
        If clsCard.Coin_Original(no) >= 4 _
            OrElse clsCard.Potion(no) <> 0 Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Inverts IsResetOK, so it picks out the players for whom it is False.
    ''' </summary>
    Private Shared Function IsNotResetOK(ByVal p As clsGame.clsPlayerData) As Boolean

        Return Not p.IsResetOK

    End Function

    ''' <summary>
    ''' Shared and reads only its argument, so it does not depend on the state of any game.
    ''' </summary>
    Private Shared Function IsActionCard(ByVal c As clsCard) As Boolean

        Return c.IsType(clsCard.CardType.Action)

    End Function

    Private Shared Function IsTrashCleanUpCard(ByVal c As clsCard) As Boolean

        Return c.IsTrashCleanUp

    End Function

    Private Shared Function IsNotPlayed(ByVal c As clsCard) As Boolean

        Return Not c.IsPlayed

    End Function

    Private Shared Function IsBackInsteadDiscard(ByVal c As clsCard) As Boolean

        Return c.IsBackInsteadDis

    End Function

    ''' <summary>
    ''' True for effects whose IsPlay is False.
    ''' </summary>
    Private Shared Function IsNotPlayEffect(ByVal s As clsGame.clsStackEffect) As Boolean

        Return Not s.IsPlay

    End Function

    ''' <summary>
    ''' Reads the card's ActionType-indexed default property for the GameEndPrev flag.
    ''' </summary>
    Private Shared Function HasGameEndPrev(ByVal c As clsCard) As Boolean

        Return c(clsCard.ActionType.GameEndPrev)

    End Function

    ''' <summary>
    ''' Both the GameEndPrev flag and a PlayingState of Yet are required. Any other play state
    ''' returns False even when the flag is set.
    ''' </summary>
    Private Shared Function HasGameEndPrevNotPlaying(ByVal c As clsCard) As Boolean
        If Not c(clsCard.ActionType.GameEndPrev) Then Return False
        If c.PlayingState <> clsCard.PlayState.Yet Then Return False
        Return True
    End Function


    Private Shared Function HasAttacked(ByVal c As clsCard) As Boolean

        Return c(clsCard.ActionType.Attacked)

    End Function

    Private Shared Function IsCopper(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Copper

    End Function

    ''' <summary>
    ''' Nothing returns False before Card is read. This test compares p.Card.No, whereas the Madman,
    ''' Spoils and Conscripts tests compare the pile's own No.
    ''' </summary>
    Private Shared Function IsKnightsSupply(ByVal p As clsGame.clsSupplyData) As Boolean

        Return p IsNot Nothing AndAlso
               p.Card.No = clsCard.CardNo.Knights

    End Function

    Private Shared Function IsTrader(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Trader

    End Function

    Private Shared Function IsCrusader(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Salvation_Crusader

    End Function

    Private Shared Function GetCardNo(ByVal c As clsCard) As clsCard.CardNo

        Return c.No

    End Function

    Private Shared Function IsVictoryCard(ByVal c As clsCard) As Boolean

        Return c.IsType(clsCard.CardType.Victory)

    End Function

    Private Shared Function IsPotionCard(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Potion

    End Function

    Private Shared Function IsTreasureCard(ByVal c As clsCard) As Boolean

        Return c.IsType(clsCard.CardType.Treasure)

    End Function

    Private Shared Function IsEstate(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Estate

    End Function

    Private Shared Function IsDuchy(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Duchy

    End Function

    Private Shared Function IsProvince(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Province

    End Function

    Private Shared Function IsTreasureMap(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.TreasureMap

    End Function

    ''' <summary>
    ''' All three conditions must hold. A pile whose IsSupply is False returns False even with a
    ''' Count of 0.
    ''' </summary>
    Private Shared Function IsEmptySupply(ByVal p As clsGame.clsSupplyData) As Boolean

        Return p IsNot Nothing _
           AndAlso p.IsSupply _
           AndAlso p.Count = 0

    End Function

    Private Shared Function IsCurse(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Curse

    End Function

    ''' <summary>
    ''' CardNo.None is treated as the unset value; any other number returns True.
    ''' </summary>
    Private Shared Function IsCardNoSet(ByVal n As clsCard.CardNo) As Boolean

        Return n <> clsCard.CardNo.None

    End Function

    Private Shared Function IsBaneCard(ByVal c As clsCard) As Boolean

        Return c.IsBane

    End Function

    Private Shared Function IsCrossroads(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Crossroads

    End Function

    ''' <summary>
    ''' The exact complement of IsTreasureCard for the same card.
    ''' </summary>
    Private Shared Function IsNotTreasureCard(ByVal c As clsCard) As Boolean

        Return Not c.IsType(clsCard.CardType.Treasure)

    End Function

    Private Shared Function IsFoolsGold(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.FoolsGold

    End Function

    Private Shared Function IsSilverOrGold(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Silver _
               OrElse c.No = clsCard.CardNo.Gold

    End Function

    Private Shared Function IsCultist(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Cultist

    End Function

    ''' <summary>
    ''' Checks the treasure type through the shared lookup on the count's card number, since no card
    ''' instance is involved.
    ''' </summary>
    Private Shared Function IsTreasureCount(ByVal c As clsGame.clsCardCount) As Boolean

        Return clsCard.IsType(c.No, clsCard.CardType.Treasure)

    End Function

    ''' <summary>
    ''' The potion check runs first, then an inclusive coin range of 3 to 6. For example, coin 3
    ''' gives True, coin 7 gives False, and coin 5 with potion 1 gives False.
    ''' </summary>
    Private Shared Function IsCost3To6NoPotionCount(ByVal c As clsGame.clsCardCount) As Boolean

        If clsCard.Potion(c.No) <> 0 Then Return False
        If 3 > clsCard.Coin(c.No) _
            OrElse clsCard.Coin(c.No) > 6 Then Return False
        Return True
    End Function


    Private Shared Function IsMadmanSupply(ByVal s As clsGame.clsSupplyData) As Boolean

        Return s IsNot Nothing AndAlso
               s.No = clsCard.CardNo.Supply_Madman

    End Function

    Private Shared Function IsNotRats(ByVal c As clsCard) As Boolean

        Return c.No <> clsCard.CardNo.Rats

    End Function

    ''' <summary>
    ''' Same inclusive 3 to 6 coin range as IsCost3To6NoPotionCount but with no potion check, so
    ''' coin 4 with potion 1 returns True here.
    ''' </summary>
    Private Shared Function IsCost3To6Count(ByVal c As clsGame.clsCardCount) As Boolean
        If 3 > clsCard.Coin(c.No) _
            OrElse clsCard.Coin(c.No) > 6 Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Nothing short-circuits to False before IsType is called.
    ''' </summary>
    Private Shared Function IsActionCardNotNull(ByVal c As clsCard) As Boolean

        Return c IsNot Nothing AndAlso
               c.IsType(clsCard.CardType.Action)

    End Function

    Private Shared Function IsSpoilsSupply(ByVal s As clsGame.clsSupplyData) As Boolean

        Return s IsNot Nothing AndAlso
               s.No = clsCard.CardNo.Supply_Spoils

    End Function

    Private Shared Function IsSilver(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Silver

    End Function

    ''' <summary>
    ''' Uses the instance's own Potion and Coin, so it follows whatever those properties return for
    ''' this card.
    ''' </summary>
    Private Shared Function IsCost3To6NoPotion(ByVal c As clsCard) As Boolean

        If c.Potion <> 0 Then Return False
        If 3 > c.Coin _
            OrElse c.Coin > 6 Then Return False
        Return True
    End Function


    Private Shared Function IsAttackCard(ByVal c As clsCard) As Boolean

        Return c.IsType(clsCard.CardType.Attack)

    End Function

    Private Shared Function IsTithe(ByVal c As clsCard) As Boolean

        Return c.No = clsCard.CardNo.Salvation_Tithe

    End Function

    ''' <summary>
    ''' A non-Victory card returns False at any cost. The bound is inclusive: a Victory card at coin
    ''' 5 gives True and at coin 6 gives False.
    ''' </summary>
    Private Shared Function IsVictoryCostUpTo5(ByVal c As clsCard) As Boolean

        If Not c.IsType(clsCard.CardType.Victory) _
            OrElse c.Coin > 5 Then Return False
        Return True
    End Function


    Private Shared Function IsConscriptsSupply(ByVal s As clsGame.clsSupplyData) As Boolean

        Return s IsNot Nothing AndAlso
               s.No = clsCard.CardNo.Supply_Conscripts

    End Function

End Class
