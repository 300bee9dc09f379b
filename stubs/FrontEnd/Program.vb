' Stand-in for the desktop front end: it does the front end's part of the mailslot conversation and
' no more (see README). "FrontEnd.exe PROGRAM [ARGS]" creates its reading slots, starts PROGRAM,
' waits for READY, then sends each line of standard input as one command ("\0" stands for Chr(0))
' and prints every message it gets. On the data slot it answers as a backup catalog kept in
' olbackup.txt in the working directory, "EntryID<TAB>Modified" a line.
Imports System.IO
Imports DorvaLia

Module Program

    Private Const CatalogFile As String = "olbackup.txt"
    Private ReadOnly ReplyTimeOut As TimeSpan = TimeSpan.FromSeconds(10)

    Private _replies As Mailslot
    Private _dataRequests As Mailslot
    Private _dataAnswers As Mailslot

    Function Main(ByVal args As String()) As Integer
        _replies = New Mailslot(Constants.MAILSLOT_OUTBOUND_COMMANDS, Mailslot.MailSlotMode.Read, True)
        _dataRequests = New Mailslot(Constants.MAILSLOT_OUTBOUND_DATA_IO, Mailslot.MailSlotMode.Read, True)
        If args.Length = 0 OrElse Not (_replies.Connect() AndAlso _dataRequests.Connect()) Then
            Console.Error.WriteLine("Usage: FrontEnd.exe PROGRAM [ARGS] (with the Win32 stand-in preloaded)")
            Return 2
        End If

        Dim arguments As String = String.Join(" ", args.Skip(1).Select(Function(a) """" & a & """"))
        Dim program As Process = Process.Start(New ProcessStartInfo(args(0), arguments) With {.UseShellExecute = False})
        If Not AwaitMessage(Function(m) m = "READY") Then
            Return 1
        End If

        Dim commands As New Mailslot(Constants.MAILSLOT_INBOUND_COMMANDS, Mailslot.MailSlotMode.Write, True)
        _dataAnswers = New Mailslot(Constants.MAILSLOT_INBOUND_DATA_IO, Mailslot.MailSlotMode.Write, True)
        commands.Connect()
        _dataAnswers.Connect()

        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim command As String = line.Replace("\0", Chr(0))
            If command.Length > 0 AndAlso commands.SendData(command) Then
                If command.StartsWith(Constants.COMMAND_WALKSUBFOLDERS) Then
                    AwaitMessage(Function(m) m = "WSFEND|")
                ElseIf command.StartsWith(Constants.COMMAND_SAVEITEMS) Then
                    AwaitMessage(Function(m) m = "SAVEITEMSEND|")
                Else
                    AwaitMessage(Function(m) True)
                End If
            End If
            line = Console.ReadLine()
        End While

        program.WaitForExit()
        Return 0
    End Function

    ''' <summary>
    ''' Prints what arrives on both slots and answers the data slot, until a message fits or no
    ''' message has come for ten seconds.
    ''' </summary>
    Private Function AwaitMessage(ByVal fits As Func(Of String, Boolean)) As Boolean
        Dim lastMessage As Date = Date.Now
        While Date.Now - lastMessage < ReplyTimeOut
            Dim reply As String = _replies.ReadSlot()
            Dim request As String = _dataRequests.ReadSlot()
            If reply.Length > 0 Then
                Console.WriteLine(Shown(reply))
            End If
            If request.Length > 0 Then
                Console.WriteLine("IO< " & Shown(request))
                Dim answer As String = AnswerDataRequest(request)
                If answer IsNot Nothing Then
                    Console.WriteLine("IO> " & answer)
                    _dataAnswers.SendData(answer)
                End If
            End If
            If (reply.Length > 0 AndAlso fits(reply)) OrElse (request.Length > 0 AndAlso fits(request)) Then
                Return True
            End If
            If reply.Length + request.Length > 0 Then
                lastMessage = Date.Now
            End If
            Threading.Thread.Sleep(10)
        End While
        Console.WriteLine("(no reply)")
        Return False
    End Function

    Private Function Shown(ByVal message As String) As String
        Return message.Replace(Chr(0), "\0")
    End Function

    ''' <summary>
    ''' The backup catalog's answer to a data request, or Nothing where none is due.
    ''' </summary>
    Private Function AnswerDataRequest(ByVal request As String) As String
        Dim fields As String() = request.Split(Chr(0))
        Dim catalog As New Dictionary(Of String, String)
        If File.Exists(CatalogFile) Then
            For Each entry In File.ReadAllLines(CatalogFile).Select(Function(l) l.Split(vbTab(0)))
                catalog(entry(0)) = entry(1)
            Next
        End If
        If request.StartsWith("SEEK|") Then
            Return If(catalog.ContainsKey(fields(1)), "1|", "0|")
        ElseIf request.StartsWith("TESTUPDTEMPOLBACKUP|") Then
            ' The record's tenth field is the item's modification time.
            Return If(catalog.ContainsKey(fields(1)) AndAlso catalog(fields(1)) = fields(10), "CURRENT|", "EXTRACTITEM|")
        ElseIf request.StartsWith("ITEMEXTRACTED-YES|") Then
            catalog(fields(1)) = fields(10)
            File.WriteAllLines(CatalogFile, catalog.Select(Function(c) c.Key & vbTab & c.Value))
            Return "1|"
        ElseIf request.StartsWith("ITEMEXTRACTED-NO|") Then
            Return "0|"
        End If
        Return Nothing
    End Function

End Module
