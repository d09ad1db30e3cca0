Imports Xunit
Imports Dominion.clsCard

''' <summary>
''' Checks card data both through shared lookups taking a CardNo and through members of a clsCard
''' built from one.
''' </summary>
Public Class CardTests

    <Fact>
    Public Sub CardData_GivesCostTypeAndSetOfEachCard()
        Assert.Equal(6, clsCard.Coin(CardNo.Gold))
        Assert.True(clsCard.IsType(CardNo.Gold, CardType.Treasure))
        Assert.Equal(CardSets.Common, clsCard.Sets(CardNo.Gold))
        Dim moat As New clsCard(CardNo.Moat)
        Assert.Equal(2, moat.Coin)
        Assert.True(moat.IsType(CardType.Reaction))
        Assert.False(moat.IsType(CardType.Treasure))
        ' The default indexer takes an ActionType; Moat answers True for Attacked.
        Assert.True(moat(ActionType.Attacked))
        Assert.Equal(CardSets.Base, moat.Sets)
    End Sub

    <Fact>
    Public Sub Kingdom_LeavesOutBasicCardsSingleKnightsAndFanSetsUnlessAsked()
        ' The Boolean adds fan-made cards: Fantasy_Fairy appears only with True, while
        ' Supply_Madman stays out even then.
        Dim plain = clsCard.GetAllKingdomNo(False)
        Dim withFan = clsCard.GetAllKingdomNo(True)
        Assert.Contains(CardNo.Village, plain)
        ' The Knights pile counts as a kingdom card, but a single knight such as DameAnna does
        ' not, nor does a basic card like Copper.
        Assert.Contains(CardNo.Knights, plain)
        Assert.DoesNotContain(CardNo.Copper, plain)
        Assert.DoesNotContain(CardNo.DameAnna, plain)
        Assert.DoesNotContain(CardNo.Fantasy_Fairy, plain)
        Assert.Contains(CardNo.Fantasy_Fairy, withFan)
        Assert.DoesNotContain(CardNo.Supply_Madman, withFan)
        ' No card in the plain list belongs to a set that IsFanExpansion reports as fan-made.
        Assert.DoesNotContain(plain, Function(n) clsCard.IsFanExpansion(clsCard.Sets(n)))
        Assert.DoesNotContain(CardNo.None, clsCard.GetAllCardNo())
    End Sub

    <Fact>
    Public Sub Bane_IsTheLastNumberSet()
        ' Bane state is not kept per card: after SetBaneNo, a new instance and the shared lookup
        ' both answer from it, and CardNo.None leaves no card as bane.
        clsCard.SetBaneNo(CardNo.Moat)
        Assert.True(New clsCard(CardNo.Moat).IsBane)
        Assert.False(clsCard.IsBane(CardNo.Village))
        clsCard.SetBaneNo(CardNo.None)
        Assert.False(clsCard.IsBane(CardNo.Moat))
    End Sub

    <Fact>
    Public Sub Copy_SharesTrashStateAndClearFlgRestoresBandOfMisfits()
        Dim band As New clsCard(CardNo.BandOfMisfits)
        ' Set to Village, the card reports Village as No while No_Exact keeps BandOfMisfits.
        band.SetBandOfMisfits(CardNo.Village)
        Dim copy As New clsCard(band)
        Assert.Equal(CardNo.Village, copy.No)
        Assert.Equal(CardNo.BandOfMisfits, copy.No_Exact)
        ' Trash state set on the copy shows on the original, and ClearFlg on the original resets
        ' it for both and undoes the Band of Misfits choice.
        copy.IsTrash = True
        Assert.True(band.IsTrash)
        band.ClearFlg()
        Assert.False(copy.IsTrash)
        Assert.Equal(CardNo.BandOfMisfits, band.No)
    End Sub

    <Fact>
    Public Sub BackInsteadDiscard_OfADurationCard_WaitsForItsDuration()
        ' With index 1 the card counts as going back instead of discarding only once IsDuration is
        ' set; a non-duration Village with index 2 counts at once.
        Dim haven As New clsCard(CardNo.Haven) With {.BackInsteadDisIndex = 1}
        Assert.False(haven.IsBackInsteadDis)
        haven.IsDuration = True
        Assert.True(haven.IsBackInsteadDis)
        Assert.True(New clsCard(CardNo.Village) With {.BackInsteadDisIndex = 2}.IsBackInsteadDis)
    End Sub

    <Fact>
    Public Sub SendStr_CarriesNumberFlagsAndChoice()
        Dim card As New clsCard(CardNo.Village)
        ' A card with no flags or choice sends only its number as decimal text.
        Assert.Equal(CInt(CardNo.Village).ToString, card.GetSendStr)
        card.IsTrash = True
        card.IsBack = True
        card.PlayingState = PlayState.Played
        card.ChoiceString = "獲得"
        ' With the trash, back and Played flags set, the string gains "*\D", and the choice text
        ' follows a "|".
        Assert.Equal(CInt(CardNo.Village).ToString & "*\D|獲得", card.GetSendStr)
    End Sub

End Class
