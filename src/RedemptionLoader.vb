' Creates Redemption COM objects straight from the Redemption DLL, without looking the class up in
' the registry. On first use it loads the DLL chosen by process bitness from DllLocation64Bit or
' DllLocation32Bit, so the matching path must be set before then. It caches the module handle and
' the address of the DllGetClassObject export in shared fields. Each request then asks that export
' for a class factory and has the factory create the instance.
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class RedemptionLoader

    Private Class Win32NativeMethods

        <DllImport("kernel32.dll", CharSet:=CharSet.Ansi)> _
        Public Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
        End Function

        <DllImport("kernel32.dll")> _
        Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function LoadLibraryW(ByVal lpFileName As String) As IntPtr
        End Function

    End Class

    Private Delegate Function DllGetClassObject(ByRef ClassId As Guid, ByRef InterfaceId As Guid, <MarshalAs(UnmanagedType.Interface), Out()> ByRef ppunk As Object) As Integer
    Private Delegate Function DllCanUnloadNow() As Integer

    ''' <summary>
    ''' Mirrors the COM IClassFactory interface. Members are called by vtable position after
    ''' IUnknown's, so their order must stay CreateInstance, then LockServer.
    ''' </summary>
    <ComImport(), Guid("00000001-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(False)> _
    Private Interface IClassFactory
        Sub CreateInstance(<MarshalAs(UnmanagedType.Interface)> ByVal pUnkOuter As Object, ByRef refiid As Guid, <MarshalAs(UnmanagedType.Interface), Out()> ByRef ppunk As Object)
        Sub LockServer(ByVal fLock As Boolean)
    End Interface

    Private Shared IID_IClassFactory As Guid
    Private Shared IID_IUnknown As Guid
    Private Shared _redemptionDllHandle As IntPtr
    Private Shared _DllGetClassObject As IntPtr

    Public Shared DllLocation64Bit As String
    Public Shared DllLocation32Bit As String

    Public Shared Function New_RDOSession() As Redemption.RDOSession
        ' Class identifier of the session object inside the DLL.
        Dim clsid As Guid = New Guid("8D12444C-3270-4D2B-A9FA-4CA58922DB3A")
        Return DirectCast(NewRedemptionObject(clsid), Redemption.RDOSession)
    End Function

    ''' <summary>
    ''' Loading happens once: later calls see a non-zero handle and reuse the cached export address.
    ''' A missing DLL, a missing export or a non-zero HRESULT each raise an exception.
    ''' </summary>
    Private Shared Function NewRedemptionObject(ByVal guid As Guid) As IUnknown
        Dim ClassFactory As IClassFactory
        Dim DllGetClassObject As DllGetClassObject
        Dim Result As Integer
        Dim cClassFactory As Object
        Dim cObject As Object = Nothing

        If _redemptionDllHandle.Equals(IntPtr.Zero) Then
            Dim location As String
            ' IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, and the loaded DLL must
            ' match the process.
            If IntPtr.Size = 8 Then
                location = DllLocation64Bit
            Else
                location = DllLocation32Bit
            End If
            _redemptionDllHandle = Win32NativeMethods.LoadLibraryW(location)
            If _redemptionDllHandle.Equals(IntPtr.Zero) Then
                Throw New Exception(String.Format("Could not load '{0}'" & vbLf & "Make sure the dll exists.", location))
            End If
            _DllGetClassObject = Win32NativeMethods.GetProcAddress(_redemptionDllHandle, "DllGetClassObject")
            If _DllGetClassObject.Equals(IntPtr.Zero) Then
                Throw New Exception("Could not retrieve a pointer to the 'DllGetClassObject' function exported by the dll")
            End If
        End If

        ' Wraps the raw export address in the DllGetClassObject delegate so it can be called with
        ' the marshaled signature.
        DllGetClassObject = DirectCast(Marshal.GetDelegateForFunctionPointer(_DllGetClassObject, GetType(DllGetClassObject)), DllGetClassObject)
        cClassFactory = Nothing

        Result = DllGetClassObject(guid, IID_IClassFactory, cClassFactory)
        If Result <> 0 Then
            Throw New Exception("DllGetClassObject failed")
        End If

        ClassFactory = TryCast(cClassFactory, IClassFactory)
        ' Passes Nothing as the outer object, so the new instance is not aggregated.
        ClassFactory.CreateInstance(Nothing, IID_IUnknown, cObject)
        Return TryCast(cObject, IUnknown)
    End Function

End Class
