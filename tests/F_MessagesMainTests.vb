''' <summary>
''' Tests the message window filled by MessagesShow. Each test first adds messages, then passes the
''' ID just before them as the start. A row's key is in Text, the timestamp in SubItems(1) and the
''' short text in SubItems(2). Most tests hand MessagesShow a form created in a Using block, which
''' fills the form without showing it; one test instead lets MessagesShow open its own window and
''' closes it from Application.Idle. Controls are located by name, so renaming LST_Messages,
''' TXT_MessageItem, TSMain, CMD_ShowAll or STB_Main breaks these tests.
''' </summary>
Public Class F_MessagesMainTests

    ''' <summary>
    ''' Find searches nested controls by name; an empty result makes the (0) index throw.
    ''' </summary>
    Private Shared Function List(ByVal frm As F_MessagesMain) As ListView
        Return CType(frm.Controls.Find("LST_Messages", True)(0), ListView)
    End Function

    <Fact>
    Public Sub MessagesShow_ListsAfterStartId()
        ' m0 only marks the start: MessagesShow lists IDs after it, so "davor" never appears.
        Dim m0 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("davor", "Test.Show", , QuateVan.MsgTypes.IsError_NonCritical)
        Dim m1 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("info", "Test.Show", , QuateVan.MsgTypes.IsMessage)
        Call QuateVan.MessageAdd("gelb", "Test.Show", , QuateVan.MsgTypes.IsError_NonCritical)
        Dim m3 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("rot", "Test.Show")
        Using frm As New F_MessagesMain
            ' A passed form is filled but not shown (checked by the assertion that the form is not
            ' visible). The minimum type IsMessage keeps all three messages.
            Call QuateVan.MessagesShow(m0.ID, QuateVan.MsgTypes.IsMessage, frm)
            Dim Rows As ListView.ListViewItemCollection = List(frm).Items
            Assert.Equal(3, Rows.Count)
            Assert.Equal({m1.Key, m1.DateTime, "info"}, {Rows(0).Text, Rows(0).SubItems(1).Text, Rows(0).SubItems(2).Text})
            Assert.Equal(m3.Key, Rows(2).Text)
            Assert.False(frm.Visible)
        End Using
        ' Without a form, MessagesShow blocks until its window closes, so the check runs in an
        ' Application.Idle handler. The Shown Is Nothing guard lets it act only on the first idle
        ' tick after the window is open: it counts the rows and then closes the window, which lets
        ' the call return.
        Dim Shown As F_MessagesMain = Nothing, ShownRows As Integer
        Dim CloseDialog As EventHandler = Sub(sender, e)
                                              If Shown Is Nothing AndAlso Application.OpenForms.Count > 0 Then
                                                  Shown = CType(Application.OpenForms(0), F_MessagesMain)
                                                  ShownRows = List(Shown).Items.Count
                                                  Shown.Close()
                                              End If
                                          End Sub
        AddHandler Application.Idle, CloseDialog
        ' No minimum type is given. Of the three messages after m0 (plain, non-critical,
        ' critical), only one row is expected, namely the critical one.
        Call QuateVan.MessagesShow(m0.ID)
        RemoveHandler Application.Idle, CloseDialog
        Assert.Equal(1, ShownRows)
        ' The window is expected to be disposed once MessagesShow has returned.
        Assert.True(Shown.IsDisposed)
    End Sub

    <Fact>
    Public Sub MessagesShow_FiltersMinTypeAndColoursRows()
        Dim m0 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("davor", "Test.Colour", , QuateVan.MsgTypes.IsMessage)
        Call QuateVan.MessageAdd("info", "Test.Colour", , QuateVan.MsgTypes.IsMessage)
        Call QuateVan.MessageAdd("gelb", "Test.Colour", , QuateVan.MsgTypes.IsError_NonCritical)
        Call QuateVan.MessageAdd("rot", "Test.Colour")
        Using frm As New F_MessagesMain
            ' Minimum IsError_NonCritical drops "info". Non-critical rows are yellow, and "rot",
            ' which has no type, is red.
            Call QuateVan.MessagesShow(m0.ID, QuateVan.MsgTypes.IsError_NonCritical, frm)
            Dim Rows As ListView.ListViewItemCollection = List(frm).Items
            Assert.Equal({"gelb", "rot"}, {Rows(0).SubItems(2).Text, Rows(1).SubItems(2).Text})
            Assert.Equal(Color.Yellow, Rows(0).BackColor)
            Assert.Equal(Color.Red, Rows(1).BackColor)
        End Using
        Using frm As New F_MessagesMain
            ' Starting at m0.ID - 1 includes m0 itself, so Items(1) is "info". A plain message
            ' keeps the list's own background colour.
            Call QuateVan.MessagesShow(m0.ID - 1, QuateVan.MsgTypes.IsMessage, frm)
            Assert.Equal(List(frm).BackColor, List(frm).Items(1).BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub SelectingRow_ShowsMessageLong()
        Dim m As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("auswahl", "Test.Select")
        Using frm As New F_MessagesMain
            Call QuateVan.MessagesShow(m.ID - 1, QuateVan.MsgTypes.IsMessage, frm)
            ' The form is shown and DoEvents pumps messages so that the selection handlers run
            ' before the text box is read.
            frm.Show()
            Dim Box As TextBox = CType(frm.Controls.Find("TXT_MessageItem", True)(0), TextBox)
            List(frm).Items(0).Selected = True
            Application.DoEvents()
            Assert.Equal(m.MessageLong, Box.Text)
            List(frm).Items(0).Selected = False
            Application.DoEvents()
            Assert.Equal("", Box.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ShowAll_ListsEveryMessageAgain()
        ' The debug message is kept only while DebugLogON is on; Finally switches it off again for
        ' later tests.
        QuateVan.DebugLogON = True
        Try
            Call QuateVan.MessageAdd("debug", "Test.All", , QuateVan.MsgTypes.IsDebugMessage)
        Finally
            QuateVan.DebugLogON = False
        End Try
        Dim m As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("kritisch", "Test.All")
        Using frm As New F_MessagesMain
            ' The critical minimum starts the list with just m; CMD_ShowAll must then list the
            ' whole collection again, regardless of start ID and type.
            Call QuateVan.MessagesShow(m.ID - 1, QuateVan.MsgTypes.IsError_Critical, frm)
            Dim TS As ToolStrip = CType(frm.Controls.Find("TSMain", True)(0), ToolStrip)
            TS.Items("CMD_ShowAll").PerformClick()
            Dim Rows As ListView.ListViewItemCollection = List(frm).Items
            Assert.Equal(QuateVan.MessageColl.Count, Rows.Count)
            Assert.Equal("1", Rows(0).Text)
            ' "kritisch" was added after "debug", so the debug message is the second-to-last row.
            Assert.Equal("debug", Rows(Rows.Count - 2).SubItems(2).Text)
        End Using
    End Sub

    <Fact>
    Public Sub StatusBarAndLastColumn()
        Using frm As New F_MessagesMain
            frm.Show()
            Dim Panels As StatusBar.StatusBarPanelCollection = CType(frm.Controls.Find("STB_Main", True)(0), StatusBar).Panels
            Assert.Equal("TORTERIOTools", Panels(0).Text)
            Assert.Equal("Vers.: 1.00.0000", Panels(1).Text)
            Assert.Contains("TORTERIO", Panels(3).Text)
            Dim Lst As ListView = List(frm)
            ' The last column takes the remaining width minus one pixel, and this is recomputed
            ' when column 1 is resized.
            Assert.Equal(Lst.Width - Lst.Columns(0).Width - Lst.Columns(1).Width - 1, Lst.Columns(2).Width)
            Lst.Columns(1).Width = 200
            Assert.Equal(Lst.Width - Lst.Columns(0).Width - 200 - 1, Lst.Columns(2).Width)
        End Using
    End Sub

End Class
