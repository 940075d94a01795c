Imports TORTERIO.TORTERIOTools

' Beispiel: tut den Teil eines Aufrufers, nicht mehr.
Module Program

    <STAThread()>
    Sub Main()
        ' LastErrID is taken before this run adds any message, so every Print below reports
        ' whether a critical message has appeared since the program started.
        Dim LastErrID As Long = QuateVan.MessagesLastID()

        Call Print(QuateVan.MessageAdd("Programm gestartet", "Example.Main", , QuateVan.MsgTypes.IsMessage), LastErrID)
        Call Print(QuateVan.MessageAdd("Datei fehlt, Standardwerte genommen", "Example.Main", , QuateVan.MsgTypes.IsError_NonCritical), LastErrID)
        Try
            Dim Zahl As Integer = 0
            Zahl = 1 \ Zahl
        Catch ex As Exception
            ' No type is passed here; the tests treat a message without a type as critical, so
            ' this Print is the first to show MessagesErrOccured as True.
            Call Print(QuateVan.MessageAdd("Berechnung fehlgeschlagen", "Example.Main", ex), LastErrID)
        End Try
        ' DebugLogON has to be switched on before the debug message is added; otherwise MessageAdd
        ' returns Nothing, and Print would then read MessageLong from Nothing.
        QuateVan.DebugLogON = True
        Call Print(QuateVan.MessageAdd("Debug: Zwischenstand", "Example.Main", , QuateVan.MsgTypes.IsDebugMessage), LastErrID)

        ' Start ID 0 lists every message. Because no form is passed, the tests show that this call
        ' opens its own window and returns only after that window is closed.
        Call QuateVan.MessagesShow(0, QuateVan.MsgTypes.IsMessage)
    End Sub

    Private Sub Print(ByVal Msg As QuateVan.TORTERIOMessage, ByVal LastErrID As Long)
        Console.WriteLine(Msg.MessageLong)
        Console.WriteLine("MessagesErrOccured: " & QuateVan.MessagesErrOccured(LastErrID))
        Console.WriteLine()
    End Sub

End Module
