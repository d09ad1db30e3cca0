' Manages one player's cards on the server side: the hand, deck, discard pile, play area and the
' counted mats and side areas, and turns each change into a tab-separated message for connected
' clients. Methods that change a collection, such as AddHands, RemoveHands, Draw and the Add
' methods for mats, send the matching message right away, often followed by SendPlayerInfo so the
' counts stay current. Two places decide who sees hidden data: SendDataSitei for hand contents,
' and GetSendClient for messages built in a full and a reduced form. At game end, EndGame folds
' every card into Decks, CalcVictoryCard scores them once per card number, and GetEndGameCard and
' GetEndGameCardLog report the cached counts and values.
Partial Public Class clsGame
    Partial Private Class clsPlayerData
#Region "フィールド"
#End Region

#Region "クライエントへのポインタへのアクセスをする関数郡,プロパティ郡"
        Public Sub SendDataSitei(send As String, Optional isHandData As Boolean = False)
            '手札を見ることができるクライエントに送信,観戦ユーザーを除く
            If isHandData Then
                ' In hand mode the player's own handle gets the data only during a Possession
                ' turn, and only when it differs from the selecting handle, which gets it below
                ' anyway.
                If _clientHandle <> _clientHandleSelect AndAlso NowTurnType = TurnType.Possession Then
                    SendData(send, _clientHandle, -1)
                End If
                ' A zero handle means no selecting client is set, so nothing is sent for it.
                If _clientHandleSelect <> IntPtr.Zero Then
                    SendData(send, _clientHandleSelect, -1)
                End If
            Else
                SendData(send, _clientHandle, -1)
                ' The own handle always gets non-hand data; the selecting handle is skipped when
                ' it is the same handle so that client does not get the message twice.
                If _clientHandleSelect <> IntPtr.Zero AndAlso _clientHandle <> _clientHandleSelect Then
                    SendData(send, _clientHandleSelect, -1)
                End If
            End If

            ' The handles in _viewClientHandle get every message in both modes.
            For Each cl In _viewClientHandle
                SendData(send, cl, -1)
            Next
        End Sub

        ''' <summary>
        ''' Builds the list of handles that should get the full form of data that has a reduced form
        ''' for others; the player's own handle is in it only during a Possession turn.
        ''' </summary>
        Public Function GetSendClient() As List(Of IntPtr)
            Dim ret As New List(Of IntPtr)
            ret.AddRange(_viewClientHandle)
            If (ClientHandleSelect <> IntPtr.Zero) Then
                ret.Add(_clientHandleSelect)
            End If
            If (NowTurnType = TurnType.Possession) Then
                ret.Add(_clientHandle)
            End If
            Return ret
        End Function
#End Region

