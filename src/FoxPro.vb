''' <summary>
''' Formats a date as sortable text, for example 2001-02-03T04:05:06.
''' </summary>
Public Class FoxPro

    Public Shared Function TTOC(ByVal dDate As DateTime) As String
        Return dDate.ToString("yyyy-MM-ddTHH:mm:ss")
    End Function

End Class
