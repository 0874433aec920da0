' The three members of the maker's OrganicaLib library that this program calls.

Namespace Global.OrganicaLib

    Public Module OrganicaMessages
        Public Function MsgBox(text As String, title As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, title, buttons, icon)
        End Function
    End Module

    Public Module OrganicaStrings
        ''' <summary>Takes the quote off both ends of the text, where it stands at both.</summary>
        Public Function Dequote(text As String, quote As String) As String
            If text.Length >= 2 * quote.Length AndAlso text.StartsWith(quote) AndAlso text.EndsWith(quote) Then
                Return text.Substring(quote.Length, text.Length - 2 * quote.Length)
            End If
            Return text
        End Function
    End Module

    Public Module OrganicaFiles
        ''' <summary>The file's name without its extension.</summary>
        Public Function BaseName(file As FileInfo) As String
            Return Path.GetFileNameWithoutExtension(file.Name)
        End Function
    End Module

End Namespace
