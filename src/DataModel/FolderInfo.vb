' Carries five values describing a folder: a path, an integer item type, an entry ID, an exclusion
' flag and an item count. The constructor takes all five at once, and each property reads or
' writes its backing field directly.
Namespace DataModel
    Public Class FolderInfo
        Private _path As String
        Private _defaultItemType As Integer
        Private _entryID As String
        Private _exclude As Boolean
        Private _numberItems As Integer

        ''' <summary>
        ''' Stores the arguments exactly as given, with no null or range checks, so a negative count
        ''' or a Nothing path is kept.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal defaultItemType As Integer, ByVal entryID As String, ByVal exclude As Boolean, ByVal numberItems As Integer)

            Me._path = path
            Me._defaultItemType = defaultItemType
            Me._entryID = entryID
            Me._exclude = exclude
            Me._numberItems = numberItems

        End Sub

        Public Property Path As String
            Get
                Return Me._path
            End Get
            Set(value As String)
                Me._path = value
            End Set
        End Property

        Public Property DefaultItemType As Integer
            Get
                Return Me._defaultItemType
            End Get
            Set(value As Integer)
                Me._defaultItemType = value
            End Set
        End Property

        Public Property EntryID As String
            Get
                Return Me._entryID
            End Get
            Set(value As String)
                Me._entryID = value
            End Set
        End Property

        ''' <summary>
        ''' Like every setter here, this raises no event and changes nothing else in the object.
        ''' </summary>
        Public Property Exclude As Boolean
            Get
                Return Me._exclude
            End Get
            Set(value As Boolean)
                Me._exclude = value
            End Set
        End Property

        Public Property NumberItems As Integer
            Get
                Return Me._numberItems
            End Get
            Set(value As Integer)
                Me._numberItems = value
            End Set
        End Property

    End Class
End Namespace
