' Stand-in for Redemption's items: an item file is UTF-8 text, one "Name: value" a line, named as
' the item's members; the file name without .msg is its EntryID (see README).
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Public Class RDOItems

    Private ReadOnly _directory As String
    Private _found As IEnumerator(Of RDOMail)

    Friend Sub New(ByVal directory As String)
        _directory = directory
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Directory.GetFiles(_directory, "*.msg").Length
        End Get
    End Property

    ''' <summary>
    ''' An unsaved item with a new EntryID.
    ''' </summary>
    Public Function Add(ByVal type As Object) As RDOMail
        ' The type argument is ignored, so every new item is a plain RDOMail whose MessageClass
        ' reads as IPM.Note. Redemption's Add makes an item of the requested kind or message
        ' class.
        Return New RDOMail(_directory, Guid.NewGuid().ToString("N").ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Takes "Property op value", op one of = &lt;&gt; &lt; &gt; &lt;= &gt;=, the value optionally in
    ''' single quotes with '' for '. Dates compare as dates, the rest as text. Returns the first
    ''' match in EntryID order, or Nothing.
    ''' </summary>
    Public Function Find(ByVal filter As String) As RDOMail
        ' Redemption's Find accepts SQL-style restrictions joined with AND and OR. This pattern
        ' reads one comparison, and whatever follows the operator becomes the value to compare,
        ' any AND or OR included.
        Dim parts As Match = Regex.Match(filter, "^\s*\[?(\w+)\]?\s*(<>|<=|>=|=|<|>)\s*(.*?)\s*$")
        If Not parts.Success Then
            Throw New COMException(String.Format("Cannot parse the filter '{0}'.", filter), &H80070057)
        End If
        Dim propertyName As String = parts.Groups(1).Value
        Dim op As String = parts.Groups(2).Value
        Dim value As String = parts.Groups(3).Value
        If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
            value = value.Substring(1, value.Length - 2).Replace("''", "'")
        End If
        Dim items As List(Of RDOMail) = Directory.GetFiles(_directory, "*.msg").OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) RDOMail.Load(f)).ToList()
        _found = items.Where(Function(item) Matches(Compare(item, propertyName, value), op)).GetEnumerator()
        Return FindNext()
    End Function

    Public Function FindNext() As RDOMail
        Return If(_found IsNot Nothing AndAlso _found.MoveNext(), _found.Current, Nothing)
    End Function

    Private Shared Function Compare(ByVal item As RDOMail, ByVal propertyName As String, ByVal value As String) As Integer
        Dim member As PropertyInfo = item.GetType().GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If member Is Nothing Then
            Throw New COMException(String.Format("Items have no property '{0}'.", propertyName), &H80070057)
        End If
        Dim actual As Object = member.GetValue(item, Nothing)
        If TypeOf actual Is Date Then
            Return CDate(actual).CompareTo(Date.Parse(value, CultureInfo.InvariantCulture))
        End If
        Return String.Compare(CStr(actual), value, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Matches(ByVal comparison As Integer, ByVal op As String) As Boolean
        Select Case op
            Case "="
                Return comparison = 0
            Case "<>"
                Return comparison <> 0
            Case "<"
                Return comparison < 0
            Case ">"
                Return comparison > 0
            Case "<="
                Return comparison <= 0
            Case Else
                Return comparison >= 0
        End Select
    End Function

End Class

Public Class RDOMail

    Private Const DateFormat As String = "yyyy-MM-ddTHH:mm:ss"

    Private ReadOnly _directory As String
    Private ReadOnly _fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal directory As String, ByVal entryID As String)
        _directory = directory
        Me.EntryID = entryID
    End Sub

    Friend Shared Function Load(ByVal file As String) As RDOMail
        Dim item As New RDOMail(Path.GetDirectoryName(file), Path.GetFileNameWithoutExtension(file))
        item.Import(file, rdoSaveAsType.olMSG)
        If item.MessageClass = "IPM.Contact" Then
            item = New RDOContactItem(item._directory, item.EntryID)
            item.Import(file, rdoSaveAsType.olMSG)
        End If
        Return item
    End Function

    Protected Function Field(ByVal name As String) As String
        Dim value As String = Nothing
        _fields.TryGetValue(name, value)
        Return value
    End Function

    Public ReadOnly Property EntryID As String

    Public ReadOnly Property MessageClass As String
        Get
            Return If(Field("MessageClass"), "IPM.Note")
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Return Field("Subject")
        End Get
    End Property

    Public ReadOnly Property [To] As String
        Get
            Return Field("To")
        End Get
    End Property

    ''' <summary>
    ''' Nothing for an item with neither SenderName nor SenderEmailAddress, such as a contact.
    ''' </summary>
    Public ReadOnly Property Sender As RDOAddressEntry
        Get
            If Field("SenderName") Is Nothing AndAlso Field("SenderEmailAddress") Is Nothing Then
                Return Nothing
            End If
            Return New RDOAddressEntry(Field("SenderName"), Field("SenderEmailAddress"))
        End Get
    End Property

    ''' <summary>
    ''' An item without a send time gives Outlook's "none" date, 4501-01-01.
    ''' </summary>
    Public ReadOnly Property SentOn As Date
        Get
            Dim value As String = Field("SentOn")
            Return If(value Is Nothing, #1/1/4501#, Date.ParseExact(value, DateFormat, CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property Attachments As RDOAttachments
        Get
            Return New RDOAttachments(If(Field("Attachments"), "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Length)
        End Get
    End Property

    ''' <summary>
    ''' The saved file's write time; an unsaved item's is now.
    ''' </summary>
    Public ReadOnly Property LastModificationTime As Date
        Get
            Dim file As String = Path.Combine(_directory, EntryID & ".msg")
            Return If(IO.File.Exists(file), IO.File.GetLastWriteTime(file), Date.Now)
        End Get
    End Property

    Public WriteOnly Property Sent As Boolean
        Set(ByVal value As Boolean)
            _fields("Sent") = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Reads the fields of an item file over this item's.
    ''' </summary>
    Public Sub Import(ByVal path As String, ByVal type As rdoSaveAsType)
        ' The type argument is ignored. The file is read as this stub's text lines, not parsed as
        ' an Outlook MSG file as Redemption's Import with olMSG does.
        For Each line In File.ReadAllLines(path)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then
                _fields(line.Substring(0, colon)) = line.Substring(colon + 1).TrimStart(" "c)
            End If
        Next
    End Sub

    Public Sub Save()
        SaveAs(Path.Combine(_directory, EntryID & ".msg"), rdoSaveAsType.olMSG)
    End Sub

    Public Sub SaveAs(ByVal path As String, ByVal type As rdoSaveAsType)
        File.WriteAllLines(path, _fields.Select(Function(f) f.Key & ": " & f.Value))
    End Sub

End Class

Public Class RDOContactItem
    Inherits RDOMail

    Friend Sub New(ByVal directory As String, ByVal entryID As String)
        MyBase.New(directory, entryID)
    End Sub

    Public ReadOnly Property Email1Address As String
        Get
            Return Field("Email1Address")
        End Get
    End Property

    Public ReadOnly Property FileAs As String
        Get
            Return Field("FileAs")
        End Get
    End Property

    Public ReadOnly Property BusinessAddress As String
        Get
            Return Field("BusinessAddress")
        End Get
    End Property

    Public ReadOnly Property HomeAddress As String
        Get
            Return Field("HomeAddress")
        End Get
    End Property

    Public ReadOnly Property MailingAddress As String
        Get
            Return Field("MailingAddress")
        End Get
    End Property

    Public ReadOnly Property BusinessTelephoneNumber As String
        Get
            Return Field("BusinessTelephoneNumber")
        End Get
    End Property

    Public ReadOnly Property CarTelephoneNumber As String
        Get
            Return Field("CarTelephoneNumber")
        End Get
    End Property

    Public ReadOnly Property BusinessFaxNumber As String
        Get
            Return Field("BusinessFaxNumber")
        End Get
    End Property

    Public ReadOnly Property HomeTelephoneNumber As String
        Get
            Return Field("HomeTelephoneNumber")
        End Get
    End Property

    Public ReadOnly Property MobileTelephoneNumber As String
        Get
            Return Field("MobileTelephoneNumber")
        End Get
    End Property

End Class

Public Class RDOAddressEntry

    Public ReadOnly Property Name As String
    Public ReadOnly Property Address As String

    Friend Sub New(ByVal name As String, ByVal address As String)
        Me.Name = name
        Me.Address = address
    End Sub

End Class

Public Class RDOAttachments

    Public ReadOnly Property Count As Integer

    Friend Sub New(ByVal count As Integer)
        Me.Count = count
    End Sub

End Class
