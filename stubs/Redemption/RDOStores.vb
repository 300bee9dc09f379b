' Stand-in for Redemption's stores: stores.txt in the profile folder lists one store a line,
' "display name|folder", and each store is a folder on disk. A third field, the StoreKind, makes a
' store that is no PST, such as a server mailbox (see README).
Imports System.IO
Imports System.Runtime.InteropServices

Public Class RDOStores
    Implements IEnumerable

    Friend Const ListFileName As String = "stores.txt"

    Private ReadOnly _profile As String
    Private ReadOnly _stores As New List(Of RDOStore)

    Friend Sub New(ByVal profile As String)
        _profile = profile
        For Each line In File.ReadAllLines(Path.Combine(profile, ListFileName))
            Dim parts As String() = line.Split("|"c)
            If parts.Length = 2 Then
                _stores.Add(New RDOPstStore(parts(0), Path.Combine(profile, parts(1))))
            ElseIf parts.Length = 3 Then
                _stores.Add(New RDOStore(parts(0), Path.Combine(profile, parts(1)), CInt(parts(2))))
            End If
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _stores.Count
        End Get
    End Property

    ''' <summary>
    ''' Counts from 1. An RDOStore, or an RDOPstStore for a PST.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return _stores(index - 1)
        End Get
    End Property

    Friend Function ByName(ByVal name As String) As RDOStore
        Dim store As RDOStore = _stores.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        If store Is Nothing Then
            Throw New COMException(String.Format("There is no store named '{0}'.", name), &H8004010F)
        End If
        Return store
    End Function

    ''' <summary>
    ''' Makes the store's folder and lists it in stores.txt.
    ''' </summary>
    Public Function AddPSTStore(ByVal path As String, ByVal type As rdoStoreType, ByVal displayName As String) As RDOPstStore
        Directory.CreateDirectory(path)
        File.AppendAllText(IO.Path.Combine(_profile, ListFileName), displayName & "|" & path & vbLf)
        Dim store As New RDOPstStore(displayName, path)
        _stores.Add(store)
        Return store
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _stores.GetEnumerator()
    End Function

End Class

Public Class RDOStore

    Public ReadOnly Property Name As String
    Public ReadOnly Property StoreKind As Integer
    Protected ReadOnly Folder As String

    Friend Sub New(ByVal name As String, ByVal folder As String, ByVal kind As Integer)
        Me.Name = name
        Me.Folder = Path.GetFullPath(folder)
        StoreKind = kind
    End Sub

    Public ReadOnly Property IPMRootFolder As RDOFolder2
        Get
            Return New RDOFolder2(Folder, "\\" & Name)
        End Get
    End Property

    Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
        For Each folder As RDOFolder In IPMRootFolder.Folders
            If folder.Kind = folderType Then
                Return folder
            End If
        Next
        Throw New COMException(String.Format("Store '{0}' has no default folder {1}.", Name, folderType), &H8004010F)
    End Function

End Class

''' <summary>
''' A PST store, StoreKind 2 (a Unicode PST); its PstPath is its folder.
''' </summary>
Public Class RDOPstStore
    Inherits RDOStore

    Friend Sub New(ByVal name As String, ByVal folder As String)
        MyBase.New(name, folder, 2)
    End Sub

    Public ReadOnly Property PstPath As String
        Get
            Return Folder
        End Get
    End Property

End Class
