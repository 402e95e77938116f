''' <summary>
''' File dialogs for the part's forms.
''' </summary>
Public Class clsFileDialogs
    ''' <summary>Asks where to save a file: the chosen path, or Nothing when cancelled.</summary>
    Public Function SaveFile(name As String, ext As String, filter As String) As String
        Using dialog As New SaveFileDialog()
            dialog.FileName = name
            dialog.DefaultExt = ext
            dialog.Filter = filter
            If dialog.ShowDialog() = DialogResult.OK Then Return dialog.FileName
        End Using
        Return Nothing
    End Function
End Class
