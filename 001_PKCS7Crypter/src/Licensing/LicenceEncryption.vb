Imports System.Security.Cryptography
Imports System.Text

Namespace LicenceEncryption
''' <summary>
''' Symmetric encryption of the licence serial: Rijndael in CBC mode with PKCS #7 padding, so a
''' 12-byte serial becomes one 16-byte block.
''' </summary>
Friend Class Symmetric

    Public Enum Provider
        Rijndael
    End Enum

    Private ReadOnly Algorithm As SymmetricAlgorithm

    ''' <summary>
    ''' With UseDefaultInitializationVector the IV is all zeros, so the same key always gives the
    ''' same output; otherwise this instance makes a random one.
    ''' </summary>
    Public Sub New(ByVal Kind As Provider, ByVal UseDefaultInitializationVector As Boolean)
        Algorithm = New RijndaelManaged()
        If UseDefaultInitializationVector Then Algorithm.IV = New Byte(Algorithm.BlockSize \ 8 - 1) {}
    End Sub

    Public Function Encrypt(ByVal Plain As Data, ByVal Key As Data) As Data
        Using Transform As ICryptoTransform = Algorithm.CreateEncryptor(Key.Bytes, Algorithm.IV)
            Return New Data(Transform.TransformFinalBlock(Plain.Bytes, 0, Plain.Bytes.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal Encrypted As Data, ByVal Key As Data) As Data
        Using Transform As ICryptoTransform = Algorithm.CreateDecryptor(Key.Bytes, Algorithm.IV)
            Return New Data(Transform.TransformFinalBlock(Encrypted.Bytes, 0, Encrypted.Bytes.Length))
        End Using
    End Function

End Class

''' <summary>
''' Bytes given as text (UTF-8), as raw bytes or as Base32.
''' </summary>
Friend Class Data

    Public Property Bytes As Byte() = {}

    Public Sub New()
    End Sub

    Public Sub New(ByVal Text As String)
        Bytes = Encoding.UTF8.GetBytes(Text)
    End Sub

    Public Sub New(ByVal Value As Byte())
        Bytes = Value
    End Sub

    Public Property Base32 As String
        Get
            Return ToBase32()
        End Get
        Set(ByVal value As String)
            Bytes = Licensing.Base32.FromBase32String(value)
        End Set
    End Property

    Public Function ToBase32() As String
        Return Licensing.Base32.ToBase32String(Bytes, False)
    End Function

End Class
End Namespace

Namespace Licensing
''' <summary>
''' Base32 of RFC 4648 (alphabet A-Z, 2-7).
''' </summary>
Module Base32

    Private Const Alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    ''' <summary>
    ''' With Padding the text is filled with "=" to a multiple of eight characters.
    ''' </summary>
    Public Function ToBase32String(ByVal Input As Byte(), ByVal Padding As Boolean) As String
        Dim Result As New StringBuilder()
        Dim Buffer As Integer = 0
        Dim BitsLeft As Integer = 0
        For Each Part As Byte In Input
            Buffer = ((Buffer << 8) Or Part) And &HFFF
            BitsLeft += 8
            While BitsLeft >= 5
                BitsLeft -= 5
                Result.Append(Alphabet((Buffer >> BitsLeft) And 31))
            End While
        Next
        If BitsLeft > 0 Then Result.Append(Alphabet((Buffer << (5 - BitsLeft)) And 31))
        If Padding Then
            While Result.Length Mod 8 <> 0
                Result.Append("="c)
            End While
        End If
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Reads either case and ignores padding; any other character is a FormatException.
    ''' </summary>
    Public Function FromBase32String(ByVal Input As String) As Byte()
        Dim Result As New List(Of Byte)
        Dim Buffer As Integer = 0
        Dim BitsLeft As Integer = 0
        For Each Letter As Char In Input.TrimEnd("="c).ToUpperInvariant()
            Dim Value As Integer = Alphabet.IndexOf(Letter)
            If Value < 0 Then Throw New FormatException("Not a Base32 character: " & Letter)
            Buffer = ((Buffer << 5) Or Value) And &HFFF
            BitsLeft += 5
            If BitsLeft >= 8 Then
                BitsLeft -= 8
                Result.Add(CByte((Buffer >> BitsLeft) And 255))
            End If
        Next
        Return Result.ToArray()
    End Function

End Module
End Namespace
