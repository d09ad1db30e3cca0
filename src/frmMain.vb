Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class frmMain
    Inherits Window

    ''' <summary>
    ''' Holds one game board per board index. It is sized and filled in the constructor from the
    ''' configured board count, and each client's GameIndex selects its entry.
    ''' </summary>
    Private _game As clsGame()

    ''' <summary>
    ''' Rebuilt from scratch on every right-click over the connection list and kept only so the open
    ''' menu stays referenced.
    ''' </summary>
    Private _contextMenu As ContextMenu

    ''' <summary>   グローバル変数にサーバールールフラグを更新する </summary>
    ''' <remarks>サーバ初期化時に自動で実行。この後別途他クライアントに送信してルール更新される</remarks>
    Private Sub InitServerConfig()
        ' Reloads the stored settings before copying them into the radio pairs. Setting IsChecked
        ' raises the Checked handler of whichever button becomes checked, so this both updates the
        ' form and pushes each flag into IsChatOK (which broadcasts it) and into every board.
        clsSettings.ReadSetting()
        rdoChatPermit.IsChecked = clsSettings.IsChatOK
        rdoChatBan.IsChecked = Not clsSettings.IsChatOK

        rdoMovePermit.IsChecked = clsSettings.IsMoveOK
        rdoMoveBan.IsChecked = Not clsSettings.IsMoveOK

        rdoSupplyPermit.IsChecked = clsSettings.IsChangeSupply
        rdoSupplyBan.IsChecked = Not clsSettings.IsChangeSupply

        rdoFanPermit.IsChecked = clsSettings.IsUseOriginal
        rdoFanBan.IsChecked = Not clsSettings.IsUseOriginal

        ' Applies a stored connect message by calling the button handler directly, so it is logged
        ' and the text box is emptied exactly as on a manual click.
        If String.IsNullOrEmpty(clsSettings.ConnectMessage) = False Then
            txtConnectMessage.Text = clsSettings.ConnectMessage
            cmdConnMsg_Click(cmdConnMsg, New RoutedEventArgs)
        End If

    End Sub

    Private Sub rdoChatPermit_Checked(sender As Object, e As RoutedEventArgs) Handles rdoChatPermit.Checked
        ' Assigns the property rather than the field so the new chat flag is broadcast to every
        ' client as MEGCHBN.
        IsChatOK = True
    End Sub

    Private Sub rdoChatBan_Checked(sender As Object, e As RoutedEventArgs) Handles rdoChatBan.Checked
        IsChatOK = False
    End Sub

    Private Sub rdoMovePermit_Checked(sender As Object, e As RoutedEventArgs) Handles rdoMovePermit.Checked
        ' Every board receives the same value, so the form cannot give boards different seat-move
        ' flags. The closing handler saves this flag from board 0 for that reason.
        For Each g In _game
            g.IsSeatMove = True
        Next
    End Sub

    Private Sub rdoMoveBan_Checked(sender As Object, e As RoutedEventArgs) Handles rdoMoveBan.Checked
        For Each g In _game
            g.IsSeatMove = False
        Next
    End Sub

    Private Sub rdoSupplyPermit_Checked(sender As Object, e As RoutedEventArgs) Handles rdoSupplyPermit.Checked
        For Each g In _game
            g.IsSupplyChange = True
        Next
    End Sub

    Private Sub rdoSupplyBan_Checked(sender As Object, e As RoutedEventArgs) Handles rdoSupplyBan.Checked
        For Each g In _game
            g.IsSupplyChange = False
        Next
    End Sub

    Private Sub rdoFanPermit_Checked(sender As Object, e As RoutedEventArgs) Handles rdoFanPermit.Checked
        For Each g In _game
            g.IsUseFan = True
        Next
    End Sub

    Private Sub rdoFanBan_Checked(sender As Object, e As RoutedEventArgs) Handles rdoFanBan.Checked
        For Each g In _game
            g.IsUseFan = False
        Next
    End Sub

    Private Sub cmdConnMsg_Click(sender As Object, e As RoutedEventArgs) Handles cmdConnMsg.Click
        ' An empty text box clears the message. MEGINIT handling sends the message to a newly
        ' accepted client only when it is non-empty, and the box is cleared afterwards so the
        ' field holds the only copy.
        _connectMsg = txtConnectMessage.Text
        If String.IsNullOrEmpty(_connectMsg) Then
            WriteLog("★接続メッセージ解除")
        Else
            WriteLog("★接続メッセージ設定：" & _connectMsg)
        End If
        txtConnectMessage.Text = String.Empty
    End Sub

    ''' <summary>   リストボックスアイテムの選択 </summary>
    Private Sub list_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lstConnect.MouseRightButtonUp

        'sender を ListBoxへキャスト
        Dim list As ListBox = TryCast(sender, ListBox)
        ' Right-clicks on anything other than a ListBox are ignored.
        If list Is Nothing Then
            Exit Sub
        End If

        'アイテムが選択されていない場合は処理を抜ける
        If list.SelectedIndex < 0 Then
            ' With no selection there is no client to disconnect, so no menu is shown.
            Exit Sub
        End If

        'コンテキストメニュー生成
        _contextMenu = New ContextMenu

        Dim item As MenuItem
        With _contextMenu
            ' The menu offers a single "切断" item wired to Menu_Click.
            item = New MenuItem() With {.Header = "切断"}
            AddHandler item.Click, New RoutedEventHandler(AddressOf Menu_Click)
            _contextMenu.Items.Add(item)

            ' The menu is opened directly rather than assigned to the list's ContextMenu property.
            .IsOpen = True
        End With

    End Sub

    ''' <summary>   メニューアイテムライトクリック時の処理 </summary>
    Private Sub Menu_Click(sender As Object, e As RoutedEventArgs)
        ' Reads the selection at click time, so it acts on whatever row is selected when the item
        ' is clicked.
        Dim selectedItem As ListBoxItem = TryCast(lstConnect.SelectedItem, ListBoxItem)
        If selectedItem Is Nothing Then
            Exit Sub
        End If

        ' The Tag was set to the client's ClientHandle by ResetList. A client already removed
        ' since the list was drawn yields Nothing and is skipped.
        Dim cl As ClientHandler = _ClientHandlers.Find(Function(c) c.ClientHandle = CType(selectedItem.Tag, IntPtr))
        If cl Is Nothing Then
            Exit Sub
        End If

        ' Passes False so the log and the chat broadcast use the "が切断しました" wording instead of the
        ' send-error wording.
        DeleteClient(cl, False)

    End Sub

End Class
