Namespace PrideVio
''' <summary>
''' The names regi uses for Licensing.LoadCOM's registration and creation of COM components.
''' </summary>
Module ComLoader

    Private ReadOnly Loader As New Licensing.LoadCOM

    Public Function DllRegister(ByVal FileNamePath As String) As Boolean
        Return Loader.DllRegister(FileNamePath)
    End Function

    Public Function get_COMObject(ByVal ProgId As String, ByVal FileNamePath As String, ByVal ClassName As String, ByVal ForceCURegister As Boolean) As Object
        Return Loader.ObjectFromFile(ProgId, FileNamePath, ClassName, ForceCURegister)
    End Function

    Public Function MapHCR() As Boolean
        Return Loader.MapHKCLasses2HKCU("Software\Classes")
    End Function

    Public Function clearMapHCR() As Boolean
        Return Loader.MapHKCLasses2HKCU("null")
    End Function

End Module
End Namespace
