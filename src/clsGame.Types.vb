' Declares the game's phase, panel, selection and gain enums and its callback delegates, and gives
' each player deck shuffling plus outgoing-message helpers. Before a shuffle, every played card
' that answers true for ShufflePrev is run through the play callback. The deck is then sorted
' against random keys, and Stash cards are removed from the shuffled order. Each removed Stash
' card is then played with a Shuffle action and a countdown. Sending data and playing cards go
' through delegates held by the player, so the owning game decides how each is carried out.
Option Strict On

Partial Public Class clsGame

    Private Enum GamePhase
        Start
        Game
        GameEndPrev
        GameEnd
    End Enum

    Private Enum FirstHandType
        Randam
        Four_Three
        Three_Four
        Five_Two
        Two_Five
    End Enum

    Private Enum PlayerPanelState
        None
        OnSeat
        OnSeatOK
        Game
        GameTurn
        GameTurnAdd
        GameTurnPossession
        GameAttaked
        GameReAct
    End Enum

    Public Enum TurnPhase
        PlayAction
        PlayReAction
        PlayTreasure
        Buy
        CleanUp
        EndGame
    End Enum

    Private Enum SelectPlace
        None
        Hands
        Play
        Supply
        Selector
        SelectorView
        Choice
        CountChoice
        CardNo
        Cards
        CardsHands
    End Enum

    Private Enum StackType
        Buy
        Gain
        DisCard
        UseAcntion
        Trash
    End Enum

    Private Enum GainPosition
        Discard
        Hand
        DeckTop
        Trash
        Other
    End Enum

    ''' <summary>
    ''' targetCard is ByRef, so an implementation can hand a card back to the caller.
    ''' </summary>
    Private Delegate Sub PlayCardDelegate(useIndex As Integer, playCard As clsCard, type As clsCard.ActionType, dummy As Boolean, notView As Boolean, ByRef targetCard As clsCard, gainPos As GainPosition, data As String)

    Private Delegate Sub SendDataDelegate(data As String, sendCL As Integer, notSendCL As Integer)

    Private Delegate Sub SendDataMultiDelegate(data As String, dataOther As String, target As System.Collections.Generic.List(Of IntPtr))

    Partial Private Class clsPlayerData

        Public Enum TokenType
            Victory
            Pirate
            Coin
            Sin
            Mill
        End Enum

        Public Enum TurnType
            Normal
            Add
            Possession
        End Enum

        Public Sub DeckShuffle()
            Dim cards As clsCard()
            Dim keys As Double()
            Dim stashes As System.Collections.Generic.List(Of clsCard)
            Dim prevCard As clsCard

            ' Find searches Plays from the start on each pass. The loop ends only when the
            ' callback leaves each found card no longer answering true for ShufflePrev.
            Do
                prevCard = Plays.Find(Function(c) c(clsCard.ActionType.ShufflePrev))
                If prevCard Is Nothing Then
                    Exit Do
                End If
                PlayCard(prevCard, clsCard.ActionType.ShufflePrev, False, False, "")
            Loop

            cards = Decks.ToArray()
            keys = MakeRandomArray(Decks.Count)
            stashes = New System.Collections.Generic.List(Of clsCard)
            ' Sorting the keys reorders cards in step with them, which gives the shuffle. For
            ' example, keys 0.7, 0.2 and 0.5 put the second card first, then the third, then the
            ' first.
            System.Array.Sort(keys, cards)
            Decks.Clear()

            ' Stash cards are held back from Decks. All other cards refill Decks in their shuffled
            ' order.
            For Each card As clsCard In cards
                If card.No = clsCard.CardNo.Stash Then
                    stashes.Add(card)
                Else
                    Decks.Add(card)
                End If
            Next
            cards = Nothing

            ' remain counts down from the number of Stash cards, so with two of them the data
            ' passed is "2" and then "1". Player info is sent before each play.
            If stashes.Count > 0 Then
                Dim remain As Integer = stashes.Count
                For Each stash As clsCard In stashes
                    SendPlayerInfo(-1)
                    PlayCard(stash, clsCard.ActionType.Shuffle, False, False, remain.ToString())
                    remain -= 1
                Next
            End If
        End Sub

        ''' <summary>
        ''' The count is raised before it is returned, so the first call after
        ''' ClearBackInsteadDisCount returns 1.
        ''' </summary>
        Public Function GetBackInsteadDisCount() As Integer
            _backInsteadDisCount += 1
            Return _backInsteadDisCount
        End Function

        Public Sub ClearBackInsteadDisCount()
            _backInsteadDisCount = 0
        End Sub

        ''' <summary>
        ''' Discards are appended to Decks and emptied before DeckShuffle runs. The whole deck,
        ''' including cards that were already in it, is reordered, and the discard top is sent once
        ''' the pile is empty.
        ''' </summary>
        Private Sub Shuffle()
            Decks.AddRange(Discards)
            Discards.Clear()
            DeckShuffle()
            SendDiscardTop(-1)
        End Sub

        Private Function MakeRandomArray(count As Integer) As Double()
            ' A count of zero declares values(-1), which yields an empty array, so an empty deck
            ' still sorts without error.
            Dim values(count - 1) As Double
            For i As Integer = 0 To count - 1
                values(i) = _rnd.NextDouble()
            Next
            Return values
        End Function

        ''' <summary>
        ''' The -1 defaults are passed through unchanged. Their meaning is up to the delegate the
        ''' game supplied.
        ''' </summary>
        Private Sub SendData(data As String, Optional sendCL As Integer = -1, Optional notSendCL As Integer = -1)
            _sendDataFunc.Invoke(data, sendCL, notSendCL)
        End Sub

        Private Sub SendData(data As String, dataOther As String, target As System.Collections.Generic.List(Of IntPtr))
            _sendDataMulti.Invoke(data, dataOther, target)
        End Sub

        Private Sub PlayCard(playCard As clsCard, type As clsCard.ActionType, Optional dummy As Boolean = False, Optional notView As Boolean = False, Optional data As String = "")
            Dim targetCard As clsCard = Nothing
            ' The card written back through targetCard is discarded here. The gain position is
            ' always Other, and _index identifies this player to the game.
            _playCardFunc.Invoke(_index, playCard, type, dummy, notView, targetCard, GainPosition.Other, data)
        End Sub

        ''' <summary>
        ''' Builds one card's message as two parallel texts, one for the main recipient and one for
        ''' everyone else. The single-text constructor and AddSubDt overload copy the same text into
        ''' both.
        ''' </summary>
        Private Class clsSubInformation
            Private _card As clsCard
            Private _dt As String
            Private _dtAnother As String

            Public ReadOnly Property TargetCard As clsCard
                Get
                    Return _card
                End Get
            End Property

            Public Sub New(c As clsCard, subDt As String)
                Me.New(c, subDt, subDt)
            End Sub
            Public Sub New(c As clsCard, subDt As String, subDtAnother As String)
                _card = c
                _dt = subDt
                _dtAnother = subDtAnother
            End Sub

            Public Sub AddSubDt(dt As String)
                AddSubDt(dt, dt)
            End Sub

            Public Sub AddSubDt(dt As String, dtAnother As String)
                ' Each added part starts a new CrLf-separated line in both texts, keeping them the
                ' same length in lines.
                _dt &= vbCrLf & dt
                _dtAnother &= vbCrLf & dtAnother
            End Sub

            Public Function GetSendDt() As String
                ' The payload is the card name, a backslash, and then the accumulated lines.
                Return _card.Name & "\" & _dt
            End Function

            Public Function GetSendDtAnother() As String
                Return _card.Name & "\" & _dtAnother
            End Function
        End Class

    End Class

End Class
