Imports System.Windows

''' <summary>   起動時のサーバー情報設定ダイアログ </summary>
Partial Public Class frmInit
    Inherits Window

    ''' <summary>   サーバ名 </summary>
    Public Property ServerName As String = String.Empty

    ''' <summary>   ポート番号（キャンセル時は0のまま） </summary>
    Public Property PortNo As Integer = 0

    ''' <summary>
    ''' Fills the fields from the stored clsSettings values, so the dialog opens with the last saved
    ''' server, port and omit choice.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、デザイナーで必要です。
        InitializeComponent()

        txtServerName.Text = clsSettings.ServerName
        txtPortNo.Text = clsSettings.ServerPort.ToString
        chkInitOmit.IsChecked = clsSettings.ServerInitOmit

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Dim port As Integer
        ' Text that is not a number, 0, or anything above 65535 (the TCP port range) keeps the
        ' dialog open and leaves ServerName and PortNo untouched, so PortNo is set only by a valid
        ' OK.
        If Integer.TryParse(txtPortNo.Text, port) = False OrElse port < 1 OrElse port > 65535 Then
            MsgBox("ポート番号は1～65535で入力してください", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ServerName = txtServerName.Text
        PortNo = port

        clsSettings.ServerName = ServerName
        clsSettings.ServerPort = PortNo
        ' IsChecked is a nullable Boolean; comparing it with True maps an unset (Nothing) state to
        ' False.
        clsSettings.ServerInitOmit = chkInitOmit.IsChecked = True
        ' Saved before closing so the values are there at the next start.
        clsSettings.WriteSetting()

        Me.Close()
    End Sub

End Class
