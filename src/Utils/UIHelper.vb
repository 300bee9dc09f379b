Namespace Utils
    ''' <summary>
    ''' Sets a text box's text from any thread, invoking on the control's own thread when needed.
    ''' </summary>
    Public Class UIHelper

        Private Delegate Sub SetTextBoxDelegate(ByVal textBox As TextBox, ByVal text As String, ByVal append As Boolean)

        Public Shared Sub SetTextBox(ByVal textBox As TextBox, ByVal text As String, ByVal append As Boolean)
            If textBox.InvokeRequired Then
                textBox.Invoke(New SetTextBoxDelegate(AddressOf SetTextBox), textBox, text, append)
            ElseIf append Then
                textBox.AppendText(text)
            Else
                textBox.Text = text
            End If
        End Sub

    End Class
End Namespace
