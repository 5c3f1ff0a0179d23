''' <summary>
''' Does a COM client's part and no more: creates a COM class of the program by its ProgId, calls
''' one member late bound and writes the result.
'''
'''   ComClient [-out file] ProgId Member [argument ...]
'''
''' An argument "@path" stands for the bytes of that file; whole numbers and True/False are passed
''' as such, anything else as text. A byte array result is written to the -out file (default
''' Member.bin), anything else is printed.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim Output As String = ""
        If Args.Length > 1 AndAlso Args(0) = "-out" Then
            Output = Args(1)
            Args = Args.Skip(2).ToArray()
        End If
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: ComClient [-out file] ProgId Member [argument ...]")
            Return 2
        End If
        Dim Server As Object = CreateObject(Args(0))
        Dim Result As Object = CallByName(Server, Args(1), CallType.Get, Args.Skip(2).Select(AddressOf Argument).ToArray())
        If TypeOf Result Is Byte() Then
            If Output = "" Then Output = Args(1) & ".bin"
            IO.File.WriteAllBytes(Output, CType(Result, Byte()))
            Console.WriteLine(Output & ": " & CType(Result, Byte()).Length & " bytes")
        Else
            Console.WriteLine(Result)
        End If
        Return 0
    End Function

    Private Function Argument(ByVal Text As String) As Object
        Dim Number As Integer
        Dim Flag As Boolean
        If Text.StartsWith("@") Then Return IO.File.ReadAllBytes(Text.Substring(1))
        If Integer.TryParse(Text, Number) AndAlso Number.ToString() = Text Then Return Number
        If Boolean.TryParse(Text, Flag) Then Return Flag
        Return Text
    End Function

End Module
