Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The crypter's jobs as a user runs them: choose a file, press "Do Crypto Operation".
''' </summary>
Public Class CrypterWindowTests

    ''' <summary>
    ''' Chooses the file and runs, with controls checked for use from another thread, as under a
    ''' debugger.
    ''' </summary>
    Private Shared Function Run(ByVal Window As PKCS7Crypter.IxdaRen, ByVal Choose As Button, ByVal FilePath As String,
                                ByVal Answer As Func(Of Form, Boolean)) As List(Of String)
        Control.CheckForIllegalCrossThreadCalls = True
        Try
            Return AnsweringDialogs(Function(Dialog) Answer(Dialog) OrElse ChooseFile(Dialog, FilePath),
                                    Sub()
                                        Choose.PerformClick()
                                        Assert.False(Window.AlwaysFolder.Enabled)
                                        Window.Button3.PerformClick()
                                        WaitFor(Window.BackgroundWorker1)
                                    End Sub)
        Finally
            Control.CheckForIllegalCrossThreadCalls = False
        End Try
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
    Public Sub EncryptWithBothStoresOffIsForTheAlwaysRecipientAlone()
        Dim Plain As String = Path.Combine(NewFolder(), "plan.txt")
        File.WriteAllText(Plain, "next year")
        Try
            OnUiThread(Sub()
                           Using Window As New PKCS7Crypter.IxdaRen()
                               Window.Show()
                               Window.MyStore.Checked = False
                               Window.AddressbookStore.Checked = False
                               Window.folder.Text = ""
                               Window.AlwaysFolder.Text = Path.Combine(Certificates, "always")
                               Assert.Equal({"Ready"}, Run(Window, Window.Button1, Plain, Function(Dialog) False))
                               Assert.Equal({"E=bob@example.org, CN=bob"}, Window.ListBox1.Items.Cast(Of String)())
                           End Using
                       End Sub)
        Finally
            Global.My.MySettings.Default.MyStore = True
            Global.My.MySettings.Default.AddressbookStore = True
            Global.My.MySettings.Default.Save()
        End Try
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EncryptAndDecryptAreRefusedWhenNeitherLicenceNorTrialHolds(ByVal Decrypt As Boolean)
        Dim Chosen As String = Path.Combine(NewFolder(), "plan.txt")
        File.WriteAllText(Chosen, "next year")
        If Decrypt Then
            File.WriteAllBytes(Chosen & ".p7m", PKCS7Crypter.Crypto.EncryptFileWithCerts(Chosen, ForAlice()))
            File.Delete(Chosen)
            Chosen &= ".p7m"
        End If
        FirstUse(11)
        Dim Domain As AppDomain = ProgramDomain("App")
        Try
            Dim Crypter = CType(Domain.CreateInstanceAndUnwrap(GetType(FreshStart).Assembly.FullName, GetType(FreshStart).FullName), FreshStart)
            Assert.Equal({"No License", "License"}, Crypter.Run(Chosen, Decrypt))
        Finally
            AppDomain.Unload(Domain)
            FirstUse(0)
        End Try
        Assert.Equal({Chosen}, Directory.GetFiles(Path.GetDirectoryName(Chosen)))
    End Sub

    ''' <summary>
    ''' The crypter's window in an application domain of its own, with fresh statics as at the
    ''' program's start, so that no licence result of an earlier test carries over.
    ''' </summary>
    Public Class FreshStart
        Inherits MarshalByRefObject

        Public Function Run(ByVal Chosen As String, ByVal Decrypt As Boolean) As String()
            Using Window As New PKCS7Crypter.IxdaRen()
                Window.Show()
                Return CrypterWindowTests.Run(Window, If(Decrypt, Window.Button2, Window.Button1), Chosen, Function(Dialog) False).ToArray()
            End Using
        End Function

    End Class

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
    Public Sub CancelInTheSaveDialogLeavesTheExistingFileAsItWas()
        Dim Plain As String = Path.Combine(NewFolder(), "report.pdf")
        File.WriteAllText(Plain, "new figures")
        File.WriteAllBytes(Plain & ".p7m", PKCS7Crypter.Crypto.EncryptFileWithCerts(Plain, ForAlice()))
        File.WriteAllText(Plain, "old figures")
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Empty(Run(Window, Window.Button2, Plain & ".p7m", AddressOf CancelSave))
                       End Using
                   End Sub)
        Assert.Equal("old figures", File.ReadAllText(Plain))
    End Sub

    ''' <summary>
    ''' Without a document name (as openssl signs), the content goes beside the .p7m under its name.
    ''' </summary>
    <Theory>
    <InlineData("minutes.txt", "minutes.txt")>
    <InlineData("", "letter.txt")>
    Public Sub DecryptOfASignedP7mWritesItsContentUnderItsDocumentName(ByVal DocumentName As String, ByVal Expected As String)
        Dim Folder As String = NewFolder()
        Dim Signed As String = Path.Combine(Folder, "letter.txt.p7m")
        Dim Signer As New X509Certificate2Collection(New X509Certificate2(Path.Combine(Certificates, "alice.pfx"), "test"))
        File.WriteAllBytes(Signed, PKCS7Crypter.Crypto.CMS_Signature(Text.Encoding.ASCII.GetBytes("signed words"), Signer, 2, False, DocumentName))
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Equal({"Ready"}, Run(Window, Window.Button2, Signed, Function(Dialog) False))
                       End Using
                   End Sub)
        Assert.Equal("signed words", File.ReadAllText(Path.Combine(Folder, Expected)))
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
