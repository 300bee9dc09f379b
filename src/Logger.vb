' Appends timestamped diagnostic lines to a text file in the current working directory. It writes
' only while the shared Enabled flag is true, which starts false. Each line holds the TTOC time,
' the message, and the calling file and line. The exception overload formats the message, source
' and stack trace into text for the string overload.
Imports System.IO
Imports System.Security.Permissions

Public Class Logger

    Private Shared _loggerLock As New Object
    Private Shared _enabled As Boolean = False

    Public Shared Property Enabled() As Boolean
        Get
            Return _enabled
        End Get
        Set(ByVal Value As Boolean)
            _enabled = Value
        End Set
    End Property

    Public Shared Sub WriteToDiagnosticFile(ByVal message As String)
        If Enabled Then
            ' The lock serializes writers across threads, so they do not collide when opening or
            ' appending to the file.
            SyncLock _loggerLock
                Dim st As New System.Diagnostics.StackTrace(True)
                ' Frame 1 is the direct caller. File and line are present only when debug symbols
                ' are available; otherwise they are Nothing and 0. For calls through the exception
                ' overload, that overload is the frame recorded.
                Dim callingFileName As String = st.GetFrame(1).GetFileName()
                Dim callingLineNumber As Integer = st.GetFrame(1).GetFileLineNumber()
                Dim logFilePath As String = Path.Combine(Environment.CurrentDirectory, "DiagDorvaLia64.txt")
                Using writer As New StreamWriter(logFilePath, True)
                    writer.WriteLine(String.Format("{0} {1} {2}/{3}", FoxPro.TTOC(DateTime.Now), message, callingFileName, callingLineNumber))
                    writer.Close()
                End Using
            End SyncLock
        End If
    End Sub
    Public Shared Sub WriteToDiagnosticFile(ByVal exception As System.Exception)
        Logger.WriteToDiagnosticFile(String.Format("Exception:" & vbCrLf & "{0}" & vbCrLf & "Source:" & vbCrLf & "{1}" & vbCrLf & "Stack Trace:" & vbCrLf & "{2}", _
                                                   exception.Message, exception.Source, exception.StackTrace))
    End Sub
End Class
''' <summary>
''' Carries the text that a mailslot write reported as sent.
''' </summary>
Public Class DataSentEventArgs
    Inherits EventArgs

    Private _sentData As String
    Public ReadOnly Property SentData() As String
        Get
            Return _sentData
        End Get
    End Property
    Public Sub New(ByVal sentData As String)
        _sentData = sentData
    End Sub
End Class
