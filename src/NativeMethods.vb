' Declares the kernel32 functions the mailslot code calls through platform invoke: creating a
' slot, querying its next message, opening it as a file, and reading and writing raw bytes.
' Passing zero for a pointer-sized parameter means the optional argument is omitted.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO

Public Class NativeMethods

    ''' <summary>
    ''' With no CharSet and no exact spelling, the marshaler passes ANSI strings and binds to the
    ''' A-suffixed export.
    ''' </summary>
    <DllImport("kernel32.dll", entrypoint:="CreateMailslot")> _
    Public Overloads Shared Function CreateMailslot(ByVal _
            lpName As String, ByVal nMaxMessageSize As UInt32, _
            ByVal lReadTimeout As UInt32, _
            ByVal lpSecurityAttributes As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' lpNextSize receives the size of the next message. Callers pass 0 and IntPtr.Zero for the
    ''' outputs they do not need.
    ''' </summary>
    <DllImport("kernel32.dll", entrypoint:="GetMailslotInfo")> _
    Public Overloads Shared Function GetMailslotInfo(ByVal hMailslot As IntPtr, _
                               ByVal lpMaxMessageSize As Int32, _
                               ByRef lpNextSize As Int32, _
                               ByVal lpMessageCount As IntPtr, _
                               ByVal lpReadTimeout As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The .NET enums are marshaled as 4-byte unsigned values, and FileMode.Open has the same value
    ''' as the native open-existing disposition. A securityAttributes of 0 is a null pointer.
    ''' </summary>
    <DllImport("Kernel32.dll", CharSet:=CharSet.Auto, _
            SetLastError:=True, EntryPoint:="CreateFile")> _
    Public Overloads Shared Function CreateFile(ByVal fileName As String, _
                                      <MarshalAs(UnmanagedType.U4)> ByVal fileAccess As FileAccess, _
                                      <MarshalAs(UnmanagedType.U4)> ByVal fileShare As FileShare, _
                                      ByVal securityAttributes As Int32, _
                                      <MarshalAs(UnmanagedType.U4)> ByVal creationDisposition As FileMode, _
                                      ByVal flags As Int32, _
                                      ByVal template As IntPtr) As IntPtr
    End Function


    ''' <summary>
    ''' The byte count arrives in a pointer-sized ByRef. Passing 0 for overlapped gives a null
    ''' pointer, so the read is synchronous.
    ''' </summary>
    <DllImport("kernel32.dll", entryPoint:="ReadFile", SetLastError:=True)> _
    Public Shared Function ReadFile(ByVal hFile As IntPtr, ByVal lpBuffer As IntPtr, _
                                    ByVal nNumberOfBytesToRead As Int32, ByRef lpNumberOfBytesRead As IntPtr, _
                                    ByVal overlapped As Int32) As Boolean
    End Function

    ''' <summary>
    ''' The overlapped structure is passed by reference as input, and callers supply a zeroed one.
    ''' </summary>
    <DllImport("kernel32.dll", entryPoint:="WriteFile", SetLastError:=True)> _
    Public Shared Function WriteFile(ByVal hFile As IntPtr, _
                                    ByVal lpBuffer As Byte(), _
                                    ByVal nNumberOfBytesToWrite As UInt32, _
                                    ByRef lpNumberOfBytesWritten As UInt32, _
                                    <[In]()> ByRef lpOverlapped As NativeOverlapped) As Boolean
    End Function

End Class
