Namespace PKC7KeyCrypto
''' <summary>
''' Conversions of Base64 text, used by the PlainHelperThreadSafe wrappers.
''' </summary>
Module StringModule

    Public Function Base64ToBA(ByVal Base64Number As String) As Byte()
        Return Convert.FromBase64String(Base64Number)
    End Function

    ''' <summary>
    ''' Upper-case hex of the decoded bytes, e.g. "AQAB" gives "010001".
    ''' </summary>
    Public Function Base64ToHEX(ByVal Base64Number As String) As String
        Return BitConverter.ToString(Base64ToBA(Base64Number)).Replace("-", "")
    End Function

    ''' <summary>
    ''' The decoded bytes read as one big-endian number, e.g. "AQAB" gives 65537.
    ''' </summary>
    Public Function Base64ToInteger(ByVal Base64Number As String) As Long
        Dim Result As Long = 0
        For Each Part As Byte In Base64ToBA(Base64Number)
            Result = Result * 256 + Part
        Next
        Return Result
    End Function

End Module
End Namespace
