Imports System.Text.RegularExpressions

Public Class QuateVanTests

    <Fact>
    Public Sub MessageAdd_GivesNextIdStampAndKey()
        Dim m1 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("eins", "Test.Add", , QuateVan.MsgTypes.IsMessage)
        Dim m2 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("zwei", "Test.Add", , QuateVan.MsgTypes.IsMessage)
        ' IDs are consecutive. DateTime is twelve digits, and User is the login name, then "@",
        ' then text containing a dot.
        Assert.Equal(m1.ID + 1, m2.ID)
        Assert.Matches("^\d{12}$", m2.DateTime)
        Assert.Matches("^" & Regex.Escape(Environment.UserName) & "@.+\..*$", m2.User)
        ' Looking up MessageColl by Key returns the same object that MessageAdd returned.
        Assert.Same(m2, QuateVan.MessageColl(m2.Key))
    End Sub

    <Fact>
    Public Sub DebugMessages_OnlyWithDebugLogON()
        Dim m0 As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("davor", "Test.Debug", , QuateVan.MsgTypes.IsMessage)
        ' With DebugLogON off, both the debug type and the unknown type give Nothing.
        Assert.Null(QuateVan.MessageAdd("debug aus", "Test.Debug", , QuateVan.MsgTypes.IsDebugMessage))
        Assert.Null(QuateVan.MessageAdd("unknown aus", "Test.Debug", , QuateVan.MsgTypes.unknown))
        QuateVan.DebugLogON = True
        Try
            ' Ein verworfener Eintrag verbraucht keine ID.
            Assert.Equal(m0.ID + 1, QuateVan.MessageAdd("debug an", "Test.Debug", , QuateVan.MsgTypes.IsDebugMessage).ID)
        Finally
            QuateVan.DebugLogON = False
        End Try
    End Sub

    <Fact>
    Public Sub MessageAdd_Exception_KeepsDetailsAndStack()
        Dim m As QuateVan.TORTERIOMessage = Nothing
        Try
            Throw New InvalidOperationException("kaputt")
        Catch ex As Exception
            m = QuateVan.MessageAdd("exception", "Test.Ex", ex)
        End Try
        ' An exception with text adds a block: "ErrNr:", a number, the source, a value in
        ' parentheses, a line break and the message text. The stack trace follows, which is why
        ' the test method's name appears.
        Assert.Contains("ErrNr: 1023    TORTERIOTools.Tests (-1)" & vbNewLine & "kaputt", m.MessageLong)
        Assert.Contains("MessageAdd_Exception_KeepsDetailsAndStack", m.MessageLong)

        ' Eine Exception ohne Text gibt keinen Fehlerblock.
        Assert.DoesNotContain("ErrNr", QuateVan.MessageAdd("leer", "Test.Ex", New Exception("")).MessageLong)
    End Sub

    <Fact>
    Public Sub MessageAdd_ErrObject_KeepsErrDetails()
        Dim m As QuateVan.TORTERIOMessage
        On Error Resume Next
        ' On Error Resume Next leaves Err filled after Raise, and the ErrObject is passed in place
        ' of an exception.
        Err.Raise(513, "ExSrc", "raised on purpose")
        m = QuateVan.MessageAdd("err object", "Test.Err", Err, QuateVan.MsgTypes.IsError_NonCritical)
        On Error GoTo 0
        Assert.Contains("ErrNr: 513    ExSrc (0)" & vbNewLine & "raised on purpose", m.MessageLong)
    End Sub

    <Fact>
    Public Sub MessagesLastID_AndErrOccured()
        Dim LastErrID As Long = QuateVan.MessagesLastID()
        Dim nc As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("nicht kritisch", "Test.Last", , QuateVan.MsgTypes.IsError_NonCritical)
        ' A non-critical message does not count as an error occurring.
        Assert.False(QuateVan.MessagesErrOccured(LastErrID))
        Assert.Equal(CLng(nc.ID), QuateVan.MessagesLastID(QuateVan.MsgTypes.IsError_NonCritical))

        Dim cr As QuateVan.TORTERIOMessage = QuateVan.MessageAdd("kritisch", "Test.Last")
        Call QuateVan.MessageAdd("danach", "Test.Last", , QuateVan.MsgTypes.IsMessage)
        Assert.True(QuateVan.MessagesErrOccured(LastErrID))
        ' MessagesErrOccured looks only at messages after the given ID, so a critical message with
        ' exactly that ID does not count.
        Assert.False(QuateVan.MessagesErrOccured(cr.ID))
        Assert.Equal(CLng(cr.ID), QuateVan.MessagesLastID())
        ' The type acts as a minimum: asking for non-critical or worse still returns the later
        ' critical ID, while the plain message "danach" is ignored.
        Assert.Equal(CLng(cr.ID), QuateVan.MessagesLastID(QuateVan.MsgTypes.IsError_NonCritical))
    End Sub

End Class
