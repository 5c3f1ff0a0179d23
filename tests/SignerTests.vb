Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' The CMS Signer's jobs, through its window and the code it calls. The tests' trial holds unless
''' a test lets it run out.
''' </summary>
Public Class SignerTests

    Private Shared Function OpenSslVerifies(ByVal Signature As String, ByVal Content As String, ByVal Pem As Boolean) As Boolean
        Dim Arguments As String = "cms -verify -noverify -binary -inform " & If(Pem, "PEM", "DER") & " -in """ & Signature & """ -out /dev/null"
        If Content IsNot Nothing Then Arguments &= " -content """ & Content & """"
        Using OpenSsl As Process = Process.Start(New ProcessStartInfo("openssl", Arguments) With {.UseShellExecute = False, .RedirectStandardError = True})
            OpenSsl.StandardError.ReadToEnd()
            OpenSsl.WaitForExit()
            Return OpenSsl.ExitCode = 0
        End Using
    End Function

    Private Shared Function DocumentName(ByVal Signer As SignerInfo) As String
        Return Signer.SignedAttributes.Cast(Of CryptographicAttributeObject)().
            Where(Function(Attribute) Attribute.Oid.Value = "1.3.6.1.4.1.311.88.2.1").
            Select(Function(Attribute) CType(Attribute.Values(0), Pkcs9DocumentName).DocumentName).Single()
    End Function

    Private Shared Function NewDocument(ByVal Name As String, ByVal Content As String) As String
        Dim Document As String = Path.Combine(NewFolder(), Name)
        File.WriteAllText(Document, Content)
        Return Document
    End Function

    <Fact>
    Public Sub StartRestoresHashModeAndUUEncodingAndSavesChanges()
        Dim Settings = Global.TelteFen.My.MySettings.Default
        Settings.hash = 1
        Settings.radio = 2
        Settings.UU = True
        Settings.Save()
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Assert.Equal("SHA-1", Window.hash.Text)
                           Assert.True(Window.RadioButton2.Checked)
                           Assert.True(Window.UU.Checked)
                           Window.hash.SelectedIndex = 1
                           Window.RadioButton1.Checked = True
                           Window.UU.Checked = False
                       End Using
                   End Sub)
        Settings.Reload()
        Assert.Equal({2, 1}, {Settings.hash, Settings.radio})
        Assert.False(Settings.UU)
    End Sub

    <Fact>
    Public Sub SignFromTheWindowWritesADetachedSignatureThatVerifies()
        FirstUse(0)
        Dim Document As String = NewDocument("offer.txt", "an offer")
        Dim Signature As String = Path.ChangeExtension(Document, ".p7s")
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Window.RadioButton2.Checked = True
                           Dim Titles = AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, Document, Signature),
                                                         Sub()
                                                             Window.Button1.PerformClick()
                                                             Assert.True(Window.Button1.Enabled)
                                                             Window.Button1.PerformClick()
                                                         End Sub)
                           Assert.Equal({"OK"}, Titles)
                       End Using
                   End Sub)
        Assert.True(OpenSslVerifies(Signature, Document, False))
    End Sub

    ''' <summary>
    ''' A signature, or the content of a signed .p7m, saved where nothing can be written.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SavingToAPlaceThatCannotBeWrittenSaysSo(ByVal AlreadySigned As Boolean)
        FirstUse(0)
        Dim Document As String = NewDocument("offer.txt", "an offer")
        Dim Chosen As String = Document
        If AlreadySigned Then
            Chosen = Document & ".p7m"
            File.WriteAllBytes(Chosen, GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document))
        End If
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Assert.Equal({"Error"}, AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, Chosen, "/proc/offer.p7m"),
                                                                    Sub()
                                                                        Window.Button1.PerformClick()
                                                                        If Not AlreadySigned Then Window.Button1.PerformClick()
                                                                    End Sub))
                       End Using
                   End Sub)
    End Sub

    <Theory>
    <InlineData(1, False, False)>
    <InlineData(2, True, False)>
    <InlineData(2, False, True)>
    Public Sub SignaturesCarryTheHashTheContentAndTheDocumentName(ByVal Hash As Integer, ByVal Detached As Boolean, ByVal UUEncoded As Boolean)
        FirstUse(0)
        Dim Document As String = NewDocument("contract.pdf", "terms and conditions")
        Dim Signature As String = Document & ".sig"
        File.WriteAllBytes(Signature, GarleRio.Crypto.CMS_Signature(Document, Nothing, Hash, Detached, Document, "", UUEncoded))
        Assert.True(OpenSslVerifies(Signature, If(Detached, Document, Nothing), UUEncoded))
        Dim Signer As SignerInfo
        If Detached Then
            Dim Cms As New SignedCms(New ContentInfo(File.ReadAllBytes(Document)), True)
            Cms.Decode(File.ReadAllBytes(Signature))
            Cms.CheckSignature(True)
            Signer = Cms.SignerInfos(0)
        Else
            Dim Content As Byte() = Nothing
            Signer = GarleRio.Crypto.CMS_Signer(File.ReadAllBytes(Signature), Content)
            Assert.Equal("terms and conditions", Text.Encoding.ASCII.GetString(Content))
        End If
        Assert.Equal(If(Hash = 1, "1.3.14.3.2.26", "2.16.840.1.101.3.4.2.1"), Signer.DigestAlgorithm.Value)
        Assert.Equal("contract.pdf", DocumentName(Signer))
        Assert.Equal("alice", Signer.Certificate.GetNameInfo(X509NameType.SimpleName, False))
    End Sub

    <Fact>
    Public Sub OpenASignedP7mSavesItsContentUnderItsDocumentName()
        FirstUse(0)
        Dim Document As String = NewDocument("minutes.txt", "what was said")
        Dim Signed As String = Path.Combine(Path.GetDirectoryName(Document), "mail.p7m")
        File.WriteAllBytes(Signed, GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document))
        File.Delete(Document)
        Global.TelteFen.My.MySettings.Default.Startfolder = Path.GetDirectoryName(Document) & Path.DirectorySeparatorChar
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Assert.Equal({"OK"}, AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, Signed, ""), AddressOf Window.Button1.PerformClick))
                       End Using
                   End Sub)
        Assert.Equal("what was said", File.ReadAllText(Document))
    End Sub

    ''' <summary>
    ''' A dropped .p7m is opened at once; the next click asks for a file again.
    ''' </summary>
    <Fact>
    Public Sub ADroppedFileIsOpenedAndALaterClickAsksForAFile()
        FirstUse(0)
        Dim Document As String = NewDocument("minutes.txt", "what was said")
        Dim Signed As String = Document & ".p7m"
        File.WriteAllBytes(Signed, GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document))
        File.Delete(Document)
        Dim Other As String = NewDocument("agenda.txt", "what to say")
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Assert.Equal({"OK"}, AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, Other, Path.Combine(NewFolder(), "minutes.txt")),
                                                                 Sub()
                                                                     Window.HandleDroppedFiles(Signed)
                                                                     Window.Button1.PerformClick()
                                                                 End Sub))
                           Assert.StartsWith("Sign and Save", Window.Button1.Text)
                       End Using
                   End Sub)
    End Sub

    ''' <summary>
    ''' Signing memo.txt proposes memo.p7m; extracting or decrypting memo.txt.p7m proposes memo.txt.
    ''' </summary>
    <Theory>
    <InlineData("sign")>
    <InlineData("signed")>
    <InlineData("encrypted")>
    Public Sub CancelInTheSaveDialogLeavesTheExistingFileAsItWas(ByVal Kind As String)
        FirstUse(0)
        Dim Document As String = NewDocument("memo.txt", "new words")
        Dim Chosen As String = Document & ".p7m"
        Dim Existing As String = Document
        Select Case Kind
            Case "sign"
                Chosen = Document
                Existing = Path.ChangeExtension(Document, ".p7m")
            Case "signed"
                File.WriteAllBytes(Chosen, GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document))
            Case "encrypted"
                File.WriteAllBytes(Chosen, PKCS7Crypter.Crypto.EncryptFileWithCerts(Document, ForAlice()))
        End Select
        File.WriteAllText(Existing, "old words")
        Global.TelteFen.My.MySettings.Default.Startfolder = Path.GetDirectoryName(Document) & Path.DirectorySeparatorChar
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Window.RadioButton1.Checked = True
                           Assert.Empty(AnsweringDialogs(Function(Dialog) CancelSave(Dialog) OrElse ChooseFile(Dialog, Chosen),
                                                         Sub()
                                                             Window.Button1.PerformClick()
                                                             If Kind = "sign" Then Window.Button1.PerformClick()
                                                         End Sub))
                       End Using
                   End Sub)
        Assert.Equal("old words", File.ReadAllText(Existing))
    End Sub

    ''' <summary>
    ''' A key pressed in the window, as the keyboard gives it to the form.
    ''' </summary>
    Private Shared Sub Press(ByVal Window As Form, ByVal Key As Keys)
        Dim Pressed As Message = Message.Create(Window.Handle, &H100, New IntPtr(Key And Keys.KeyCode), IntPtr.Zero)
        Window.GetType().GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Window, New Object() {Pressed, Key})
    End Sub

    <Fact>
    Public Sub CtrlOOpensAnEncryptedP7mAndDecryptsItBesideIt()
        Dim Document As String = NewDocument("salary.txt", "a secret sum")
        File.WriteAllBytes(Document & ".p7m", PKCS7Crypter.Crypto.EncryptFileWithCerts(Document, ForAlice()))
        File.Delete(Document)
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           Assert.Empty(AnsweringDialogs(Function(Dialog) ChooseFile(Dialog, Document & ".p7m"), Sub() Press(Window, Keys.Control Or Keys.O)))
                       End Using
                   End Sub)
        Assert.Equal("a secret sum", File.ReadAllText(Document))
    End Sub

    <Theory>
    <InlineData(False, False)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub AFileOnTheCommandLineIsSignedOrExtractedAndTheProgramExits(ByVal AlreadySigned As Boolean, ByVal UUEncoded As Boolean)
        FirstUse(0)
        Dim Document As String = NewDocument("order.txt", "ten boxes")
        Dim Argument As String = Document
        If AlreadySigned Then
            Argument = Document & ".p7m"
            File.WriteAllBytes(Argument, GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document))
            File.Delete(Document)
        End If
        Dim Result As String = Path.Combine(Path.GetDirectoryName(Document), If(AlreadySigned, "order.txt", "order.p7m"))
        Assert.Equal({"OK"}, RunSigner({Argument}, Result, False, UUEncoded))
        If AlreadySigned Then
            Assert.Equal("ten boxes", File.ReadAllText(Result))
        Else
            Assert.True(OpenSslVerifies(Result, Nothing, UUEncoded))
        End If
    End Sub

    <Fact>
    Public Sub SigningIsRefusedWhenNeitherLicenceNorTrialHolds()
        FirstUse(11)
        Try
            Dim Document As String = NewDocument("invoice.txt", "to pay")
            Assert.Equal({"No License"}, RunSigner({Document}, Document & ".p7m", True))
            Assert.Equal({Document}, Directory.GetFiles(Path.GetDirectoryName(Document)))
        Finally
            FirstUse(0)
        End Try
    End Sub

    <Fact>
    Public Sub EnterLicenseOpensTheLicenceDialog()
        Dim Shown As Boolean = False
        OnUiThread(Sub()
                       Using Window As New TelteFen.CMSSignerForm()
                           Window.Show()
                           AnsweringDialogs(Function(Dialog)
                                                Shown = Dialog.Controls.Find("KeyBox", True).Length > 0
                                                CType(Dialog.CancelButton, Button).PerformClick()
                                                Return True
                                            End Function, AddressOf Window.EnterLicenseToolStripMenuItem.PerformClick)
                       End Using
                   End Sub)
        Assert.True(Shown)
    End Sub

    <Fact>
    Public Sub CreateCertificateRefusesAnEmptyNameThenMakesACertificateThatSigns()
        FirstUse(0)
        Dim Store As New X509Store("MY", StoreLocation.CurrentUser)
        Dim Titles As List(Of String) = Nothing
        Try
            OnUiThread(Sub()
                           Using Window As New TelteFen.CMSSignerForm()
                               Window.Show()
                               Titles = AnsweringDialogs(Function(Dialog)
                                                             If Not TypeOf Dialog Is TelteFen.Form1 Then Return False
                                                             Dim Creator = CType(Dialog, TelteFen.Form1)
                                                             Creator.CreateButton.PerformClick()
                                                             Creator.HolderName.Text = "Erin Example"
                                                             Creator.Mail.Text = "erin@example.org"
                                                             Creator.CreateButton.PerformClick()
                                                             Return True
                                                         End Function, AddressOf Window.CreateCertificateToolStripMenuItem.PerformClick)
                           End Using
                       End Sub)
            Assert.Equal({"Create Certificate", "Create Certificate"}, Titles)
            Store.Open(OpenFlags.ReadOnly)
            Dim Created = Store.Certificates.Find(X509FindType.FindBySubjectName, "Erin Example", False)
            Assert.Equal(1, Created.Count)
            Assert.True(Created(0).HasPrivateKey)
            Dim Document As String = NewDocument("note.txt", "by erin")
            Dim Signature As Byte() = Nothing
            OnUiThread(Sub() AnsweringDialogs(Function(Dialog) ChooseCertificate(Dialog, "Erin"),
                                              Sub() Signature = GarleRio.Crypto.CMS_Signature(Document, Nothing, 2, False, Document)))
            Dim Content As Byte() = Nothing
            Assert.Equal(Created(0).Thumbprint, GarleRio.Crypto.CMS_Signer(Signature, Content).Certificate.Thumbprint)
        Finally
            Store.Close()
            Store.Open(OpenFlags.ReadWrite)
            For Each Created As X509Certificate2 In Store.Certificates.Find(X509FindType.FindBySubjectName, "Erin Example", False)
                Store.Remove(Created)
            Next
            Store.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WebOpensTheProductPageInTheBrowser()
        Dim Browser As String = NewFolder()
        Dim Opened As String = Path.Combine(Browser, "opened")
        File.WriteAllText(Path.Combine(Browser, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > """ & Opened & """" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Browser, "xdg-open")).WaitForExit()
        Dim SearchPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Browser & ":" & SearchPath)
        Try
            OnUiThread(Sub()
                           Using Window As New TelteFen.CMSSignerForm()
                               Window.Show()
                               Window.WebToolStripMenuItem.PerformClick()
                           End Using
                       End Sub)
            Dim Deadline As Date = Now.AddSeconds(10)
            While Not File.Exists(Opened) AndAlso Now < Deadline
                Threading.Thread.Sleep(100)
            End While
            Assert.Equal("http://www.signer-vendor.example/security-solutions/cms-signer/", File.ReadAllText(Opened).Trim())
        Finally
            Environment.SetEnvironmentVariable("PATH", SearchPath)
        End Try
    End Sub

End Class
