Imports System.IO
Imports Xunit
Imports Dominion.clsCard

''' <summary>
''' clsSettings is shared state kept in setting.xml of the working directory, so every test that
''' touches it is in this one class and runs in a temporary directory of its own.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Restored in Dispose so later tests run in the directory they started in.
    ''' </summary>
    Private ReadOnly _oldDirectory As String = Environment.CurrentDirectory
    ''' <summary>
    ''' GetRandomFileName gives a fresh name, and xUnit makes one instance per test, so each test
    ''' gets its own empty folder.
    ''' </summary>
    Private ReadOnly _directory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(_directory)
        ' With the current directory moved, each test starts with no setting.xml and cannot read
        ' or overwrite a real one.
        Environment.CurrentDirectory = _directory
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ReadSetting and WriteSetting build the path as the directory & "\setting.xml".
        File.Delete(_directory & "\setting.xml")
        Environment.CurrentDirectory = _oldDirectory
        ' The recursive delete also removes anything else a test leaves behind.
        Directory.Delete(_directory, True)
    End Sub

    <Fact>
    Public Sub Read_OfMissingOrBrokenFile_FallsBackToDefaultsAndAutoTreasure()
        ' With no setting.xml, reading gives defaults: port 50000, ServerInitOmit False and three
        ' AutoTreasure entries.
        clsSettings.ReadSetting()
        Assert.Equal(",14,15,16", clsSettings.GetAutoTreasure)
        Assert.Equal(50000, clsSettings.ServerPort)
        Assert.False(clsSettings.ServerInitOmit)

        ' A truncated XML file must not make the read throw; it ends with IsChatOK True and the
        ' three default AutoTreasure entries.
        File.WriteAllText(_directory & "\setting.xml", "<clsSetting><IsChatOK>")
        clsSettings.ReadSetting()
        Assert.True(clsSettings.IsChatOK)
        Assert.Equal(3, clsSettings.AutoTreasure.Count)
    End Sub

    <Fact>
    Public Sub WriteThenRead_KeepsWhatTheServerSavesOnClosing()
        ' Read first so every setting not changed below holds its default before the write.
        clsSettings.ReadSetting()
        clsSettings.IsChatOK = False
        clsSettings.IsMoveOK = False
        clsSettings.IsChangeSupply = False
        clsSettings.IsUseOriginal = True
        clsSettings.ConnectMessage = "ようこそ"
        clsSettings.ServerName = "卓"
        clsSettings.ServerPort = 50123
        clsSettings.ServerInitOmit = True
        clsSettings.AutoTreasure.Remove(CardNo.Gold)
        clsSettings.RevealValue(CardNo.Baron) = clsSettings.RevealSettingValue.value3
        clsSettings.WriteSetting()

        ' Changed after writing so the check below proves ServerName came back from the file and
        ' not from memory.
        clsSettings.ServerName = "other"
        clsSettings.ReadSetting()
        Assert.False(clsSettings.IsChatOK)
        Assert.False(clsSettings.IsMoveOK)
        Assert.False(clsSettings.IsChangeSupply)
        Assert.True(clsSettings.IsUseOriginal)
        Assert.Equal("ようこそ", clsSettings.ConnectMessage)
        Assert.Equal("卓", clsSettings.ServerName)
        Assert.Equal(50123, clsSettings.ServerPort)
        Assert.True(clsSettings.ServerInitOmit)
        ' Removing Gold drops 16 from the text form, leaving ",14,15".
        Assert.Equal(",14,15", clsSettings.GetAutoTreasure)
        Assert.Equal(clsSettings.RevealSettingValue.value3, clsSettings.RevealValue(CardNo.Baron))
    End Sub

    <Fact>
    Public Sub GameBoardCount_ReadsAsOneToNine()
        clsSettings.ReadSetting()
        Assert.Equal(1, clsSettings.GameBoardCount)
        ' Out-of-range values are clamped on read: 0 reads as 1 and 12 reads as 9.
        clsSettings.GameBoardCount = 0
        Assert.Equal(1, clsSettings.GameBoardCount)
        clsSettings.GameBoardCount = 12
        Assert.Equal(9, clsSettings.GameBoardCount)
        clsSettings.GameBoardCount = 4
        Assert.Equal(4, clsSettings.GameBoardCount)
    End Sub

    <Fact>
    Public Sub RevealValue_IsKeptPerCardAndOtherCardsReadValue1()
        clsSettings.ReadSetting()
        clsSettings.RevealValue(CardNo.Tunnel) = clsSettings.RevealSettingValue.value2
        ' Village set to value5 still reads value1, so not every card keeps a stored value; Baron,
        ' never set here, also reads value1.
        clsSettings.RevealValue(CardNo.Village) = clsSettings.RevealSettingValue.value5
        Assert.Equal(clsSettings.RevealSettingValue.value2, clsSettings.RevealValue(CardNo.Tunnel))
        Assert.Equal(clsSettings.RevealSettingValue.value1, clsSettings.RevealValue(CardNo.Baron))
        Assert.Equal(clsSettings.RevealSettingValue.value1, clsSettings.RevealValue(CardNo.Village))
    End Sub

End Class
