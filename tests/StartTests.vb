''' <summary>
''' Checks what the program does before any session exists: its ready greeting, refusing an unknown
''' command, acknowledging the two settings and ending on the stop command.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartSendsReady()
        Using driver As New FrontEndDriver()
            Assert.Equal("READY", driver.FirstMessage)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandIsRefused()
        Using driver As New FrontEndDriver()
            Assert.Equal("0|", driver.Command("HELLO"))
        End Using
    End Sub

    <Fact>
    Public Sub ExclusionStringAndBaseNameAreAcknowledged()
        Using driver As New FrontEndDriver()
            Assert.Equal("1|", driver.Command("SETEXCLSTR:Deleted Items,"))
            Assert.Equal("1|", driver.Command("SETCBASENAME:Backup"))
        End Using
    End Sub

    <Fact>
    Public Sub StopOutlookAcknowledgesAndEndsTheProgram()
        Using driver As New FrontEndDriver()
            Assert.Equal("1|", driver.Command("STOPOUTLOOK"))
            Assert.True(driver.Ended())
            ' Once the program has ended nothing reads the command slot, so Reply with a
            ' one-second wait returns Nothing.
            driver.Send("SETCBASENAME:Backup")
            Assert.Null(driver.Reply(1))
        End Using
    End Sub

End Class
