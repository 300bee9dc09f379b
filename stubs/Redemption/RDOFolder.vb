' Stand-in for Redemption's folders: a folder on disk, its subfolders are subfolders and its items
' the *.msg files in it. A default folder's kind is kept in the file folder.kind (see README).
Imports System.IO
Imports System.Runtime.InteropServices

Public Class RDOFolder

    Friend Const KindFileName As String = "folder.kind"

    Private ReadOnly _directory As String

    Friend Sub New(ByVal directory As String, ByVal folderPath As String)
        _directory = directory
        Me.FolderPath = folderPath
    End Sub

    Public ReadOnly Property FolderPath As String

    Public ReadOnly Property Name As String
        Get
            Return FolderPath.Substring(FolderPath.LastIndexOf("\"c) + 1)
        End Get
    End Property

    ''' <summary>
    ''' The hex of the folder path's UTF-8 bytes.
    ''' </summary>
    Public ReadOnly Property EntryID As String
        Get
            ' Redemption's EntryID is the hex of the folder's binary MAPI entry identifier. Here
            ' it follows the path, so the same folder renamed or moved gets another EntryID.
            Return BitConverter.ToString(Text.Encoding.UTF8.GetBytes(FolderPath)).Replace("-", "")
        End Get
    End Property

    ''' <summary>
    ''' The rdoDefaultFolders number of a default folder, else 0.
    ''' </summary>
    Friend ReadOnly Property Kind As Integer
        Get
            Dim kindFile As String = Path.Combine(_directory, KindFileName)
            Return If(File.Exists(kindFile), CInt(File.ReadAllText(kindFile)), 0)
        End Get
    End Property

    Public ReadOnly Property DefaultItemType As Integer
        Get
            Select Case Kind
                Case rdoDefaultFolders.olFolderCalendar
                    Return 1
                Case rdoDefaultFolders.olFolderContacts
                    Return 2
                Case rdoDefaultFolders.olFolderTasks
                    Return 3
                Case rdoDefaultFolders.olFolderJournal
                    Return 4
                Case rdoDefaultFolders.olFolderNotes
                    Return 5
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Public ReadOnly Property Folders As RDOFolders
        Get
            Return New RDOFolders(_directory, FolderPath)
        End Get
    End Property

    Public ReadOnly Property Items As RDOItems
        Get
            Return New RDOItems(_directory)
        End Get
    End Property

End Class

Public Class RDOFolder2
    Inherits RDOFolder

    Friend Sub New(ByVal directory As String, ByVal folderPath As String)
        MyBase.New(directory, folderPath)
    End Sub

End Class

Public Class RDOFolders
    Implements IEnumerable

    Private ReadOnly _directory As String
    Private ReadOnly _folderPath As String

    Friend Sub New(ByVal directory As String, ByVal folderPath As String)
        _directory = directory
        _folderPath = folderPath
    End Sub

    Private Function List() As List(Of RDOFolder2)
        Return Directory.GetDirectories(_directory).OrderBy(Function(d) d, StringComparer.Ordinal).
            Select(Function(d) New RDOFolder2(d, _folderPath & "\" & Path.GetFileName(d))).ToList()
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Directory.GetDirectories(_directory).Length
        End Get
    End Property

    Friend Function ByName(ByVal name As String) As RDOFolder2
        Dim folder As RDOFolder2 = List().FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        If folder Is Nothing Then
            Throw New COMException(String.Format("There is no folder '{0}' in '{1}'.", name, _folderPath), &H8004010F)
        End If
        Return folder
    End Function

    ''' <summary>
    ''' Fails where the folder exists.
    ''' </summary>
    Public Function Add(ByVal name As String, Optional ByVal type As rdoDefaultFolders = 0) As RDOFolder2
        Dim folderDirectory As String = Path.Combine(_directory, name)
        If Directory.Exists(folderDirectory) Then
            Throw New COMException(String.Format("The folder '{0}' exists already.", name), &H80040604)
        End If
        Create(folderDirectory, type)
        Return New RDOFolder2(folderDirectory, _folderPath & "\" & name)
    End Function

    Friend Shared Sub Create(ByVal folderDirectory As String, ByVal type As rdoDefaultFolders)
        Directory.CreateDirectory(folderDirectory)
        If type <> 0 Then
            File.WriteAllText(Path.Combine(folderDirectory, RDOFolder.KindFileName), CInt(type).ToString())
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return List().GetEnumerator()
    End Function

End Class
