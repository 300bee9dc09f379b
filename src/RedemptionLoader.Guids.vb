Imports System.Runtime.InteropServices

Partial Public NotInheritable Class RedemptionLoader

    <ComImport(), Guid("00000000-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IUnknown
    End Interface

    ''' <summary>
    ''' Runs once before the class is first used and sets both interface IDs to COM's standard
    ''' values for IClassFactory and IUnknown.
    ''' </summary>
    Shared Sub New()
        IID_IClassFactory = New Guid("00000001-0000-0000-C000-000000000046")
        IID_IUnknown = New Guid("00000000-0000-0000-C000-000000000046")
    End Sub

End Class
