Imports System.IO

Public Class ExportTests

    ''' <summary>
    ''' Chr(0) separates the fields of commands and data records, and each record also ends with
    ''' one, so Split gives an empty last element.
    ''' </summary>
    Private Shared ReadOnly Z As Char = Chr(0)

    ''' <summary>
    ''' A logged-on driver whose current folder, the Inbox, holds a sent message, an unsent one
    ''' without a sender, a contact and a message last changed before the backup time.
    ''' </summary>
    Private Shared Function WithItems() As FrontEndDriver
        Dim driver = FrontEndDriver.LoggedOn()
        AddItem(driver, "A1", #3/1/2026 10:00:00 AM#, "Subject: Quarterly report", "SenderName: Ann Lee",
                "SenderEmailAddress: ann@example.com", "To: Bob Smith", "SentOn: 2026-11-02T09:30:00", "Attachments: report.pdf")
        ' A2 has no MessageClass, sender or SentOn line, so the stub reads it as IPM.Note with
        ' Sender Nothing and SentOn 4501-01-01.
        AddItem(driver, "A2", #3/2/2026 11:00:00 AM#, "Subject: Lunch")
        AddItem(driver, "C1", #3/3/2026 12:00:00 PM#, "MessageClass: IPM.Contact", "Subject: Dora Diaz",
                "BusinessTelephoneNumber: 555-0100", "MobileTelephoneNumber: 555-0199")
        AddItem(driver, "OLD", #1/1/2020#, "Subject: Old")
        ' 1| confirms the folder change, so every later command in these tests works on the Inbox.
        Assert.Equal("1|", driver.Command("SETFOLDER:Inbox"))
        Return driver
    End Function

    Private Shared Sub AddItem(ByVal driver As FrontEndDriver, ByVal entryID As String, ByVal modified As Date, ByVal ParamArray lines As String())
        ' The file name without .msg becomes the EntryID. The write time set next is what the stub
        ' reports as LastModificationTime, which records carry in field 10 and the catalog stores.
        Dim file As String = Path.Combine(driver.Inbox, entryID & ".msg")
        IO.File.WriteAllLines(file, lines)
        IO.File.SetLastWriteTime(file, modified)
    End Sub

    ''' <summary>
    ''' Runs SAVEITEMS, answering the data slot as the backup catalog (EntryID to modification
    ''' time) does, and returns the data requests.
    ''' </summary>
    Private Shared Function SaveItems(ByVal driver As FrontEndDriver, ByVal dest As String, ByVal catalog As Dictionary(Of String, String)) As List(Of String)
        ' Sends the destination and the backup time joined by Chr(0). The reply comes on the
        ' command slot, and the per-item requests then come on the data slot.
        Assert.Equal("SAVEITEMSSTART|", driver.Command("SAVEITEMS:" & dest & Z & "2021-01-01T00:00:00"))
        Dim requests As New List(Of String)
        Dim request As String = driver.DataRequest()
        ' A request of Nothing also ends the loop, and the assertion after it then fails, so an
        ' export that stops sending fails the test instead of looping.
        While request IsNot Nothing AndAlso request <> "SAVEITEMSEND|"
            requests.Add(request)
            Dim fields As String() = request.Split(Z)
            If request.StartsWith("SEEK|") Then
                driver.Answer(If(catalog.ContainsKey(fields(1)), "1|", "0|"))
            ElseIf request.StartsWith("TESTUPDTEMPOLBACKUP|") Then
                ' The lookup has no fallback. It relies on TESTUPDTEMPOLBACKUP coming only for an
                ' item whose SEEK was answered 1|, since an empty catalog answers every SEEK with
                ' 0|.
                driver.Answer(If(catalog(fields(1)) = fields(10), "CURRENT|", "EXTRACTITEM|"))
            ElseIf request.StartsWith("ITEMEXTRACTED-YES|") Then
                catalog(fields(1)) = fields(10)
                driver.Answer("1|")
            Else
                ' ITEMEXTRACTED-NO and any other request get 0|.
                driver.Answer("0|")
            End If
            request = driver.DataRequest()
        End While
        Assert.Equal("SAVEITEMSEND|", request)
        Return requests
    End Function

    Private Shared Function Extracted(ByVal requests As List(Of String)) As String()
        Return requests.Where(Function(r) r.StartsWith("ITEMEXTRACTED-")).ToArray()
    End Function

    <Fact>
    Public Sub SaveItemsExtractsTheItemsChangedSinceTheBackupTime()
        Using driver = WithItems()
            Dim dest As String = Directory.CreateDirectory(Path.Combine(driver.Folder, "backup")).FullName
            Dim requests = SaveItems(driver, dest, New Dictionary(Of String, String))

            ' OLD, written in 2020, falls before the backup time 2021-01-01 and gets no file,
            ' which leaves three.
            Assert.Equal({"A1.msg", "A2.msg", "C1.msg"}, Directory.GetFiles(dest).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n))
            Assert.Equal(File.ReadAllLines(Path.Combine(driver.Inbox, "A1.msg")), File.ReadAllLines(Path.Combine(dest, "A1.msg")))
            Dim records = Extracted(requests)
            Assert.Equal(3, records.Length)
            ' A1's fields in order: EntryID, item type 0, message class, folder path, subject,
            ' sender name and address, To, SentOn, the file's write time, a flag, then the
            ' trailing separator.
            Assert.Equal("ITEMEXTRACTED-YES|" & Z & "A1" & Z & "0" & Z & "IPM.Note" & Z & "\\Personal Folders\Inbox" & Z & "Quarterly report" & Z &
                         "Ann Lee" & Z & "ann@example.com" & Z & "Bob Smith" & Z & "2026-11-02T09:30:00" & Z & "2026-03-01T10:00:00" & Z & ".T." & Z, records(0))
            ' An unsent item's send time is its modification time.
            Assert.Equal("2026-03-02T11:00:00", records(1).Split(Z)(9))
            Dim contact As String() = records(2).Split(Z)
            Assert.Equal({"C1", "2", "IPM.Contact"}, contact.Skip(1).Take(3))
            ' For a contact, field 5 holds the labelled phone numbers instead of the subject Dora
            ' Diaz. Field 9, with no SentOn, falls back to the modification time as it does for
            ' A2.
            Assert.Equal("Business: 555-0100 Mobile: 555-0199", contact(5))
            Assert.Equal("2026-03-03T12:00:00", contact(9))
        End Using
    End Sub

    <Fact>
    Public Sub SaveItemsAgainExtractsOnlyChangedItems()
        Using driver = WithItems()
            Dim dest As String = Directory.CreateDirectory(Path.Combine(driver.Folder, "backup")).FullName
            Dim catalog As New Dictionary(Of String, String)
            SaveItems(driver, dest, catalog)
            ' The first run fills the catalog with A1, A2 and C1. On the second run each SEEK gets
            ' 1| and each field 10 equals the stored time, so the answers are CURRENT| and nothing
            ' is extracted.
            Assert.Empty(Extracted(SaveItems(driver, dest, catalog)))

            ' A2's field 10 becomes 2026-04-01T00:00:00, which no longer matches the catalog, so
            ' only A2 gets EXTRACTITEM|. Its ITEMEXTRACTED-YES record then updates the catalog
            ' entry.
            File.SetLastWriteTime(Path.Combine(driver.Inbox, "A2.msg"), #4/1/2026#)
            Dim requests = SaveItems(driver, dest, catalog)
            ' Three, not four, because OLD is never checked against the catalog.
            Assert.Equal(3, requests.Where(Function(r) r.StartsWith("TESTUPDTEMPOLBACKUP|")).Count())
            Assert.Equal({"A2"}, Extracted(requests).Select(Function(r) r.Split(Z)(1)))
            Assert.Equal("2026-04-01T00:00:00", catalog("A2"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveItemsIntoAMissingFolderReportsEachItemNotExtracted()
        Using driver = WithItems()
            ' The destination is never created, so each of the three items is reported with
            ' ITEMEXTRACTED-NO, which SaveItems answers with 0|.
            Dim records = Extracted(SaveItems(driver, Path.Combine(driver.Folder, "missing"), New Dictionary(Of String, String)))
            Assert.Equal(3, records.Length)
            Assert.All(records, Sub(r) Assert.StartsWith("ITEMEXTRACTED-NO|" & Z, r))
        End Using
    End Sub

    <Fact>
    Public Sub QRetrySavesAnItemThatIsThere()
        Using driver = WithItems()
            ' QRETRY takes a folder and an EntryID joined by Chr(0). C1 is in the current folder,
            ' the Inbox, and is written to driver.Folder as C1.msg, while C9 is not and gets 0|.
            Assert.Equal("1|", driver.Command("QRETRY:" & driver.Folder & Z & "C1"))
            Assert.True(File.Exists(Path.Combine(driver.Folder, "C1.msg")))
            Assert.Equal("0|", driver.Command("QRETRY:" & driver.Folder & Z & "C9"))
        End Using
    End Sub

End Class
