Public Class LicenceTests

    <Fact>
    Public Sub TrialHoldsForTenDaysFromTheFirstUse()
        Try
            FirstUse(10)
            Assert.True(New Licensing.LicKey("PhiNieJoe").IsEvalVersion)
            Assert.True(New PKCS7Crypter.LicKey("LICENSE_KEY_PLACEHOLDER").IsEvalVersion)
            FirstUse(11)
            Assert.False(New Licensing.LicKey("PhiNieJoe").IsEvalVersion)
            Assert.False(New PKCS7Crypter.LicKey("LICENSE_KEY_PLACEHOLDER").IsEvalVersion)
        Finally
            FirstUse(0)
        End Try
    End Sub

    ''' <summary>
    ''' The second key is well-formed Base32 and decrypts to a serial whose checksum does not match.
    ''' </summary>
    <Theory>
    <InlineData("NOT-BASE32-01189!")>
    <InlineData("Z7OOT5QDCAOSUN2EKFPGW6EFSI")>
    Public Sub LicenceDialogRefusesAndDoesNotStoreKeysThatLicKeyRefuses(ByVal Key As String)
        FirstUse(30)
        Dim Returned As String = Nothing
        Dim Titles As List(Of String) = Nothing
        Try
            OnUiThread(Sub()
                           Titles = AnsweringDialogs(Function(Dialog)
                                                           Dim KeyBox = Dialog.Controls.Find("KeyBox", True)
                                                           If KeyBox.Length = 0 Then Return False
                                                           KeyBox(0).Text = Key
                                                           CType(Dialog.AcceptButton, Button).PerformClick()
                                                           Return True
                                                       End Function,
                                                       Sub() Returned = Licensing.EasyLicensing.ShowLicenseDialog(Nothing, ""))
                       End Sub)
            Assert.Equal(Key, Returned)
            Assert.Equal({"No License"}, Titles)
            Dim Checker As New Licensing.LicKey("PhiNieJoe")
            Checker.KeyCode = Key
            Assert.Equal(0, CInt(Checker.SerialNo))
            Assert.Equal("", Checker.RegistryLicenseCSV(Licensing.LicKey.Products.PDFCrypter))
            Assert.False(Licensing.LicKey.IsAnythingLicensed)
        Finally
            FirstUse(0)
        End Try
    End Sub

End Class
