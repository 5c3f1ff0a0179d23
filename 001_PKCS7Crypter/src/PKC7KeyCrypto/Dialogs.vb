Namespace PKC7KeyCrypto
''' <summary>
''' File dialogs set up for the forms; the callers show them.
''' </summary>
Module Dialogs

    Public Function GetOpenFileDialog(ByVal Title As String, ByVal Multiselect As Boolean, ByVal Filter As String) As OpenFileDialog
        Return New OpenFileDialog With {.Title = Title, .Multiselect = Multiselect, .Filter = Filter, .CheckFileExists = True}
    End Function

    Public Function GetSaveFileDialog(ByVal Title As String, ByVal Filter As String, ByVal DefaultExt As String) As SaveFileDialog
        Return New SaveFileDialog With {.Title = Title, .Filter = Filter, .DefaultExt = DefaultExt, .AddExtension = DefaultExt <> ""}
    End Function

End Module
End Namespace
