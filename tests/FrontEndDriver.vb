Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives DorvaLia as the front end does: opens the front end's ends of the mailslots under fresh
''' names, runs FrmDorvaLia as My.Application does, in a fresh working directory holding the given
''' config.txt, and reads the replies. Mono's WinForms ends a loop from another thread only on the
''' thread that started WinForms first, so every program here runs on one thread.
''' </summary>
Public NotInheritable Class FrontEndDriver
    Implements IDisposable

    Private Shared ReadOnly Programs As BlockingCollection(Of Action) = StartProgramThread()

    Public ReadOnly Folder As String
    Public ReadOnly FirstMessage As String
    Public Form As UI.FrmDorvaLia
    Private ReadOnly _ended As New ManualResetEventSlim()
    Private ReadOnly _replies As Mailslot
    Private ReadOnly _dataRequests As Mailslot
    Private ReadOnly _commands As Mailslot
    Private ReadOnly _dataAnswers As Mailslot

    Public Sub New(Optional ByVal config As String = Nothing)
        Folder = NewFolder()
        Environment.CurrentDirectory = Folder
        If config IsNot Nothing Then
            File.WriteAllText("config.txt", config)
        End If
        Logger.Enabled = False
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 12)
        Constants.MAILSLOT_INBOUND_COMMANDS = "rdo" & id
        Constants.MAILSLOT_INBOUND_DATA_IO = "rdo" & id & "_IO"
        Constants.MAILSLOT_OUTBOUND_COMMANDS = "fe" & id
        Constants.MAILSLOT_OUTBOUND_DATA_IO = "fe" & id & "_IO"
        _replies = Connected(Constants.MAILSLOT_OUTBOUND_COMMANDS, Mailslot.MailSlotMode.Read)
        _dataRequests = Connected(Constants.MAILSLOT_OUTBOUND_DATA_IO, Mailslot.MailSlotMode.Read)

        Dim created As New ManualResetEventSlim()
        Programs.Add(Sub()
                         Try
                             Form = New UI.FrmDorvaLia()
                             created.Set()
                             ' Drops the quit message that the last program's Application.Exit may have left in
                             ' this thread's queue after its loop had already ended.
                             Application.DoEvents()
                             Application.Run(Form)
                         Finally
                             _ended.Set()
                         End Try
                     End Sub)
        Assert.True(created.Wait(TimeSpan.FromSeconds(30)), "FrmDorvaLia was not created")
        FirstMessage = Reply()
        Assert.True(SpinWait.SpinUntil(Function() Form.IsHandleCreated, 10000), "FrmDorvaLia was not shown")
        _commands = Connected(Constants.MAILSLOT_INBOUND_COMMANDS, Mailslot.MailSlotMode.Write)
        _dataAnswers = Connected(Constants.MAILSLOT_INBOUND_DATA_IO, Mailslot.MailSlotMode.Write)
    End Sub

    ''' <summary>
    ''' A driver whose program has made its session and logged it on.
    ''' </summary>
    Public Shared Function LoggedOn(Optional ByVal config As String = Nothing) As FrontEndDriver
        Dim driver As New FrontEndDriver(config)
        Assert.Equal("1|", driver.Command("LOGINTOOUTLOOK"))
        Return driver
    End Function

    ''' <summary>
    ''' The default store's Inbox on disk.
    ''' </summary>
    Public ReadOnly Property Inbox As String
        Get
            Return Path.Combine(Folder, "profile", "Personal Folders", "Inbox")
        End Get
    End Property

    ''' <summary>
    ''' A new empty folder under the temp folder.
    ''' </summary>
    Public Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "dorvalia-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private Shared Function StartProgramThread() As BlockingCollection(Of Action)
        Dim queue As New BlockingCollection(Of Action)()
        Dim thread As New Thread(Sub()
                                     For Each program In queue.GetConsumingEnumerable()
                                         program()
                                     Next
                                 End Sub)
        thread.IsBackground = True
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return queue
    End Function

    Private Shared Function Connected(ByVal name As String, ByVal mode As Mailslot.MailSlotMode) As Mailslot
        Dim slot As New Mailslot(name, mode, True)
        Assert.True(slot.Connect(), "Could not open the mailslot " & name)
        Return slot
    End Function

    Private Shared Function Await(ByVal slot As Mailslot, ByVal seconds As Double) As String
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do
            Dim message As String = slot.ReadSlot()
            If message.Length > 0 Then
                Return message
            End If
            Thread.Sleep(10)
        Loop While Date.Now < until
        Return Nothing
    End Function

    ''' <summary>
    ''' The next message on the command reply slot, or Nothing after the given seconds.
    ''' </summary>
    Public Function Reply(Optional ByVal seconds As Double = 10) As String
        Return Await(_replies, seconds)
    End Function

    Public Function DataRequest(Optional ByVal seconds As Double = 10) As String
        Return Await(_dataRequests, seconds)
    End Function

    Public Sub Send(ByVal command As String)
        Assert.True(_commands.SendData(command), "Could not send " & command)
    End Sub

    Public Sub Answer(ByVal answer As String)
        Assert.True(_dataAnswers.SendData(answer), "Could not answer " & answer)
    End Sub

    Public Function Command(ByVal text As String) As String
        Send(text)
        Return Reply()
    End Function

    ''' <summary>
    ''' The text of one of the form's controls, read on the form's thread.
    ''' </summary>
    Public Function ControlText(ByVal name As String) As String
        Return CStr(Form.Invoke(New Func(Of String)(Function() Form.Controls.Find(name, True)(0).Text)))
    End Function

    ''' <summary>
    ''' Clicks one of the form's buttons on the form's thread.
    ''' </summary>
    Public Sub Click(ByVal name As String)
        Form.Invoke(New Action(Sub() CType(Form.Controls.Find(name, True)(0), Button).PerformClick()))
    End Sub

    ''' <summary>
    ''' True when the program has ended within the given seconds.
    ''' </summary>
    Public Function Ended(Optional ByVal seconds As Double = 10) As Boolean
        Return _ended.Wait(TimeSpan.FromSeconds(seconds))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _ended.IsSet Then
            Send(Constants.COMMAND_STOPOUTLOOK)
            Ended()
        End If
        Environment.CurrentDirectory = Path.GetTempPath()
    End Sub

End Class