#Region "データ送信関連"
        ''' <summary>
        ''' The first two fields are the message tag and the player index; the counts and the five
        ''' _token values follow in a fixed order the client must match, with _token(1) sent before
        ''' _token(0).
        ''' </summary>
        Public Sub SendPlayerInfo(Optional cl As Integer = -1)
            '手札枚数、山札枚数、捨札山、コイン、プレイ回数、山札を調べるフラグ の送信
            Dim strOpe As String = If(IsGuard, "G", "") & If(_durationCard.Exists(Function(x) x.No = clsCard.CardNo.Lighthouse), "L", "")

            Dim send(10) As String
            send(0) = "MEGINFO" : send(1) = _index.ToString
            send(2) = Hands.Count.ToString
            send(3) = Decks.Count.ToString
            send(4) = Discards.Count.ToString
            send(5) = _token(1).ToString
            send(6) = _token(0).ToString
            send(7) = _token(2).ToString
            send(8) = _token(3).ToString
            send(9) = _token(4).ToString
            send(10) = strOpe
            SendData(Join(send, vbTab), cl, -1)
        End Sub

        ''' <summary>
        ''' Sends the whole hand to every client as comma-separated card numbers, for example
        ''' "3,7,7" for three cards.
        ''' </summary>
        Public Sub SendHandReveal()
            Dim send As String = "MEGHNRE" & vbTab & _index.ToString & vbTab
            ' An empty hand sends the number of CardNo.None, so the card field is never blank.
            If Hands.Count = 0 Then
                send &= CInt(clsCard.CardNo.None).ToString
            Else
                For i As Integer = 0 To Hands.Count - 1
                    send &= If(i > 0, ",", "") & CInt(Hands(i).No).ToString
                Next
            End If
            SendData(send, -1, -1)
        End Sub
#End Region

#Region "データ操作"
        ''' <summary>
        ''' ClearFlg resets the card's in-play flags before it enters the hand; the new card number
        ''' goes only to clients that may see the hand, and then refreshed counts go out.
        ''' </summary>
        Public Sub AddHands(card As clsCard)
            Dim send As String = "MEGHNAD"
            card.ClearFlg()                                                         ' プレイ中フラグ初期化
            Hands.Add(card)
            send &= vbTab & CInt(card.No)
            SendDataSitei(send, True)
            SendPlayerInfo(-1)
        End Sub

        ''' <summary>
        ''' Takes ownership of the caller's cards. All of them go out in one MEGHNAD message, and
        ''' the passed list is emptied so the same cards cannot be added twice.
        ''' </summary>
        Public Sub AddHands(cards As List(Of clsCard))
            Dim send As String = "MEGHNAD"
            For Each card In cards
                card.ClearFlg()                                                         ' プレイ中フラグ初期化
                Hands.Add(card)
                send &= vbTab & CInt(card.No)
            Next
            cards.Clear()
            SendDataSitei(send, True)
            SendPlayerInfo(-1)
        End Sub
#End Region

#Region "ゲーム終了時関連"
        ''' <summary>
        ''' Moves every card the player owns back into Decks, the collection that CalcVictoryCard
        ''' reads by default.
        ''' </summary>
        Public Sub EndGame()
            Decks.AddRange(Hands)
            Decks.AddRange(Plays)
            Decks.AddRange(Discards)
            Hands.Clear()
            Plays.Clear()
            Discards.Clear()
            ' The mats and side areas store card numbers with counts rather than card objects, so
            ' a new clsCard is made for each counted copy; an entry with Count 3 adds three cards.
            For Each ad In _islandMat
                For cnt As Integer = 0 To ad.Count - 1
                    Decks.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _nativeVillageMat
                For cnt As Integer = 0 To ad.Count - 1
                    Decks.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _asideCards
                For cnt As Integer = 0 To ad.Count - 1
                    Decks.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _permanentCards
                For cnt As Integer = 0 To ad.Count - 1
                    Decks.Add(New clsCard(ad.No))
                Next
            Next
            _durationCard.Clear()
            NowTurnType = TurnType.Normal
        End Sub

        ''' <summary>
        ''' Scores the whole collection without changing it: cards in every zone, plus cards rebuilt
        ''' from the counted mats, go into one temporary list.
        ''' </summary>
        Public Function CalcSoloVictory() As Integer
            Dim totalCards As New List(Of clsCard)
            totalCards.AddRange(Decks)
            totalCards.AddRange(Hands)
            totalCards.AddRange(Plays)
            totalCards.AddRange(Discards)
            For Each ad In _islandMat
                For cnt As Integer = 0 To ad.Count - 1
                    totalCards.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _nativeVillageMat
                For cnt As Integer = 0 To ad.Count - 1
                    totalCards.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _asideCards
                For cnt As Integer = 0 To ad.Count - 1
                    totalCards.Add(New clsCard(ad.No))
                Next
            Next
            For Each ad In _permanentCards
                For cnt As Integer = 0 To ad.Count - 1
                    totalCards.Add(New clsCard(ad.No))
                Next
            Next

            ' Decks points at the combined list during scoring, so any code reached from
            ' CalcVictoryCard that reads Decks sees every card; the original list object is
            ' restored afterwards.
            Dim beforeDeck As List(Of clsCard) = Decks
            Decks = totalCards
            CalcVictoryCard(totalCards)
            Decks = beforeDeck
            Return SumVictory
        End Function

        ''' <summary>
        ''' Clears both per-number arrays, then counts each card number in target and evaluates only
        ''' the first copy of each number.
        ''' </summary>
        Public Sub CalcVictoryCard(Optional target As List(Of clsCard) = Nothing)
            Array.Clear(_endCardVictory, 0, _endCardVictory.Count)
            Array.Clear(_endCardCount, 0, _endCardCount.Count)

            If target Is Nothing Then
                target = Decks
            End If

            For Each c In target
                ' Only the first copy of a number calls PlayCard with the GameEnd action, after
                ' Victory is reset to 0; the resulting Victory is cached for that number. For
                ' numbers 5, 5, 7, PlayCard runs twice and the counts end as 2 and 1.
                If _endCardCount(CInt(c.No)) = 0 Then
                    Victory = 0
                    PlayCard(c, clsCard.ActionType.GameEnd, False, False, "")
                    _endCardVictory(CInt(c.No)) = Me.Victory
                End If
                _endCardCount(CInt(c.No)) += 1
            Next
        End Sub

        ''' <summary>
        ''' Returns one entry per counted card number, each with a leading comma, so the result
        ''' starts with "," unless no card was counted, in which case it is empty.
        ''' </summary>
        Public Function GetEndGameCard() As String
            Dim strCard As String = String.Empty
            For i As Integer = 0 To _endCardCount.Count - 1
                If _endCardCount(i) <> 0 Then
                    ' Victory and Curse cards also carry their cached value: a count of 2 for
                    ' number 3 with value 1 gives ",3*2*1", while other cards give only ",3*2".
                    If clsCard.IsType(CType(i, clsCard.CardNo), clsCard.CardType.Victory) Or
                       clsCard.IsType(CType(i, clsCard.CardNo), clsCard.CardType.Curse) Then
                        strCard &= "," & i.ToString & "*" & _endCardCount(i).ToString & "*" & _endCardVictory(i).ToString
                    Else
                        strCard &= "," & i.ToString & "*" & _endCardCount(i).ToString
                    End If
                End If
            Next
            Return strCard
        End Function

        ''' <summary>
        ''' Builds a readable summary such as "name：2 , name：1" from the same counts, using the card
        ''' names instead of numbers.
        ''' </summary>
        Public Function GetEndGameCardLog() As String
            Dim ret As New List(Of String)
            For i As Integer = 0 To _endCardCount.Count - 1
                If _endCardCount(i) <> 0 Then
                    ret.Add(clsCard.Name(CType(i, clsCard.CardNo)) & "：" & _endCardCount(i).ToString)
                End If
            Next
            Return Join(ret.ToArray, " , ")
        End Function
#End Region

#Region "共通のカード管理関連"
        ''' <summary>
        ''' Returns False and sends nothing when the card is not in the hand.
        ''' </summary>
        Public Function RemoveHands(remove As clsCard) As Boolean
            Dim send As String = "MEGHNRM"
            Dim index As Integer = Hands.IndexOf(remove)
            If index < 0 Then Return False

            Hands.RemoveAt(index)
            ' Clients get the position the card had before removal, not its number, so their hand
            ' order must match Hands.
            SendDataSitei(send & vbTab & index.ToString, True)
            SendPlayerInfo(-1)
            Return True
        End Function
