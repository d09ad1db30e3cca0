' Holds the private helper types nested inside the game class: a card effect waiting on the stack,
' a cross-thread handshake for collecting one player's selection, supply piles, per-card counters,
' a builder for tab-separated selection requests, and per-player state. clsReturn is used from the
' game thread while it holds a shared game lock. GetReturn briefly releases that lock so another
' thread can post an answer through AddReturn. clsSupplyData piles order themselves by coin cost,
' then potion cost, then card number. clsPlayerData owns a player's card zones, tokens and
' end-of-game victory tables, and deals the starting ten cards in InitGame.
Option Explicit On
Option Strict On

Imports System.Threading

Partial Public Class clsGame
    ''' <summary>
    ''' Pairs a card with the action type it was put on the stack for; only IsPlay can change after
    ''' construction.
    ''' </summary>
    Private Class clsStackEffect
        Private _card As clsCard
        Private _type As clsCard.ActionType
        Private _isPlay As Boolean = False
        Public ReadOnly Property Card As clsCard
            Get
                Card = _card
            End Get
        End Property
        Public ReadOnly Property Type As clsCard.ActionType
            Get
                Type = _type
            End Get
        End Property
        Public Property IsPlay As Boolean
            Get
                IsPlay = _isPlay
            End Get
            Set(value As Boolean)
                _isPlay = value
            End Set
        End Property
        Public Sub New(card As clsCard, type As clsCard.ActionType)
            _card = card
            _type = type
        End Sub
    End Class

    ''' <summary>
    ''' Handshake for a pending player choice: WaitReturn arms it, AddReturn stores an answer under
    ''' _lock, and GetReturn polls while the caller holds the shared game lock.
    ''' </summary>
    Private Class clsReturn
        ''' <summary>
        ''' Player whose answer is awaited; -1 means any player's answer is accepted.
        ''' </summary>
        Private _playerIndex As Integer
        Private _returnPlace As Integer
        ''' <summary>
        ''' Raw answer text; an empty string means no answer is pending, and a comma-separated form
        ''' carries several indexes.
        ''' </summary>
        Private _returnIdx As String
        Private _lock As New Object
        ''' <summary>
        ''' The game-wide lock object; GetReturn exits and re-enters it, so every GetReturn call
        ''' must come from a thread that already holds it.
        ''' </summary>
        Private _lockGame As Object
        ''' <summary>
        ''' Identifier of the current request; answers tagged with any other identifier are dropped
        ''' as stale.
        ''' </summary>
        Private _selIndex As String
        Public Sub New(ByVal lockGame As Object)
            _lockGame = lockGame
        End Sub
        ''' <summary>
        ''' Starts a new request by discarding any earlier answer and recording who may answer and
        ''' under which request identifier.
        ''' </summary>
        Public Sub WaitReturn(ByVal pIndex As Integer, ByVal selIndex As String)
            SyncLock _lock
                _playerIndex = pIndex
                _returnIdx = String.Empty
                _returnPlace = 0
                _selIndex = selIndex
            End SyncLock
        End Sub
        ''' <summary>
        ''' Read outside _lock, so the value can change right after it is returned.
        ''' </summary>
        Public Function GetWaitPlayerIdx() As Integer
            Return _playerIndex
        End Function
        ''' <summary>
        ''' Accepts an answer only if it carries the current request identifier and comes from the
        ''' awaited player, or if any player is allowed.
        ''' </summary>
        Public Sub AddReturn(ByVal index As String, ByVal place As Integer, ByVal pIndex As Integer, ByVal selIndex As String)
            SyncLock _lock
                If _selIndex <> selIndex Then : Exit Sub : End If
                If _playerIndex <> -1 AndAlso _playerIndex <> pIndex Then
                    Exit Sub
                End If
                ' After one answer is accepted the slot opens to any player, so a later matching
                ' call overwrites the pending answer until GetReturn consumes it.
                _playerIndex = -1
                _returnIdx = index
                _returnPlace = place
            End SyncLock
        End Sub
        ''' <summary>
        ''' One poll step. The game lock is released for about 10 ms so the posting thread can get
        ''' in, then reacquired. Returns False with retIndex untouched when nothing has arrived yet.
        ''' </summary>
        Public Function GetReturn(ByRef retIndex As Integer, Optional ByRef retPlace As Integer = 0) As Boolean
            Monitor.Exit(_lockGame)
            Thread.Sleep(10)
            Monitor.Enter(_lockGame)
            SyncLock _lock
                If String.IsNullOrEmpty(_returnIdx) Then
                    Return False
                End If
                ' CInt throws if the answer is not a single integer, for example "2,5".
                retIndex = CInt(_returnIdx)
                retPlace = _returnPlace
                ' Clearing the text consumes the answer, so a second poll returns False until a
                ' new one is added.
                _returnIdx = String.Empty
            End SyncLock
            Return True
        End Function
        ''' <summary>
        ''' Multi-select form of GetReturn: an answer of "2,5" yields the list {2, 5}, and a single
        ''' value "4" yields {4}.
        ''' </summary>
        Public Function GetReturn(ByRef retIndex As List(Of Integer), Optional ByRef retPlace As Integer = 0) As Boolean
            Monitor.Exit(_lockGame)
            Thread.Sleep(10)
            Monitor.Enter(_lockGame)
            SyncLock _lock
                If String.IsNullOrEmpty(_returnIdx) Then
                    Return False
                End If
                ' Splits on commas only; an empty item, as in "2,,5", makes CInt throw.
                Dim parts As List(Of String) = _returnIdx.Split(CChar(",")).ToList
                retIndex = New List(Of Integer)
                For Each e As String In parts
                    retIndex.Add(CInt(e))
                Next
                retPlace = _returnPlace
                _returnIdx = String.Empty
            End SyncLock
            Return True
        End Function
    End Class

    ''' <summary>
    ''' One supply pile. Ruins and Knights piles keep each card separately in _ruins, topmost first,
    ''' and report the top card's number and costs; other piles keep a plain count.
    ''' </summary>
    Private Class clsSupplyData
        Implements IComparable
        Private _no As clsCard
        Private _count As Integer
        Private _embargo As Integer
        Private _isTRToken As Boolean
        Private _isNotBuy As Boolean
        Public Sub New(ByVal no As clsCard.CardNo, ByVal count As Integer)
            _no = New clsCard(no)
            _count = count
            ' _ruins exists only for Ruins and Knights piles, and every member checks the pile
            ' number before touching it.
            If no = clsCard.CardNo.Ruins OrElse no = clsCard.CardNo.Knights Then
                _ruins = New List(Of clsCard.CardNo)
            End If
        End Sub
        ''' <summary>
        ''' Named slots for the supply layout: seven basic piles, ten kingdom slots, then special
        ''' piles.
        ''' </summary>
        Enum SupplyIndex As Integer
            Curse
            Copper
            Silver
            Gold
            Estate
            Duchy
            Province
            Kindom1
            Kindom2
            Kindom3
            Kindom4
            Kindom5
            Kindom6
            Kindom7
            Kindom8
            Kindom9
            Kindom10
            Potion
            Bane
            Platinum
            Colony
            Prize
            Ruins
            BlackMarket
            NotSupply
        End Enum
        Private _ruins As List(Of clsCard.CardNo)
        ''' <summary>
        ''' For a mixed pile this is the top card's number; once the pile is empty it falls back to
        ''' the pile's own number.
        ''' </summary>
        Public ReadOnly Property No As clsCard.CardNo
            Get
                If _no.No = clsCard.CardNo.Ruins OrElse _no.No = clsCard.CardNo.Knights Then
                    If _ruins.Count = 0 Then
                        Return _no.No
                    End If
                    Return _ruins.Item(0)
                End If
                Return _no.No
            End Get
        End Property
        Public ReadOnly Property Card As clsCard
            Get
                Return _no
            End Get
        End Property
        Public Property Count As Integer
            Get
                ' A mixed pile's size is its list length, so the setter below ignores assignments
                ' for Ruins and Knights.
                If _no.No = clsCard.CardNo.Ruins OrElse _no.No = clsCard.CardNo.Knights Then
                    Return _ruins.Count
                End If
                Return _count
            End Get
            Set(value As Integer)
                If _no.No = clsCard.CardNo.Ruins Then : Exit Property : End If
                If _no.No = clsCard.CardNo.Knights Then : Exit Property : End If
                _count = value
            End Set
        End Property
        ''' <summary>
        ''' エンバゴートークンの数
        ''' </summary>
        Public Property EmbargoToken As Integer
            Get
                Return _embargo
            End Get
            Set(value As Integer)
                _embargo = value
            End Set
        End Property
        ''' <summary>
        ''' 商隊の秘術トークンのある山札
        ''' </summary>
        Public Property IsTRToken As Boolean
            Get
                Return _isTRToken
            End Get
            Set(value As Boolean)
                _isTRToken = value
            End Set
        End Property
        Public ReadOnly Property IsNotBuy As Boolean
            Get
                Return clsCard.IsNotBuy(_no.No)
            End Get
        End Property
        ''' <summary>
        ''' Uses the top card's cost for a non-empty mixed pile, otherwise the pile card's own cost;
        ''' Potion below follows the same rule.
        ''' </summary>
        Public ReadOnly Property Coin As Integer
            Get
                If _no.No = clsCard.CardNo.Ruins OrElse _no.No = clsCard.CardNo.Knights Then
                    If _ruins.Count > 0 Then
                        Return clsCard.Coin(_ruins.Item(0))
                    End If
                End If
                Return _no.Coin
            End Get
        End Property
        Public ReadOnly Property Potion As Integer
            Get
                If _no.No = clsCard.CardNo.Ruins OrElse _no.No = clsCard.CardNo.Knights Then
                    If _ruins.Count > 0 Then
                        Return clsCard.Potion(_ruins.Item(0))
                    End If
                End If
                Return _no.Potion
            End Get
        End Property
        ''' <summary>
        ''' Puts the new card on top of a mixed pile; calls on any other pile are ignored.
        ''' </summary>
        Public Sub AddRuinsCard(ByVal noAdd As clsCard.CardNo)
            If _no.No <> clsCard.CardNo.Ruins AndAlso _no.No <> clsCard.CardNo.Knights Then : Exit Sub : End If
            If _ruins.Count > 0 Then
                _ruins.Insert(0, noAdd)
            Else
                _ruins.Add(noAdd)
            End If
        End Sub
        ''' <summary>
        ''' Removes and returns the top card of a mixed pile, or None when the pile is not mixed or
        ''' is empty.
        ''' </summary>
        Public Function GetRuinsCard() As clsCard.CardNo
            If _no.No <> clsCard.CardNo.Ruins AndAlso _no.No <> clsCard.CardNo.Knights Then : Return clsCard.CardNo.None : End If
            If _ruins.Count = 0 Then
                Return clsCard.CardNo.None
            End If
            Dim ret As clsCard.CardNo = _ruins.Item(0)
            _ruins.RemoveAt(0)
            Return ret
        End Function
        ''' <summary>
        ''' False only for the Prize pile and the three Supply_ entries listed; every other pile
        ''' counts as supply.
        ''' </summary>
        Public ReadOnly Property IsSupply As Boolean
            Get
                Select Case _no.No
                    Case clsCard.CardNo.Prize, clsCard.CardNo.Supply_Madman, clsCard.CardNo.Supply_Mercenary, clsCard.CardNo.Supply_Spoils
                        Return False
                End Select
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Sorts piles by coin cost, then potion cost, then card number; for example a 3-coin pile
        ''' sorts before a 5-coin one whatever their numbers. A non-pile argument returns 1, so this
        ''' pile sorts after it.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim supply As clsSupplyData = TryCast(obj, clsSupplyData)
            If supply Is Nothing Then
                Return 1
            End If
            Dim result As Integer
            result = Coin - supply.Coin
            If result <> 0 Then
                Return result
            End If
            result = Potion - supply.Potion
            If result <> 0 Then
                Return result
            End If
            result = CInt(_no.No - supply.No)
            Return result
        End Function
        Public Sub Dispose()
            _no = Nothing
        End Sub
    End Class
    ''' <summary>
    ''' Card number with a count; OnlyPlayer marks an entry usable only by the player for this turn.
    ''' </summary>
    Private Class clsCardCount
        Implements IComparable
        Public No As clsCard.CardNo = clsCard.CardNo.None
        Public Count As Integer
        ''' <summary>
        ''' このターンのみプレイヤーが使用できる(次のターン始まりに削除)
        ''' </summary>
        Public OnlyPlayer As Boolean
        ''' <summary>
        ''' Orders entries by card number alone, so entries that differ only in Count or OnlyPlayer
        ''' compare as equal.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim cc As clsCardCount = TryCast(obj, clsCardCount)
            If cc Is Nothing Then
                Return 1
            End If
            Dim result As Integer
            result = CInt(No - cc.No)
            If result <> 0 Then
                Return result
            End If
            Return 0
        End Function
    End Class
    ''' <summary>
    ''' Builds two request strings at once, one for the choosing player and one for everyone else.
    ''' The state is shared but thread-static, so Init, AddCard and GetStr must run on the same
    ''' thread.
    ''' </summary>
    Private Class clsMakeSelectorStr
        <ThreadStatic()> Private Shared _isBM As Boolean
        ''' <summary>
        ''' A thread-static initializer runs only on the first thread; on other threads these start
        ''' as Nothing until Init sets them.
        ''' </summary>
        <ThreadStatic()> Private Shared _send As String = String.Empty
        <ThreadStatic()> Private Shared _sendAnother As String = String.Empty
        Public Sub New()
        End Sub
        Public Shared Sub Init(ByVal count As Integer, ByVal targetIndex As Integer, ByVal prompt As String, Optional ByVal allButton1 As String = "", Optional ByVal allButton2 As String = "", Optional ByVal blackMarket As Boolean = False)
            ' Header fields, tab-separated: target index, "BM" or empty, count, prompt, and two
            ' all-button labels. Example: Init(2, 1, "Pick") gives "1", "", "2", "Pick", "", ""
            ' joined by tabs.
            _send = targetIndex.ToString & vbTab & If(blackMarket, "BM", "") & vbTab & count.ToString & vbTab & prompt & vbTab & allButton1 & vbTab & allButton2
            _isBM = blackMarket
            ' Both strings start identical; call InitAnother after Init to give the other players
            ' a different header.
            _sendAnother = _send
        End Sub
        ''' <summary>
        ''' Replaces only the others' header and always leaves its BM field empty, while _isBM from
        ''' Init still applies to later AddCard calls.
        ''' </summary>
        Public Shared Sub InitAnother(ByVal count As Integer, ByVal targetIndex As Integer, ByVal prompt As String, Optional ByVal allButton1 As String = "", Optional ByVal allButton2 As String = "")
            _sendAnother = targetIndex.ToString & vbTab & vbTab & count.ToString & vbTab & prompt & vbTab & allButton1 & vbTab & allButton2
        End Sub
        ''' <summary>
        ''' Appends a tab and "number,btn1,btn2" to both strings; in black-market mode a non-buyable
        ''' card gets an "N" after its number.
        ''' </summary>
        Public Shared Sub AddCard(ByVal no As clsCard.CardNo, Optional ByVal btn1 As String = "", Optional ByVal btn2 As String = "")
            ' A None entry never carries button labels.
            If no = clsCard.CardNo.None Then
                btn1 = String.Empty
                btn2 = String.Empty
            End If
            Dim bm As String = If(_isBM, If(clsCard.IsNotBuy(no), "N", ""), "")
            _send = _send & vbTab & CInt(no).ToString() & bm & "," & btn1 & "," & btn2
            _sendAnother = _sendAnother & vbTab & CInt(no).ToString() & bm & "," & btn1 & "," & btn2
        End Sub
        ''' <summary>
        ''' 自分用とその他用の選択カード設定
        ''' </summary>
        Public Shared Sub AddCard(ByVal no As clsCard.CardNo, ByVal anotherNo As clsCard.CardNo, Optional ByVal btn1 As String = "", Optional ByVal btn2 As String = "")
            ' Unlike the other overload, no "N" marker is added even in black-market mode.
            If no = clsCard.CardNo.None Then
                btn1 = String.Empty
                btn2 = String.Empty
            End If
            _send = _send & vbTab & CInt(no).ToString() & "," & btn1 & "," & btn2
            _sendAnother = _sendAnother & vbTab & CInt(anotherNo).ToString & "," & btn1 & "," & btn2
        End Sub
        ''' <summary>
        ''' Returns the text built so far; it is not reset, so the next Init starts a fresh request.
        ''' </summary>
        Public Shared Function GetStr() As String
            Return _send
        End Function
        Public Shared Function GetStrAnother() As String
            Return _sendAnother
        End Function
    End Class

    Partial Private Class clsPlayerData
        Public Name As String
        Private _clientHandle As IntPtr 'Windowのハンドル
        Private _clientHandleSelect As IntPtr 'カード選択を行っているWindowのハンドル
        Public Property ClientHandle As IntPtr
            Get
                ClientHandle = _clientHandle
            End Get
            Set(value As IntPtr)
                ' Setting the main handle also resets the selecting handle, so set
                ' ClientHandleSelect afterwards to point it elsewhere.
                _clientHandle = value
                _clientHandleSelect = value
            End Set
        End Property
        Public Property ClientHandleSelect As IntPtr
            Get
                ClientHandleSelect = _clientHandleSelect
            End Get
            Set(value As IntPtr)
                _clientHandleSelect = value
            End Set
        End Property
        Private _viewClientHandle As New List(Of IntPtr) 'カード選択をする時に見ている(個別で各カードは選択につき保留)Windowのハンドル
        Public IsGameOK As Boolean 'ゲーム設定が終わったか
        Public IsResetOK As Boolean 'リセットの設定が終わったか
        Public PrevSendData As String
        Private _prevSendEndHand As String
        Public Victory As Integer
        ''' <summary>
        ''' Display names for token types; types not listed return an empty string.
        ''' </summary>
        Public Shared ReadOnly Property TokenTypeName(ByVal type As TokenType) As String
            Get
                Select Case type
                    Case TokenType.Victory
                        Return "勝利点トークン"
                    Case TokenType.Sin : Return "罪トークン"
                    Case TokenType.Coin : Return "コイントークン"
                    Case TokenType.Pirate : Return "海賊船トークン"
                    Case TokenType.Mill : Return "Millトークン"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property
        ''' <summary>
        ''' An array declared with upper bound N has N+1 slots, so this covers every TokenType value
        ''' whose number is between 0 and the value count.
        ''' </summary>
        Private _token([Enum].GetValues(GetType(TokenType)).Length) As Integer
        Default Public Property Token(ByVal type As TokenType) As Integer
            Get
                ' Negative values, including the -1 set by the player constructor, read as 0.
                Return If(_token(CInt(type)) >= 0, _token(CInt(type)), 0)
            End Get
            Set(value As Integer)
                _token(CInt(type)) = value
            End Set
        End Property
        ''' <summary>
        ''' Adds each card's count times its victory value across both per-card arrays, then adds
        ''' Victory tokens and subtracts Sin tokens. Example: 3 cards worth 1 plus 2 Victory tokens
        ''' minus 1 Sin token gives 4.
        ''' </summary>
        Public ReadOnly Property SumVictory As Integer
            Get
                Dim sum As Integer = 0
                For i As Integer = 0 To _endCardCount.Count - 1
                    sum += _endCardCount(i) * _endCardVictory(i)
                Next
                Return sum + Token(TokenType.Victory) - Token(TokenType.Sin)
            End Get
        End Property
        Public Turn As Integer
        Public Order As Integer
        Public Plays As New List(Of clsCard)
        Public Hands As New List(Of clsCard)
        Public Discards As New List(Of clsCard)
        Public Decks As New List(Of clsCard)
        Public IsReaction As Boolean
        Public IsAttacked As Boolean
        Public IsGuard As Boolean
        Public DrawBeforeAttack As Integer
        Public DrawAfterAttack As Integer
        Public NextAction As Integer
        Public NextCoin As Integer
        Public NextBuy As Integer
        Public NextDraw As Integer
        ''' <summary>
        ''' Cards drawn into the hand; InitGame draws this many, 5 by default.
        ''' </summary>
        Public ThisDraw As Integer = 5
        Public IsOutPost As Boolean = False
        Public PossessionCnt As Integer
        Public TurnCount As Integer = 1
        Public NowTurnType As TurnType
        Public IsNormalTurnPlayYet As Boolean = False
        '帝国のスキーム(次に使われるカード)確認
        Public SchemeCnt As Integer
        Public MausoleumCnt As Integer
        Public UseActionCnt As Integer = 0

        Private _sendDataFunc As SendDataDelegate
        Private _sendDataMulti As SendDataMultiDelegate
        Private _playCardFunc As PlayCardDelegate
        Private _rnd As Random
        Private _index As Integer
        Private _prevGain As New List(Of clsCardCount)
        Private _nowGain As New List(Of clsCardCount)
        Private _durationCard As New List(Of clsCardCount)
        Private _islandMat As New List(Of clsCardCount)
        Private _nativeVillageMat As New List(Of clsCardCount)
        Private _asideCards As New List(Of clsCardCount)
        ''' <summary>継続による常時使用系カード</summary>
        Private _permanentCards As New List(Of clsCardCount)
        Public ReadOnly Property PrevGain As List(Of clsCardCount)
            Get
                Return _prevGain
            End Get
        End Property
        Public ReadOnly Property DurationCards As List(Of clsCardCount)
            Get
                Return _durationCard
            End Get
        End Property
        Public ReadOnly Property IslandMatCards As List(Of clsCardCount)
            Get
                Return _islandMat
            End Get
        End Property
        Public ReadOnly Property NativeVillageMatCards As List(Of clsCardCount)
            Get
                Return _nativeVillageMat
            End Get
        End Property
        Public ReadOnly Property AsideCards As List(Of clsCardCount)
            Get
                Return _asideCards
            End Get
        End Property
        ''' <summary>継続による常時使用系カード</summary>
        Public ReadOnly Property PermanentCards As List(Of clsCardCount)
            Get
                Return _permanentCards
            End Get
        End Property
        Private _backInsteadDisCount As Integer '捨て札の変わりに山にカードを戻す数(パトロンチャンパー)
        Private _possessionTrash As New List(Of clsCard.CardNo)
        ''' <summary>クライアントに返す拡張用文字列のリスト(行の先頭に","を付ける)</summary>
        Private _subInformation As New List(Of clsSubInformation)()
        ''' <summary>
        ''' This array and the two below are indexed by card number and become Nothing after
        ''' Dispose, so SumVictory must not run on a disposed player.
        ''' </summary>
        Private _endCardCount([Enum].GetValues(GetType(clsCard.CardNo)).Length) As Integer
        Private _endCardVictory([Enum].GetValues(GetType(clsCard.CardNo)).Length) As Integer
        Private _mayGain([Enum].GetValues(GetType(clsCard.CardNo)).Length) As Boolean
        Private _buyTurn As New List(Of clsCard)
        Public ReadOnly Property BuyThisTurn As List(Of clsCard)
            Get
                Return _buyTurn
            End Get
        End Property
        ''' <summary>
        ''' Deals seven Coppers and three Estates, or the three shelter cards when isShelter is set.
        ''' It then draws a hand, sends state to the client and marks the starting cards with
        ''' MayGain.
        ''' </summary>
        Public Sub InitGame(ByVal firstType As FirstHandType, ByVal isShelter As Boolean)
            Select Case firstType
                Case FirstHandType.Randam
                    ' Random mode puts the ten cards into the discard pile; every other mode lays
                    ' out Decks in a fixed order.
                    With Discards
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        If isShelter Then
                            .Add(New clsCard(clsCard.CardNo.Hovel))
                            .Add(New clsCard(clsCard.CardNo.Necropolis))
                            .Add(New clsCard(clsCard.CardNo.OvergrownEstate))
                        Else
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                        End If
                    End With
                ' The first five cards added hold four Coppers and the next five hold three,
                ' matching the mode name; Three_Four reverses the split.
                Case FirstHandType.Four_Three
                    With Decks
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.Hovel, clsCard.CardNo.Estate)))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.Necropolis, clsCard.CardNo.Estate)))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.OvergrownEstate, clsCard.CardNo.Estate)))
                    End With
                Case FirstHandType.Three_Four
                    With Decks
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.Hovel, clsCard.CardNo.Estate)))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.Necropolis, clsCard.CardNo.Estate)))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(If(isShelter, clsCard.CardNo.OvergrownEstate, clsCard.CardNo.Estate)))
                    End With
                ' Seven Coppers come first, so the first five are all Copper and the rest hold two
                ' Coppers and three non-Coppers; Two_Five below puts the two-Copper group first.
                Case FirstHandType.Five_Two
                    With Decks
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        If isShelter Then
                            .Add(New clsCard(clsCard.CardNo.Hovel))
                            .Add(New clsCard(clsCard.CardNo.Necropolis))
                            .Add(New clsCard(clsCard.CardNo.OvergrownEstate))
                        Else
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                        End If
                    End With
                Case FirstHandType.Two_Five
                    With Decks
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        If isShelter Then
                            .Add(New clsCard(clsCard.CardNo.Hovel))
                            .Add(New clsCard(clsCard.CardNo.Necropolis))
                            .Add(New clsCard(clsCard.CardNo.OvergrownEstate))
                        Else
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                            .Add(New clsCard(clsCard.CardNo.Estate))
                        End If
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                        .Add(New clsCard(clsCard.CardNo.Copper))
                    End With
            End Select
            ' ThisDraw cards are drawn here, so it must be set before InitGame if the opening hand
            ' size differs from 5.
            DrawToHands(ThisDraw)
            SendPlayerInfo(-1)
            ' Sub information is emptied before it is sent, so the client receives a cleared list.
            _subInformation.Clear()
            SendSubInformation(-1)
            MayGain(clsCard.CardNo.Copper)
            If isShelter Then
                MayGain(clsCard.CardNo.Hovel)
                MayGain(clsCard.CardNo.Necropolis)
                MayGain(clsCard.CardNo.OvergrownEstate)
            Else
                MayGain(clsCard.CardNo.Estate)
            End If
        End Sub
        ''' <summary>
        ''' 観戦者用
        ''' </summary>
        Public Sub New(ByVal cl As ClientHandler)
            ' Spectator constructor: only the name and handle are set, so the delegates and random
            ' source stay unset and token slots keep 0 rather than -1.
            Name = cl.Name
            Me.ClientHandle = cl.ClientHandle
        End Sub
        Public Sub New(ByVal playerName As String, ByVal clHandle As IntPtr, ByVal func As SendDataDelegate, ByVal rnd As Random, ByVal index As Integer, ByVal funcPlayCard As PlayCardDelegate, ByVal funcSendMulti As SendDataMultiDelegate)
            Name = playerName
            Me.ClientHandle = clHandle
            _sendDataFunc = func
            _rnd = rnd
            _index = index
            _playCardFunc = funcPlayCard
            _sendDataMulti = funcSendMulti
            ' Every token slot starts at -1, which the Token getter reports as 0.
            For i As Integer = 0 To _token.Length - 1
                _token(i) = -1
            Next
        End Sub
        ''' <summary>
        ''' Empties every card list and drops the per-card arrays; the object should not be used
        ''' afterwards.
        ''' </summary>
        Public Sub Dispose()
            _viewClientHandle.Clear()
            Plays.Clear()
            Hands.Clear()
            Discards.Clear()
            Decks.Clear()
            _prevGain.Clear()
            _nowGain.Clear()
            _durationCard.Clear()
            _islandMat.Clear()
            _nativeVillageMat.Clear()
            _asideCards.Clear()
            _permanentCards.Clear()
            _possessionTrash.Clear()
            _subInformation.Clear()
            _buyTurn.Clear()
            _endCardCount = Nothing
            _endCardVictory = Nothing
            _mayGain = Nothing
        End Sub
        ''' <summary>
        ''' Resets the four pending next-turn bonuses; ThisDraw and the per-turn flags are left
        ''' unchanged.
        ''' </summary>
        Public Sub ClearNext()
            NextAction = 0
            NextBuy = 0
            NextCoin = 0
            NextDraw = 0
        End Sub
    End Class
End Class
