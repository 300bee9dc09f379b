Imports Redemption
Imports DorvaLia.MailSlot
Imports DorvaLia.Utils
Imports System.Threading

Namespace UI
''' <summary>
''' Form that serves text commands arriving over mailslots by driving a Redemption RDO session. A
''' background thread reads the inbound command slot and dispatches each message by its prefix to a
''' method here. Replies go out on the outbound command slot. SaveItems also runs a request/reply
''' exchange over a second pair of data slots. An inactivity timer exits the application when
''' _lastActivityTime has not been refreshed within the configured timeout.
''' </summary>
Public Class FrmDorvaLia

    ''' <summary>
    ''' Read-mode slot polled by ThreadReadSlot. Each message read from it is handled as one whole
    ''' command.
    ''' </summary>
    Private _inboundCommandsMailSlot As Mailslot
    ''' <summary>
    ''' Write slot for acks and other replies, including WSF folder records and GETVALUE answers.
    ''' Its DataSent event mirrors sent text into txtOutboundCommand.
    ''' </summary>
    Private _outboundCommandAcksMailSlot As Mailslot
    ''' <summary>
    ''' Data slots are opened with the third constructor argument True, unlike the command slots.
    ''' Only SaveItems uses them, through SendDataMessage and ReadDataResponse.
    ''' </summary>
    Private _inboundDataMailSlot As Mailslot
    Private _outboundDataMailSlot As Mailslot
    ''' <summary>
    ''' Comma-separated folder names set by SETEXCLSTR. WalkSubFolders appends a comma to each
    ''' subfolder name before searching, so a name matches only when a comma follows it in this
    ''' string.
    ''' </summary>
    Private _exclusionString As String
    ''' <summary>
    ''' Prefix set by SETCBASENAME and prepended to every folder path that WalkSubFolders reports.
    ''' </summary>
    Private _baseName As String

    Private _diagnosticFileName As String
    ''' <summary>
    ''' Store root set by SETROOTFOLDER. It must be set before WALKSUBFOLDERS or a RootFolder.*
    ''' GETVALUE query, since both read it directly.
    ''' </summary>
    Private _rootFolder As RDOFolder2
    ''' <summary>
    ''' Current folder set by SETFOLDER or SETDEFAULTFOLDER. AddFolder, AddFolderItem, SaveItems,
    ''' QRetry and the Folder.Items.Count query all act on it.
    ''' </summary>
    Private _folder As RDOFolder2

    Private _slotRet As Object
    ''' <summary>
    ''' Created by CreateOutlookSession. It is set to Nothing by STOPOUTLOOK, by LOGOFFOUTLOOK and
    ''' by a failed LoginOnly, and later session commands then fail until a new one is created.
    ''' </summary>
    Private _outlookSession As Redemption.IRDOSession
    ''' <summary>
    ''' Paths of folders whose names appeared in the exclusion string, kept across walks. The array
    ''' always holds one spare slot past the filled entries, so _numInExclusionStringArray, not the
    ''' array length, is the number of real entries.
    ''' </summary>
    Private _exclusionStringArray() As String = New String(1) {}
    Private _numInExclusionStringArray As Integer = 0
    ''' <summary>
    ''' Refreshed on every command, every data reply and each folder, store or item step of the long
    ''' loops. inactivityTimer_Tick measures idle time from it.
    ''' </summary>
    Private _lastActivityTime As Date
    ''' <summary>
    ''' Follows UI visibility. While False, no traffic is written to the text boxes.
    ''' </summary>
    Private _logTrafficToTextBoxes As Boolean = True
    ''' <summary>
    ''' Loop flag for both ThreadReadSlot and ReadDataResponse. CleanUp clears it so both loops end.
    ''' </summary>
    Private _readEnabled As Boolean = False

    ''' <summary>
    ''' The order matters. Settings decide logging and visibility before any traffic is logged. The
    ''' slots are connected before the read thread polls them and before READY is sent. The activity
    ''' time is stamped so the timeout counts from startup.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Call Me.InitializeTitle()

        Call Me.InitializeSettings()
        Call Me.InitializeMailSlots()
        Call Me.InitializeCommandReadThread()
        inactivityTimer.Start()
        Call Me.UpdateActivityTime()

        ' READY tells the peer that the slots are open and commands may be sent.
        Call Me.SendMessage("READY")

    End Sub


    Private Sub InitializeTitle()

        Dim bitString As String = "64"

        Me.Text = String.Format("{0} - {1} Bit", Me.Text, bitString)

    End Sub

    ''' <summary>
    ''' The form starts hidden and is shown only when the config asks for it. A failure while
    ''' reading settings is logged and leaves the form hidden.
    ''' </summary>
    Private Sub InitializeSettings()
        Call Me.SetUIVisibility(False)

        Try
            Dim settings As Dictionary(Of String, String) = ConfigHelper.GetSettings()

            ' Each setting is enabled only when its key exists and its value equals CONFIG_TRUE
            ' exactly. A missing key keeps the default.
            If (settings.ContainsKey(Constants.CONFIG_RDO_64_DIAGNOSTICS) AndAlso settings(Constants.CONFIG_RDO_64_DIAGNOSTICS) = Constants.CONFIG_TRUE) Then
                Logger.Enabled = True
                Call Logger.WriteToDiagnosticFile("Logging Enabled")
            End If

            If (settings.ContainsKey(Constants.CONFIG_RDO_64_SHOW_UI) AndAlso settings(Constants.CONFIG_RDO_64_SHOW_UI) = Constants.CONFIG_TRUE) Then
                Call Me.SetUIVisibility(True)
            End If
        Catch ex As Exception
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

    End Sub

    Private Sub SetUIVisibility(ByVal visible As Boolean)
        ' Hiding by opacity, not by Visible, leaves the form shown, so its timer and event
        ' handlers keep running while it is invisible.
        Me.Opacity = IIf(visible, 1, 0)
        Me.ShowInTaskbar = visible
        Me._logTrafficToTextBoxes = visible
    End Sub

    Private Sub InitializeMailSlots()

        ' Commands and data use separate slot pairs. A SaveItems exchange waiting on the data slot
        ' therefore never consumes command traffic, and acks never land among data replies.
        _inboundCommandsMailSlot = New Mailslot(Constants.MAILSLOT_INBOUND_COMMANDS, Mailslot.MailSlotMode.Read, False)
        _inboundDataMailSlot = New Mailslot(Constants.MAILSLOT_INBOUND_DATA_IO, Mailslot.MailSlotMode.Read, True)
        _outboundCommandAcksMailSlot = New Mailslot(Constants.MAILSLOT_OUTBOUND_COMMANDS, Mailslot.MailSlotMode.Write, False)
        _outboundDataMailSlot = New Mailslot(Constants.MAILSLOT_OUTBOUND_DATA_IO, Mailslot.MailSlotMode.Write, True)

        ' The handlers only mirror sent messages into the text boxes when traffic logging is on.
        AddHandler _outboundCommandAcksMailSlot.DataSent, AddressOf HandleOutboundCommandSent
        AddHandler _outboundDataMailSlot.DataSent, AddressOf HandleOutboundDataSent

        _inboundCommandsMailSlot.Connect()
        _inboundDataMailSlot.Connect()
        _outboundCommandAcksMailSlot.Connect()
        _outboundDataMailSlot.Connect()

    End Sub

    Private Sub InitializeCommandReadThread()

        ' Commands are read off the UI thread, so the inactivity timer and the buttons stay
        ' responsive. Lowest priority combined with the 10 ms sleep keeps polling cheap.
        Dim readThread As New Thread(AddressOf ThreadReadSlot)
        readThread.Priority = ThreadPriority.Lowest
        _readEnabled = True

        readThread.Start()
    End Sub

    ''' <summary>
    ''' Commands run on this thread one at a time, so a long SaveItems or folder walk delays every
    ''' later command until it returns. An exception while reading is enabled is logged and answered
    ''' with a failure ack, so a peer waiting for a reply still gets one. After CleanUp, exceptions
    ''' are dropped silently.
    ''' </summary>
    Private Sub ThreadReadSlot()

        Dim dataReceived As String = Nothing

        While _readEnabled
            Try
                dataReceived = _inboundCommandsMailSlot.ReadSlot()

                If (Not String.IsNullOrEmpty(dataReceived)) Then

                    Logger.WriteToDiagnosticFile(String.Format("{0} - Read ""{1}""", _inboundCommandsMailSlot.SlotName, dataReceived))
                    HandleInboundCommandsReceived(dataReceived)

                End If

            Catch ex As Exception
                If (_readEnabled) Then
                    Call Logger.WriteToDiagnosticFile(ex)
                    Call SendAck(False)
                End If
            End Try

            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>
    ''' Branches test StartsWith in this order, so a command whose text begins with an earlier
    ''' constant goes to that branch. A new constant that is a prefix of an existing one must be
    ''' placed after it. Most commands reply with exactly one ack. SAVEITEMS, WALKSUBFOLDERS,
    ''' GETVALUE and QRETRY send their own replies instead, and unknown text gets a failure ack.
    ''' </summary>
    Private Sub HandleInboundCommandsReceived(ByVal receivedData As String)
        Dim success As Boolean

        If (Me._logTrafficToTextBoxes) Then
            Call UIHelper.SetTextBox(txtInboundCommand, receivedData + vbCrLf, True)
        End If

        Call Me.UpdateActivityTime()

        If Not String.IsNullOrEmpty(receivedData) Then
            If receivedData.StartsWith(Constants.COMMAND_STARTOUTLOOK) Then
                success = Me.StartOutlook()
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_LOGINONLY) Then
                success = Me.LoginOnly()
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_STOPOUTLOOK) Then
                ' The ack is sent before shutdown so the peer gets its reply while the slot is
                ' still in use. CleanUp then ends the read loop.
                Call SendAck(True)
                _outlookSession = Nothing
                Call Me.CleanUp()
                Application.Exit()
            ElseIf receivedData.StartsWith(Constants.COMMAND_LOGINOUTLOOK) Then
                success = Me.LoginToOutlook()
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_LOGOFFOUTLOOK) Then
                success = Me.LogOffOutlook()
                Call SendAck(success)
                _outlookSession = Nothing
                Me.CleanUp()
                Application.Exit()
            ElseIf receivedData.StartsWith(Constants.COMMAND_SETEXCLSTR) Then
                ' Everything after the prefix is stored verbatim, for example "Junk,Archive,".
                _exclusionString = receivedData.Substring(Constants.COMMAND_SETEXCLSTR.Length)
                Call SendAck(True)
            ElseIf receivedData.StartsWith(Constants.COMMAND_SETCBASENAME) Then
                _baseName = receivedData.Substring(Constants.COMMAND_SETCBASENAME.Length)
                Call SendAck(True)
            ElseIf receivedData.StartsWith(Constants.COMMAND_SETROOTFOLDER) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_SETROOTFOLDER.Length)
                ' Integer.Parse throws on non-numeric text. The exception reaches the catch in
                ' ThreadReadSlot, which logs it and sends a failure ack.
                Dim storeIndex As Integer = Integer.Parse(argument)
                success = SetRootFolder(storeIndex)
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_SETFOLDER) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_SETFOLDER.Length)
                success = SetFolder(argument)
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_SETDEFAULTFOLDER) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_SETDEFAULTFOLDER.Length)
                success = SetDefaultFolder(argument)
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_ADDFOLDER) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_ADDFOLDER.Length)
                success = AddFolder(argument)
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_ADDFOLDERITEM) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_ADDFOLDERITEM.Length)
                success = AddFolderItem(argument)
                Call SendAck(success)
            ElseIf receivedData.StartsWith(Constants.COMMAND_SAVEITEMS) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_SAVEITEMS.Length)
                ' The argument is two Chr(0)-separated fields: destination folder, then last
                ' backup time. RemoveEmptyEntries drops empty fields, so with fewer than two
                ' non-empty fields the index throws and the read loop sends a failure ack.
                Dim arguments() As String = argument.Split(New Char() {Chr(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim svrFolder As String = arguments(0)
                Dim cLastBackuptime As String = arguments(1)
                ' SAVEITEMSSTART goes on the command slot. All per-item traffic and the closing
                ' SAVEITEMSEND go on the data slot.
                Call Me.SendMessage("SAVEITEMSSTART|")
                Call SaveItems(svrFolder, cLastBackuptime)
            ElseIf receivedData.StartsWith(Constants.COMMAND_WALKSUBFOLDERS) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_WALKSUBFOLDERS.Length)
                ' No ack is sent here. InitWalkSubFolders frames its output with WSF| and WSFEND|.
                InitWalkSubFolders(argument)
            ElseIf receivedData.StartsWith(Constants.COMMAND_ADDPSTSTORE) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_ADDPSTSTORE.Length)
                Call AddPstStore(argument)
                ' The ack is always True. An exception from AddPstStore skips this line and
                ' reaches the read loop, which sends a failure ack instead.
                Call SendAck(True)
            ElseIf receivedData.StartsWith(Constants.COMMAND_GETVALUE) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_GETVALUE.Length)
                ' The reply already begins with the success or failure ack constant.
                Dim reply As String = GetValue(argument)
                Call SendMessage(reply)
            ElseIf receivedData.StartsWith(Constants.COMMAND_QRETRY) Then
                Dim argument As String = receivedData.Substring(Constants.COMMAND_QRETRY.Length)
                ' The argument uses the same two-field Chr(0) format, here folder and entry ID.
                ' QRetry sends its own ack.
                Dim arguments() As String = argument.Split(New Char() {Chr(0)}, StringSplitOptions.RemoveEmptyEntries)
                Dim svrFolder As String = arguments(0)
                Dim entryID As String = arguments(1)
                QRetry(svrFolder, entryID)
            Else
                Call SendAck(False)
            End If
        End If
    End Sub

    Private Sub HandleOutboundCommandSent(ByVal sender As Object, ByVal e As DataSentEventArgs)
        If (Me._logTrafficToTextBoxes) Then
            Call UIHelper.SetTextBox(txtOutboundCommand, e.SentData + vbCrLf, True)
        End If
    End Sub

    Private Sub HandleOutboundDataSent(ByVal sender As Object, ByVal e As DataSentEventArgs)
        If (Me._logTrafficToTextBoxes) Then
            Call UIHelper.SetTextBox(txtOutboundData, e.SentData + vbCrLf, True)
        End If
    End Sub

    Private Sub SendAck(ByVal commandOkay As Boolean)
        Me.SendMessage(IIf(commandOkay, Constants.COMMAND_ACK_SUCCESS, Constants.COMMAND_ACK_FAILURE))
    End Sub

    Private Sub SendMessage(ByVal message As String)
        _outboundCommandAcksMailSlot.SendData(message)
    End Sub

    Private Sub SendDataMessage(ByVal message As String)
        _outboundDataMailSlot.SendData(message)
    End Sub

    ''' <summary>
    ''' Only stops the polling loops. The slots and the session are left as they are.
    ''' </summary>
    Private Sub CleanUp()

        _readEnabled = False

    End Sub

    Private Function SetRootFolder(ByVal index As Integer) As Boolean
        Dim success As Boolean = True

        Try
            ' The index goes straight to Stores. A missing session or an out-of-range index
            ' throws, which is logged and returned as False.
            _rootFolder = _outlookSession.Stores(index).IPMRootFolder
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success

    End Function

    Private Function SetFolder(ByVal folder As String) As Boolean
        Dim success As Boolean = True

        Try
            _folder = _outlookSession.GetFolderFromPath(folder)
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Resolves the path with GetFolderFromPath and replaces _folder. Failure leaves the previous
    ''' folder in place.
    ''' </summary>
    Private Function SetDefaultFolder(ByVal folder As String) As Boolean
        Dim success As Boolean = True

        Try
            _folder = _outlookSession.GetFolderFromPath(folder)
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Creates a subfolder under the current folder. It returns False if _folder is unset or the
    ''' add throws.
    ''' </summary>
    Private Function AddFolder(ByVal folder As String) As Boolean
        Dim success As Boolean = True

        Try
            _folder.Folders.Add(folder)
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Creates a blank item with type 0 and marks it sent before importing the MSG file at itemName
    ''' and saving it. Any failure in those steps is logged and returned as False.
    ''' </summary>
    Private Function AddFolderItem(ByVal itemName As String) As Boolean
        Dim success As Boolean = True
        Dim objNewItem

        Try
            objNewItem = _folder.Items.Add(0)
            objNewItem.Sent = True
            objNewItem.Import(itemName, rdoSaveAsType.olMSG)
            objNewItem.Save()
            If objNewItem Is Nothing Then
                success = False
            End If
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' The query is "Name" or "Name|index", and the index is parsed only when there are exactly two
    ''' parts. For example, "Stores.StoreKind|2" yields ACK_SUCCESS followed by the kind of store 2.
    ''' An unknown name leaves the failure ack. An exception, such as no session or a bad index,
    ''' propagates to the read loop, which sends a failure ack.
    ''' </summary>
    Private Function GetValue(ByVal queryString As String) As String
        Dim returnValue As String = Constants.COMMAND_ACK_FAILURE
        Dim queryArray() As String
        Dim searchType As String
        Dim indexNumber As Integer
        Dim retString As String


        If Not String.IsNullOrEmpty(queryString) Then
            queryArray = queryString.Split("|"c)

            searchType = Nothing
            indexNumber = 0

            ' Split on a non-empty string always yields at least one element, so searchType is set
            ' here whenever the query is non-empty.
            If queryArray.Count > 0 Then
                searchType = queryArray(0)
            End If

            If queryArray.Count = 2 Then
                indexNumber = Integer.Parse(queryArray(1))
            End If

            retString = Constants.COMMAND_ACK_SUCCESS + "{0}"

            Select Case searchType
                Case "Stores.Count"
                    returnValue = String.Format(retString, _outlookSession.Stores.Count())
                Case "Stores.StoreKind"
                    returnValue = String.Format(retString, _outlookSession.Stores(indexNumber).StoreKind)
                Case "Stores.PstPath"
                    returnValue = String.Format(retString, _outlookSession.Stores(indexNumber).PSTPATH)
                Case "DefaultFolder.Name"
                    returnValue = String.Format(retString, _outlookSession.GetDefaultFolder(indexNumber).Name)
                Case "RootFolder.FolderPath"
                    returnValue = String.Format(retString, _rootFolder.FolderPath)
                Case "RootFolder.EntryID"
                    returnValue = String.Format(retString, _rootFolder.EntryID)
                Case "Folder.Items.Count"
                    returnValue = String.Format(retString, _folder.Items.Count())
                Case "OutlookVersion"
                    returnValue = String.Format(retString, _outlookSession.OutlookVersion())
            End Select
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Announces the walk with WSF|, sends one WSFCNT record per folder under _rootFolder, then
    ''' closes with WSFEND|. The folderArray built along the way is discarded once the walk ends.
    ''' </summary>
    Private Sub InitWalkSubFolders(ByVal path As String)
        Dim intNumFolders As Short
        Call Me.SendMessage("WSF|")
        Dim folderArray As DataModel.FolderInfo() = New DataModel.FolderInfo(1) {}
        intNumFolders = 0
        Me.WalkSubFolders(_rootFolder, folderArray, intNumFolders, path)
        Call Me.SendMessage("WSFEND|")
    End Sub

    Private Function CreateOutlookSession() As Boolean
        Dim success As Boolean = True

        Try
            ' Replace is case-sensitive, so the system path is upper-cased first. For example,
            ' C:\Windows\System32 becomes C:\WINDOWS\SYSTEM32 and then C:\WINDOWS\SysWOW64.
            ' RedemptionLoader is given a DLL location for each bitness.
            RedemptionLoader.DllLocation32Bit = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System).ToUpper().Replace("SYSTEM32", "SysWOW64"), "DorvaLia.dll")
            RedemptionLoader.DllLocation64Bit = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "DorvaLia64.dll")
            _outlookSession = RedemptionLoader.New_RDOSession()

            _outlookSession.AuthKey = Constants.SETTING_AUTH_KEY

        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        ' Returns False when creation threw or produced no session object.
        If _outlookSession Is Nothing Or Not (success) Then
            Return False
        End If

        Return success
    End Function

    ''' <summary>
    ''' STARTOUTLOOK only creates the session. LOGINONLY or a button later logs it on.
    ''' </summary>
    Private Function StartOutlook() As Boolean
        Return Me.CreateOutlookSession()
    End Function

    Private Function LoginToOutlook() As Boolean
        ' Each call builds a fresh session that replaces any earlier one, then logs on only if it
        ' is not already logged on.
        Dim success As Boolean = Me.CreateOutlookSession()

        If _outlookSession Is Nothing Or Not (success) Then
            Return False
        End If

        Try
            If _outlookSession.LoggedOn = False Then
                Call _outlookSession.Logon()
            End If
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        Return success

    End Function

    ''' <summary>
    ''' Logs on the existing session. On failure, which includes having no session, the session is
    ''' cleared so later commands fail until a new one is created.
    ''' </summary>
    Private Function LoginOnly() As Object
        Dim success As Boolean = True

        Try
            If _outlookSession.LoggedOn = False Then
                Call _outlookSession.Logon()
            End If
        Catch ex As Exception
            success = False
            Call Logger.WriteToDiagnosticFile(ex)
        End Try

        If success = False Then
            _outlookSession = Nothing
        End If
        Return success
    End Function

    ''' <summary>
    ''' Always reports success. It does nothing when there is no session or the session is not
    ''' logged on.
    ''' </summary>
    Private Function LogOffOutlook() As Boolean

        If _outlookSession IsNot Nothing AndAlso _outlookSession.LoggedOn Then
            Call _outlookSession.Logoff()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Depth-first, pre-order walk: each folder's record is sent before its children's records.
    ''' numFolders is ByRef, so it counts across the whole recursion and indexes the shared
    ''' folderArray.
    ''' </summary>
    Private Sub WalkSubFolders(ByVal folder As RDOFolder2, ByRef folderArray() As DataModel.FolderInfo, ByRef numFolders As Integer,
                               ByVal path As String)

        Dim fExclude As Boolean
        Dim sendString As String
        Dim fullPath As String
        Dim shortPath As String
        Dim fBadExcludeFolder As Boolean
        Dim intCount As Integer

        For Each subFolder As RDOFolder2 In folder.Folders
            Me.UpdateActivityTime()
            fullPath = _baseName + subFolder.FolderPath
            shortPath = subFolder.FolderPath
            fExclude = False
            ' A Nothing exclusion string is treated as empty. Example: with "Junk,", a folder
            ' named Junk gets fExclude False and its path is recorded. Inbox gets True unless a
            ' recorded path contains its path.
            If Not (If(_exclusionString, "").Contains(subFolder.Name + ",")) Then
                fExclude = True
                If _numInExclusionStringArray > 0 Then
                    ' Only filled entries are scanned. The spare slot may be Nothing.
                    For intCount = 0 To (_numInExclusionStringArray - 1)
                        fBadExcludeFolder = _exclusionStringArray(intCount).Contains(shortPath)
                        If fBadExcludeFolder = True Then
                            fExclude = False
                        End If
                    Next
                End If
            Else
                ' Records each excluded path at most once across walks.
                If (Not _exclusionStringArray.Contains(shortPath)) Then
                    ' Grows the array to count plus two elements, keeping the single spare slot
                    ' after the new entry.
                    ReDim Preserve _exclusionStringArray(_numInExclusionStringArray + 1)
                    _exclusionStringArray(_numInExclusionStringArray) = shortPath
                    _numInExclusionStringArray = _numInExclusionStringArray + 1
                End If
            End If
            numFolders = numFolders + 1
            ' folderArray grows the same way, and its newest record sits at index numFolders - 1.
            ReDim Preserve folderArray(numFolders)
            folderArray(numFolders - 1) = New DataModel.FolderInfo(fullPath, subFolder.DefaultItemType, subFolder.EntryID, fExclude, 0)
            ' A folder whose item count cannot be read is reported with 0 items, so its record is
            ' still sent.
            Try
                folderArray(numFolders - 1).NumberItems = subFolder.Items.Count
            Catch
                folderArray(numFolders - 1).NumberItems = 0
            End Try

            'Begin of special handling for WSF command.
            sendString = "WSFCNT|" & Chr(0)
            ' Record layout is WSFCNT| followed by path, item type, entry ID, .T. or .F. for
            ' fExclude and item count, each preceded by Chr(0), with a trailing Chr(0).
            sendString = sendString _
                    & folderArray(numFolders - 1).Path & Chr(0)
            sendString = sendString _
                    & folderArray(numFolders - 1).DefaultItemType.ToString() & Chr(0)
            sendString = sendString _
                    & folderArray(numFolders - 1).EntryID & Chr(0)
            sendString = sendString + IIf(folderArray(numFolders - 1).Exclude, ".T.", ".F.") + Chr(0)
            sendString &= folderArray(numFolders - 1).NumberItems.ToString() & Chr(0)
            Call SendMessage(sendString)

            'End of special handling.
            If subFolder.Folders.Count > 0 Then
                ' Recurses only into folders that have children, passing fullPath down.
                Call Me.WalkSubFolders(subFolder, folderArray, numFolders, fullPath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each item modified after cLastBackupTime, the peer is asked with SEEK. A failure reply
    ''' means the item is saved as an MSG file and reported. Any other reply triggers a
    ''' TESTUPDTEMPOLBACKUP query, and the item is extracted only if that reply starts with
    ''' EXTRACTITEM. Every data message waits for one reply, and SAVEITEMSEND follows even when the
    ''' loop stops early.
    ''' </summary>
    Private Sub SaveItems(ByVal destFolder As String, ByVal cLastBackupTime As String)
        Dim mailItem As RDOMail
        Dim items As RDOItems
        items = _folder.Items
        mailItem = Nothing
        ' cLastBackupTime is inserted verbatim, so the peer must send it in a form that the Find
        ' filter accepts.
        Dim cFilter As String = String.Format("LastModificationTime > {0}", cLastBackupTime)
        mailItem = items.Find(cFilter)
        While Not mailItem Is Nothing
            Me.UpdateActivityTime()
            Dim itemInfo As DataModel.MailItemInfo = DataModel.MailItemInfo.GetMailItemInfo(mailItem)
            If Not String.IsNullOrEmpty(itemInfo.ID) Then
                ' Layout is SEEK| followed by Chr(0), ID, Chr(0), OLBACKUP, Chr(0).
                Dim command As String = String.Format("SEEK|{0}{1}{0}OLBACKUP{0}", Chr(0), itemInfo.ID)
                Call SendDataMessage(command)

                Dim responseArray As String() = Nothing
                Dim response As String = Me.ReadDataResponse()
                ' Nothing comes back only when reading was disabled while waiting, so the loop
                ' stops instead of blocking shutdown.
                If response Is Nothing Then Exit While

                responseArray = response.Split("|"c)

                Dim responseCommand As String = Nothing
                If responseArray.Count > 0 Then
                    responseCommand = responseArray(0)
                End If

                Dim Message As String = DataModel.MailItemInfo.GetMailItemMessage(itemInfo, _folder.FolderPath)
                ' The reply was split on "|", so its first field has no pipe. The constant's pipes
                ' are removed so the comparison is like with like.
                If responseCommand.StartsWith(Constants.COMMAND_ACK_FAILURE.Replace("|", String.Empty)) Then
                    Dim sdestFile As String
                    ' The file is named after the trimmed item ID with a .msg extension, inside
                    ' destFolder.
                    sdestFile = IO.Path.Combine(destFolder, String.Format("{0}.msg", itemInfo.ID.Trim()))
                    Dim bExFailed As Boolean = False
                    Try
                        mailItem.SaveAs(sdestFile, Redemption.rdoSaveAsType.olMSG)
                    Catch e As Exception
                        bExFailed = True
                        Logger.WriteToDiagnosticFile(e.Message)
                    End Try
                    ' Reports ITEMEXTRACTED-YES| or ITEMEXTRACTED-NO|, then Chr(0) and the item
                    ' message. The peer's reply is read but not inspected, which keeps one reply
                    ' per data message.
                    command = "ITEMEXTRACTED-"
                    command = command + IIf(bExFailed, "NO|", "YES|")
                    command = command & Chr(0) + Message
                    Call SendDataMessage(command)
                    response = Me.ReadDataResponse()
                Else
                    ' The item is already known to the peer, which decides from this message
                    ' whether it needs extracting.
                    command = "TESTUPDTEMPOLBACKUP|" & Chr(0) & Message
                    Call SendDataMessage(command)
                    response = Me.ReadDataResponse()
                    If response Is Nothing Then Exit While
                    responseArray = response.Split("|"c)
                    responseCommand = Nothing

                    If responseArray.Count > 0 Then
                        responseCommand = responseArray(0)
                    End If
                    If responseCommand.StartsWith("EXTRACTITEM") Then
                        Dim sdestFile As String
                        sdestFile = IO.Path.Combine(destFolder, String.Format("{0}.msg", itemInfo.ID.Trim()))
                        Dim bExFailed As Boolean = False
                        Try
                            mailItem.SaveAs(sdestFile, Redemption.rdoSaveAsType.olMSG)
                        Catch e As Exception
                            bExFailed = True
                            Logger.WriteToDiagnosticFile(e.Message)
                        End Try
                        command = "ITEMEXTRACTED-"
                        command = command + IIf(bExFailed, "NO|", "YES|")
                        command = command & Chr(0) + Message
                        Call SendDataMessage(command)
                        response = Me.ReadDataResponse()
                    End If
                End If
            End If
            ' FindNext continues with the same filter until no item is left.
            mailItem = items.FindNext
        End While
        Call SendDataMessage("SAVEITEMSEND|")
    End Sub

    Private Sub QRetry(ByVal destFolder As String, ByVal entryID As String)
        Dim mailItem As RDOMail = Nothing
        Dim bSaveAsSuccessful As Boolean = False

        ' Single quotes are doubled so the ID stays inside the quoted literal, for example ab'c
        ' becomes 'ab''c'.
        mailItem = _folder.Items.Find($"EntryID='{entryID.Replace("'", "''")}'")
        If mailItem IsNot Nothing Then
            Dim sdestFile As String
            ' Unlike SaveItems, the file name uses the entry ID untrimmed.
            sdestFile = IO.Path.Combine(destFolder, String.Format("{0}.msg", entryID))
            Try
                mailItem.SaveAs(sdestFile, Redemption.rdoSaveAsType.olMSG)
                bSaveAsSuccessful = True
            Catch e As Exception
                Logger.WriteToDiagnosticFile(e.Message)
            End Try
        End If
        ' The ack is False when no item is found or the save throws. An exception from Find skips
        ' this line and reaches the read loop's failure ack.
        SendAck(bSaveAsSuccessful)
    End Sub

    ''' <summary>
    ''' Blocks the calling thread, polling every 10 ms, until a non-empty reply arrives or reading
    ''' is disabled. The activity time is not refreshed while waiting, so a peer that never replies
    ''' eventually trips the inactivity timer.
    ''' </summary>
    Private Function ReadDataResponse() As String
        Dim response As String = Nothing

        While String.IsNullOrEmpty(response) AndAlso _readEnabled
            response = _inboundDataMailSlot.ReadSlot()
            Thread.Sleep(10)
        End While

        Call UpdateActivityTime()

        If (_logTrafficToTextBoxes) Then
            Call UIHelper.SetTextBox(txtInboundData, response + vbCrLf, True)
        End If
        Logger.WriteToDiagnosticFile(String.Format("{0} - Read ""{1}""", _inboundDataMailSlot.SlotName, response))
        Return response

    End Function

    ''' <summary>
    ''' Existing stores of kind 1 or 2 are scanned. A store named Personal Folders, compared without
    ''' case, supplies the directory and localized default-folder names. Otherwise the English names
    ''' and a PSTStore folder under the current directory are used. If a store named displayName
    ''' already exists, nothing changes. The new PST path is that directory plus displayName with
    ''' spaces removed, for example "My Archive" becomes MyArchive. Exceptions propagate to the read
    ''' loop.
    ''' </summary>
    Private Function AddPstStore(ByVal displayName As String)
        Dim displayNameWithOutSpaces As String = displayName.Replace(" ", "")
        Dim strSentItemsFolder As String
        Dim strInboxFolder As String
        Dim strCalendarFolder As String
        Dim strContactsFolder As String
        Dim strJournalFolder As String
        Dim strNotesFolder As String
        Dim strTasksFolder As String
        Dim strDraftsFolder As String
        Dim strPstPath As String = ""
        Dim fStorePresent As Boolean = False
        Dim path As String
        Dim store As RDOStore
        Dim newStore As RDOStore


        strSentItemsFolder = "Sent Items"
        strInboxFolder = "Inbox"
        strCalendarFolder = "Calendar"
        strContactsFolder = "Contacts"
        strJournalFolder = "Journal"
        strNotesFolder = "Notes"
        strTasksFolder = "Tasks"
        strDraftsFolder = "Drafts"

        For Each store In _outlookSession.Stores
            Call Me.UpdateActivityTime()
            If store.StoreKind = 1 Or store.StoreKind = 2 Then
                If store.Name.ToUpper() = "PERSONAL FOLDERS" Then
                    strPstPath = CType(store, RDOPstStore).PstPath
                    strSentItemsFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderSentMail).Name
                    strInboxFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Name
                    strCalendarFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar).Name
                    strContactsFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderContacts).Name
                    strJournalFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderJournal).Name
                    strNotesFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderNotes).Name
                    strTasksFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderTasks).Name
                    strDraftsFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Name
                End If

                If store.Name.ToUpper() = displayName.ToUpper() Then
                    fStorePresent = True
                End If
            End If
        Next

        If fStorePresent = False Then
            If strPstPath.Length = 0 Then
                strPstPath = IO.Path.Combine(Environment.CurrentDirectory, "PSTStore")
            Else
                ' The existing PST path is a file, so only its directory is kept.
                strPstPath = IO.Path.GetDirectoryName(strPstPath)
            End If
        Else
            Return True
        End If

        path = IO.Path.Combine(strPstPath, displayNameWithOutSpaces)

        _outlookSession.Stores.AddPSTStore(path, rdoStoreType.olStoreDefault, displayName)

        For Each newStore In _outlookSession.Stores
            Call Me.UpdateActivityTime()
            If (newStore.StoreKind = 1 Or newStore.StoreKind = 2) Then
                ' The new store is found again by name. A blank displayName never matches, so no
                ' folders are added for it.
                If ((newStore.Name.ToUpper() = displayName.ToUpper()) And (newStore.Name.Trim.Length > 0) And (displayName.Trim.Length > 0)) Then
                    ' Each default folder is created under the new store's IPM root with its
                    ' matching default-folder type. A name that came back empty is skipped.
                    If strSentItemsFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strSentItemsFolder, rdoDefaultFolders.olFolderSentMail)
                    End If
                    If strInboxFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strInboxFolder, rdoDefaultFolders.olFolderInbox)
                    End If
                    If strCalendarFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strCalendarFolder, rdoDefaultFolders.olFolderCalendar)
                    End If
                    If strContactsFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strContactsFolder, rdoDefaultFolders.olFolderContacts)
                    End If
                    If strJournalFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strJournalFolder, rdoDefaultFolders.olFolderJournal)
                    End If
                    If strNotesFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strNotesFolder, rdoDefaultFolders.olFolderNotes)
                    End If
                    If strTasksFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strTasksFolder, rdoDefaultFolders.olFolderTasks)
                    End If
                    If strDraftsFolder.Length > 0 Then
                        newStore.IPMRootFolder.Folders.Add(strDraftsFolder, rdoDefaultFolders.olFolderDrafts)
                    End If
                End If
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Called from every step of the long loops so that a long operation does not trip the
    ''' inactivity timeout.
    ''' </summary>
    Private Sub UpdateActivityTime()
        _lastActivityTime = DateTime.Now
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and compares idle time with SETTING_INACTIVE_TIME_OUT seconds.
    ''' Application.Exit raises FormClosing, which stops the read thread.
    ''' </summary>
    Private Sub inactivityTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles inactivityTimer.Tick

        Dim elapsed As TimeSpan = DateTime.Now - _lastActivityTime

        If elapsed > TimeSpan.FromSeconds(Constants.SETTING_INACTIVE_TIME_OUT) Then
            Call Logger.WriteToDiagnosticFile($"Closing RDO64 due to no activity for {Constants.SETTING_INACTIVE_TIME_OUT} seconds.")
            Application.Exit()
        End If

    End Sub

    ''' <summary>
    ''' Clears the read flag so the polling thread leaves its loop.
    ''' </summary>
    Private Sub FrmDorvaLia_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        CleanUp()
        Logger.WriteToDiagnosticFile($"Closing {Application.ProductName}.")
    End Sub


    ''' <summary>
    ''' The buttons call the same methods as the commands, but on the UI thread and without sending
    ''' acks.
    ''' </summary>
    Private Sub btnLoginToOutlook_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoginToOutlook.Click

        If (Me.LoginToOutlook()) Then
            lblMessage.Text = $"Outlook Version: {_outlookSession.OutlookVersion}"
        Else
            lblMessage.Text = "Could not login to outlook"
        End If

    End Sub

    Private Sub btnLoginOnly_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLoginOnly.Click

        ' The result is discarded, and a failure clears the session.
        Call Me.LoginOnly()

    End Sub

    Private Sub btnInboxCount_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInboxCount.Click

        ' Any failure, including having no session, is shown in the label.
        Try
            Dim inboxFolder As RDOFolder = _outlookSession.GetFolderFromPath("Inbox")
            Dim itemsCount As Integer = inboxFolder.Items.Count
            Me.lblMessage.Text = $"{itemsCount} items in Inbox"

        Catch ex As Exception
            Me.lblMessage.Text = ex.Message
        End Try

    End Sub

    Private Sub btn_Logout_Click(sender As Object, e As EventArgs) Handles btn_Logout.Click
        ' Unlike the LOGOFFOUTLOOK command, the session is kept and the application keeps running.
        LogOffOutlook()
    End Sub
End Class
End Namespace
