''' <summary>
''' Represents one card instance during a game and also holds the static catalogue of every card
''' number. A private nested class is built once into a shared field. It registers each card's name,
''' set, coin and potion cost, type flags and action flags, and every lookup by number goes through
''' it. Instances carry per-use flags such as trashed, returned, duration and per-player guard
''' state, plus a BandOfMisfits override that makes the instance report another card's data. Cost
''' reductions, the not-buy list and the bane number live in thread-static shared fields, and Coin
''' subtracts the matching reductions on every read. GetSendStr packs an instance's number and flags
''' into a short string.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{Name} コスト:{Coin},P:{Potion}")>
Public Class clsCard
    ''' <summary>
    ''' Card number that every catalogue lookup (Name, Coin, Potion, Sets, IsType, CanPlay, IsBane)
    ''' uses. While a BandOfMisfits override is active it holds the impersonated card, and
    ''' RestoreBandOfMisfits writes BandOfMisfits back into it.
    ''' </summary>
    Private _no As CardNo
    ''' <summary>
    ''' Extra card numbers attached to this instance. Duplicates are kept on purpose so
    ''' GetSubNoCount can count repeats, and ClearFlg empties the list.
    ''' </summary>
    Private _subNo As New List(Of CardNo)
    ''' <summary>
    ''' Held through a clsFlgPointer box rather than a plain Boolean so that a copy made by the copy
    ''' constructor shares the same box; setting IsTrash on either instance changes what both
    ''' report.
    ''' </summary>
    Private _isTrash As clsFlgPointer
    Private _isMulti As Boolean
    Private _isBack As Boolean
    ''' <summary>
    ''' Zero means unset. Any positive value adds '&lt;' in GetSendStr and, for cards that are
    ''' neither Duration nor multi-duration, makes IsBackInsteadDis True. ClearFlg resets it to 0.
    ''' </summary>
    Private _indexBackInsteadDis As Integer
    Private _isTrashCleanUp As Boolean
    ''' <summary>
    ''' Shared with copies through the same box mechanism as _isTrash, so IsNotExist and the '+'
    ''' marker in GetSendStr follow every linked instance.
    ''' </summary>
    Private _isNotExist As clsFlgPointer
    ''' <summary>
    ''' An upper bound of 3 gives four slots, indexes 0 to 3, one per player index; IsGuard with any
    ''' other index throws IndexOutOfRangeException. ClearFlg leaves these values alone, and only
    ''' ClearGuard resets them.
    ''' </summary>
    Private _isGuard(3) As Boolean
    Private _isDuration As Boolean
    ''' <summary>
    ''' Card numbers marked as not buyable, kept per thread like the reduction list. It is Nothing
    ''' on each new thread, so IsNotBuy and ClearNotBuy create it before use.
    ''' </summary>
    <ThreadStatic> Private Shared _notBuyNo As List(Of CardNo)
    ''' <summary>
    ''' True while SetBandOfMisfits has replaced _no with another card. No_Exact,
    ''' RestoreBandOfMisfits and the '_' marker in GetSendStr read it, and the copy constructor
    ''' carries it over together with the current number.
    ''' </summary>
    Private _isBandOfMisfits As Boolean = False
    Private _isPlayed As Boolean = False
    ''' <summary>
    ''' Starts at Yet. GetSendStr writes 'I' for Playing and 'D' for Played and nothing for Yet.
    ''' ClearFlg does not reset this field or _isPlayed, so callers must set them back themselves.
    ''' </summary>
    Private _playingState As PlayState = PlayState.Yet
    ''' <summary>
    ''' Counter paired with _isMultiDuration; ClearFlg sets it back to 0 and nothing else in this
    ''' class reads it.
    ''' </summary>
    Private _multiDurationCount As Integer
    Private _isMultiDuration As Boolean
    Private _isNotDurationEffect As Boolean
    ''' <summary>
    ''' Free text that GetSendStr appends after a '|' separator when it is not empty; ClearFlg
    ''' resets it to an empty string.
    ''' </summary>
    Private _choiceString As String = String.Empty
    ''' <summary>
    ''' Player indexes attached to this card, exposed as the live list through PlayerIdx and emptied
    ''' by ClearFlg.
    ''' </summary>
    Private _playerIdx As New List(Of Integer)
    ''' <summary>
    ''' Also ThreadStatic, so cost reductions are per thread. Coin read on a thread other than
    ''' the one that called SetDecreaseCost sees none of them. The list is Nothing on each new
    ''' thread, hence the lazy creation in every member that uses it.
    ''' </summary>
    <ThreadStatic> Private Shared _decCostAll As List(Of clsDecreaseCost)


    '========================= 特定のカードは対象外オプション有効時に使用不能とする

    Public Shared Function IsRandomKingdom(no As CardNo) As Boolean
        ' Every listed Case has an empty body, so a match leaves the Select and falls to Return
        ' False; only numbers that reach Case Else return True. Example: Village reaches Case Else
        ' and returns True, while Copper matches the basic-card Case and returns False.
        ' CardNo.Knights is not listed, so it counts as a kingdom card while the individual
        ' knights below are excluded; BandOfMisfits is also unlisted and returns True.
        Select Case no
            'システム系表示用カード
            Case CardNo.None, CardNo.Back
            Case CardNo.Trash, CardNo.Prize, CardNo.NoCard, CardNo.EmbargoToken, CardNo.BackInsteadDiscard
            'サプライに存在しないカード
            Case CardNo.Ruins
            Case CardNo.NotSupply, CardNo.BlackMarketDeck
            Case CardNo.Supply_Madman, CardNo.Supply_Mercenary, CardNo.Supply_Spoils
            Case CardNo.Supply_Conscripts
            '通常のサプライにあるカード
            Case CardNo.Copper, CardNo.Silver, CardNo.Gold, CardNo.Estate, CardNo.Duchy, CardNo.Province, CardNo.Curse
            ' Potion gets its own Case but leads to the same Return False as its neighbours;
            ' splitting the Cases across lines only groups them for reading.
            Case CardNo.Potion
            Case CardNo.Colony, CardNo.Platinum
            Case CardNo.BagOfGold, CardNo.Diadem, CardNo.Followers, CardNo.Princess, CardNo.TrustySteed
            '特殊条件により、場に設置するカード
            Case CardNo.AbandonedMine, CardNo.RuinedLibrary, CardNo.RuinedMarket, CardNo.RuinedVillage, CardNo.Survivors
            '特定カードの効果で獲得するカード
            Case CardNo.Madman, CardNo.Mercenary, CardNo.Spoils
            '通常のキングダムから派生するカード
            Case CardNo.Hovel, CardNo.Necropolis, CardNo.OvergrownEstate
            ' Each named knight is excluded here, so only the Knights pile entry can be chosen;
            ' adding a new knight number needs a matching Case or it will be offered as a kingdom
            ' card.
            Case CardNo.DameAnna, CardNo.DameJosephine, CardNo.DameMolly, CardNo.DameNatalie, CardNo.DameSylvia
            Case CardNo.SirBailey, CardNo.SirDestry, CardNo.SirMartin, CardNo.SirMichael, CardNo.SirVander
            ' The card EnterPrise_Conscripts is excluded here as well as its pile placeholder
            ' Supply_Conscripts above, so it never appears in GetAllKingdomNo even though
            ' InitEnterPrise registers it in the EnterPrise set.
            Case CardNo.EnterPrise_Conscripts
            Case Else
                Return True
        End Select
        ' Reached only after one of the listed Cases matched, because Case Else returns before
        ' leaving the Select.
        Return False
    End Function

    '=========================
    Private Class clsDatas
        ''' <summary>
        ''' Immutable record for one catalogue entry. The read-only auto properties get their values
        ''' through their implicit backing fields in the constructor, and the two flag fields are
        ''' only ever queried with the any-bit tests below.
        ''' </summary>
        Private Class clsCardData
            Public ReadOnly Property No As CardNo
            Public ReadOnly Property Name As String
            Public ReadOnly Property Sets As CardSets
            Public ReadOnly Property Coin As Integer
            Public ReadOnly Property Potion As Integer
            ''' <summary>
            ''' Any-bit test: with several flags ORed together it returns True when the card has at
            ''' least one of them. Example: Harem is Treasure Or Victory (4 Or 8 = 12); querying
            ''' Action Or Treasure (2 Or 4 = 6) gives 12 And 6 = 4, which is not zero, so True.
            ''' </summary>
            Public Default ReadOnly Property IsType(type As CardType) As Boolean
                Get
                    Return (_type And type) <> 0
                End Get
            End Property
            ''' <summary>
            ''' Same any-bit test on the action flags. Querying ActionType.None always gives False,
            ''' because anything And 0 is 0.
            ''' </summary>
            Public ReadOnly Property CanPlay(type As ActionType) As Boolean
                Get
                    Return (_canPlay And type) <> 0
                End Get
            End Property
            Private ReadOnly _type As CardType
            Private ReadOnly _canPlay As ActionType
            Public Sub New(no As CardNo, name As String, sets As CardSets, coin As Integer, potion As Integer, type As CardType, canPlay As ActionType)
                ' Assigning the implicit underscore backing fields is the only way to set ReadOnly
                ' auto properties outside an initializer; no other code writes them afterwards.
                _no = no
                _name = name
                _sets = sets
                _coin = coin
                _potion = potion
                _type = type
                _canPlay = canPlay
            End Sub
        End Class
        '====
        Private _cards As New List(Of clsCardData)
        ''' <summary>
        ''' Numbers of cards whose action flags include Attacked. The constructor fills it once
        ''' after all registrations, in registration order, and GetAttackedCardNo hands out this
        ''' same list.
        ''' </summary>
        Private _attacked As New List(Of CardNo)

        ''' <summary>
        ''' The Init calls append to _cards in this fixed order, and that order is also what
        ''' GetAllCardNo and GetAllKingdomNo return and how _attacked is filled. Lookups use
        ''' List.Find, so if a number were registered twice only its first entry would ever be seen.
        ''' </summary>
        Public Sub New()
            '======================= システムで定義するカード類
            InitSystem()
            '======================= 基本セット
            InitCommon()
            InitBase()
            InitIntrigue()
            InitSeaside()
            InitAlchemy()
            InitProsperity()
            InitCornucopia()
            InitHinterlands()
            InitDarkAges()
            InitGuilds()
            InitPromotion()
            ' Salvation, Fantasy and EnterPrise, registered from here on, are the sets that
            ' IsFanExpansion reports as True, so GetAllKingdomNo drops them when isUseFan is
            ' False.
            InitSalvation()
            InitFantasy()
            '起業家セット：追加
            InitEnterPrise()
            '======================= その他特殊カード類
            InitOther()
            ' Runs only after every Init so that every registered card is checked. Lighthouse is
            ' not collected because it carries AttackedInPlay, which is a separate bit from
            ' Attacked.
            For Each card As clsCardData In _cards
                If card.CanPlay(ActionType.Attacked) Then _attacked.Add(card.No)
            Next
        End Sub
        ''' <summary>
        ''' System entries use CardSets.System, so GetAllCardNo skips them, and CardType.System Or
        ''' NotSupply. They all cost 0, and several have an empty name, so Name returns an empty
        ''' string for them.
        ''' </summary>
        Private Sub InitSystem()
            Dim sets As CardSets = CardSets.System
            Dim systemType As CardType = CardType.System Or CardType.NotSupply
            _cards.Add(New clsCardData(CardNo.None, "無効", sets, 0, 0, systemType, ActionType.None))
            '-------------------------------基本
            _cards.Add(New clsCardData(CardNo.Back, "裏面", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.Trash, "廃棄場", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.Prize, "褒賞", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.NoCard, "指定なし", sets, 0, 0, systemType, ActionType.None))
            ' Unlike most system entries this one carries an action bit, BuyThis, so
            ' CanPlay(ActionType.BuyThis) is True for an EmbargoToken instance.
            _cards.Add(New clsCardData(CardNo.EmbargoToken, "抑留トークン", sets, 0, 0, systemType, ActionType.BuyThis))
            ' Carries CleanUpDiscard, the same bit Treasury, Alchemist, Herbalist and Hermit use,
            ' so a CanPlay(CleanUpDiscard) query also matches this marker entry.
            _cards.Add(New clsCardData(CardNo.BackInsteadDiscard, "山札に戻す", sets, 0, 0, systemType, ActionType.CleanUpDiscard))
            '--------------------------
            _cards.Add(New clsCardData(CardNo.Ruins, "廃墟", sets, 0, 0, systemType, ActionType.None))
            '----------- 特殊属性
            _cards.Add(New clsCardData(CardNo.NotSupply, "", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.BlackMarketDeck, "", sets, 0, 0, systemType, ActionType.None))

            _cards.Add(New clsCardData(CardNo.Supply_Madman, "", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.Supply_Mercenary, "", sets, 0, 0, systemType, ActionType.None))
            _cards.Add(New clsCardData(CardNo.Supply_Spoils, "", sets, 0, 0, systemType, ActionType.None))

            '--------------- マウントオブ~
            _cards.Add(New clsCardData(CardNo.Supply_Conscripts, "", sets, 0, 0, systemType, ActionType.None))
        End Sub
        ''' <summary>
        ''' Basic treasure and victory cards share CardSets.Common, which GetAllCardNo includes and
        ''' IsFanExpansion treats as standard. IsRandomKingdom excludes each of them by number, not
        ''' by set.
        ''' </summary>
        Private Sub InitCommon()
            '======================= 共通属性カード
            '-------------------------------基本
            _cards.Add(New clsCardData(CardNo.Copper, "銅貨", CardSets.Common, 0, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Silver, "銀貨", CardSets.Common, 3, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Gold, "金貨", CardSets.Common, 6, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Estate, "屋敷", CardSets.Common, 2, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Duchy, "公領", CardSets.Common, 5, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Province, "属州", CardSets.Common, 8, 0, CardType.Victory, ActionType.GameEnd))
            ' Curse has its own CardType.Curse bit and no Victory bit, but carries GameEnd like
            ' the victory cards, so a CanPlay(GameEnd) query matches it too.
            _cards.Add(New clsCardData(CardNo.Curse, "呪い", CardSets.Common, 0, 0, CardType.Curse, ActionType.GameEnd))
            ' Potion costs 4 coins and 0 potions; the potion column records what a card costs, not
            ' what it produces.
            _cards.Add(New clsCardData(CardNo.Potion, "ポーション", CardSets.Common, 4, 0, CardType.Treasure, ActionType.Treasure))
            '------------------------------- 繁栄
            _cards.Add(New clsCardData(CardNo.Colony, "植民地", CardSets.Common, 11, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Platinum, "白金貨", CardSets.Common, 9, 0, CardType.Treasure, ActionType.Treasure))
        End Sub
        ''' <summary>
        ''' Attack cards set both Action and Attack type bits but only the Action action bit. Moat
        ''' is the one card in this set that also has Attacked, which puts it in the attacked list.
        ''' </summary>
        Private Sub InitBase()
            '======================= 基本セットカード
            Dim sets As CardSets = CardSets.Base
            _cards.Add(New clsCardData(CardNo.Adventurer, "冒険者", sets, 6, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Bureaucrat, "役人", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Cellar, "地下貯蔵庫", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Chancellor, "宰相", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Chapel, "礼拝堂", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.CouncilRoom, "議事堂", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Feast, "祝宴", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Festival, "祝祭", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Gardens, "庭園", sets, 4, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Laboratory, "研究所", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Library, "書庫", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Market, "市場", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Militia, "民兵", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Mine, "鉱山", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Moat, "堀", sets, 2, 0, CardType.Action Or CardType.Reaction, ActionType.Action Or ActionType.Attacked))
            _cards.Add(New clsCardData(CardNo.Moneylender, "金貸し", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Remodel, "改築", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Smithy, "鍛冶屋", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Spy, "密偵", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Thief, "泥棒", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.ThroneRoom, "玉座の間", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Village, "村", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Witch, "魔女", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Woodcutter, "木こり", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Workshop, "工房", sets, 3, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitIntrigue()
            '======================= 陰謀
            Dim sets As CardSets = CardSets.Intrigue
            _cards.Add(New clsCardData(CardNo.Baron, "男爵", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Bridge, "橋", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Conspirator, "共謀者", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Coppersmith, "銅細工師", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Courtyard, "中庭", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Duke, "公爵", sets, 5, 0, CardType.Victory, ActionType.GameEnd))
            ' Dual-type cards set both type bits and both action bits, so IsType(Victory) and
            ' CanPlay(GameEnd) are True for them alongside their Action bits.
            _cards.Add(New clsCardData(CardNo.GreatHall, "大広間", sets, 3, 0, CardType.Action Or CardType.Victory, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Harem, "ハーレム", sets, 6, 0, CardType.Treasure Or CardType.Victory, ActionType.Treasure Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Ironworks, "鉄工所", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Masquerade, "仮面舞踏会", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.MiningVillage, "鉱山の村", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Minion, "寵臣", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Nobles, "貴族", sets, 6, 0, CardType.Victory Or CardType.Action, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Pawn, "手先", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Saboteur, "破壊工作員", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Scout, "偵察員", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SecretChamber, "秘密の部屋", sets, 2, 0, CardType.Reaction Or CardType.Action, ActionType.Attacked Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.ShantyTown, "貧民街", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Steward, "執事", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Swindler, "詐欺師", sets, 3, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Torturer, "拷問人", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.TradingPost, "交易場", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Tribute, "貢物", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Upgrade, "改良", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.WishingWell, "願いの井戸", sets, 3, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitSeaside()
            '======================= 海辺
            Dim sets As CardSets = CardSets.Seaside
            _cards.Add(New clsCardData(CardNo.Ambassador, "大使", sets, 3, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Bazaar, "バザー", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Caravan, "隊商", sets, 4, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Cutpurse, "巾着切り", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Embargo, "抑留", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Explorer, "探検家", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.FishingVillage, "漁村", sets, 3, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.GhostShip, "幽霊船", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Haven, "停泊所", sets, 2, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Island, "島", sets, 4, 0, CardType.Victory Or CardType.Action, ActionType.Action Or ActionType.GameEnd))
            ' AttackedInPlay is a different bit from Attacked, so Lighthouse answers
            ' CanPlay(AttackedInPlay) but is absent from GetAttackedCardNo.
            _cards.Add(New clsCardData(CardNo.Lighthouse, "灯台", sets, 2, 0, CardType.Action Or CardType.Duration, ActionType.Action Or ActionType.AttackedInPlay))
            _cards.Add(New clsCardData(CardNo.Lookout, "見張り", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.MerchantShip, "商船", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.NativeVillage, "原住民の村", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Navigator, "航海士", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Outpost, "前哨地", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.PearlDiver, "真珠採り", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.PirateShip, "海賊船", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvager, "引揚水夫", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SeaHag, "海の妖婆", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Smugglers, "密輸人", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Tactician, "策士", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.TreasureMap, "宝の地図", sets, 4, 0, CardType.Action, ActionType.Action))
            ' CleanUpDiscard together with Action; the flags are ORed, so their order in the call
            ' does not matter.
            _cards.Add(New clsCardData(CardNo.Treasury, "宝物庫", sets, 5, 0, CardType.Action, ActionType.CleanUpDiscard Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Warehouse, "倉庫", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Wharf, "船着場", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.Action))
        End Sub
        Private Sub InitAlchemy()
            '======================= 錬金術
            Dim sets As CardSets = CardSets.Alchemy
            ' The fifth argument is the potion cost. Cards in this set with 1 there report Potion
            ' = 1, and no cost reduction changes that value.
            _cards.Add(New clsCardData(CardNo.Alchemist, "錬金術師", sets, 3, 1, CardType.Action, ActionType.CleanUpDiscard Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Apothecary, "薬師", sets, 2, 1, CardType.Action, ActionType.Action))
            ' Apprentice is the one card in this set with a potion cost of 0.
            _cards.Add(New clsCardData(CardNo.Apprentice, "弟子", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Familiar, "使い魔", sets, 3, 1, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Golem, "ゴーレム", sets, 4, 1, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Herbalist, "薬草商", sets, 2, 0, CardType.Action, ActionType.CleanUpDiscard Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.PhilsStone, "賢者の石", sets, 3, 1, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Possession, "支配", sets, 6, 1, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.ScryingPool, "念視の泉", sets, 2, 1, CardType.Action Or CardType.Attack, ActionType.Action))
            ' Costs 0 coins and 1 potion, so Coin is already at the floor of 0 and any coin
            ' reduction leaves it at 0.
            _cards.Add(New clsCardData(CardNo.Transmute, "変成", sets, 0, 1, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.University, "大学", sets, 2, 1, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Vineyard, "ブドウ園", sets, 0, 1, CardType.Victory, ActionType.GameEnd))
        End Sub
        Private Sub InitProsperity()
            '======================= 繁栄
            Dim sets As CardSets = CardSets.Prosperity
            ' Prosperity kingdom cards use CardSets.Prosperity, while Colony and Platinum from the
            ' same box were registered in InitCommon with CardSets.Common.
            _cards.Add(New clsCardData(CardNo.Bank, "銀行", sets, 7, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Bishop, "司教", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.City, "都市", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Contraband, "禁制品", sets, 5, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.CountingHouse, "会計所", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Expand, "拡張", sets, 7, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Forge, "鍛造", sets, 7, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Goons, "ならず者", sets, 6, 0, CardType.Attack Or CardType.Action, ActionType.BuyInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.GrandMarket, "大市場", sets, 6, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Hoard, "隠し財産", sets, 6, 0, CardType.Treasure, ActionType.BuyInPlay Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.KingsCourt, "宮廷", sets, 7, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Loan, "借金", sets, 3, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Mint, "造幣所", sets, 5, 0, CardType.Action, ActionType.BuyThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Monument, "記念碑", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Mountebank, "香具師", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Peddler, "行商人", sets, 8, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Quarry, "石切場", sets, 4, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Rabble, "大衆", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            ' GainInPlay on a Treasure: the card answers CanPlay for both bits, which lets gain
            ' handling and treasure play each query it separately.
            _cards.Add(New clsCardData(CardNo.RoyalSeal, "玉璽", sets, 5, 0, CardType.Treasure, ActionType.GainInPlay Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Talisman, "護符", sets, 4, 0, CardType.Treasure, ActionType.BuyInPlay Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.TradeRoute, "交易路", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Vault, "保管庫", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Venture, "投機", sets, 5, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Watchtower, "望楼", sets, 3, 0, CardType.Action Or CardType.Reaction, ActionType.GainInHand Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.WorkersVillage, "労働者の村", sets, 4, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitCornucopia()
            '======================= 収穫祭
            Dim sets As CardSets = CardSets.Cornucopia
            ' Prize cards cost 0 and carry NotSupply and Prize type bits. IsRandomKingdom excludes
            ' them by listing their numbers, not by reading these flags.
            _cards.Add(New clsCardData(CardNo.BagOfGold, "金貨袋", sets, 0, 0, CardType.NotSupply Or CardType.Prize Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Diadem, "王冠", sets, 0, 0, CardType.NotSupply Or CardType.Prize Or CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Fairgrounds, "品評会", sets, 6, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.FarmingVillage, "農村", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Followers, "郎党", sets, 0, 0, CardType.NotSupply Or CardType.Prize Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.FortuneTeller, "占い師", sets, 3, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Hamlet, "村落", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Harvest, "収穫", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.HornOfPlenty, "豊穣の角笛", sets, 5, 0, CardType.Treasure, ActionType.Treasure))
            ' Three action bits at once: FromAside, Attacked and Action. The Attacked bit puts
            ' HorseTraders in the attacked list.
            _cards.Add(New clsCardData(CardNo.HorseTraders, "馬商人", sets, 4, 0, CardType.Reaction Or CardType.Action, ActionType.FromAside Or ActionType.Attacked Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.HuntingParty, "狩猟団", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Jester, "道化師", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Menagerie, "移動動物園", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Princess, "王女", sets, 0, 0, CardType.NotSupply Or CardType.Prize Or CardType.Action, ActionType.InPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Remake, "再建", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Tournament, "馬上槍試合", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.TrustySteed, "名馬", sets, 0, 0, CardType.NotSupply Or CardType.Prize Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.YoungWitch, "魔女娘", sets, 4, 0, CardType.Action Or CardType.Attack, ActionType.Action))
        End Sub

        Private Sub InitHinterlands()
            '======================= 異郷
            Dim sets As CardSets = CardSets.Hinterlands
            ' GainThis marks cards that react when they themselves are gained; this set has the
            ' most such entries.
            _cards.Add(New clsCardData(CardNo.BorderVillage, "国境の村", sets, 6, 0, CardType.Action, ActionType.GainThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Cache, "埋蔵金", sets, 5, 0, CardType.Treasure, ActionType.GainThis Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Cartographer, "地図職人", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Crossroads, "岐路", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Develop, "開発", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Duchess, "公爵夫人", sets, 2, 0, CardType.Action, ActionType.GainInSupply Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Embassy, "大使館", sets, 5, 0, CardType.Action, ActionType.GainThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Farmland, "農地", sets, 6, 0, CardType.Victory, ActionType.BuyThis Or ActionType.GameEnd))
            ' A Reaction that is also a Treasure; its action bits are GainAnother and Treasure,
            ' with no Action bit.
            _cards.Add(New clsCardData(CardNo.FoolsGold, "愚者の黄金", sets, 2, 0, CardType.Reaction Or CardType.Treasure, ActionType.GainAnother Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Haggler, "値切り屋", sets, 5, 0, CardType.Action, ActionType.BuyInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Highway, "街道", sets, 5, 0, CardType.Action, ActionType.InPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.IllGottenGains, "不正利得", sets, 5, 0, CardType.Treasure, ActionType.GainThis Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Inn, "宿屋", sets, 5, 0, CardType.Action, ActionType.GainThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.JackOfAllTrades, "よろずや", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Mandarin, "官吏", sets, 5, 0, CardType.Action, ActionType.GainThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Margrave, "辺境伯", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.NobleBrigand, "義賊", sets, 4, 0, CardType.Attack Or CardType.Action, ActionType.BuyThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.NomadCamp, "遊牧民の野営地", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Oasis, "オアシス", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Oracle, "神託", sets, 3, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Scheme, "画策", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SilkRoad, "シルクロード", sets, 4, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.SpiceMerchant, "香辛料商人", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Stables, "厩舎", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Trader, "交易人", sets, 4, 0, CardType.Action, ActionType.Action))
            ' Tunnel carries DisCard and GameEnd but no Action or Treasure bit, so CanPlay(Action)
            ' is False for it.
            _cards.Add(New clsCardData(CardNo.Tunnel, "坑道", sets, 3, 0, CardType.Reaction Or CardType.Victory, ActionType.DisCard Or ActionType.GameEnd))
        End Sub
        Private Sub InitDarkAges()
            '======================= 暗黒時代
            Dim sets As CardSets = CardSets.DarkAges
            ' Ruins cards cost 0 and combine Ruins with Action; IsRandomKingdom excludes each of
            ' them by number.
            _cards.Add(New clsCardData(CardNo.AbandonedMine, "廃鉱", sets, 0, 0, CardType.Ruins Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Altar, "祭壇", sets, 6, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Armory, "武器庫", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.BanditCamp, "山賊の宿営地", sets, 5, 0, CardType.Action, ActionType.Action))
            ' Registered as a plain 5-cost Action. Impersonation happens per instance through
            ' SetBandOfMisfits, not through this entry.
            _cards.Add(New clsCardData(CardNo.BandOfMisfits, "はみだし者", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Beggar, "物乞い", sets, 2, 0, CardType.Reaction Or CardType.Action, ActionType.Attacked Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Catacombs, "地下墓所", sets, 5, 0, CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Count, "伯爵", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Counterfeit, "偽造通貨", sets, 5, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Cultist, "狂信者", sets, 5, 0, CardType.Attack Or CardType.Looter Or CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.DameAnna, "デイム・アンナ", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.DameJosephine, "デイム・ジョセフィーヌ", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action Or CardType.Victory, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.DameMolly, "デイム・モリー", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.DameNatalie, "デイム・ナタリー", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.DameSylvia, "デイム・シルビア", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.DeathCart, "死の荷車", sets, 4, 0, CardType.Looter Or CardType.Action, ActionType.GainThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Feodum, "封土", sets, 4, 0, CardType.Victory, ActionType.TrashThis Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Forager, "採集者", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fortress, "城塞", sets, 4, 0, CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Graverobber, "墓暴き", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Hermit, "隠遁者", sets, 3, 0, CardType.Action, ActionType.CleanUpDiscard Or ActionType.Action))
            ' Shelter cards cost 1 and carry NotSupply. Hovel has only BuyInHand and neither an
            ' Action nor a Treasure bit.
            _cards.Add(New clsCardData(CardNo.Hovel, "納屋", sets, 1, 0, CardType.NotSupply Or CardType.Shelter Or CardType.Reaction, ActionType.BuyInHand))
            _cards.Add(New clsCardData(CardNo.HuntingGrounds, "狩場", sets, 6, 0, CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Ironmonger, "金物商", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.JunkDealer, "屑屋", sets, 5, 0, CardType.Action, ActionType.Action))
            ' The Knights pile entry has ActionType.None, so every CanPlay query on it returns
            ' False, while the individual knights below carry Action.
            _cards.Add(New clsCardData(CardNo.Knights, "騎士", sets, 5, 0, CardType.NotSupply Or CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.None))
            _cards.Add(New clsCardData(CardNo.Madman, "狂人", sets, 0, 0, CardType.NotSupply Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Marauder, "襲撃者", sets, 4, 0, CardType.Attack Or CardType.Looter Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.MarketSquare, "青空市場", sets, 3, 0, CardType.Action Or CardType.Reaction, ActionType.TrashInHand Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Mercenary, "傭兵", sets, 0, 0, CardType.NotSupply Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Mystic, "秘術師", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Necropolis, "共同墓地", sets, 1, 0, CardType.NotSupply Or CardType.Shelter Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.OvergrownEstate, "草茂る屋敷", sets, 1, 0, CardType.NotSupply Or CardType.Shelter Or CardType.Victory, ActionType.TrashThis Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Pillage, "略奪", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.PoorHouse, "救貧院", sets, 1, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Procession, "行進", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Rats, "ネズミ", sets, 4, 0, CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Rebuild, "建て直し", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Rogue, "盗賊", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.RuinedLibrary, "図書館跡地", sets, 0, 0, CardType.Ruins Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.RuinedMarket, "市場跡地", sets, 0, 0, CardType.Ruins Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.RuinedVillage, "廃村", sets, 0, 0, CardType.Ruins Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Sage, "賢者", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Scavenger, "ゴミあさり", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SirBailey, "サー・ベイリー", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SirDestry, "サー・デストリー", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            ' Costs 4, unlike the other knights at 5, so code that needs a knight's cost must read
            ' Coin per card.
            _cards.Add(New clsCardData(CardNo.SirMartin, "サー・マーチン", sets, 4, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.SirMichael, "サー・マイケル", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.Action))
            ' The one knight with TrashThis in its action bits.
            _cards.Add(New clsCardData(CardNo.SirVander, "サー・ヴァンデル", sets, 5, 0, CardType.Knight Or CardType.Attack Or CardType.Action, ActionType.TrashThis Or ActionType.Action))
            ' Spoils is a NotSupply Treasure costing 0; the pile placeholder Supply_Spoils is a
            ' separate system entry.
            _cards.Add(New clsCardData(CardNo.Spoils, "略奪品", sets, 0, 0, CardType.NotSupply Or CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.Squire, "従者", sets, 2, 0, CardType.Action, ActionType.TrashThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Storeroom, "物置", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Survivors, "生存者", sets, 0, 0, CardType.Ruins Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Urchin, "浮浪児", sets, 3, 0, CardType.Attack Or CardType.Action, ActionType.UseAction Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Vagrant, "浮浪者", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.WanderingMinstrel, "吟遊詩人", sets, 4, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitGuilds()
            '======================= ギルド
            Dim sets As CardSets = CardSets.Guilds
            ' The Guilds entries use English text as their names, so Name returns these strings
            ' while most other sets return Japanese names.
            _cards.Add(New clsCardData(CardNo.Advisor, "Advisor", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Baker, "Baker", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Butcher, "Butcher", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.CandlestickMaker, "Candlestick Maker", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Doctor, "Doctor", sets, 3, 0, CardType.Action, ActionType.BuyThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Herald, "Herald", sets, 4, 0, CardType.Action, ActionType.BuyThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Journeyman, "Journeyman", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Masterpiece, "Masterpiece", sets, 3, 0, CardType.Treasure, ActionType.BuyThis Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.MerchantGuild, "Merchant Guild", sets, 5, 0, CardType.Action, ActionType.BuyInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Plaza, "Plaza", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Soothsayer, "Soothsayer", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Stonemason, "Stonemason", sets, 2, 0, CardType.Action, ActionType.BuyThis Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Taxman, "Taxman", sets, 4, 0, CardType.Attack Or CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitPromotion()
            '======================= プロモ
            Dim sets As CardSets = CardSets.Promo
            ' Promo cards are registered under CardSets.Promo, which IsFanExpansion treats as
            ' standard.
            _cards.Add(New clsCardData(CardNo.Envoy, "公使", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.BlackMarket, "闇市場", sets, 3, 0, CardType.Action, ActionType.Action))               'オフィシャルサイト更新 2014年5月17日現在、プロモ扱い
            _cards.Add(New clsCardData(CardNo.Stash, "へそくり", sets, 5, 0, CardType.Treasure, ActionType.Shuffle Or ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.WalledVillage, "囲郭村", sets, 4, 0, CardType.Action, ActionType.CleanUpStart Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Governor, "総督", sets, 5, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitSalvation()
            '======================= 救済
            Dim sets As CardSets = CardSets.Salvation
            _cards.Add(New clsCardData(CardNo.Salvation_Alms, "義捐金", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Archbishop, "大司教", sets, 6, 0, CardType.Victory Or CardType.Action, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Salvation_Assassin, "暗殺者", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Baptistry, "洗礼堂", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_BellTower, "鐘楼", sets, 3, 0, CardType.Action Or CardType.Reaction, ActionType.Attacked Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Catacombs, "地下埋葬所", sets, 4, 0, CardType.Action, ActionType.Action))
            ' GameEndPrev plus GameEnd; GameEndPrev is used only by this entry in the catalogue.
            _cards.Add(New clsCardData(CardNo.Salvation_Cathedral, "大聖堂", sets, 4, 0, CardType.Victory, ActionType.GameEndPrev Or ActionType.GameEnd))
            ' RemoveInPlay is combined with Duration cards in this set.
            _cards.Add(New clsCardData(CardNo.Salvation_Crusader, "十字軍", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.RemoveInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Cultist, "崇拝者", sets, 5, 0, CardType.Action Or CardType.Duration, ActionType.UseAction Or ActionType.RemoveInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_DarkRitual, "闇の儀式", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Edict, "布告", sets, 2, 0, CardType.Action Or CardType.Duration, ActionType.UseAction Or ActionType.RemoveInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Graverobber, "墓荒らし", sets, 3, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Heretic, "異端者", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Indulgence, "免罪符", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Inquisitor, "宗教裁判官", sets, 5, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Mass, "聖祭", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Mausoleum, "霊廟", sets, 4, 0, CardType.Victory Or CardType.Action, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Salvation_Mendicant, "物乞い", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Monk, "修道士", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Pagan, "不信心者", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Priest, "神官", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Prophet, "預言者", sets, 3, 0, CardType.Action Or CardType.Duration, ActionType.UseActionAnother Or ActionType.RemoveInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Scriptorium, "写字室", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Salvation_Tithe, "十分の一税", sets, 4, 0, CardType.Attack Or CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitFantasy()
            '======================= 幻想
            Dim sets As CardSets = CardSets.Fantasy
            _cards.Add(New clsCardData(CardNo.Fantasy_AssassinsGuild, "暗殺者ギルド", sets, 4, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            ' Permanent cards combine ShufflePrev and TurnStartInPlay with Action; Castle and
            ' ForestVillage are the two entries with that type bit.
            _cards.Add(New clsCardData(CardNo.Fantasy_Castle, "古城", sets, 6, 0, CardType.Permanent Or CardType.Action, ActionType.ShufflePrev Or ActionType.TurnStartInPlay Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_EnchantedArtifact, "魅惑の遺物", sets, 3, 1, CardType.Victory Or CardType.Action, ActionType.Action Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Fantasy_EnchantedForest, "魅惑の森", sets, 6, 0, CardType.Victory, ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Fantasy_Fairy, "妖精", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_ForestVillage, "森の村", sets, 5, 0, CardType.Permanent Or CardType.Action, ActionType.ShufflePrev Or ActionType.TurnStartInPlay Or ActionType.Action))
            ' A Victory Reaction with Attacked, so it is collected into the attacked list although
            ' it has no Action bit.
            _cards.Add(New clsCardData(CardNo.Fantasy_MageTower, "魔術師の塔", sets, 4, 1, CardType.Victory Or CardType.Reaction, ActionType.Attacked Or ActionType.GameEnd))
            _cards.Add(New clsCardData(CardNo.Fantasy_Ogre, "オーガ", sets, 3, 1, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_PotionShop, "ポーション屋", sets, 2, 1, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_Riot, "暴動", sets, 5, 0, CardType.Action Or CardType.Attack, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_Scribe, "代書", sets, 5, 0, CardType.Action, ActionType.Action))
            ' Reaction only, with no Action type bit; UseActionAnotherInHand is set only here.
            _cards.Add(New clsCardData(CardNo.Fantasy_Sentry, "歩哨", sets, 3, 1, CardType.Reaction, ActionType.Attacked Or ActionType.UseActionAnotherInHand))
            _cards.Add(New clsCardData(CardNo.Fantasy_Summon, "召喚", sets, 3, 1, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_Trap, "罠", sets, 3, 1, CardType.Action Or CardType.Reaction, ActionType.FromAside Or ActionType.Attacked Or ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_Watermill, "水車", sets, 4, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.Fantasy_Windmill, "風車", sets, 4, 0, CardType.Action, ActionType.Action))
        End Sub
        Private Sub InitEnterPrise()
            '======================= 起業家
            Dim sets As CardSets = CardSets.EnterPrise
            _cards.Add(New clsCardData(CardNo.EnterPrise_Barracks, "兵舎", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Clerk, "事務員", sets, 4, 0, CardType.Action Or CardType.Reaction, ActionType.Action Or ActionType.Attacked))
            ' Registered in the EnterPrise set with cost 0, but IsRandomKingdom excludes it by
            ' number.
            _cards.Add(New clsCardData(CardNo.EnterPrise_Conscripts, "徴集兵", sets, 0, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Enforcer, "用心棒", sets, 4, 0, CardType.Attack Or CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Exchange, "交換", sets, 5, 0, CardType.Action, ActionType.Action))
            ' GameEnd Or GainThis written in reverse order from other entries; Or is commutative,
            ' so the stored flags are the same.
            _cards.Add(New clsCardData(CardNo.EnterPrise_Floodgate, "堰", sets, 4, 0, CardType.Victory, ActionType.GameEnd Or ActionType.GainThis))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Fund, "ファンド", sets, 5, 0, CardType.Treasure, ActionType.Treasure))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Gambler, "博徒", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Inventor, "発明家", sets, 5, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_MillTown, "工場町", sets, 3, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_Surveyor, "測量士", sets, 2, 0, CardType.Action, ActionType.Action))
            _cards.Add(New clsCardData(CardNo.EnterPrise_TaxCollector, "収税官", sets, 6, 0, CardType.Attack Or CardType.Action, ActionType.Action))
        End Sub
        ''' <summary>
        ''' Empty, and called last from the constructor, so anything added here lands at the end of
        ''' _cards and of every list built from it.
        ''' </summary>
        Private Sub InitOther()
        End Sub
        '================================ 取得
        Public Function GetAllCardNo() As CardNo()
            ' Keeps every card whose set is not System, in registration order, including basic,
            ' prize, shelter, ruins and knight entries; IsRandomKingdom is not applied here.
            Dim list As New List(Of CardNo)
            For Each card As clsCardData In _cards
                If card.Sets <> CardSets.System Then
                    list.Add(card.No)
                End If
            Next
            Return list.ToArray
        End Function
        ''' <summary>
        ''' Builds a fresh array on each call, in registration order. Example: with isUseFan False,
        ''' Village stays and Salvation_Alms is dropped; with True both are returned.
        ''' </summary>
        Public Function GetAllKingdomNo(isUseFan As Boolean) As CardNo()
            Dim list As New List(Of CardNo)
            For Each card As clsCardData In _cards
                ' IsRandomKingdom is checked first, so the cards it excludes stay out whatever
                ' isUseFan says. With isUseFan False, cards in sets that IsFanExpansion
                ' reports True for are dropped as well.
                If Not IsRandomKingdom(card.No) Then Continue For
                If Not isUseFan AndAlso IsFanExpansion(card.Sets) Then
                    Continue For
                End If
                list.Add(card.No)
            Next
            Return list.ToArray
        End Function

        ''' <summary>
        ''' Linear search on every call. A number that was never registered makes Find return
        ''' Nothing, and each accessor below then throws NullReferenceException, so callers may only
        ''' pass registered numbers.
        ''' </summary>
        Private ReadOnly Property GetCard(no As CardNo) As clsCardData
            Get
                Return _cards.Find(Function(c) (c.No = no))
            End Get
        End Property
        ''' <summary>
        ''' These accessors only forward to the record found by GetCard. Cost reductions are not
        ''' applied at this level; clsCard.Coin subtracts them afterwards.
        ''' </summary>
        Public ReadOnly Property Name(no As CardNo) As String
            Get
                Return GetCard(no).Name
            End Get
        End Property
        Public ReadOnly Property Coin(no As CardNo) As Integer
            Get
                Return GetCard(no).Coin
            End Get
        End Property
        Public ReadOnly Property Potion(no As CardNo) As Integer
            Get
                Return GetCard(no).Potion
            End Get
        End Property
        Public ReadOnly Property Sets(no As CardNo) As CardSets
            Get
                Return GetCard(no).Sets
            End Get
        End Property
        Public ReadOnly Property IsType(no As CardNo, type As CardType) As Boolean
            Get
                Return GetCard(no).IsType(type)
            End Get
        End Property
        Public ReadOnly Property CanAction(no As CardNo, type As ActionType) As Boolean
            Get
                Return GetCard(no).CanPlay(type)
            End Get
        End Property

        ''' <summary>
        ''' Returns the internal list itself, not a copy, and _datas is one shared instance, so a
        ''' caller that adds or removes items changes it for every later caller on every thread.
        ''' DebuggerHidden stops the debugger from stepping into it.
        ''' </summary>
        <System.Diagnostics.DebuggerHidden()> _
        Public Function GetAttackedCardNo() As List(Of CardNo)
            Return _attacked
        End Function
    End Class
    ''' <summary>
    ''' Built once when the type's shared fields are initialized and shared by all threads, unlike
    ''' the ThreadStatic fields; every catalogue lookup in clsCard goes through it.
    ''' </summary>
    Private Shared _datas As New clsDatas

#Region "プロパティ"
    ''' <summary>
    ''' A reference box for one Boolean. Two clsCard instances holding the same box see each other's
    ''' changes, which is how the copy constructor links IsTrash and IsNotExist.
    ''' </summary>
    Private Class clsFlgPointer
        Public Flag As Boolean
        Public Sub New()
        End Sub
    End Class
    '--------------------------    
    Public Sub New(no As CardNo)
        ' Each new instance gets its own fresh flag boxes. All other flags start False, the guard
        ' slots start False, and PlayingState starts at Yet.
        _no = no
        _isTrash = New clsFlgPointer
        _isNotExist = New clsFlgPointer
    End Sub
    ''' <summary>
    ''' Shares the trash and not-exist boxes with the source, copies the four guard values and the
    ''' BandOfMisfits state along with the current number, and leaves every other flag at its
    ''' default. Since ClearDecreaseCost matches by reference, trashing the copy removes reductions
    ''' registered with the copy, not with the source.
    ''' </summary>
    Public Sub New(card As clsCard)
        With card
            _no = .No
            _isTrash = ._isTrash
            _isNotExist = ._isNotExist
            ' Goes through the IsGuard property; the bounds 0 to 3 match the four slots declared
            ' for _isGuard.
            For iLoop As Integer = 0 To 3
                _isGuard(iLoop) = .IsGuard(iLoop)
            Next
            _isBandOfMisfits = ._isBandOfMisfits
        End With
    End Sub

    ''' <summary>
    ''' Setting No directly does not change the BandOfMisfits flag, so a later RestoreBandOfMisfits
    ''' on an impersonating card overwrites whatever was assigned here.
    ''' </summary>
    Public Property No As CardNo
        Get
            Return _no
        End Get
        Set(value As CardNo)
            _no = value
        End Set
    End Property
    ''' <summary>
    ''' While impersonating, No and all catalogue lookups report the copied card, but this returns
    ''' BandOfMisfits. Example: after SetBandOfMisfits(CardNo.Market), No is Market and No_Exact is
    ''' BandOfMisfits.
    ''' </summary>
    Public ReadOnly Property No_Exact As CardNo
        Get
            If _isBandOfMisfits Then Return CardNo.BandOfMisfits
            Return _no
        End Get
    End Property
    ''' <summary>
    ''' Reads through _no, so an impersonating card shows the copied card's name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _datas.Name(_no)
        End Get
    End Property
    Public Shared ReadOnly Property Name(no As CardNo) As String
        Get
            Return _datas.Name(no)
        End Get
    End Property
    ''' <summary>
    ''' Adds up every registered reduction that GetDecreaseCoin accepts for this number, subtracts
    ''' the total from the printed cost, and never returns below 0. Example: Gold (6) with two
    ''' active reductions of 1 reads 4; Copper (0) with a reduction of 2 reads 0 instead of -2. The
    ''' sum is recomputed on each read, so the result depends on the current thread and turn phase.
    ''' </summary>
    Public ReadOnly Property Coin As Integer
        Get
            If _decCostAll Is Nothing Then _decCostAll = New List(Of clsDecreaseCost)
            Dim dec As Integer = _decCostAll.Sum(Function(c) c.GetDecreaseCoin(_no))
            If (_datas.Coin(_no) - dec < 0) Then Return 0
            Return _datas.Coin(_no) - dec
        End Get
    End Property
    ''' <summary>
    ''' Same calculation for a bare number. Reductions tied to a card object still count here,
    ''' because GetDecreaseCoin does not look at the owning card.
    ''' </summary>
    Public Shared ReadOnly Property Coin(no As CardNo) As Integer
        Get
            If _decCostAll Is Nothing Then _decCostAll = New List(Of clsDecreaseCost)
            Dim dec As Integer = _decCostAll.Sum(Function(c) c.GetDecreaseCoin(no))
            If (_datas.Coin(no) - dec < 0) Then Return 0
            Return _datas.Coin(no) - dec
        End Get
    End Property
    ''' <summary>
    ''' Printed coin cost straight from the catalogue, ignoring every registered reduction.
    ''' </summary>
    Public Shared ReadOnly Property Coin_Original(no As CardNo) As Integer
        Get
            Return _datas.Coin(no)
        End Get
    End Property
    ''' <summary>
    ''' Printed potion cost. No reduction applies here; only the coin side is adjusted.
    ''' </summary>
    Public ReadOnly Property Potion As Integer
        Get
            Return _datas.Potion(_no)
        End Get
    End Property
    Public Shared ReadOnly Property Potion(no As CardNo) As Integer
        Get
            Return _datas.Potion(no)
        End Get
    End Property
    Public ReadOnly Property Sets As CardSets
        Get
            Return _datas.Sets(_no)
        End Get
    End Property
    Public Shared ReadOnly Property Sets(no As CardNo) As CardSets
        Get
            Return _datas.Sets(no)
        End Get
    End Property
    ''' <summary>
    ''' Japanese display label for each set. System and any value not listed give an empty string.
    ''' </summary>
    Public Shared ReadOnly Property SetsName(sets As CardSets) As String
        Get
            Select Case sets
                Case CardSets.Common : Return "共通"
                Case CardSets.Base : Return "基本"
                Case CardSets.Intrigue : Return "陰謀"
                Case CardSets.Seaside : Return "海辺"
                Case CardSets.Alchemy : Return "錬金術"
                Case CardSets.Prosperity : Return "繁栄"
                Case CardSets.Cornucopia : Return "収穫祭"
                Case CardSets.Hinterlands : Return "異郷"
                Case CardSets.DarkAges : Return "暗黒時代"
                Case CardSets.Guilds : Return "ギルド"
                Case CardSets.Promo : Return "プロモ"
                Case CardSets.Salvation : Return "救済"
                Case CardSets.Fantasy : Return "幻想"
                Case CardSets.EnterPrise : Return "事業"
                Case Else : Return String.Empty
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Any-bit test against the card in _no, so an impersonating card answers with the copied
    ''' card's types.
    ''' </summary>
    Public ReadOnly Property IsType(type As CardType) As Boolean
        Get
            Return _datas.IsType(_no, type)
        End Get
    End Property
    Public Shared ReadOnly Property IsType(no As CardNo, type As CardType) As Boolean
        Get
            Return _datas.IsType(no, type)
        End Get
    End Property
    ''' <summary>
    ''' Default property, so card(ActionType.Action) reads as card.CanPlay(ActionType.Action). It
    ''' uses _no, so an impersonating card reports the copied card's action bits.
    ''' </summary>
    Public Default ReadOnly Property CanPlay(type As ActionType) As Boolean
        Get
            Return _datas.CanAction(_no, type)
        End Get
    End Property

    '-------------------------- カード単位のフラグ
    Public Property IsTrash As Boolean
        Get
            Return _isTrash.Flag
        End Get
        Set(value As Boolean)
            _isTrash.Flag = value
            ' Trashing removes every cost reduction registered with this exact object. Setting the
            ' flag back to False does not restore them.
            If value Then ClearDecreaseCost(Me)
        End Set
    End Property
    Public Property IsMulti As Boolean
        Get
            Return _isMulti
        End Get
        Set(value As Boolean)
            _isMulti = value
        End Set
    End Property
    Public Property IsBack As Boolean
        Get
            Return _isBack
        End Get
        Set(value As Boolean)
            _isBack = value
            ' Same reduction cleanup as IsTrash when the card is returned; resetting to False does
            ' not re-register anything.
            If value Then ClearDecreaseCost(Me)
        End Set
    End Property
    Public Property IsNotExist As Boolean
        Get
            Return _isNotExist.Flag
        End Get
        Set(value As Boolean)
            ' The box may be shared with copies made by the copy constructor, so the change shows
            ' on them as well.
            _isNotExist.Flag = value
        End Set
    End Property
    Public Property BackInsteadDisIndex As Integer
        Get
            Return _indexBackInsteadDis
        End Get
        Set(value As Integer)
            _indexBackInsteadDis = value
        End Set
    End Property
    ''' <summary>
    ''' Duration cards, and cards marked IsMultiDuration, qualify only while IsDuration is True; any
    ''' other card needs only a positive index. Example: a Haven with index 1 and IsDuration False
    ''' gives False, and a Village with index 1 gives True.
    ''' </summary>
    Public ReadOnly Property IsBackInsteadDis As Boolean
        Get
            If IsType(CardType.Duration) OrElse IsMultiDuration Then
                If Not IsDuration Then Return False
            End If
            Return (_indexBackInsteadDis > 0)
        End Get
    End Property
    Public Property IsTrashCleanUp As Boolean
        Get
            Return _isTrashCleanUp
        End Get
        Set(value As Boolean)
            _isTrashCleanUp = value
        End Set
    End Property
    Public Property IsDuration As Boolean
        Get
            Return _isDuration
        End Get
        Set(value As Boolean)
            _isDuration = value
        End Set
    End Property
    ''' <summary>
    ''' One flag per player index, 0 to 3. ClearGuard resets all four; ClearFlg does not touch them.
    ''' </summary>
    Public Property IsGuard(playerIndex As Integer) As Boolean
        Get
            Return _isGuard(playerIndex)
        End Get
        Set(value As Boolean)
            _isGuard(playerIndex) = value
        End Set
    End Property
    ''' <summary>
    ''' Setting True adds the number only once, even when set repeatedly; setting False removes it.
    ''' Both accessors create the thread's list first, so on a fresh thread the getter returns
    ''' False.
    ''' </summary>
    Public Shared Property IsNotBuy(no As CardNo) As Boolean
        Get
            If _notBuyNo Is Nothing Then _notBuyNo = New List(Of CardNo)
            Return _notBuyNo.Contains(no)
        End Get
        Set(value As Boolean)
            If _notBuyNo Is Nothing Then _notBuyNo = New List(Of CardNo)
            If value = False Then
                _notBuyNo.Remove(no)
            ElseIf Not _notBuyNo.Contains(no) Then
                _notBuyNo.Add(no)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Clears only the calling thread's list; other threads keep their own entries.
    ''' </summary>
    Public Shared Sub ClearNotBuy()
        If _notBuyNo Is Nothing Then _notBuyNo = New List(Of CardNo)
        _notBuyNo.Clear()
    End Sub
    ''' <summary>
    ''' Stored per thread, so IsBane on another thread does not see this value.
    ''' </summary>
    Public Shared Sub SetBaneNo(no As CardNo)
        _baneNo = no
    End Sub
    ''' <summary>
    ''' Compares _no, so an instance impersonating the bane card counts as bane.
    ''' </summary>
    Public ReadOnly Property IsBane As Boolean
        Get
            Return (_no = _baneNo)
        End Get
    End Property
    Public Shared ReadOnly Property IsBane(no As CardNo) As Boolean
        Get
            Return (no = _baneNo)
        End Get
    End Property
    '-------------------------- 任意保存用領域
    <ThreadStatic> Private Shared _baneNo As CardNo = CardNo.None
    ''' <summary>
    ''' When True, IsBackInsteadDis treats the card like a Duration card and requires IsDuration;
    ''' ClearFlg resets it.
    ''' </summary>
    Public Property IsMultiDuration As Boolean
        Get
            Return _isMultiDuration
        End Get
        Set(value As Boolean)
            _isMultiDuration = value
        End Set
    End Property
    Public Property IsNotDurationEffect As Boolean
        Get
            Return _isNotDurationEffect
        End Get
        Set(value As Boolean)
            _isNotDurationEffect = value
        End Set
    End Property
    Public Property MultiDurationCount As Integer
        Get
            Return _multiDurationCount
        End Get
        Set(value As Integer)
            _multiDurationCount = value
        End Set
    End Property
    ''' <summary>
    ''' The only member that resets the guard slots; it walks the array's length, four entries.
    ''' </summary>
    Public Sub ClearGuard()
        For index As Integer = 0 To _isGuard.Count - 1
            _isGuard(index) = False
        Next
    End Sub
    Public Property IsPlayed As Boolean
        Get
            Return _isPlayed
        End Get
        Set(value As Boolean)
            _isPlayed = value
        End Set
    End Property
    Public Property PlayingState As PlayState
        Get
            Return _playingState
        End Get
        Set(value As PlayState)
            _playingState = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the per-use state before a card is reused. Guards, IsPlayed and PlayingState are
    ''' kept. Because trash and not-exist are shared boxes, clearing them also clears any linked
    ''' copy. It ends with RestoreBandOfMisfits, so an impersonating card goes back to
    ''' BandOfMisfits.
    ''' </summary>
    Public Sub ClearFlg()
        _isTrash.Flag = False
        _isMulti = False
        _isBack = False
        _indexBackInsteadDis = 0
        _isDuration = False
        _isNotExist.Flag = False
        _isTrashCleanUp = False
        _choiceString = String.Empty
        _subNo.Clear()
        _playerIdx.Clear()
        _multiDurationCount = 0
        _isMultiDuration = False
        _isNotDurationEffect = False
        RestoreBandOfMisfits()
    End Sub
    Public Property ChoiceString As String
        Get
            Return _choiceString
        End Get
        Set(value As String)
            _choiceString = value
        End Set
    End Property
#End Region
#Region "メソッド"
    ''' <summary>
    ''' Duplicates are allowed; each call appends one more entry.
    ''' </summary>
    Public Sub AddSubNo(no As CardNo)
        _subNo.Add(no)
    End Sub
    Public Function IsExistSubNo(no As CardNo) As Boolean
        Return _subNo.Contains(no)
    End Function
    ''' <summary>
    ''' Counts repeats. Example: after AddSubNo(CardNo.Gold) twice and AddSubNo(CardNo.Silver) once,
    ''' GetSubNoCount(CardNo.Gold) is 2 and IsExistSubNo(CardNo.Copper) is False.
    ''' </summary>
    Public Function GetSubNoCount(no As CardNo) As Integer
        Return _subNo.FindAll(Function(n) (n = no)).Count
    End Function
    ''' <summary>
    ''' Returns the live list, so callers add and remove player indexes on it directly; ClearFlg
    ''' empties it.
    ''' </summary>
    Public ReadOnly Property PlayerIdx As List(Of Integer)
        Get
            Return _playerIdx
        End Get
    End Property
    ''' <summary>
    ''' Sets the flag and overwrites _no. Calling it again switches the copied card but still needs
    ''' only one RestoreBandOfMisfits to undo.
    ''' </summary>
    Public Sub SetBandOfMisfits(no As CardNo)
        _isBandOfMisfits = True
        _no = no
    End Sub
    ''' <summary>
    ''' Restores BandOfMisfits itself, not whatever _no held before SetBandOfMisfits; it does
    ''' nothing when the instance is not impersonating.
    ''' </summary>
    Public Sub RestoreBandOfMisfits()
        If Not _isBandOfMisfits Then Exit Sub
        _no = CardNo.BandOfMisfits
        _isBandOfMisfits = False
    End Sub
    '------------------------------------------------------------
    Private Class clsDecreaseCost
        ''' <summary>
        ''' One registered cost reduction. It is optionally tied to the card object that
        ''' registered it, so that card's IsTrash, IsBack or ClearDecreaseCost can remove it.
        ''' </summary>
        Private _coin, _potion As Integer
        ''' <summary>
        ''' CardType.System acts as "any type"; any other value must pass the any-bit IsType test
        ''' for the queried number.
        ''' </summary>
        Private _type As CardType
        ''' <summary>
        ''' TurnPhase.EndGame acts as "any phase"; any other value applies only while the game's
        ''' current phase equals it.
        ''' </summary>
        Private _phase As clsGame.TurnPhase
        ''' <summary>
        ''' CardNo.None acts as "any card"; any other value limits the reduction to that one number.
        ''' </summary>
        Private _no As CardNo
        ''' <summary>
        ''' Owning card object, compared by reference in ClearDecreaseCost; Nothing for reductions
        ''' registered without a card.
        ''' </summary>
        Private _card As clsCard = Nothing
        Public ReadOnly Property Card As clsCard
            Get
                Return _card
            End Get
        End Property
        ''' <summary>
        ''' All three filters must pass, or the entry contributes 0. Example: an entry with coin 2,
        ''' type Action, phase EndGame and no None gives 2 for Village in any phase and 0 for Gold.
        ''' The potion amount is never returned here.
        ''' </summary>
        Public Function GetDecreaseCoin(no As CardNo) As Integer
            If _type <> CardType.System AndAlso Not clsCard.IsType(no, _type) Then Return 0
            ' The current phase is read at each call, so the same entry can count in one phase and
            ' not in the next without being removed.
            If _phase <> clsGame.TurnPhase.EndGame AndAlso clsGame.CurrentTurnPhase <> _phase Then Return 0
            If _no <> CardNo.None AndAlso _no <> no Then Return 0
            Return _coin
        End Function
        Public Sub New(coin As Integer, potion As Integer, type As CardType, phase As clsGame.TurnPhase, no As CardNo, card As clsCard)
            _coin = coin
            _potion = potion
            _type = type
            _phase = phase
            _card = card
            _no = no
        End Sub
    End Class
    Public Shared Sub ClearDecreaseCost(Optional card As clsCard = Nothing)
        If _decCostAll Is Nothing Then _decCostAll = New List(Of clsDecreaseCost)
        ' Entries are matched by reference. Called with no argument, card is Nothing, and this
        ' removes only the reductions registered without a card. It does not clear everything;
        ' ClearDecreaseCostAll does that.
        _decCostAll.RemoveAll(Function(c) c.Card Is card)
    End Sub
    ''' <summary>
    ''' Empties only the calling thread's list, including reductions tied to cards.
    ''' </summary>
    Public Shared Sub ClearDecreaseCostAll()
        If _decCostAll Is Nothing Then _decCostAll = New List(Of clsDecreaseCost)
        _decCostAll.Clear()
    End Sub
    ''' <summary>
    ''' With the defaults, a reduction applies to every card in every phase until
    ''' ClearDecreaseCostAll is called. Pass card so that trashing or returning that card
    ''' removes it. Reductions stack: every call adds an entry, even if an identical one is
    ''' already there.
    ''' </summary>
    Public Shared Sub SetDecreaseCost(coin As Integer, potion As Integer, Optional type As CardType = CardType.System, Optional phase As clsGame.TurnPhase = clsGame.TurnPhase.EndGame, Optional no As CardNo = CardNo.None, Optional card As clsCard = Nothing)
        If _decCostAll Is Nothing Then _decCostAll = New List(Of clsDecreaseCost)
        _decCostAll.Add(New clsDecreaseCost(coin, potion, type, phase, no, card))
    End Sub

    ''' <summary>
    ''' Lists the standard sets. Salvation, Fantasy, EnterPrise and any value not listed return
    ''' True.
    ''' </summary>
    Public Shared ReadOnly Property IsFanExpansion(sets As CardSets) As Boolean
        Get
            Select Case sets
                Case CardSets.System, CardSets.Common, _
                     CardSets.Base, CardSets.Intrigue, CardSets.Seaside, CardSets.Alchemy, CardSets.Prosperity, _
                     CardSets.Cornucopia, CardSets.Hinterlands, CardSets.DarkAges, CardSets.Guilds, CardSets.Promo
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Matches whole values only, so a single flag gives its label, while combinations such as
    ''' Action Or Attack and flags such as Knight or Shelter give an empty string.
    ''' </summary>
    Public Shared ReadOnly Property GetTypeName(type As CardType) As String
        Get
            Select Case type
                Case CardType.Action : Return "アクション"
                Case CardType.Attack : Return "アタック"
                Case CardType.Curse : Return "呪い"
                Case CardType.Duration : Return "持続"
                Case CardType.Prize : Return "褒賞"
                Case CardType.Reaction : Return "リアクション"
                Case CardType.Treasure : Return "財宝"
                Case CardType.Victory : Return "勝利点"
                Case Else : Return String.Empty
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Produces the card number followed by one marker per active flag, in the fixed order of the
    ''' array below. Example: a trashed Gold (number 16) whose state is Played and whose choice text
    ''' is abc gives "16*D|abc"; an untouched Copper gives "14".
    ''' </summary>
    Public ReadOnly Property GetSendStr() As String
        Get
            Dim str(9) As String
            ' Sends the enum's integer value, so the string depends on CardNo's declaration order.
            str(0) = CInt(_no).ToString
            str(1) = If(_isTrash.Flag, "*", "")
            str(2) = If(_isMulti, "@", "")
            ' A single backslash; VB string literals have no escape sequences.
            str(3) = If(_isBack, "\", "")
            str(4) = If(_indexBackInsteadDis > 0, "<", "")
            str(5) = If(_isNotExist.Flag, "+", "")
            str(6) = If(_playingState = PlayState.Playing, "I", "")
            str(7) = If(_playingState = PlayState.Played, "D", "")
            str(8) = If(_isBandOfMisfits, "_", "")
            ' The choice text is appended as is after the '|' separator.
            str(9) = If(String.IsNullOrEmpty(_choiceString), "", "|" & _choiceString)
            Return String.Concat(str)
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the shared catalogue; see clsDatas for ordering and filtering.
    ''' </summary>
    Public Shared Function GetAllCardNo() As CardNo()
        Return _datas.GetAllCardNo()
    End Function
    Public Shared Function GetAllKingdomNo(isUseFan As Boolean) As CardNo()
        Return _datas.GetAllKingdomNo(isUseFan)
    End Function

    ''' <summary>
    ''' Hands out the shared internal list, not a copy.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()> _
    Public Shared Function GetAttackedCardNo() As List(Of CardNo)
        Return _datas.GetAttackedCardNo()
    End Function

    ''' <summary> カードの番号順に並び替えを行う </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SortCardNo(c1 As clsCard, c2 As clsCard) As Integer
        ' Comparison for List.Sort: negative when c1 has the lower number, so the sort is
        ' ascending by No. An impersonating card sorts at the copied card's place. Example: Copper
        ' (14) against Gold (16) gives -2.
        Return CInt(c1.No) - CInt(c2.No)
    End Function

    ''' <summary>
    ''' System is 0 because it has no initializer. GetAllCardNo excludes it, and IsFanExpansion
    ''' treats it as standard.
    ''' </summary>
    Public Enum CardSets As Integer
        System
        Common = 1
        Base = 2
        Intrigue = 3
        Seaside = 4
        Alchemy = 5
        Prosperity = 6
        Cornucopia = 7
        Hinterlands = 8
        DarkAges = 9
        Guilds = 10
        Promo = 11
        Salvation = 12
        Fantasy = 13
        EnterPrise = 14
    End Enum

    ''' <summary>
    ''' Per-instance play progress; GetSendStr encodes Playing as 'I' and Played as 'D'.
    ''' </summary>
    Public Enum PlayState As Integer
        Yet
        Playing
        Played
    End Enum

    ''' <summary>
    ''' Bit flags combined with Or in the registration calls and tested with any-bit And checks. No
    ''' member uses &amp;H100, and NotSupply sits far above the others at &amp;H100000.
    ''' </summary>
    Public Enum CardType As Integer
        System = &H1I
        Action = &H2I
        Treasure = &H4I
        Victory = &H8I
        Curse = &H10I
        Reaction = &H20I
        Attack = &H40I
        Duration = &H80I
        Knight = &H200I
        Looter = &H400I
        Ruins = &H800I
        Shelter = &H1000I
        Prize = &H2000I
        Permanent = &H4000
        NotSupply = &H100000I
    End Enum

    ''' <summary>
    ''' Each member is a distinct bit, from 0 to 28, combined with Or in the catalogue. None is 0,
    ''' so CanPlay(None) is always False.
    ''' </summary>
    Public Enum ActionType As UInteger
        None = 0
        Action = 1 << 0 '各実装は「different_game_rule」「督促」で行う
        Treasure = 1 << 1 '各実装は「督促」に任せる
        Attacked = 1 << 2 '手札を見、反撃できるならば反撃要求。他プログラムで確認、生存者の判断のために用意
        AttackedInPlay = 1 << 3 '「場」にあるならば防衛できる
        BuyThis = 1 << 4 '購入時「対象！」
        BuyInPlay = 1 << 5 '購入時「場に出す」
        BuyInHand = 1 << 6 '購入時「手札へ」
        BuyAnother = 1 << 7 '購入時「ついでに」
        GainThis = 1 << 8 '獲得時「対象！」
        GainInPlay = 1 << 9 '獲得時「場に出す」
        GainInHand = 1 << 10 '獲得時「手札へ」
        GainAnother = 1 << 11 '獲得時「ついでに」
        GainInSupply = 1 << 12 '獲得、購入後にサプライへ、典型：襲撃者
        CleanUpStart = 1 << 13 'クリンナップ開始時
        CleanUpDiscard = 1 << 14 'クリンナップ後、任意で捨て札に送る
        GameEndPrev = 1 << 15 '終了時必ず山札のみを交換（可能なら）
        GameEnd = 1 << 16 'ゲーム終了判定時対象
        FromAside = 1 << 17 '脇にあるカードから戻る、典型：山札に戻す
        InPlay = 1 << 18 '場にある限り効果持続、永続的に存続
        DisCard = 1 << 19 '終了後捨て札へ送る、現状未使用
        RemoveInPlay = 1 << 20 '場からの削除（未使用中）
        UseAction = 1 << 21 '「このターンに使用したアクション」として使用
        UseActionAnother = 1 << 22 '「造幣所」などの「ついでに使用してよい」効果で使用する
        UseActionAnotherInHand = 1 << 23 '手札に来た時アクションを行える、典型:歩哨
        TrashThis = 1 << 24 '手札などにあって廃棄対象、典型：呪い、狂人、傭兵、等
        TrashInHand = 1 << 25 '手札にあると廃棄される（愚者の黄金）
        TurnStartInPlay = 1 << 26 'ターン開始時場にあると発動、典型：囲郭村
        ShufflePrev = 1 << 27 '前の人が手札を見て手札交換できる、典型：納屋
        Shuffle = 1 << 28 '手札交換、現在未使用・破棄を含む
    End Enum

    ''' <summary>
    ''' Values count up from 0 in declaration order. GetSendStr sends the integer and SortCardNo
    ''' orders by it, so inserting a member before the end renumbers every later card. The catalogue
    ''' finds entries by number, not by position in this list.
    ''' </summary>
    Public Enum CardNo
        None
        Back
        Trash
        Prize
        NoCard
        EmbargoToken
        BackInsteadDiscard
        Ruins
        NotSupply
        BlackMarketDeck 'not supply （何らかの影響で山札から別の場所へ移動したカード）
        Supply_Madman
        Supply_Mercenary
        Supply_Spoils
        Supply_Conscripts
        ''' <summary>
        ''' Copper is 14, after the fourteen system and placeholder numbers from None to
        ''' Supply_Conscripts.
        ''' </summary>
        Copper
        Silver
        Gold
        Estate
        Duchy
        Province
        Curse
        Adventurer
        Bureaucrat
        Cellar
        Chancellor
        Chapel
        CouncilRoom
        Feast
        Festival
        Gardens
        Laboratory
        Library
        Market
        Militia
        Mine
        Moat
        Moneylender
        Remodel
        Smithy
        Spy
        Thief
        ThroneRoom
        Village
        Witch
        Woodcutter
        Workshop 'KingDom_Base
        Baron
        Bridge
        Conspirator
        Coppersmith
        Courtyard
        Duke
        GreatHall
        Harem
        Ironworks
        Masquerade
        MiningVillage
        Minion
        Nobles
        Pawn
        Saboteur
        Scout
        SecretChamber
        ShantyTown
        Steward
        Swindler
        Torturer
        TradingPost
        Tribute
        Upgrade
        WishingWell 'KIngdom_Intrigue
        Ambassador
        Bazaar
        Caravan
        Cutpurse
        Embargo
        Explorer
        FishingVillage
        GhostShip
        Haven
        Island
        Lighthouse
        Lookout
        MerchantShip
        NativeVillage
        Navigator
        Outpost
        PearlDiver
        PirateShip
        Salvager
        SeaHag
        Smugglers
        Tactician
        TreasureMap
        Treasury
        Warehouse
        Wharf 'KingDom_Seaside
        Alchemist
        Apothecary
        Apprentice
        Familiar
        Golem 'P5
        Herbalist
        PhilsStone
        Possession
        ''' <summary>
        ''' Declared among the Alchemy cards but registered in InitCommon with CardSets.Common;
        ''' catalogue lookups do not depend on where a member sits here.
        ''' </summary>
        Potion
        ScryingPool
        Transmute 'P5
        University
        Vineyard 'KingDom_Alchemy
        Bank
        Bishop
        City
        Colony
        Contraband
        CountingHouse
        Expand
        Forge
        Goons
        GrandMarket
        Hoard
        KingsCourt
        Loan
        Mint
        Monument
        Mountebank
        Peddler
        Platinum
        Quarry
        Rabble
        RoyalSeal
        Talisman
        TradeRoute
        Vault
        Venture
        Watchtower
        WorkersVillage 'KingDom_Prosperity
        BagOfGold
        Diadem
        Fairgrounds
        FarmingVillage
        Followers
        FortuneTeller
        Hamlet
        Harvest
        HornOfPlenty
        HorseTraders
        HuntingParty
        Jester
        Menagerie
        Princess
        Remake
        Tournament
        TrustySteed
        YoungWitch 'KingDom_Cornucopia
        BorderVillage
        Cache
        Cartographer
        Crossroads
        Develop
        Duchess
        Embassy
        Farmland
        FoolsGold
        Haggler
        Highway
        IllGottenGains
        Inn
        JackOfAllTrades
        Mandarin
        Margrave
        NobleBrigand
        NomadCamp
        Oasis
        Oracle
        Scheme
        SilkRoad
        SpiceMerchant
        Stables
        Trader
        Tunnel 'KingDom_Hinterland
        AbandonedMine
        Altar
        Armory
        ''' <summary>
        ''' The number that RestoreBandOfMisfits writes back and that No_Exact reports while
        ''' impersonating.
        ''' </summary>
        BandOfMisfits
        BanditCamp
        Beggar
        Catacombs
        Count
        Counterfeit
        Cultist
        DameAnna
        DameJosephine
        DameMolly
        DameNatalie
        DameSylvia
        DeathCart
        Feodum
        Forager
        Fortress
        Graverobber
        Hermit
        Hovel
        HuntingGrounds
        Ironmonger
        JunkDealer
        ''' <summary>
        ''' The pile entry, which IsRandomKingdom allows; the individual knights that follow are
        ''' excluded there.
        ''' </summary>
        Knights
        Madman
        Marauder
        MarketSquare
        Mercenary
        Mystic
        Necropolis
        OvergrownEstate
        Pillage
        PoorHouse
        Procession
        Rats
        Rebuild
        Rogue
        RuinedLibrary
        RuinedMarket
        RuinedVillage
        Sage
        Scavenger
        SirBailey
        SirDestry
        SirMartin
        SirMichael
        SirVander
        Spoils
        Squire
        Storeroom
        Survivors
        Urchin
        Vagrant
        WanderingMinstrel 'KingDom_Dark_Ages
        Advisor
        Baker
        Butcher
        CandlestickMaker
        Doctor
        Herald
        Journeyman
        Masterpiece
        MerchantGuild
        Plaza
        Soothsayer
        Stonemason
        Taxman 'KingDom_Guilds
        Envoy
        BlackMarket
        Stash 'Promotion
        WalledVillage
        Governor
        Salvation_Alms 'KingDom_Salvation
        Salvation_Archbishop
        Salvation_Assassin
        Salvation_Baptistry
        Salvation_BellTower
        Salvation_Catacombs
        Salvation_Cathedral
        Salvation_Crusader
        Salvation_Cultist
        Salvation_DarkRitual
        Salvation_Edict
        Salvation_Graverobber
        Salvation_Heretic
        Salvation_Indulgence
        Salvation_Inquisitor
        Salvation_Mass
        Salvation_Mausoleum
        Salvation_Mendicant
        Salvation_Monk
        Salvation_Pagan
        Salvation_Priest
        Salvation_Prophet
        Salvation_Scriptorium
        Salvation_Tithe 'KingDom_Salvation ネームエリアの都合で異なる
        Fantasy_AssassinsGuild
        Fantasy_Castle
        Fantasy_EnchantedArtifact
        Fantasy_EnchantedForest
        Fantasy_Fairy
        Fantasy_ForestVillage
        Fantasy_MageTower
        Fantasy_Ogre
        Fantasy_PotionShop
        Fantasy_Riot
        Fantasy_Scribe
        Fantasy_Sentry
        Fantasy_Summon
        Fantasy_Trap
        Fantasy_Watermill
        Fantasy_Windmill 'コレクションに存在しないカード
        EnterPrise_Barracks
        EnterPrise_Clerk
        EnterPrise_Conscripts
        EnterPrise_Enforcer
        EnterPrise_Exchange
        EnterPrise_Floodgate
        EnterPrise_Fund
        EnterPrise_Gambler
        EnterPrise_Inventor
        EnterPrise_MillTown
        EnterPrise_Surveyor
        EnterPrise_TaxCollector
    End Enum
End Class