#End Region

#Region "送信のみ"
        ''' <summary>
        ''' A cl of 0 sends to the hand-viewing clients chosen by SendDataSitei; any other value
        ''' sends to that one client only.
        ''' </summary>
        Public Sub SendHandCards(Optional cl As Integer = 0)
            Dim send As String = "MEGHNAD"
            For Each c In Hands
                send &= vbTab & CInt(c.No)
            Next
            If cl = 0 Then
                ' MEGHNSE is sent first, before any MEGHNAD card list; the card list is sent only
                ' when the hand has cards.
                SendDataSitei("MEGHNSE" & vbTab, True)
            Else
                SendData("MEGHNSE" & vbTab, cl, -1)
            End If

            If Hands.Count > 0 Then
                If cl = 0 Then
                    SendDataSitei(send, True)
                Else
                    SendData(send, cl, -1)
                End If
            End If
        End Sub

        Public Sub SendEndPrevCards(limitAct As Boolean, scrollHed As Boolean)
            Dim strSend As String = "MEGHESE" & vbTab & scrollHed.ToString
            For Each tehud In Decks
                ' IsNotExist is False for every card when limitAct is off; otherwise only cards
                ' that have the GameEndPrev action and are not in the Played state get False.
                tehud.IsNotExist = If(Not limitAct OrElse (tehud(clsCard.ActionType.GameEndPrev) AndAlso tehud.PlayingState <> clsCard.PlayState.Played), False, True)
                strSend &= vbTab & tehud.GetSendStr
            Next
            ' The built message is kept so the overload below can send the same list to one client
            ' without rebuilding it.
            _prevSendEndHand = strSend
            SendData(strSend, -1, -1)
        End Sub

        Public Sub SendEndPrevCards(cl As Integer)
            SendData(_prevSendEndHand, cl, -1)
        End Sub

        ''' <summary>
        ''' Takes cards from index 0 of Decks. When the deck runs out it calls Shuffle once per
        ''' empty point, and if Decks is still empty it stops early, so the result can hold fewer
        ''' than count cards.
        ''' </summary>
        Public Function Draw(count As Integer, Optional anime As Boolean = False) As List(Of clsCard)
            Dim ret As New List(Of clsCard)()
            For cnt As Integer = 0 To count - 1
                If Decks.Count = 0 Then
                    Shuffle()
                    If Decks.Count = 0 Then
                        Exit For
                    End If
                End If
                ' With anime set, one MEGDRAW message goes out for each card drawn.
                If anime Then
                    SendDrawCard()
                End If
                ret.Add(Decks(0))
                Decks.RemoveAt(0)
            Next
            ' Counts are sent even when nothing was drawn, including a count of 0 or less.
            SendPlayerInfo(-1)
            Return ret
        End Function

        ''' <summary>
        ''' Takes the last card of Decks and returns Nothing when the deck is still empty after
        ''' Shuffle.
        ''' </summary>
        Public Function DrawBottom(Optional anime As Boolean = False) As clsCard
            If Decks.Count = 0 Then
                Shuffle()
                If Decks.Count = 0 Then
                    Return Nothing
                End If
            End If
            If anime Then
                SendDrawCard()
            End If
            Dim ret As clsCard = Decks(Decks.Count - 1)
            Decks.RemoveAt(Decks.Count - 1)
            SendPlayerInfo(-1)
            Return ret
        End Function

        Public Sub DrawToHands(Optional count As Integer = 1)
            Dim ret As New List(Of clsCard)
            For cnt As Integer = 0 To count - 1
                ' Cards drawn so far move to the hand before Shuffle runs; AddHands empties ret,
                ' so later cards start a new batch, and the final AddHands can send a message with
                ' no cards.
                If Decks.Count = 0 Then
                    AddHands(ret)
                    Shuffle()
                    If Decks.Count = 0 Then
                        Exit For
                    End If
                End If
                ret.Add(Decks(0))
                Decks.RemoveAt(0)
            Next
            AddHands(ret)
        End Sub

        ''' <summary>
        ''' _nowGain keeps one entry per card number with a running count; a second gain of the same
        ''' number raises Count to 2.
        ''' </summary>
        Public Sub AddGain(no As clsCard.CardNo)
            Dim entry = _nowGain.Find(Function(x) x.No = no)
            If entry Is Nothing Then
                _nowGain.Add(New clsCardCount With {.No = no, .Count = 1})
            Else
                entry.Count += 1
            End If
        End Sub

        ''' <summary>
        ''' Marks the card number in a flag array indexed by the number; nothing in this class
        ''' clears the flag.
        ''' </summary>
        Public Sub MayGain(no As clsCard.CardNo)
            _mayGain(CInt(no)) = True
        End Sub

        Public Function IsMayGain(no As clsCard.CardNo) As Boolean
            Return _mayGain(CInt(no))
        End Function

        ''' <summary>
        ''' Uses the same one-entry-per-number counting as AddGain; this method sends no update.
        ''' </summary>
        Public Sub AddDuration(no As clsCard.CardNo)
            Dim entry = _durationCard.Find(Function(x) x.No = no)
            If entry Is Nothing Then
                _durationCard.Add(New clsCardCount With {.No = no, .Count = 1})
            Else
                entry.Count += 1
            End If
        End Sub

        ''' <summary>
        ''' An unknown number exits without sending; at Count 1 the entry is removed instead of
        ''' dropping to zero, so the list never holds zero counts.
        ''' </summary>
        Public Sub RemoveDuration(no As clsCard.CardNo)
            Dim entry = _durationCard.Find(Function(x) x.No = no)
            If entry Is Nothing Then Exit Sub
            If entry.Count = 1 Then
                _durationCard.Remove(entry)
            Else
                entry.Count -= 1
            End If
            SendDurationCard(-1)
        End Sub

        ''' <summary>
        ''' Counts copies per card number and sends the whole island mat after each change.
        ''' </summary>
        Public Sub AddIslandMat(no As clsCard.CardNo)
            Dim entry = _islandMat.Find(Function(x) x.No = no)
            If entry Is Nothing Then
                _islandMat.Add(New clsCardCount With {.No = no, .Count = 1})
            Else
                entry.Count += 1
            End If
            SendIslandMat(-1)
        End Sub

        Public Sub AddNativeVillageMat(no As clsCard.CardNo)
            Dim entry = _nativeVillageMat.Find(Function(x) x.No = no)
            If entry Is Nothing Then
                ' New entries are always marked OnlyPlayer, so other clients see these cards only
                ' as a total.
                _nativeVillageMat.Add(New clsCardCount With {.No = no, .Count = 1, .OnlyPlayer = True})
            Else
                entry.Count += 1
            End If
            SendNativeVillageMat(-1)
        End Sub

        Public Sub AddAside(no As clsCard.CardNo, onlyPlayer As Boolean)
            ' Entries are keyed by card number and OnlyPlayer together, so one number can have a
            ' hidden entry and a public entry at once.
            Dim entry = _asideCards.Find(Function(x) x.No = no AndAlso x.OnlyPlayer = onlyPlayer)
            If entry Is Nothing Then
                _asideCards.Add(New clsCardCount With {.No = no, .Count = 1, .OnlyPlayer = onlyPlayer})
            Else
                entry.Count += 1
            End If
            SendAsideCard(-1)
        End Sub

        ''' <summary>
        ''' Counts per card number like the other mats but sends nothing; SendPermanentCard must be
        ''' called to show the change.
        ''' </summary>
        Public Sub AddPermanent(no As clsCard.CardNo)
            Dim entry = _permanentCards.Find(Function(x) x.No = no)
            If entry Is Nothing Then
                _permanentCards.Add(New clsCardCount With {.No = no, .Count = 1})
            Else
                entry.Count += 1
            End If
        End Sub

        ''' <summary>
        ''' The current turn's gains become the previous gains and are sorted; a new list is made so
        ''' the next turn's gains do not change _prevGain.
        ''' </summary>
        Public Sub GainFix()
            _prevGain = _nowGain
            _prevGain.Sort()
            _nowGain = New List(Of clsCardCount)
        End Sub

        Private Sub SendDrawCard()
            SendData("MEGDRAW" & vbTab & _index.ToString & vbTab & 1.ToString, -1, -1)
        End Sub

        ''' <summary>
        ''' Message body is comma-separated "number*count" pairs, empty after the last tab when
        ''' there were no gains.
        ''' </summary>
        Public Sub SendPrevGain(Optional cl As Integer = -1)
            Dim send As String = "MEGPRGA" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each ad In _prevGain
                If first = False Then
                    send &= ","
                End If
                send &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next
            SendData(send, cl, -1)
        End Sub

        Public Sub SendDurationCard(Optional cl As Integer = -1)
            Dim send As String = "MEGDURA" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each dur In _durationCard
                If Not first Then
                    send &= ","
                End If
                send &= CInt(dur.No).ToString & "*" & dur.Count.ToString
                first = False
            Next
            SendData(send, cl, -1)
        End Sub

        ''' <summary>
        ''' Same "number*count" format as SendPrevGain; for example "4*2,9*1".
        ''' </summary>
        Public Sub SendIslandMat(Optional cl As Integer = -1)
            Dim send As String = "MEGISLA" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each ad In _islandMat
                If first = False Then
                    send &= ","
                End If
                send &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next
            SendData(send, cl, -1)
        End Sub

        ''' <summary>
        ''' Builds the full list for clients from GetSendClient and a reduced form for others.
        ''' </summary>
        Public Sub SendNativeVillageMat(Optional cl As Integer = -1)
            Dim send As String = "MEGNAVI" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each ad In _nativeVillageMat
                If first = False Then
                    send &= ","
                End If
                send &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next

            Dim sendOther As String = "MEGNAVI" & vbTab & _index.ToString & vbTab
            ' The reduced form replaces every hidden entry with one "1*total" pair; entries 10*2
            ' and 12*1 become "1*3".
            Dim hiddenCount = _nativeVillageMat.Sum(Function(x) If(x.OnlyPlayer, x.Count, 0))
            If hiddenCount > 0 Then
                sendOther &= 1.ToString & "*" & hiddenCount.ToString
            End If
            Dim cls = GetSendClient()
            ' A negative cl hands both forms and the list to the SendData overload; for a single
            ' client, membership in the list chooses the form.
            If cl < 0 Then
                SendData(send, sendOther, cls)
            Else
                If cls.Contains(cl) Then
                    SendData(send, cl, -1)
                Else
                    SendData(sendOther, cl, -1)
                End If
            End If
        End Sub

        Public Sub SendAsideCard(Optional cl As Integer = -1)
            Dim send As String = "MEGASID" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each ad In _asideCards
                If first = False Then
                    send &= ","
                End If
                send &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next


            ' Others get the hidden total first, then the public entries as they are: a hidden 6*1
            ' with a public 8*2 becomes "1*1,8*2".
            Dim sendOther As String = "MEGASID" & vbTab & _index.ToString & vbTab
            first = True
            Dim hiddenCount = _asideCards.Sum(Function(x) If(x.OnlyPlayer, x.Count, 0))
            If hiddenCount > 0 Then
                sendOther &= 1.ToString & "*" & hiddenCount.ToString
                first = False
            End If
            For Each ad In _asideCards
                If ad.OnlyPlayer Then
                    Continue For
                End If
                If first = False Then
                    sendOther &= ","
                End If
                sendOther &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next
            Dim cls = GetSendClient()
            If cl < 0 Then
                SendData(send, sendOther, cls)
            Else
                If cls.Contains(cl) Then
                    SendData(send, cl, -1)
                Else
                    SendData(sendOther, cl, -1)
                End If
            End If
        End Sub

        Public Sub SendPermanentCard(Optional cl As Integer = -1)
            Dim send As String = "MEGPERM" & vbTab & _index.ToString & vbTab
            Dim first As Boolean = True
            For Each ad In _permanentCards
                If Not first Then
                    send &= ","
                End If
                send &= CInt(ad.No).ToString & "*" & ad.Count.ToString
                first = False
            Next
            SendData(send, cl, -1)
        End Sub


        ''' <summary>
        ''' Each entry gives two forms, one for GetSendClient's clients and one for everyone else,
        ''' following the same rule as the mat messages.
        ''' </summary>
        Public Sub SendSubInformation(Optional cl As Integer = -1)
            Dim send As String = "MEGSBIF" & vbTab & _index.ToString
            Dim sendAnother As String = "MEGSBIF" & vbTab & _index.ToString
            For Each s In _subInformation
                send &= vbTab & s.GetSendDt
                sendAnother &= vbTab & s.GetSendDtAnother
            Next
            Dim cls = GetSendClient()
            If cl < 0 Then
                SendData(send, sendAnother, cls)
            Else
                If cls.Contains(cl) Then
                    SendData(send, cl, -1)
                Else
                    SendData(sendAnother, cl, -1)
                End If
            End If
        End Sub

        Public Sub SendDiscardTop(Optional cl As Integer = -1)
            ' The top of the discard pile is its last element; an empty pile sends the number of
            ' CardNo.None.
            Dim send As String() = {"MEGDSTP", _index.ToString, CInt(If(Discards.Count = 0, clsCard.CardNo.None, Discards.Last.No)).ToString}
            SendData(Join(send, vbTab), cl, -1)
        End Sub

        Public Sub AddBuy(no As clsCard)
            _buyTurn.Add(no)
        End Sub
        Public Sub ClearBuy()
            _buyTurn.Clear()
        End Sub

        ''' <summary>
        ''' Returns False without adding when the handle is already listed, so SendDataSitei sends
        ''' once per handle.
        ''' </summary>
        Public Function AddViewClient(cl As IntPtr) As Boolean
            If _viewClientHandle.Contains(cl) Then Return False
            _viewClientHandle.Add(cl)
            Return True
        End Function
        Public Function RemoveViewClient(cl As IntPtr) As Boolean
            Return _viewClientHandle.Remove(cl)
        End Function

        Public Sub AddPossessionTrash(no As clsCard.CardNo)
            _possessionTrash.Add(no)
        End Sub

        ''' <summary>
        ''' Trashed cards are recorded as numbers, so each one comes back as a new clsCard on the
        ''' discard pile before the record is cleared.
        ''' </summary>
        Public Sub BackPossessionTrash()
            For Each no In _possessionTrash
                Discards.Add(New clsCard(no))
            Next
            SendPlayerInfo(-1)
            _possessionTrash.Clear()
        End Sub

        ''' <summary>
        ''' Uses the same text for both the full and the reduced form.
        ''' </summary>
        Public Sub AddSubInformation(c As clsCard, Optional subDt As String = "")
            AddSubInformation(c, subDt, subDt)
        End Sub

        Public Sub AddSubInformation(c As clsCard, subDt As String, subDtAnother As String)
            ' An entry for the same card (matched with Equals) gets the new text added to it
            ' instead of a second entry.
            Dim info As clsSubInformation = _subInformation.Find(Function(x) x.TargetCard.Equals(c))
            If info Is Nothing Then
                info = New clsSubInformation(c, subDt, subDtAnother)
                ' New entries are inserted to keep the list in ascending TargetCard.No order. An entry
                ' whose TargetCard.No equals an existing one goes after it.
                Dim insertAt As Integer = _subInformation.FindIndex(Function(x) x.TargetCard.No > c.No)
                ' FindIndex returns -1 when no entry has a larger number, so the new entry goes at
                ' the end.
                If insertAt < 0 Then
                    _subInformation.Add(info)
                Else
                    _subInformation.Insert(insertAt, info)
                End If
            Else
                info.AddSubDt(subDt, subDtAnother)
            End If
            SendSubInformation(-1)
        End Sub

        Public Sub RemoveSubInformation(c As clsCard)
            ' When no entry matches, info is Nothing, nothing is removed and the update is still
            ' sent.
            Dim info As clsSubInformation = _subInformation.Find(Function(x) x.TargetCard.Equals(c))
            _subInformation.Remove(info)
            info = Nothing
            SendSubInformation(-1)
        End Sub
#End Region
    End Class
End Class
