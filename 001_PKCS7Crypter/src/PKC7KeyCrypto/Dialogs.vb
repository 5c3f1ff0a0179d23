Namespace PKC7KeyCrypto
''' <summary>
''' File dialogs set up for the forms; the callers show them.
''' </summary>
Module Dialogs

    Public Function GetOpenFileDialog(ByVal Title As String, ByVal Multiselect As Boolean, ByVal Filter As String) As OpenFileDialog
        Dim Dialog As New OpenFileDialog
        Dialog.Title = Title
        Dialog.Multiselect = Multiselect
        Dialog.Filter = Filter
        Dialog.CheckFileExists = True
        Return Dialog
    End Function

    Public Function GetSaveFileDialog(ByVal Title As String, ByVal Filter As String, ByVal DefaultExt As String) As SaveFileDialog
        Dim Dialog As New SaveFileDialog
        Dialog.Title = Title
        Dialog.Filter = Filter
        Dialog.DefaultExt = DefaultExt
        Dialog.AddExtension = DefaultExt <> ""
        Return Dialog
    End Function

End Module
End Namespace
