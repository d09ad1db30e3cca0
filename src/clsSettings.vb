' Keeps every user setting in one shared clsSetting instance and exposes it through shared
' properties, so the rest of the program reads and writes settings without holding an object.
' ReadSetting replaces that instance with the contents of setting.xml in the current directory, or
' with coded defaults if loading fails. WriteSetting serializes the current instance back to the
' same file. ReadSetting must run before the properties are relied on, because until then they
' return the field initializer defaults, and AutoTreasure is still empty.
Imports System.IO
Imports System.Xml.Serialization

Public Class clsSettings

    ''' <summary>
    ''' The serialized shape of setting.xml: XmlSerializer writes each public field and the public
    ''' read-write members. It skips the read-only GetAutoTreasure. It needs the parameterless
    ''' constructor to build the object.
    ''' </summary>
    Public Class clsSetting

        Public Sub New()
            ' 内部で参照型を宣言しているときは必須。本クラスのメンバ変数の初期設定は本 New 内で行うこと
            For i = 0 To 9
                Me.ConnectSetting(i) = New clsConnect
            Next
        End Sub
        ''' <summary>
        ''' One connection entry; ServerName starts as a placeholder, IPAddress starts as Nothing
        ''' and PortNo defaults to 50000 per entry.
        ''' </summary>
        Public Class clsConnect
            Public Sub New()
            End Sub
            Public ServerName As String = "<--未設定-->"
            Public IPAddress As String
            Public PortNo As Integer = 50000
        End Class

        Public PlayerName As String = String.Empty
        ''' <summary>
        ''' Upper bound 9 gives ten slots, indexes 0 to 9, each filled with a fresh clsConnect by
        ''' the constructor.
        ''' </summary>
        Public ConnectSetting(9) As clsConnect
        Public UseSetting As Integer
        ''' <summary>
        ''' Stored as card numbers so the XML holds the enum values, while display goes through
        ''' GetAutoTreasure.
        ''' </summary>
        Public AutoTreasure As New List(Of clsCard.CardNo)
        Public IsViewImageSettingCard As Boolean
        Public ServerInitOmit As Boolean
        Public ServerName As String = "サーバ名称"
        Public ServerPort As Integer = 50000   'クライアント単位で排他不要なので、ConnectSetting単位で設定せず固定
        Public IsChatOK As Boolean = True
        Public IsMoveOK As Boolean = True
        Public IsChangeSupply As Boolean = True
        Public IsUseOriginal As Boolean = False
        Public ConnectMessage As String = String.Empty
        Public WindowHeight As Double = 680.0
        Public GameBoardCount As Integer = 1

        ' 日すり選択で公開する値
        Public BuyInTreasure As Boolean = False
        ''' <summary>
        ''' Each Reveal field backs one card handled by RevealValue; all start at value1, the same
        ''' value RevealValue returns for cards it does not handle.
        ''' </summary>
        Public RevealBaron As RevealSettingValue = RevealSettingValue.value1
        Public RevealExplorer As RevealSettingValue = RevealSettingValue.value1
        Public RevealMountebank As RevealSettingValue = RevealSettingValue.value1
        Public RevealTournament As RevealSettingValue = RevealSettingValue.value1
        Public RevealYoungWitch As RevealSettingValue = RevealSettingValue.value1
        Public RevealFoolsGold As RevealSettingValue = RevealSettingValue.value1
        Public RevealTunnel As RevealSettingValue = RevealSettingValue.value1
        Public RevealHovel As RevealSettingValue = RevealSettingValue.value1
        Public RevealMarketSquare As RevealSettingValue = RevealSettingValue.value1
        Public RevealWatermill As RevealSettingValue = RevealSettingValue.value1
        Public RevealWindmill As RevealSettingValue = RevealSettingValue.value1

        ' データ永続化を型強制ビジネスロジック側で行っているので、表示に使用する委譲プロパティ GetAutoTreasure に文字列返却のロジックを
        ' 置いておく
        Public ReadOnly Property GetAutoTreasure As String
            Get
                ' Builds a string with a leading comma before every item, so cards with numeric
                ' values 1 and 2 give ",1,2" and an empty list gives an empty string.
                Dim str As String = String.Empty
                For Each card As clsCard.CardNo In AutoTreasure
                    str &= "," & CInt(card).ToString
                Next
                Return str
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Members take the integers 0 to 6 in declaration order, so value1 is 0 and Null is 6.
    ''' </summary>
    Public Enum RevealSettingValue
        ' プルダウンの入出力値と合わせるための Enum
        value1
        value2
        value3
        value4
        value5
        value6
        ' CardNo 順序から int 値を取得するため、必要
        Null
    End Enum
	
    ''' <summary>
    ''' The single live settings object; ReadSetting swaps it for a new one, so references taken
    ''' earlier from ConnectSetting or AutoTreasure still point at the old object.
    ''' </summary>
    Private Shared _setting As New clsSetting
	
    ' 委譲プロパティ群
    Public Shared Property PlayerName() As String
        Get
            Return _setting.PlayerName
        End Get
        Set(value As String)
            _setting.PlayerName = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the array itself, so callers edit connection entries in place, and WriteSetting
    ''' saves those edits.
    ''' </summary>
    Public Shared ReadOnly Property ConnectSetting() As clsSetting.clsConnect()
        Get
            Return _setting.ConnectSetting
        End Get
    End Property
	
    Public Shared Property UseSetting() As Integer
        Get
            Return _setting.UseSetting
        End Get
        Set(value As Integer)
            _setting.UseSetting = value
        End Set
    End Property

    Public Shared ReadOnly Property GetAutoTreasure As String
        Get
            Return _setting.GetAutoTreasure
        End Get
    End Property
	
    ''' <summary>
    ''' Returns the live list, so adding or removing cards here changes what WriteSetting saves.
    ''' </summary>
    Public Shared ReadOnly Property AutoTreasure As List(Of clsCard.CardNo)
        Get
            Return _setting.AutoTreasure
        End Get
    End Property
	
    Public Shared Property IsViewImageSettingCard() As Boolean
        Get
            Return _setting.IsViewImageSettingCard
        End Get
        Set(value As Boolean)
            _setting.IsViewImageSettingCard = value
        End Set
    End Property
	
    Public Shared Property ServerInitOmit() As Boolean
        Get
            Return _setting.ServerInitOmit
        End Get
        Set(value As Boolean)
            _setting.ServerInitOmit = value
        End Set
    End Property
	
    Public Shared Property ServerName() As String
        Get
            Return _setting.ServerName
        End Get
        Set(value As String)
            _setting.ServerName = value
        End Set
    End Property
	
    Public Shared Property ServerPort() As Integer
        Get
            Return _setting.ServerPort
        End Get
        Set(value As Integer)
            _setting.ServerPort = value
        End Set
    End Property
    Public Shared Property IsChatOK() As Boolean
        Get
            Return _setting.IsChatOK
        End Get
        Set(value As Boolean)
            _setting.IsChatOK = value
        End Set
    End Property
    Public Shared Property IsMoveOK() As Boolean
        Get
            Return _setting.IsMoveOK
        End Get
        Set(value As Boolean)
            _setting.IsMoveOK = value
        End Set
    End Property
    Public Shared Property IsChangeSupply() As Boolean
        Get
            Return _setting.IsChangeSupply
        End Get
        Set(value As Boolean)
            _setting.IsChangeSupply = value
        End Set
    End Property
    Public Shared Property IsUseOriginal() As Boolean
        Get
            Return _setting.IsUseOriginal
        End Get
        Set(value As Boolean)
            _setting.IsUseOriginal = value
        End Set
    End Property

    Public Shared Property ConnectMessage As String
        Get
            Return _setting.ConnectMessage
        End Get
        Set(value As String)
            _setting.ConnectMessage = value
        End Set
    End Property

    Public Shared Property WindowHeight As Double
        Get
            Return _setting.WindowHeight
        End Get
        Set(value As Double)
            _setting.WindowHeight = value
        End Set
    End Property

    Public Shared Property GameBoardCount As Integer
        Get
            ' Only the returned value is clamped to 1 to 9; the stored value keeps whatever the
            ' setter received. A stored 0 reads as 1, and a stored 12 reads as 9.
            Dim result As Integer = _setting.GameBoardCount
            If result < 1 Then
                result = 1
            ElseIf result > 9 Then
                result = 9
            End If
            Return result
        End Get
        Set(value As Integer)
            _setting.GameBoardCount = value
        End Set
    End Property

    Public Shared Property RevealValue(no As clsCard.CardNo) As RevealSettingValue
        Get
            ' Maps each of the eleven handled cards to its own field; Fantasy_Windmill and
            ' Fantasy_Watermill map to RevealWindmill and RevealWatermill.
            Select Case no
                Case clsCard.CardNo.Baron
                    Return _setting.RevealBaron
                Case clsCard.CardNo.Explorer
                    Return _setting.RevealExplorer
                Case clsCard.CardNo.Tournament
                    Return _setting.RevealTournament
                Case clsCard.CardNo.Mountebank
                    Return _setting.RevealMountebank
                Case clsCard.CardNo.YoungWitch
                    Return _setting.RevealYoungWitch
                Case clsCard.CardNo.FoolsGold
                    Return _setting.RevealFoolsGold
                Case clsCard.CardNo.Tunnel
                    Return _setting.RevealTunnel
                Case clsCard.CardNo.Hovel
                    Return _setting.RevealHovel
                Case clsCard.CardNo.MarketSquare
                    Return _setting.RevealMarketSquare
                Case clsCard.CardNo.Fantasy_Windmill
                    Return _setting.RevealWindmill
                Case clsCard.CardNo.Fantasy_Watermill
                    Return _setting.RevealWatermill
            End Select
            ' Any card outside the handled set reads as value1.
            Return RevealSettingValue.value1
        End Get
        Set(value As RevealSettingValue)
            ' Covers the same eleven cards as the getter; a value for any other card is ignored.
            Select Case no
                Case clsCard.CardNo.Baron
                    _setting.RevealBaron = value
                Case clsCard.CardNo.Explorer
                    _setting.RevealExplorer = value
                Case clsCard.CardNo.Mountebank
                    _setting.RevealMountebank = value
                Case clsCard.CardNo.Tournament
                    _setting.RevealTournament = value
                Case clsCard.CardNo.YoungWitch
                    _setting.RevealYoungWitch = value
                Case clsCard.CardNo.FoolsGold
                    _setting.RevealFoolsGold = value
                Case clsCard.CardNo.Tunnel
                    _setting.RevealTunnel = value
                Case clsCard.CardNo.Hovel
                    _setting.RevealHovel = value
                Case clsCard.CardNo.MarketSquare
                    _setting.RevealMarketSquare = value
                Case clsCard.CardNo.Fantasy_Windmill
                    _setting.RevealWindmill = value
                Case clsCard.CardNo.Fantasy_Watermill
                    _setting.RevealWatermill = value
            End Select
        End Set
    End Property

    Public Shared Property BuyInTreasure As Boolean
        Get
            Return _setting.BuyInTreasure
        End Get
        Set(value As Boolean)
            _setting.BuyInTreasure = value
        End Set
    End Property

    ' staticファンクション
    Public Shared Sub ReadSetting()
        ' データ取得シリアライザの作成
        Dim setFileName As String = Environment.CurrentDirectory & "\setting.xml"
        ' The serializer is built from clsSetting, so the XML element names follow the field and
        ' property names; renaming a field stops older files from filling it.
        Dim serializer As New XmlSerializer(GetType(clsSetting))

        ' Any exception here, whether a missing file, a locked file or malformed XML, leads to the
        ' defaults below instead of an error.
        Try
            ' ファイル読み込み
            Using fstream As New FileStream(setFileName, FileMode.Open)
                ' 逆シリアライズして読み込み
                _setting = DirectCast(serializer.Deserialize(fstream), clsSetting)
            End Using
        Catch ex As Exception
            ' 読み込み失敗時は、必要なメンバーの初期値をコードし設定する
            _setting = New clsSetting
            ' The constructor leaves AutoTreasure empty, so the fallback explicitly sets Copper,
            ' Silver and Gold as the starting list.
            _setting.AutoTreasure.Clear()
            _setting.AutoTreasure.Add(clsCard.CardNo.Copper)
            _setting.AutoTreasure.Add(clsCard.CardNo.Silver)
            _setting.AutoTreasure.Add(clsCard.CardNo.Gold)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the current shared instance to the same path ReadSetting reads from.
    ''' </summary>
    Public Shared Sub WriteSetting()
        ' データ設定シリアライザの作成
        Dim setFileName As String = Environment.CurrentDirectory & "\setting.xml"
        Dim serializer As New XmlSerializer(GetType(clsSetting))
        ' ファイル書き込み
        Try
            ' FileMode.Create truncates an existing file, so the previous contents are replaced.
            Using fstream As New FileStream(setFileName, FileMode.Create)
                ' シリアライズする
                serializer.Serialize(fstream, _setting)
            End Using
        Catch ex As Exception
            ' A failed write only shows a message, and the in-memory settings stay unchanged.
            MsgBox("setting.xmlの書き込みに失敗しました", MsgBoxStyle.Exclamation)
        End Try
    End Sub
	
End Class
