' Pulls <Name=Value> pairs out of a text file into a dictionary keyed by name. GetSettings reads
' the whole file through ReadFile and scans it with one shared regular expression, and GetSetting
' builds that dictionary and picks out one key. Nothing is cached, so every call rereads the file.
Imports System.Text.RegularExpressions
Imports System.IO

Public Class ConfigHelper

    ''' <summary>
    ''' The name is letters and digits only and may be empty. The lazy value stops at the first
    ''' '&gt;' on the same line, so "&lt;Port=25&gt;" gives Port and 25, and a value can never
    ''' contain '&gt;'.
    ''' </summary>
    Private Shared PropertyRegEx As New Regex("<(?<Property>[a-zA-Z0-9]*)=(?<Value>.*?)>", RegexOptions.IgnoreCase Or RegexOptions.IgnorePatternWhitespace)

    Private Shared Function ReadFile(ByVal filePath As String) As String

        Dim result As String = Nothing

        If String.IsNullOrEmpty(filePath) Then
            Throw New ArgumentNullException("filePath")
        End If

        If Not File.Exists(filePath) Then
            Throw New IO.FileNotFoundException(filePath)
        End If

        result = File.ReadAllText(filePath)

        Return result

    End Function

    Public Shared Function GetSettings(ByVal filePath As String) As Dictionary(Of String, String)

        Dim settingsDictionary As New Dictionary(Of String, String)

        Dim fileContents As String = ReadFile(filePath)

        Dim mc = PropertyRegEx.Matches(fileContents)

        For Each m As Match In mc

            ' Add throws if a name appears twice in the file, and names are compared
            ' case-sensitively.
            settingsDictionary.Add(m.Groups("Property").Value, m.Groups("Value").Value)

        Next

        Return settingsDictionary

    End Function

    Public Shared Function GetSettings() As Dictionary(Of String, String)

        Return GetSettings(Constants.SETTING_FENVOMEX_CONFIG_FILE)

    End Function

    Public Shared Function GetSetting(ByVal propertyName As String, ByVal filePath As String) As String

        Dim setting As String = Nothing

        Dim currentSettings = GetSettings(filePath)

        ' An absent name yields Nothing rather than an exception.
        If currentSettings.ContainsKey(propertyName) Then
            setting = currentSettings(propertyName)
        End If

        Return setting

    End Function
    Public Shared Function GetSetting(ByVal propertyName As String) As String

        Return GetSetting(propertyName, Constants.SETTING_FENVOMEX_CONFIG_FILE)

    End Function

End Class
