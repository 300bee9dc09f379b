Imports System.IO

''' <summary>
''' Checks the form's visible side and its logging as set by config.txt: with ShowUI the window
''' shows and echoes mailslot traffic in four text boxes, hidden it stays transparent and leaves
''' them empty, and with Diagnostic each read, write and exception goes to DiagDorvaLia64.txt in the
''' working directory. It also clicks the form's buttons on the form's own thread through the
''' driver, runs the program as a separate mono process to see an unhandled exception logged, and
''' shortens the inactivity limit to see the program end itself.
''' </summary>
Public Class WindowTests

    ''' <summary>
    ''' These tokens are written as the whole content of config.txt.
    ''' </summary>
    Private Const ShowUI As String = "<RDO64ShowUI=Y>"
    Private Const Diagnostic As String = "<RDO64Diagnostic=Y>"

    <Fact>
    Public Sub ShownWindowShowsTheTrafficInItsFourBoxes()
        Using driver = FrontEndDriver.LoggedOn(ShowUI)
            File.WriteAllText(Path.Combine(driver.Inbox, "A1.msg"), "Subject: One")
            Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
            ' SAVEITEMS takes a folder and a timestamp joined by Chr(0), answers SAVEITEMSSTART on
            ' the command slot and then talks on the data slots.
            Assert.Equal("SAVEITEMSSTART|", driver.Command("SAVEITEMS:" & driver.Folder & Chr(0) & "2000-01-01T00:00:00"))
            ' Each data request waits for the driver's answer on the inbound data slot before the
            ' next is sent; after the CURRENT answer the program sends SAVEITEMSEND.
            Assert.StartsWith("SEEK|", driver.DataRequest())
            driver.Answer("1|")
            Assert.StartsWith("TESTUPDTEMPOLBACKUP|", driver.DataRequest())
            driver.Answer("CURRENT|")
            Assert.Equal("SAVEITEMSEND|", driver.DataRequest())

            ' A shown window is fully opaque, has a taskbar button and carries the 64-bit title.
            Assert.Equal(1.0, driver.Form.Opacity)
            Assert.True(driver.Form.ShowInTaskbar)
            Assert.Equal("DorvaLia - 64 Bit", driver.Form.Text)
            ' A text box drops what follows a Chr(0) in each message.
            Assert.Equal("LOGINTOOUTLOOK" & vbCrLf & "SETFOLDER:Inbox" & vbCrLf & "SAVEITEMS:" & driver.Folder, driver.ControlText("txtInboundCommand"))
            ' The inbound data box holds the two answers, each on its own line.
            Assert.Equal("1|" & vbCrLf & "CURRENT|" & vbCrLf, driver.ControlText("txtInboundData"))
            Assert.Equal("READY" & vbCrLf & "1|" & vbCrLf & "1|" & vbCrLf & "SAVEITEMSSTART|" & vbCrLf, driver.ControlText("txtOutboundCommand"))
            ' The outbound data box runs the three requests together with a single line break at
            ' the end, unlike the other boxes.
            Assert.Equal("SEEK|TESTUPDTEMPOLBACKUP|SAVEITEMSEND|" & vbCrLf, driver.ControlText("txtOutboundData"))
        End Using
    End Sub

    <Fact>
    Public Sub HiddenWindowLeavesItsBoxesAlone()
        Using driver As New FrontEndDriver("<RDO64ShowUI=N>")
            Assert.Equal("1|", driver.Command("SETCBASENAME:Backup"))
            ' The hidden window still exists and answers, with opacity 0 and no taskbar entry.
            Assert.Equal(0.0, driver.Form.Opacity)
            Assert.False(driver.Form.ShowInTaskbar)
            ' The boxes stay empty even though a command went through.
            Assert.Equal("", driver.ControlText("txtInboundCommand"))
            Assert.Equal("", driver.ControlText("txtOutboundCommand"))
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticsLogHoldsTheTrafficAndExceptions()
        Using driver As New FrontEndDriver(Diagnostic)
            Assert.Equal("1|", driver.Command("SETCBASENAME:Backup"))
            ' Without a session SETROOTFOLDER fails with a null reference, which the log below
            ' records under Exception, Source and Stack Trace headings.
            Assert.Equal("0|", driver.Command("SETROOTFOLDER:1"))
            Dim log As String = File.ReadAllText(Path.Combine(driver.Folder, "DiagDorvaLia64.txt"))
            Assert.Contains(" Logging Enabled ", log)
            ' Each traffic entry names the slot, the direction and the quoted message.
            Assert.Contains(String.Format(" {0} - Write ""READY"" ", Constants.MAILSLOT_OUTBOUND_COMMANDS), log)
            Assert.Contains(String.Format(" {0} - Read ""SETCBASENAME:Backup"" ", Constants.MAILSLOT_INBOUND_COMMANDS), log)
            Assert.Contains("Exception:" & vbCrLf & "Object reference not set to an instance of an object" & vbCrLf & "Source:" & vbCrLf & "DorvaLia" & vbCrLf & "Stack Trace:", log)
        End Using
        Using driver As New FrontEndDriver()
            Assert.Equal("1|", driver.Command("SETCBASENAME:Backup"))
            ' A second program in a fresh folder without the Diagnostic token writes no log.
            Assert.False(File.Exists(Path.Combine(driver.Folder, "DiagDorvaLia64.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub UnhandledExceptionIsLoggedThroughMyApplication()
        ' Without the Win32 stand-in the form cannot open its mailslots, and the exception leaves
        ' My.Application's Run.
        Dim folder As String = FrontEndDriver.NewFolder()
        ' The config is written by hand because no driver prepares this folder.
        File.WriteAllText(Path.Combine(folder, "config.txt"), Diagnostic)
        ' Runs the program's own assembly as a separate mono process, so My.Application's start-up
        ' runs instead of the driver's Application.Run.
        Dim start As New ProcessStartInfo("mono", """" & GetType(UI.FrmDorvaLia).Assembly.Location & """") With {
            .UseShellExecute = False, .WorkingDirectory = folder, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.EnvironmentVariables.Remove("LD_PRELOAD")
        Using program As Process = Process.Start(start)
            ' Reading standard error to its end before waiting keeps a full pipe from blocking the
            ' child.
            program.StandardError.ReadToEnd()
            Assert.True(program.WaitForExit(60000))
        End Using
        Dim log As String = File.ReadAllText(Path.Combine(folder, "DiagDorvaLia64.txt"))
        ' The log must name both the failing call and the My.Application frame the exception
        ' passed through.
        Assert.Contains("CreateMailslot", log)
        Assert.Contains("DorvaLia.My.MyApplication.OnCreateMainForm", log)
    End Sub

    <Fact>
    Public Sub ButtonsLogOnCountTheInboxAndLogOff()
        Using driver As New FrontEndDriver(ShowUI)
            driver.Click("btnInboxCount")
            ' Before any log-on the count button shows the null-reference message in lblMessage
            ' instead of throwing.
            Assert.Equal("Object reference not set to an instance of an object", driver.ControlText("lblMessage"))

            ' RDO_PROFILE points below config.txt, which is a file, so no profile folder can exist
            ' there and log-on fails; Finally clears it so later clicks and tests use the default.
            Environment.SetEnvironmentVariable("RDO_PROFILE", Path.Combine(driver.Folder, "config.txt", "profile"))
            Try
                driver.Click("btnLoginToOutlook")
            Finally
                Environment.SetEnvironmentVariable("RDO_PROFILE", Nothing)
            End Try
            Assert.Equal("Could not login to outlook", driver.ControlText("lblMessage"))

            driver.Click("btnLoginToOutlook")
            ' Without the variable the log-on succeeds and the label shows the version.
            Assert.Equal("Outlook Version: 16.0", driver.ControlText("lblMessage"))
            File.WriteAllText(Path.Combine(driver.Inbox, "A1.msg"), "Subject: One")
            driver.Click("btnInboxCount")
            Assert.Equal("1 items in Inbox", driver.ControlText("lblMessage"))

            driver.Click("btn_Logout")
            driver.Click("btnInboxCount")
            ' After logout the count no longer reports the item; only the difference is asserted.
            Assert.NotEqual("1 items in Inbox", driver.ControlText("lblMessage"))

            driver.Click("btnLoginOnly")
            driver.Click("btnInboxCount")
            ' The log-on-only button logs on again after the logout, and the count comes back.
            Assert.Equal("1 items in Inbox", driver.ControlText("lblMessage"))
        End Using
    End Sub

    <Fact>
    Public Sub InactivityEndsTheProgram()
        ' SETTING_INACTIVE_TIME_OUT is shared state, so it is set before the driver is built and
        ' put back to 600 in Finally, keeping the long limit for later tests on the same program
        ' thread.
        Constants.SETTING_INACTIVE_TIME_OUT = 1
        Try
            Using driver As New FrontEndDriver(Diagnostic)
                ' With a one-second limit and no commands the program ends itself within 15
                ' seconds and logs the reason.
                Assert.True(driver.Ended(15))
                Assert.Contains("Closing RDO64 due to no activity for 1 seconds.", File.ReadAllText(Path.Combine(driver.Folder, "DiagDorvaLia64.txt")))
            End Using
        Finally
            Constants.SETTING_INACTIVE_TIME_OUT = 600
        End Try
    End Sub

End Class
