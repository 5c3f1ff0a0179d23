Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The crypter's jobs as a user runs them: choose a file, press "Do Crypto Operation".
''' </summary>
Public Class CrypterWindowTests

    Private Shared Function Run(ByVal Window As PKCS7Crypter.IxdaRen, ByVal Choose As Button, ByVal FilePath As String,
                                ByVal Answer As Func(Of Form, Boolean)) As List(Of String)
        Return AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, FilePath) OrElse Answer(Dialog),
                                Sub()
                                    Choose.PerformClick()
                                    Assert.False(Window.AlwaysFolder.Enabled)
                                    Window.Button3.PerformClick()
                                    WaitFor(Window.BackgroundWorker1)
                                End Sub)
    End Function

    <Fact>
    Public Sub EncryptWritesTheP7mForTheChosenAndTheAlwaysRecipientsAfterAskingToOverwrite()
        Dim Folder As String = NewFolder()
        Dim Plain As String = Path.Combine(Folder, "report.pdf")
        File.WriteAllText(Plain, "quarterly figures")
        File.WriteAllText(Plain & ".p7m", "old")
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Window.AlwaysFolder.Text = Path.Combine(Certificates, "always")
                           Dim Titles = Run(Window, Window.Button1, Plain,
                                            Function(Dialog) ChooseCertificate(Dialog, "alice") OrElse
                                                (Dialog.Text = "File exists" AndAlso Answer(Dialog, "Yes")))
                           Assert.Equal({"Ready"}, Titles)
                           Assert.Equal({"E=alice@example.org, CN=alice", "E=bob@example.org, CN=bob"}, Window.ListBox1.Items.Cast(Of String)())
                           Assert.Equal("You should be able to decrypt the file on the local machine", Window.ToolStripStatusLabel1.Text)
                           Assert.True(Window.AlwaysFolder.Enabled)
                       End Using
                   End Sub)
        Dim Envelope As New EnvelopedCms()
        Envelope.Decode(File.ReadAllBytes(Plain & ".p7m"))
        Envelope.Decrypt(New X509Certificate2Collection(New X509Certificate2(Path.Combine(Certificates, "bob.pfx"), "test")))
        Assert.Equal("quarterly figures", Text.Encoding.ASCII.GetString(Envelope.ContentInfo.Content))
        Assert.Equal(Path.Combine(Certificates, "always"), Global.My.MySettings.Default.AlwaysFolderStore)
    End Sub

    <Fact>
    Public Sub DecryptWritesTheOriginalBesideTheP7m()
        Dim Folder As String = NewFolder()
        Dim Plain As String = Path.Combine(Folder, "report.pdf")
        Dim Original As Byte() = Enumerable.Range(0, 3000).Select(Function(Index) CByte(Index Mod 251)).ToArray()
        File.WriteAllBytes(Plain, Original)
        Dim Recipients As New X509Certificate2Collection({New X509Certificate2(Path.Combine(Certificates, "bob.cer")),
                                                          New X509Certificate2(Path.Combine(Certificates, "alice.cer"))})
        File.WriteAllBytes(Plain & ".p7m", PKCS7Crypter.Crypto.EncryptFileWithCerts(Plain, Recipients))
        File.Delete(Plain)
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Equal({"Ready"}, Run(Window, Window.Button2, Plain & ".p7m", Function(Dialog) False))
                           Assert.Equal({"E=alice@example.org, CN=alice"}, Window.ListBox1.Items.Cast(Of String)())
                       End Using
                   End Sub)
        Assert.Equal(Original, File.ReadAllBytes(Plain))
    End Sub

    <Fact>
    Public Sub DecryptOfASignedP7mWritesItsContentUnderItsDocumentName()
        Dim Folder As String = NewFolder()
        Dim Signed As String = Path.Combine(Folder, "mail.p7m")
        Dim Signer As New X509Certificate2Collection(New X509Certificate2(Path.Combine(Certificates, "alice.pfx"), "test"))
        File.WriteAllBytes(Signed, PKCS7Crypter.Crypto.CMS_Signature(Text.Encoding.ASCII.GetBytes("signed words"), Signer, 2, False, "letter.txt"))
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Equal({"Ready"}, Run(Window, Window.Button2, Signed, Function(Dialog) False))
                       End Using
                   End Sub)
        Assert.Equal("signed words", File.ReadAllText(Path.Combine(Folder, "letter.txt")))
    End Sub

    <Fact>
    Public Sub DecryptOfAP7mForSomebodyElseWritesNothing()
        Dim Folder As String = NewFolder()
        Dim Plain As String = Path.Combine(Folder, "note.txt")
        File.WriteAllText(Plain, "for bob only")
        Dim ForBob As New X509Certificate2Collection(New X509Certificate2(Path.Combine(Certificates, "bob.cer")))
        File.WriteAllBytes(Plain & ".p7m", PKCS7Crypter.Crypto.EncryptFileWithCerts(Plain, ForBob))
        File.Delete(Plain)
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Empty(Run(Window, Window.Button2, Plain & ".p7m", Function(Dialog) False))
                           Assert.True(Window.AlwaysFolder.Enabled)
                       End Using
                   End Sub)
        Assert.Equal({Plain & ".p7m"}, Directory.GetFiles(Folder))
    End Sub

    Private Shared Function Answer(ByVal Dialog As Form, ByVal ButtonText As String) As Boolean
        Dim Chosen = Dialog.Controls.OfType(Of Button)().FirstOrDefault(Function(Button) Button.Text = ButtonText)
        If Chosen Is Nothing Then Return False
        Chosen.PerformClick()
        Return True
    End Function

End Class
