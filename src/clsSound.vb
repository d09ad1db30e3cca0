' Plays short WAV effects through the Windows MCI string API, opening each Sound\<name>.wav under
' its own alias in Init and closing them all in Unload. PlaySound restarts an alias from the
' beginning, while Turn requests are counted and played one per second by a DispatcherTimer. The
' IsNotSound flag silences new requests and empties the pending Turn count on the next tick.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Threading

Public Class clsSound

    ''' <summary>
    ''' MCI returns 0 when a command succeeds; Init uses that to decide whether an alias exists.
    ''' </summary>
    Private Declare Auto Function mciSendString Lib "winmm.dll" Alias "mciSendString" _
        (ByVal command As String, ByVal buffer As StringBuilder, _
        ByVal bufferSize As Integer, ByVal hwndCallback As IntPtr) As Integer

    Public Enum SoundType
        Start '0
        Turn
        SitDown
        OK
        Action
        _Next
        Cancel
        Coin
        Trash
        Put
        Reveal
        _Call
        _End
        TradeCoin
        Draw
    End Enum

    Private Const AliasName As String = "MediaFile"
    'static 一回で宣言し必要なことは初期消滅時に一回
    Private Shared _aliasName(GetType(SoundType).GetEnumValues.Length) As String
    Private Shared _timer As New DispatcherTimer With {.IsEnabled = False, .Interval = New TimeSpan(0, 0, 1)}
    Private Shared _turnCount As Integer = 0
    Private Shared _isNotSound As Boolean = False

    Public Shared Sub Init()
        ' Init adds a Tick handler each time it runs.
        AddHandler _timer.Tick, AddressOf Timer_Tick

        ' MCIの「openコマンド」を組み立てる。
        Dim openCmd As String
        For Each type As SoundType In GetType(SoundType).GetEnumValues
            ' Sounds that already have an alias are not reopened; ones that failed before hold an
            ' empty string and are tried again.
            If String.IsNullOrEmpty(_aliasName(type)) = False Then
                Continue For
            End If
            ' The file name comes from the enum member name and the alias from its number, so Coin
            ' opens Sound\Coin.wav as MediaFile followed by Coin's integer value.
            openCmd = "open """ & Environment.CurrentDirectory & "\Sound\" & type.ToString _
                & ".wav"" alias " & AliasName & CInt(type).ToString
            If mciSendString(openCmd, Nothing, 0, IntPtr.Zero) = 0 Then
                _aliasName(type) = AliasName & CInt(type).ToString
            Else
                _aliasName(type) = String.Empty
            End If
        Next
    End Sub

    Public Shared Sub Unload()
        ' サウンドデバイスを閉じる
        Dim closeCmd As String
        ' Sends stop and then close for every slot, using the alias names recorded by Init.
        For Each name In _aliasName
            closeCmd = "stop " & name
            Call mciSendString(closeCmd, Nothing, 0, IntPtr.Zero)
            closeCmd = "close " & name
            Call mciSendString(closeCmd, Nothing, 0, IntPtr.Zero)
        Next
    End Sub

    Public Shared Property IsNotSound() As Boolean
        Get
            Return _isNotSound
        End Get
        Set(value As Boolean)
            _isNotSound = value
        End Set
    End Property

    Public Shared Sub SoundStart(type As SoundType)
        If _isNotSound Then
            Return
        End If
        ' Turn is queued rather than played. Three quick calls raise the count to 3, and the
        ' running timer then plays one sound at each of the next three ticks, about one second
        ' apart.
        If type = SoundType.Turn Then
            If _turnCount = 0 Then
                _timer.IsEnabled = False
            End If
            _turnCount += 1
            If _timer.IsEnabled Then
                Return
            End If
            _timer.IsEnabled = True
            Return
        End If
        PlaySound(type)
    End Sub

    Private Shared Sub Timer_Tick(sender As Object, e As EventArgs)
        If _isNotSound Then
            _turnCount = 0
            _timer.IsEnabled = False
            Return
        End If
        ' Each tick uses up one pending Turn; when the count reaches 0, the timer stops until the
        ' next request.
        _turnCount -= 1
        PlaySound(SoundType.Turn)
        If _turnCount = 0 Then
            _timer.IsEnabled = False
        End If
    End Sub

    Private Shared Sub PlaySound(type As SoundType)
        ' DrawはActionと同時に発生するので、結局Actionを適用
        If type = SoundType.Draw Then
            type = SoundType.Action
        End If
        ' Skips sounds whose file did not open in Init, or when Init has not run.
        If String.IsNullOrEmpty(_aliasName(type)) Then
            Return
        End If
        ' "from 0" rewinds first, so a sound that is still playing restarts instead of being
        ' ignored.
        Call mciSendString("play " & _aliasName(type) & " from 0", Nothing, 0, IntPtr.Zero)
    End Sub

End Class
