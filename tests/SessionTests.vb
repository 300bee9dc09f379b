Imports System.IO

''' <summary>
''' Checks the session commands the program answers on its command mailslot: starting, logging on
''' and off, choosing stores and folders, adding folders, items and stores, and walking subfolders.
''' Each test builds a FrontEndDriver in a fresh working folder, sends command strings and compares
''' the one reply, where "1|" marks success and "0|" refusal, with any value after the bar. Tests
''' that need a session start from LoggedOn, which has already asserted the log-on reply. Test data
''' is set up by writing files straight into the store folders under the driver's folder, where the
''' program finds them.
''' </summary>
Public Class SessionTests

    <Fact>
    Public Sub StartOutlookThenLoginOnlyLogsOn()
        ' Two-step log-on: the start command makes the session and the log-on-only command then
        ' logs it on.
        Using driver As New FrontEndDriver()
            Assert.Equal("1|", driver.Command("STARTOUTLOOK"))
            Assert.Equal("1|", driver.Command("LOGINONLY"))
            ' After these two steps the profile folder in the working directory holds stores.txt.
            Assert.True(File.Exists(Path.Combine(driver.Folder, "profile", "stores.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub LoginOnlyWithoutSessionFails()
        Using driver As New FrontEndDriver()
            ' With no start command first there is no session to log on, so the log-on-only
            ' command answers "0|".
            Assert.Equal("0|", driver.Command("LOGINONLY"))
        End Using
    End Sub

    <Fact>
    Public Sub LoginToOutlookMakesAndLogsOnTheSession()
        Using driver = FrontEndDriver.LoggedOn()
            ' A fresh profile holds one store, so Stores.Count answers 1.
            Assert.Equal("1|1", driver.Command("GETVALUE:Stores.Count"))
        End Using
    End Sub

    <Fact>
    Public Sub LogoffOutlookAcknowledgesAndEndsTheProgram()
        Using driver = FrontEndDriver.LoggedOn()
            ' The log-off is acknowledged before the program ends; Ended waits on the event the
            ' driver sets when Application.Run returns, so Dispose then sends no stop command.
            Assert.Equal("1|", driver.Command("LOGOFFOUTLOOK"))
            Assert.True(driver.Ended())
        End Using
    End Sub

    <Fact>
    Public Sub GetValueAnswersEachQuery()
        Using driver = FrontEndDriver.LoggedOn()
            ' The message file is written before the queries, so Folder.Items.Count below answers
            ' 1.
            File.WriteAllText(Path.Combine(driver.Inbox, "A1.msg"), "Subject: One")
            Assert.Equal("1|", driver.Command("SETROOTFOLDER:1"))
            Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
            ' An argument after a bar picks an index: store 1 here, default folder 6 on the query
            ' below.
            Assert.Equal("1|2", driver.Command("GETVALUE:Stores.StoreKind|1"))
            ' The store's PstPath is its folder on disk under profile in the working directory.
            Assert.Equal("1|" & Path.Combine(driver.Folder, "profile", "Personal Folders"), driver.Command("GETVALUE:Stores.PstPath|1"))
            Assert.Equal("1|Inbox", driver.Command("GETVALUE:DefaultFolder.Name|6"))
            Assert.Equal("1|\\Personal Folders", driver.Command("GETVALUE:RootFolder.FolderPath"))
            ' The EntryID is compared as a fixed hex string, so any change in how entry IDs are
            ' encoded breaks this line.
            Assert.Equal("1|5C5C506572736F6E616C20466F6C64657273", driver.Command("GETVALUE:RootFolder.EntryID"))
            Assert.Equal("1|1", driver.Command("GETVALUE:Folder.Items.Count"))
            Assert.Equal("1|16.0", driver.Command("GETVALUE:OutlookVersion"))
            ' A query the program does not answer in this form gets "0|" rather than a value.
            Assert.Equal("0|", driver.Command("GETVALUE:Stores.Name"))
        End Using
    End Sub

    <Fact>
    Public Sub SetRootFolderTakesAStoreThatIsThere()
        Using driver = FrontEndDriver.LoggedOn()
            Assert.Equal("1|", driver.Command("SETROOTFOLDER:1"))
            ' Only one store exists after log-on, so index 2 is out of range and refused.
            Assert.Equal("0|", driver.Command("SETROOTFOLDER:2"))
            ' A command whose handler throws, here on a malformed number, is answered too.
            Assert.Equal("0|", driver.Command("SETROOTFOLDER:first"))
        End Using
    End Sub

    <Fact>
    Public Sub SetFolderTakesAFolderThatIsThere()
        Using driver = FrontEndDriver.LoggedOn()
            ' SETFOLDER takes a full path that starts at the store root, while SETDEFAULTFOLDER
            ' takes a plain folder name.
            Assert.Equal("1|", driver.Command("SETFOLDER:\\Personal Folders\Inbox"))
            Assert.Equal("1|", driver.Command("SETDEFAULTFOLDER:Sent Items"))
            ' A path naming a folder or store that is not there answers "0|".
            Assert.Equal("0|", driver.Command("SETFOLDER:\\Personal Folders\Outbox"))
            Assert.Equal("0|", driver.Command("SETDEFAULTFOLDER:\\Archive\Inbox"))
        End Using
    End Sub

    <Fact>
    Public Sub AddFolderAddsASubfolderOnce()
        Using driver = FrontEndDriver.LoggedOn()
            Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
            Assert.Equal("1|", driver.Command("ADDFOLDER:Archive"))
            ' The new folder is a real directory under Inbox on disk.
            Assert.True(Directory.Exists(Path.Combine(driver.Inbox, "Archive")))
            ' A second add with the same name is refused, so the command cannot be repeated
            ' blindly.
            Assert.Equal("0|", driver.Command("ADDFOLDER:Archive"))
        End Using
    End Sub

    <Fact>
    Public Sub AddFolderItemImportsASentItem()
        Using driver = FrontEndDriver.LoggedOn()
            Dim itemFile As String = Path.Combine(driver.Folder, "note.txt")
            ' The item file lies outside any store and holds header lines split by line feeds.
            File.WriteAllText(itemFile, "Subject: Imported" & vbLf & "SentOn: 2026-10-01T08:00:00" & vbLf)
            Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
            Assert.Equal("1|", driver.Command("ADDFOLDERITEM:" & itemFile))
            ' Single fails unless exactly one .msg file was saved into Inbox.
            Dim saved As String = Directory.GetFiles(driver.Inbox, "*.msg").Single()
            ' The saved file gets a 32-digit uppercase hex name, not the source file's name.
            Assert.Matches("^[0-9A-F]{32}\.msg$", Path.GetFileName(saved))
            ' The saved file starts with a "Sent: True" line ahead of the source's own lines.
            Assert.Equal({"Sent: True", "Subject: Imported", "SentOn: 2026-10-01T08:00:00"}, File.ReadAllLines(saved))
            ' An item path that does not exist is refused.
            Assert.Equal("0|", driver.Command("ADDFOLDERITEM:" & Path.Combine(driver.Folder, "missing.txt")))
        End Using
    End Sub

    ''' <summary>
    ''' Runs WALKSUBFOLDERS and returns its WSFCNT records.
    ''' </summary>
    Private Shared Function Walk(ByVal driver As FrontEndDriver) As List(Of String)
        ' The walk answers "WSF|" at once, then streams one reply per folder on the same slot
        ' until "WSFEND|".
        Assert.Equal("WSF|", driver.Command("WALKSUBFOLDERS:"))
        Dim records As New List(Of String)
        Dim message As String = driver.Reply()
        ' Reply returns Nothing after its ten-second wait, so a stalled walk ends this loop and
        ' fails the assert below instead of hanging.
        While message IsNot Nothing AndAlso message <> "WSFEND|"
            records.Add(message)
            message = driver.Reply()
        End While
        Assert.Equal("WSFEND|", message)
        Return records
    End Function

    <Fact>
    Public Sub WalkSubFoldersSendsEveryFolderUnderTheRoot()
        Using driver = FrontEndDriver.LoggedOn()
            File.WriteAllText(Path.Combine(driver.Inbox, "A1.msg"), "Subject: One")
            Assert.Equal("1|", driver.Command("SETROOTFOLDER:1"))
            Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
            Assert.Equal("1|", driver.Command("ADDFOLDER:Archive"))
            Assert.Equal("1|", driver.Command("SETCBASENAME:Backup"))
            ' Fields inside each walk record are separated by Chr(0).
            Dim z As Char = Chr(0)
            ' Without an exclusion string no folder is named in it.
            Assert.All(Walk(driver), Sub(r) Assert.Contains(z & ".T." & z, r))
            ' The exclusion list is comma-separated with a trailing comma; a named folder's record
            ' carries .F. where the others carry .T.
            Assert.Equal("1|", driver.Command("SETEXCLSTR:Inbox,Calendar,"))
            Dim records As List(Of String) = Walk(driver)
            ' Walk keeps only the records between the opening and closing replies, so neither
            ' counts here.
            Assert.Equal(10, records.Count)
            ' Each record glues the SETCBASENAME base name to the folder path; Inbox's last field
            ' is 1 where the others are 0, matching the one message file written into Inbox.
            Assert.Contains("WSFCNT|" & z & "Backup\\Personal Folders\Calendar" & z & "1" & z & "5C5C506572736F6E616C20466F6C646572735C43616C656E646172" & z & ".F." & z & "0" & z, records)
            Assert.Contains("WSFCNT|" & z & "Backup\\Personal Folders\Drafts" & z & "0" & z & "5C5C506572736F6E616C20466F6C646572735C447261667473" & z & ".T." & z & "0" & z, records)
            Assert.Contains("WSFCNT|" & z & "Backup\\Personal Folders\Inbox" & z & "0" & z & "5C5C506572736F6E616C20466F6C646572735C496E626F78" & z & ".F." & z & "1" & z, records)
            ' The added subfolder's record is matched by its prefix only.
            Assert.Contains(records, Function(r) r.StartsWith("WSFCNT|" & z & "Backup\\Personal Folders\Inbox\Archive" & z))
        End Using
    End Sub

    <Fact>
    Public Sub AddPstStoreAddsAStoreWithTheDefaultFoldersOnce()
        Using driver = FrontEndDriver.LoggedOn()
            ' A server mailbox beside the PST store.
            File.AppendAllText(Path.Combine(driver.Folder, "profile", "stores.txt"), "Mailbox - Ann|Mailbox|3" & vbLf)
            ' Adding the same store name twice answers "1|" both times but makes one store: the
            ' original, the appended mailbox and the new store give a count of 3.
            Assert.Equal("1|", driver.Command("ADDPSTSTORE:Archive 2026"))
            Assert.Equal("1|", driver.Command("ADDPSTSTORE:Archive 2026"))
            Assert.Equal("1|3", driver.Command("GETVALUE:Stores.Count"))
            ' The store's folder on disk drops the space from its display name.
            Dim store As String = Path.Combine(driver.Folder, "profile", "Archive2026")
            ' The new store gets eight default folders, compared in sorted order.
            Assert.Equal({"Calendar", "Contacts", "Drafts", "Inbox", "Journal", "Notes", "Sent Items", "Tasks"},
                         Directory.GetDirectories(store).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n))
            ' The added store is addressed by its display name, space included.
            Assert.Equal("1|", driver.Command("SETFOLDER:\\Archive 2026\Sent Items"))
        End Using
    End Sub

End Class
