' Stand-in for Redemption's RDO session. There is no MAPI and no Outlook profile on this machine, so
' the session keeps its stores as folders on disk under $RDO_PROFILE (default "profile" in the
' working directory). DorvaLia64.dll hands it out through DllGetClassObject (see README).
Imports System.IO
Imports System.Runtime.InteropServices

<ComImport(), Guid("6F1D3A52-8C47-4E0B-9B2A-3D5C7E9F1A24"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IRDOSession
    Property AuthKey As String
    ReadOnly Property LoggedOn As Boolean
    Sub Logon()
    Sub Logoff()
    ReadOnly Property Stores As RDOStores
    Function GetFolderFromPath(ByVal path As String) As RDOFolder
    Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
    ReadOnly Property OutlookVersion As String
End Interface

<ComImport(), Guid("0B7E4C19-2D86-4A3F-A5E1-8C94F2D06B37"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface RDOSession
    Inherits IRDOSession
End Interface

Public Enum rdoDefaultFolders
    olFolderDeletedItems = 3
    olFolderSentMail = 5
    olFolderInbox = 6
    olFolderCalendar = 9
    olFolderContacts = 10
    olFolderJournal = 11
    olFolderNotes = 12
    olFolderTasks = 13
    olFolderDrafts = 16
End Enum

Public Enum rdoSaveAsType
    olMSG = 3
End Enum

Public Enum rdoStoreType
    olStoreDefault = 1
End Enum

Public Class RDOSessionClass
    Implements RDOSession

    Private Shared ReadOnly DefaultFolderNames As New Dictionary(Of rdoDefaultFolders, String) From {
        {rdoDefaultFolders.olFolderInbox, "Inbox"}, {rdoDefaultFolders.olFolderSentMail, "Sent Items"},
        {rdoDefaultFolders.olFolderDrafts, "Drafts"}, {rdoDefaultFolders.olFolderDeletedItems, "Deleted Items"},
        {rdoDefaultFolders.olFolderCalendar, "Calendar"}, {rdoDefaultFolders.olFolderContacts, "Contacts"},
        {rdoDefaultFolders.olFolderJournal, "Journal"}, {rdoDefaultFolders.olFolderNotes, "Notes"},
        {rdoDefaultFolders.olFolderTasks, "Tasks"}}

    ' The profile folder while logged on, else Nothing.
    Private _profile As String

    ''' <summary>
    ''' Called by DorvaLia64.dll's class factory: a new session's COM interface pointer.
    ''' </summary>
    Public Shared Function NewSessionPointer() As IntPtr
        Return Marshal.GetIUnknownForObject(New RDOSessionClass())
    End Function

    ''' <summary>
    ''' Kept, not checked.
    ''' </summary>
    Public Property AuthKey As String Implements IRDOSession.AuthKey

    Public ReadOnly Property LoggedOn As Boolean Implements IRDOSession.LoggedOn
        Get
            Return _profile IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' A profile without stores.txt gets the store "Personal Folders" with the default folders.
    ''' A profile that cannot be made fails the logon, as MAPI does.
    ''' </summary>
    Public Sub Logon() Implements IRDOSession.Logon
        Dim profile As String = Path.GetFullPath(If(Environment.GetEnvironmentVariable("RDO_PROFILE"), "profile"))
        Try
            If Not File.Exists(Path.Combine(profile, RDOStores.ListFileName)) Then
                For Each folder In DefaultFolderNames
                    RDOFolders.Create(Path.Combine(profile, "Personal Folders", folder.Value), folder.Key)
                Next
                File.WriteAllText(Path.Combine(profile, RDOStores.ListFileName), "Personal Folders|Personal Folders" & vbLf)
            End If
        Catch ex As IOException
            ' Mono gives some IOExceptions a positive HResult, which COM would take for success.
            Throw New COMException(ex.Message, &H80040111)
        End Try
        _profile = profile
    End Sub

    Public Sub Logoff() Implements IRDOSession.Logoff
        _profile = Nothing
    End Sub

    Public ReadOnly Property Stores As RDOStores Implements IRDOSession.Stores
        Get
            If _profile Is Nothing Then
                Throw New COMException("The session is not logged on.", &H80040605)
            End If
            Return New RDOStores(_profile)
        End Get
    End Property

    ''' <summary>
    ''' Takes "\\store\a\b", or "a\b" under the default store.
    ''' </summary>
    Public Function GetFolderFromPath(ByVal path As String) As RDOFolder Implements IRDOSession.GetFolderFromPath
        Dim names As String() = path.Split("\"c)
        Dim folder As RDOFolder
        If path.StartsWith("\\") Then
            folder = Stores.ByName(names(2)).IPMRootFolder
            names = names.Skip(3).ToArray()
        Else
            folder = Stores(1).IPMRootFolder
        End If
        For Each name In names.Where(Function(n) n.Length > 0)
            folder = folder.Folders.ByName(name)
        Next
        Return folder
    End Function

    Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder Implements IRDOSession.GetDefaultFolder
        Return Stores(1).GetDefaultFolder(folderType)
    End Function

    Public ReadOnly Property OutlookVersion As String Implements IRDOSession.OutlookVersion
        Get
            Return "16.0"
        End Get
    End Property

End Class
