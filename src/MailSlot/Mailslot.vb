' Wraps one end of a Windows mailslot identified by name. A Read instance creates the slot and
' polls it; a Write instance opens an existing slot and writes to it. The mode is fixed at
' construction, and Connect must succeed before SendData or ReadSlot use the handle it stores.
' Text is converted with Encoding.Default in both directions. Each successful write raises
' DataSent and, unless SuppressDataLogging is set, is logged.
Imports Redemption
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Mailslot

    Public Enum MailSlotMode
        Read
        Write
    End Enum

    Private _SlotName As String
    Private _ReadHandle As IntPtr
    Private _WriteHandle As IntPtr
    Private _slotMode As MailSlotMode
    Private _suppressDataLogging As Boolean = False
    Public Property SlotName() As String
        Get
            Return _SlotName
        End Get
        Set(ByVal value As String)
            _SlotName = value
        End Set
    End Property
    Public ReadOnly Property SlotMode() As MailSlotMode
        Get
            Return _slotMode
        End Get
    End Property
    Public Property SuppressDataLogging() As Boolean
        Get
            Return _suppressDataLogging
        End Get
        Set(ByVal value As Boolean)
            _suppressDataLogging = value
        End Set
    End Property
    Public Sub New(ByVal slotName As String, ByVal slotMode As MailSlotMode, ByVal suppressDataLogging As Boolean)
        MyBase.New()
        _SlotName = slotName
        _slotMode = slotMode
        _suppressDataLogging = suppressDataLogging
    End Sub

    Public Event DataSent(ByVal sender As Object, ByVal e As DataSentEventArgs)

    ''' <summary>
    ''' Returns False for an empty name. A non-positive handle counts as failure, which covers both
    ''' zero and INVALID_HANDLE_VALUE (-1).
    ''' </summary>
    Public Function Connect() As Boolean
        If SlotName.Length > 0 Then
            Dim slotPath As String = String.Format("\\.\mailslot\{0}", SlotName)
            If SlotMode = MailSlotMode.Read Then
                ' A maximum message size of 0 allows any size, and the read timeout is 1
                ' millisecond.
                Me._ReadHandle = NativeMethods.CreateMailslot(slotPath, _
                                            0, _
                                            1, _
                                            IntPtr.Zero)
                Return Me._ReadHandle.ToInt32 > 0
            ElseIf SlotMode = MailSlotMode.Write Then
                ' FileMode.Open requires an existing slot, so the reading side must have created
                ' it first.
                Me._WriteHandle = NativeMethods.CreateFile(slotPath, _
                                                 FileAccess.Write, _
                                                 FileShare.Read, _
                                                 0, _
                                                 FileMode.Open, _
                                                 0, _
                                                 IntPtr.Zero)
                Return Me._WriteHandle.ToInt32 > 0
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Throws when the instance is in Read mode. Returns False for empty text or when fewer bytes
    ''' were written than encoded.
    ''' </summary>
    Public Function SendData(ByVal data As String) As Boolean
        If Me.SlotMode = MailSlotMode.Write Then
            Dim bytesSent As UInt32 = 0

            Dim ov As New System.Threading.NativeOverlapped
            If data.Length > 0 Then
                Dim dataBuffer() As Byte = System.Text.Encoding.Default.GetBytes(data)
                ' Decoding the encoded bytes gives the text the receiver will see, which can
                ' differ from data where the encoding cannot represent a character.
                Dim stringOfBytes = System.Text.Encoding.Default.GetString(dataBuffer)
                NativeMethods.WriteFile(Me._WriteHandle, dataBuffer, CType(dataBuffer.Length, UInt32), bytesSent, ov)
                If bytesSent <> dataBuffer.Length Then
                    Return False
                Else
                    RaiseEvent DataSent(Me, New DataSentEventArgs(stringOfBytes))
                    If Not SuppressDataLogging Then
                        Logger.WriteToDiagnosticFile(String.Format("{0} - Write ""{1}""", SlotName, stringOfBytes))
                    End If
                    Return bytesSent > 0
                End If
            End If
        Else
            Throw New Exception("SlotMode must be Write for this method.")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns one waiting message, or an empty string when none is waiting or it cannot be read.
    ''' </summary>
    Public Function ReadSlot() As String
        Dim numBytes As Int32 = 0
        ' The initial buffer holds 424 bytes. A larger message gets a buffer of exactly its size,
        ' so 600 bytes gives indices 0 to 599.
        Dim buffer(423) As Byte
        Dim forceStop As Boolean = False
        ' numBytes receives the size of the next waiting message. With no message it holds
        ' MAILSLOT_NO_MESSAGE (-1), which the positive test treats as nothing waiting.
        NativeMethods.GetMailslotInfo(Me._ReadHandle, 0, numBytes, IntPtr.Zero, IntPtr.Zero)
        If numBytes > 0 Then
            If numBytes > buffer.Length Then
                ReDim buffer(numBytes - 1)
            End If
            ' Pinning keeps the buffer from moving while ReadFile writes to its raw address, and
            ' Finally releases the pin on every path.
            Dim pinnedBuffer As GCHandle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
            Dim bufferAddress As IntPtr = pinnedBuffer.AddrOfPinnedObject

            Dim bytesRead As New IntPtr(0)
            Try
                NativeMethods.ReadFile(_ReadHandle, bufferAddress, numBytes, bytesRead, 0)
                ' A short read is treated as fatal: it is logged, the application is asked to
                ' exit, and an empty string is returned.
                If numBytes <> bytesRead.ToInt32() Then
                    Throw New Exception("Failed to read all bytes from slot: " & SlotName)
                End If
            Catch ex As Exception
                Logger.WriteToDiagnosticFile(ex.Message)
                Application.Exit()
                Return String.Empty
            Finally
                pinnedBuffer.Free()
            End Try
            ' Only this message's bytes are decoded, so the unused tail of a larger buffer never
            ' becomes text.
            Dim messageBytes((numBytes - 1)) As Byte
            Array.Copy(buffer, messageBytes, numBytes)
            Dim result As String = System.Text.Encoding.Default.GetString(messageBytes)
            Return result
        End If
        Return String.Empty
    End Function


End Class
