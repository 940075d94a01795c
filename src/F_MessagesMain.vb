''' <summary>
''' A form that lists messages and shows the long text of the one selected. On load it fills the
''' status bar from the running assembly's file version data and sizes the last list column. Entries
''' arrive through MessagesAddToList, which colours critical errors red and non-critical ones
''' yellow. Selecting an entry looks its key up in QuateVan.MessageColl, so each list key must match
''' that collection's key. Resize and column-width events keep the last column filling the remaining
''' width, and closing the form clears the list.
''' </summary>
Public Class F_MessagesMain


    Private Sub F_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitializeValues()
    End Sub

    Private Sub F_Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Call myFinalize()
    End Sub

#Region "Initialization"
    Private Sub InitializeValues()
        InitializeValues_StatusBar()
        Call LSTResizeLastColumn(LST_Messages)
    End Sub

    Private Sub InitializeValues_StatusBar()
        Dim objVersion(2) As Integer, AppLocation As String
        AppLocation = System.Reflection.Assembly.GetExecutingAssembly.Location
        objVersion(0) = FileVersionInfo.GetVersionInfo(AppLocation).FileMajorPart
        objVersion(1) = FileVersionInfo.GetVersionInfo(AppLocation).FileMinorPart
        objVersion(2) = FileVersionInfo.GetVersionInfo(AppLocation).FileBuildPart
        STB_Main_AppName.Text = FileVersionInfo.GetVersionInfo(AppLocation).FileDescription
        ' Minor is padded to two digits and build to four, so major 2, minor 5, build 37 shows as
        ' "Vers.: 2.05.0037".
        STB_Main_AppVer.Text = "Vers.: " & objVersion(0) & "." & Format$(objVersion(1), "00") & "." & Format$(objVersion(2), "0000")
        STB_Main_AppCopyright.Text = FileVersionInfo.GetVersionInfo(AppLocation).LegalCopyright
        STB_Main_Message.Text = ""
        STB_Main.Refresh()
    End Sub

    Private Sub myFinalize()
        ' Any error while clearing is ignored, so it cannot interrupt the form closing.
        On Error Resume Next
        LST_Messages.Clear()
        On Error GoTo 0
    End Sub

#End Region

#Region "Message handling"
    Public Sub MessagesAddToList(ByRef Msg As QuateVan.TORTERIOMessage)
        On Error Resume Next
        Dim myMessageItem As ListViewItem
        ' The key goes in the first column because the selection handler reads it back from
        ' SubItems(0) to find the full message; other message types keep the default background.
        myMessageItem = New ListViewItem(Msg.Key)
        If Msg.Type = QuateVan.MsgTypes.IsError_Critical Then
            myMessageItem.BackColor = Color.Red
        End If
        If Msg.Type = QuateVan.MsgTypes.IsError_NonCritical Then
            myMessageItem.BackColor = Color.Yellow
        End If
        myMessageItem.SubItems.Add(Msg.DateTime)
        myMessageItem.SubItems.Add(Msg.Message)
        LST_Messages.Items.Add(myMessageItem)
        myMessageItem = Nothing
        On Error GoTo 0
    End Sub

    Private Sub LST_Messages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LST_Messages.SelectedIndexChanged
        On Error Resume Next
        Dim myMessageKey As String
        Dim myMessageItem As QuateVan.TORTERIOMessage
        Me.SuspendLayout()
        ' Cleared first, so the box stays empty when nothing is selected or the key is not found
        ' in the collection.
        TXT_MessageItem.Text = Nothing
        If Not (LST_Messages.SelectedItems Is Nothing) AndAlso LST_Messages.SelectedItems.Count > 0 Then
            myMessageKey = LST_Messages.SelectedItems(0).SubItems(0).Text
            myMessageItem = QuateVan.MessageColl.Item(myMessageKey)
            If Not (myMessageItem Is Nothing) Then
                TXT_MessageItem.Text = myMessageItem.MessageLong
            End If
        End If
        Me.ResumeLayout()
        On Error GoTo 0
    End Sub

#End Region

#Region "STA_Main"
    Private Sub LST_Messages_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs) Handles LST_Messages.ColumnWidthChanged
        ' Erst nach der Änderung stehen die neuen Breiten fest; die letzte Spalte behält die Breite des Benutzers.
        If e.ColumnIndex < LST_Messages.Columns.Count - 1 Then Call LSTResizeLastColumn(LST_Messages)
    End Sub

    Private Sub LST_Messages_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles LST_Messages.Resize
        Call LSTResizeLastColumn(LST_Messages)
    End Sub

    Private Sub LSTResizeLastColumn(ByRef LstView As ListView)
        On Error Resume Next
        Dim objCol, ColCount As Integer
        Dim TotLen As Integer
        ColCount = LstView.Columns.Count
        TotLen = 0
        ' Sums the widths of every column but the last; with a 500-pixel list and columns of 100
        ' and 150, the last column gets 500 - 250 - 1 = 249.
        For objCol = 0 To ColCount - 2
            TotLen = TotLen + LstView.Columns(objCol).Width
        Next
        ' If the other columns already fill the list, the last column keeps its width; with no
        ' columns the index -1 fails and the error is skipped.
        If TotLen < LstView.Width Then
            LstView.Columns(ColCount - 1).Width = LstView.Width - TotLen - 1
        End If
        On Error GoTo 0
    End Sub

    Private Sub CMD_ShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CMD_ShowAll.Click
        ' Emptied first so the list holds only what QuateVan.MessagesShow supplies for this form.
        LST_Messages.Items.Clear()
        Call QuateVan.MessagesShow(-1, QuateVan.MsgTypes.unknown, Me)
    End Sub
#End Region

End Class
