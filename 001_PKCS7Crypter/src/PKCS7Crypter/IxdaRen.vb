' Encrypts a chosen file into a PKCS #7 .p7m file for certificates from the selected stores and
' folders, and decrypts .p7m files back to their content, in a Windows Forms window. Button1 or
' Button2 puts the picked file into _actionFile and enables Button3. Button3 starts
' BackgroundWorker1, whose DoWork runs DoCryptoWork on the UI thread through Me.Invoke. Either the
' 100 percent progress report or completion re-enables the controls through ea. Store choices,
' folders, the last folder and the window position live in My.Settings, and the Loading flag stops
' the change handlers from saving while Load fills the controls.
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports PKC7KeyCrypto.PlainHelper

Namespace PKCS7Crypter


Public Class IxdaRen

    ''' <summary>
    ''' Selects the branding in Load. The value 1 gives the alternate title, logo and certificate
    ''' filters; any other value gives the default title and logo with empty filters.
    ''' </summary>
    Private Const Customer As Integer = 0
    Private Const Force_TimeExpriration = False
    ''' <summary>
    ''' Copied into Crypto.IssuerFilter and Crypto.CertFilter for the length of one encryption call.
    ''' They are set only in the Customer = 1 branch of Load.
    ''' </summary>
    Dim IssuerFilter As String = ""
    Dim CertFilter As String = ""

    ''' <summary>
    ''' Last license key text. DoLic loads it from settings on first use and hands it back to the
    ''' license dialog, so the dialog opens with the previous key.
    ''' </summary>
    Private _lcache As String = ""
    ''' <summary>
    ''' Path picked by Button1 or Button2. BackgroundWorker1_DoWork reads it, and an empty or
    ''' missing path makes a run do nothing.
    ''' </summary>
    Private _actionFile As String = ""
    Private _CurrentTask As CurrntlyDoing = CurrntlyDoing.none
    ''' <summary>
    ''' Declared before License. Field initializers run in declaration order, so LK already exists
    ''' when License's initializer reads IsLicensed.
    ''' </summary>
    Dim LK As New LicKey("LICENSE_KEY_PLACEHOLDER")


    ''' <summary>
    ''' Checks sources in turn, and each one runs only while License is still False: the key in LK,
    ''' LicKey.IsAnythingLicensed, a positive Crypto.LicensedHighestCount or the PlainHelper drive
    ''' check, then PlainHelper.LicensedHighestCount. The first success latches License to True, so
    ''' later reads skip the remaining checks.
    ''' </summary>
    Private ReadOnly Property IsLicensed() As Boolean
        Get
            ' On Error Resume Next
            Dim mut As Boolean = False
            Dim myyear As DateTime = Now()
            Dim yr As String = Strings.Right(myyear.Year, 2)
            If yr Is Nothing Then yr = ""
            If yr = "" Then yr = "16"
            If License = True Then IsLicensed = True
            If License = False Then
                License = LK.IsEvalVersion
                IsLicensed = License
            End If
            If License = False Then
                License = LicKey.IsAnythingLicensed
                IsLicensed = License
            End If
            If License = False Then
                If Crypto.LicensedHighestCount > 0 Or PlainHelper.HasGemaltoDrive() Then
                    License = True
                    IsLicensed = True
                End If
            End If
            If License = False Then
                If PlainHelper.LicensedHighestCount > 0 Then
                    License = True
                    IsLicensed = True
                End If
            End If
            Return License
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' At construction License is still False when IsLicensed runs, so this initializer evaluates
    ''' the whole chain once.
    ''' </summary>
    Private License As Boolean = IsLicensed
    ''' <summary>
    ''' True while Load assigns saved values to the controls. The TextChanged and CheckedChanged
    ''' handlers return early during that time, so those assignments are not saved back, and a
    ''' nested Load call exits at once.
    ''' </summary>
    Private Loading As Boolean = False

    ''' <summary>
    ''' Loads the saved key into _lcache on first use, then shows the license dialog with it.
    ''' </summary>
    Private Sub DoLic()
        ' On Error Resume Next
        If _lcache = "" Then
            My.Settings.Reload()
            _lcache = My.Settings.LicenseKey
        End If
        ' The dialog's return value replaces the cached key. Nothing becomes empty, and only a
        ' non-empty result is trimmed and saved.
        _lcache = Licensing.EasyLicensing.ShowLicenseDialog(Me, _lcache)
        If _lcache Is Nothing Then _lcache = ""
        If Not _lcache = "" Then
            My.Settings.LicenseKey = Trim(_lcache)
            My.Settings.Save()
        End If
        Err.Clear()
    End Sub


    Private Sub logo_Click(sender As Object, e As EventArgs) Handles logo.Click
        ' On Error Resume Next
        DoLic()
        ' Re-evaluated after the dialog. Once License is True it stays True for the life of the
        ' form.
        License = IsLicensed
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Restores the idle state after a dialog or a run. The selection controls are enabled but
    ''' Button3 is disabled, so a file must be picked again before the next run. It also resets the
    ''' cursor, forces a garbage collection and pumps pending messages.
    ''' </summary>
    Private Sub enableall()
        ' On Error Resume Next
        If Not Button1.Enabled Then Button1.Enabled = True
        If Not Button2.Enabled Then Button2.Enabled = True
        If Button3.Enabled = True Then Button3.Enabled = False
        If Not FolderButton.Enabled Then FolderButton.Enabled = True
        If Not AlwaysFolderButton.Enabled Then AlwaysFolderButton.Enabled = True
        If Not folder.Enabled Then folder.Enabled = True
        If Not AlwaysFolder.Enabled Then AlwaysFolder.Enabled = True
        If Not MyStore.Enabled Then MyStore.Enabled = True
        If Not AddressbookStore.Enabled Then AddressbookStore.Enabled = True
        If Not Stores.Enabled Then Stores.Enabled = True
        If Not Me.Cursor = Cursors.Default Then Me.Cursor = Cursors.Default
        GC.Collect()
        Application.DoEvents()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Store and folder controls are locked so the recipient sources cannot change between choosing
    ''' a file and running. Button3 is switched off, so a run cannot be started twice; choosing a file
    ''' switches it on.
    ''' </summary>
    Private Sub disableall()
        ' On Error Resume Next
        If Button3.Enabled = True Then Button3.Enabled = False

        FolderButton.Enabled = False
        AlwaysFolderButton.Enabled = False
        folder.Enabled = False
        AlwaysFolder.Enabled = False
        MyStore.Enabled = False
        AddressbookStore.Enabled = False
        Stores.Enabled = False
        Application.DoEvents()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Runs one encryption or decryption for ActionFile, chosen by whether the name ends in .p7m
    ''' (case-insensitive), and reports through message boxes, ListBox1 and the status label. Both
    ''' paths end at nomoreliccheck, which shows any description and reports 100 percent progress so
    ''' the controls come back. Under On Error Resume Next a failing statement is skipped, so
    ''' Err.Number is tested where a failure must change the path.
    ''' </summary>
    Private Sub DoCryptoWork(ActionFile As String)
        On Error Resume Next
        disableall()
        ListBox1.Items.Clear()
        Dim sfd As SaveFileDialog = Nothing
        Dim sourcefile As String = ""
        Dim startfile As String = ""
        Dim src As Byte() = New Byte() {}
        Dim filename As String = ""
        Dim res As Byte() = New Byte() {}
        Dim DocumentName As String = ""
        Dim DocumentDescription As String = ""
        Dim description As String = ""
        Dim r As MsgBoxResult = MsgBoxResult.No
        Dim signers() As String = New String() {}
        ToolStripStatusLabel1.Text = ""

        startfile = ActionFile

        If Not Strings.Right(Strings.LCase(startfile), 4) = ".p7m" Then
            ' Encryption needs a positive Crypto.LicensedHighestCount, the drive check, or
            ' IsLicensed. Without any of these the license dialog is shown and nothing is written.
            If (Crypto.LicensedHighestCount < 1 And (Not PlainHelper.HasGemaltoDrive())) And (Not IsLicensed) Then
                MsgBox("To use this tool you need ANY licensed Selravio Application installed", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "No License")
                Licensing.EasyLicensing.ShowLicenseDialog(Nothing, "")
                GoTo nomoreliccheck
            End If

            ' Two-character store selector for EncryptFileWithCerts. The first character stands
            ' for MyStore and the second for AddressbookStore, with 1 meaning checked; with only
            ' the address book ticked it is "01".
            Dim [cstr] As String = ""
            If MyStore.Checked = True Then
                [cstr] = "1"
            Else
                [cstr] = "0"
            End If
            If AddressbookStore.Checked = True Then
                [cstr] = [cstr] & "1"
            Else
                [cstr] = [cstr] & "0"
            End If
            ' The Crypto filters are shared static settings. They are set just for this call and
            ' reset right after, so later calls do not inherit them.
            Crypto.ForceTimeExpriration = False
            Crypto.CertFilter = CertFilter
            Crypto.IssuerFilter = IssuerFilter

            res = Crypto.EncryptFileWithCerts(startfile, [cstr], folder.Text, AlwaysFolder.Text, signers, description)
            Crypto.ForceTimeExpriration = False
            Crypto.CertFilter = ""
            Crypto.IssuerFilter = ""
            ' A result longer than 10 bytes counts as success. The output goes next to the input
            ' with .p7m appended, so C:\in\a.docx becomes C:\in\a.docx.p7m.
            If res.Length > 10 Then
                If File.Exists(startfile & ".p7m") = True Then
                    ' If the user answers No, the old file stays, the next existence check fails
                    ' and the run ends with the "Could not encrypt file" message.
                    r = MsgBox("File exist. Do you want to overwrite?", MsgBoxStyle.YesNo + MsgBoxStyle.SystemModal, "File exists")
                    If r = MsgBoxResult.Yes Then
                        File.Delete(startfile & ".p7m")
                    End If
                End If
                If Not File.Exists(startfile & ".p7m") Then
                    File.WriteAllBytes(startfile & ".p7m", res)
                    If File.Exists(startfile & ".p7m") = True Then
                        If Not signers.Length = 0 Then
                            ListBox1.Sorted = True
                            ListBox1.Items.AddRange(signers)
                        End If
                        ' Tells the user whether this machine can decrypt later, based on whether
                        ' any recipient certificate carried a private key.
                        If Crypto.Had_Private_key_While_Encrypting Then
                            ToolStripStatusLabel1.Text = "You should be able to decrypt the file on the local machine"
                        Else
                            ToolStripStatusLabel1.Text = "None of the used certificates contained a private key. You will not be able to decrypt on local machine"
                        End If
                        MsgBox("Your encrypted file is ready: " & startfile & ".p7m", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "Ready")
                    Else
                        MsgBox("Could not encrypt file", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Error")
                    End If
                Else
                    MsgBox("Could not encrypt file", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Error")
                End If
            Else
                MsgBox("Could not encrypt", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "Problem")
            End If
            GoTo nomoreliccheck
        End If


        ' Decryption has the same license requirement as encryption.
        If (Crypto.LicensedHighestCount < 1 And (Not PlainHelper.HasGemaltoDrive())) And (Not IsLicensed) Then
            MsgBox("To use this tool you need ANY licensed Selravio Application installed", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "No License")
            Licensing.EasyLicensing.ShowLicenseDialog(Nothing, "")
            GoTo nomoreliccheck
        End If
        Err.Clear()

        ' If ReadAllBytes fails or returns nothing, a second read through a FileStream is tried.
        ' Any failure there leaves src empty, so the length test below skips decryption.
        src = File.ReadAllBytes(startfile)
        If src.Length = 0 Or Not (Err.Number = 0) Then
            Using fs As FileStream = New FileStream(startfile, FileMode.Open, FileAccess.Read)
                Err.Clear()
                Array.Resize(src, fs.Length)
                If Err.Number = 0 Then
                    Dim bytesRead As Long = fs.Read(src, 0, src.Length)
                    If Err.Number = 0 Then
                        If bytesRead > 0 Then
                            Err.Clear()
                        Else
                            Array.Resize(src, 0)
                        End If
                    Else
                        Array.Resize(src, 0)
                    End If
                Else
                    Array.Resize(src, 0)
                End If
            End Using
        End If

        ' Input of 10 bytes or fewer ends the run without a message.
        If src.Length > 10 Then
            description = ""
            res = Crypto.DecryptBytesWithCerts(src, description, signers)
            ' With no decrypted content, the data is read as signed CMS through CMS_Signer, which
            ' gives the signer and fills res. A document name or description from the signer's
            ' attributes is then used to name the output.
            If res.Length = 0 Then
                Dim signer As SignerInfo = Crypto.CMS_Signer(src, res)
                Err.Clear()
                ' Under On Error Resume Next a failure in this condition, such as a missing
                ' signer, continues into the block. That is why Err.Number is tested before the
                ' attributes are read.
                If Not signer.Certificate.SerialNumber = "" And res.Count > 1 Then
                    If Err.Number = 0 Then
                        Dim attrs As CryptographicAttributeObjectCollection = signer.SignedAttributes
                        Dim CAOE As CryptographicAttributeObjectEnumerator = attrs.GetEnumerator()
                        Dim CAO As CryptographicAttributeObject
                        Dim dn As Pkcs9DocumentName
                        Dim dd As Pkcs9DocumentDescription
                        ' Scans the signed attributes for either of the two OIDs and stops at the
                        ' first one that yields a non-empty name or description. The unsigned
                        ' attributes are searched only when both are still empty.
                        While CAOE.MoveNext()
                            CAO = CAOE.Current
                            If CAO.Oid.Value = "1.3.6.1.4.1.311.88.2.1" Or CAO.Oid.Value = "1.3.6.1.4.1.311.88.2.2" Then
                                If CAO.Values.Count > 0 Then
                                    dn = CAO.Values(0)
                                    dd = CAO.Values(0)
                                    DocumentName = Trim(dn.DocumentName)
                                    DocumentDescription = Trim(dd.DocumentDescription)
                                    If Not Trim(DocumentName) = "" Or Not Trim(DocumentDescription) = "" Then
                                        Exit While
                                    End If
                                End If
                            End If
                        End While
                        If Trim(DocumentName) = "" And Trim(DocumentDescription) = "" Then
                            attrs = signer.UnsignedAttributes
                            Dim CAOE2 As CryptographicAttributeObjectEnumerator = attrs.GetEnumerator()
                            While CAOE2.MoveNext()
                                CAO = CAOE2.Current
                                If CAO.Oid.Value = "1.3.6.1.4.1.311.88.2.1" Or CAO.Oid.Value = "1.3.6.1.4.1.311.88.2.2" Then
                                    If CAO.Values.Count > 0 Then
                                        dn = CAO.Values(0)
                                        dd = CAO.Values(0)
                                        DocumentName = Trim(dn.DocumentName)
                                        DocumentDescription = Trim(dd.DocumentDescription)
                                        If Not Trim(DocumentName) = "" Or Not Trim(DocumentDescription) = "" Then
                                            Exit While
                                        End If
                                    End If
                                End If
                            End While
                        End If

                        ' Name and description each fall back to the other, so a single non-empty
                        ' value fills both.
                        If DocumentName = "" And Not DocumentDescription = "" Then
                            DocumentName = DocumentDescription
                        End If


                        If Not DocumentName = "" And DocumentDescription = "" Then
                            DocumentDescription = DocumentName
                        End If


                        ' A recovered name is used only if it is not empty, has no invalid characters
                        ' and is not "." or "..". It replaces the file part and keeps the folder.
                        ' With C:\in\x.p7m and the name "a.docx", startfile becomes
                        ' C:\in\a.docx.p7m, and after the ".p7m" is stripped it becomes
                        ' C:\in\a.docx.
                        If Not DocumentName = "" And DocumentName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 And Not DocumentName = "." And Not DocumentName = ".." Then
                            startfile = Strings.Left(startfile, InStrRev(startfile, Path.DirectorySeparatorChar, -1, CompareMethod.Binary)) & DocumentName & ".p7m"
                        End If
                    End If
                End If
            End If

            ' Drops the last four characters, the .p7m, so C:\in\a.docx.p7m becomes C:\in\a.docx.
            ' The content is written directly only when that path contains a dot anywhere and no
            ' file of that name exists; otherwise the user picks the destination.
            If res.Length > 0 Then
                startfile = Strings.Left(startfile, Len(startfile) - 4)
                If InStr(startfile, ".", CompareMethod.Binary) > 0 And Not File.Exists(startfile) Then
                    File.WriteAllBytes(startfile, res)
                Else

                    sfd = Dialogs.GetSaveFileDialog("Choose destination for orginal file", "All Files (*.*)|*.*", "")
                    If Not My.Settings.Startfolder = "" Then
                        sfd.InitialDirectory = My.Settings.Startfolder
                    End If
                    If Not startfile = "" Then
                        If InStr(startfile, ".", CompareMethod.Binary) > 0 Then
                            ' The default extension is the text after the last dot of the path, so
                            ' C:\in\a.docx gives docx.
                            sfd.DefaultExt = Split(startfile, ".", , CompareMethod.Binary)(UBound(Split(startfile, ".", , CompareMethod.Binary), 1))
                            sfd.AddExtension = True
                        End If
                    End If

                    sfd.FileName = startfile
                    Err.Clear()
                    ' Anything but OK writes nothing and goes to the shared tail.
                    If sfd.ShowDialog() <> DialogResult.OK Then GoTo nomoreliccheck
                    Application.DoEvents()
                    startfile = sfd.FileName
                    If File.Exists(startfile & ".p7m") = True Then
                        File.Delete(startfile)
                    End If
                    File.WriteAllBytes(startfile, res)


                End If
                ' Success is judged by the file existing afterwards. The signer names are then
                ' listed in ListBox1.
                If File.Exists(startfile) = True Then
                    If Not signers.Length = 0 Then
                        ListBox1.Items.AddRange(signers)
                    End If
                    MsgBox("Your decrypted file is ready: " & startfile, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "Ready")
                Else
                    MsgBox("Could not decrypt file", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Error")
                End If
            End If
        End If
nomoreliccheck:
        ' Turns line breaks into single spaces for the status bar. Take "a", CR, LF, " b": LF
        ' becomes a space and the collapse passes give "a"+CR+" b", then CR becomes a space giving
        ' "a  b", which collapses to "a b". Each pair of collapse passes shrinks a run of four
        ' spaces to one.
        description = Replace(description, Chr(10), " ")
        description = Replace(description, "  ", " ")
        description = Replace(description, "  ", " ")
        description = Replace(description, Chr(13), " ")
        description = Replace(description, "  ", " ")
        description = Replace(description, "  ", " ")
        If Not description = "" Then ToolStripStatusLabel1.Text = description
        ' ProgressChanged sees this 100 percent report and calls ea, which re-enables the
        ' controls.
        BackgroundWorker1.ReportProgress(100)

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Draws the image onto a new bitmap with bicubic interpolation and leaves the source
    ''' unchanged. With the aspect ratio kept, the smaller of the width and height ratios is applied
    ''' to both sides: 600x200 into 150x100 gives ratios 0.25 and 0.5, so the result is 150x50.
    ''' Otherwise the exact size is used.
    ''' </summary>
    Public Shared Function ResizeImage(image As Image, size As Size, Optional preserveAspectRatio As Boolean = True) As Image
        ' On Error Resume Next
        Dim newWidth As Integer
        Dim newHeight As Integer
        If preserveAspectRatio Then
            Dim originalWidth As Integer = image.Width
            Dim originalHeight As Integer = image.Height
            Dim percentWidth As Single = CType(size.Width, Single) / CType(originalWidth, Single)
            Dim percentHeight As Single = CType(size.Height, Single) / CType(originalHeight, Single)
            Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
            newWidth = CType(originalWidth * percent, Integer)
            newHeight = CType(originalHeight * percent, Integer)
        Else
            newWidth = size.Width
            newHeight = size.Height
        End If
        Dim newImage As Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        Return newImage
        Err.Clear()
    End Function

    ''' <summary>
    ''' Lets DoWork hand DoCryptoWork to the UI thread through Me.Invoke.
    ''' </summary>
    Private Delegate Sub Do_CryptoWork(ByVal ActionFile As String)

    ''' <summary>
    ''' Applies the branding, then restores the window position, store choices and folders from
    ''' settings, clearing folders that no longer exist.
    ''' </summary>
    Private Sub IxdaRen_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' On Error Resume Next
        If Loading = True Then Exit Sub
        Loading = True
        Dim upimage As Image = Nothing
        ToolStripStatusLabel1.Text = ""
        Button3.Enabled = False
        If Customer = 1 Then
            upimage = ResizeImage(My.Resources.egypt, Me.logo.Size, True)
            Me.Text = "PELDENEX PKCS #7 Crypter"
            CertFilter = LCase(Trim("peldenex"))
            IssuerFilter = "3f bf 2c 23 15 a5 c5 bb ad c0 87 b2 0a 05 f7 3b a8 b9 bf f0"
        Else
            upimage = ResizeImage(My.Resources.Selravio_neu_cmyk_300dpi, Me.logo.Size, True)
            Me.Text = "Selravio PKCS #7 Crypter"
        End If
        ' The background color is sampled from the pixel at (1, 2) of the resized logo and applied
        ' to the form, labels, tab page and list, so they match the logo's edge.
        Dim bm As New Bitmap(upimage)
        Dim col As Color = bm.GetPixel(1, 2)
        Me.logo.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.logo.FlatAppearance.BorderColor = col
        Me.logo.FlatAppearance.CheckedBackColor = col
        Me.logo.FlatAppearance.MouseDownBackColor = col
        Me.logo.FlatAppearance.MouseOverBackColor = col
        Me.logo.FlatAppearance.BorderSize = 0
        Me.logo.BackColor = col
        Me.logo.BackgroundImage = upimage
        Me.BackColor = col
        TabPage1.BackColor = col
        Label1.BackColor = col
        Label2.BackColor = col
        Label3.BackColor = col
        ListBox1.BackColor = col
        PlainHelper.PrepVirtual()
        My.Settings.Reload()
        ' Restores a saved position with positive coordinates. Otherwise the window is centered in
        ' the primary working area: a 600x400 window on a 1920x1040 area lands at (660, 320).
        If My.Settings.WindowPos.Y > 0 And My.Settings.WindowPos.Y > 0 Then
            Me.Location = My.Settings.WindowPos
        Else
            Me.Location = New Point((Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2, (Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2)
            If Me.Location.X > 0 And Me.Location.Y > 0 Then
                My.Settings.WindowPos = Me.Location
                My.Settings.Save()
                My.Settings.Reload()
            End If
        End If
        MyStore.Checked = My.Settings.MyStore
        AddressbookStore.Checked = My.Settings.AddressbookStore

        ' A saved folder that no longer exists is cleared in both the box and the settings, so a
        ' removed path is not handed to encryption.
        folder.Text = Trim(My.Settings.FolderStore)
        If Not folder.Text = "" Then
            If Not Directory.Exists(folder.Text) Then
                My.Settings.FolderStore = ""
                My.Settings.Save()
                folder.Text = ""
            End If
        End If
        AlwaysFolder.Text = Trim(My.Settings.AlwaysFolderStore)
        If Not AlwaysFolder.Text = "" Then
            If Not Directory.Exists(AlwaysFolder.Text) Then
                My.Settings.AlwaysFolderStore = ""
                My.Settings.Save()
                AlwaysFolder.Text = ""
            End If
        End If


        ' When no recipient source is set at all, both stores are switched on and saved.
        If MyStore.Checked = False And AddressbookStore.Checked = False Then
            If Trim(AlwaysFolder.Text) = "" And Trim(folder.Text) = "" Then
                MyStore.Checked = True
                AddressbookStore.Checked = True
                My.Settings.MyStore = True
                My.Settings.AddressbookStore = True
                My.Settings.Save()
            End If
        End If

        If Me.Location.X > 0 And Me.Location.Y > 0 Then
            My.Settings.WindowPos = Me.Location
            My.Settings.Save()
        End If
        Loading = False
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The box takes the dialog's SelectedPath whatever the dialog returns. It is saved only if it
    ''' names an existing directory and is cleared otherwise. Controls are locked during the dialog,
    ''' and enableall afterwards also turns Button3 off.
    ''' </summary>
    Private Sub FolderButton_Click(sender As Object, e As EventArgs) Handles FolderButton.Click
        ' On Error Resume Next
        disableall()
        Me.FolderBrowserDialog1.Description = "Select Certificate Folder for Certificates added in the option list"
        Me.FolderBrowserDialog1.SelectedPath = Me.folder.Text
        Me.FolderBrowserDialog1.ShowNewFolderButton = False
        Me.FolderBrowserDialog1.ShowDialog()
        Me.folder.Text = Trim(Me.FolderBrowserDialog1.SelectedPath)
        If Directory.Exists(Me.folder.Text) Then
            My.Settings.FolderStore = Me.folder.Text
            My.Settings.Save()
        Else
            Me.folder.Text = ""
        End If
        enableall()
        Err.Clear()
    End Sub


    Private Sub AlwaysFolderButton_Click(sender As Object, e As EventArgs) Handles AlwaysFolderButton.Click
        ' On Error Resume Next
        disableall()
        Me.FolderBrowserDialog1.Description = "Select Certificate Folder for Certificates always to be used"
        Me.FolderBrowserDialog1.SelectedPath = Me.AlwaysFolder.Text
        Me.FolderBrowserDialog1.ShowNewFolderButton = False
        Me.FolderBrowserDialog1.ShowDialog()
        Me.AlwaysFolder.Text = Trim(Me.FolderBrowserDialog1.SelectedPath)
        If Directory.Exists(Me.AlwaysFolder.Text) Then
            My.Settings.AlwaysFolderStore = Me.AlwaysFolder.Text
            My.Settings.Save()
        Else
            Me.AlwaysFolder.Text = ""
        End If
        enableall()
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Typing saves only empty text, which clears the setting, or a path to an existing directory.
    ''' A partial path leaves the stored value unchanged.
    ''' </summary>
    Private Sub folder_TextChanged(sender As Object, e As EventArgs) Handles folder.TextChanged
        ' On Error Resume Next
        If Loading Then Exit Sub
        If Trim(Me.folder.Text) = "" Then
            My.Settings.FolderStore = ""
            My.Settings.Save()
            Exit Sub
        End If
        If Directory.Exists(Trim(Me.folder.Text)) Then
            My.Settings.FolderStore = Trim(Me.folder.Text)
            My.Settings.Save()
        End If
        Err.Clear()
    End Sub


    Private Sub AlwaysFolder_TextChanged(sender As Object, e As EventArgs) Handles AlwaysFolder.TextChanged
        ' On Error Resume Next
        If Loading Then Exit Sub
        If Trim(Me.AlwaysFolder.Text) = "" Then
            My.Settings.AlwaysFolderStore = ""
            My.Settings.Save()
            Exit Sub
        End If
        If Directory.Exists(Trim(Me.AlwaysFolder.Text)) Then
            My.Settings.AlwaysFolderStore = Trim(Me.AlwaysFolder.Text)
            My.Settings.Save()
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Saves each toggle immediately, except while Load is assigning the saved value.
    ''' </summary>
    Private Sub MyStore_CheckedChanged(sender As Object, e As EventArgs) Handles MyStore.CheckedChanged
        ' On Error Resume Next
        If Loading Then Exit Sub
        My.Settings.MyStore = MyStore.Checked
        My.Settings.Save()
        Err.Clear()
    End Sub

    Private Sub AddressbookStore_CheckedChanged(sender As Object, e As EventArgs) Handles AddressbookStore.CheckedChanged
        ' On Error Resume Next
        If Loading Then Exit Sub
        My.Settings.AddressbookStore = AddressbookStore.Checked
        My.Settings.Save()
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Set while a position is being saved, so a Move raised during the save does not save again.
    ''' </summary>
    Private IxdaRen_MoveLock As Boolean = False

    Private Sub IxdaRen_Move(sender As Object, e As EventArgs) Handles Me.Move
        ' On Error Resume Next
        If IxdaRen_MoveLock Then Exit Sub
        ' Only positive coordinates are stored, matching the test Load uses to decide whether to
        ' restore them.
        If Me.Location.X > 0 And Me.Location.Y > 0 Then
            IxdaRen_MoveLock = True
            My.Settings.WindowPos = Me.Location
            My.Settings.Save()
            IxdaRen_MoveLock = False
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Picks a .p7m file for decryption. On a valid pick the selection controls stay locked and
    ''' Button3 is enabled; a cancel, missing file or other extension re-enables the controls. The
    ''' folder of any existing picked file becomes Startfolder for the next dialog.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' On Error Resume Next
        Dim fn As String = ""
        Dim sExt As String = ""
        Dim ofd As OpenFileDialog = Nothing
        disableall()
        ToolStripStatusLabel1.Text = ""
        ListBox1.Items.Clear()
        _actionFile = ""
        Button3.Enabled = False
        ofd = Dialogs.GetOpenFileDialog(PlainHelper.Translate("Choose File to be decrypted"), False, "Encrypted Data (*.p7m)|*.p7m")
        If Not My.Settings.Startfolder = "" Then
            My.Settings.Reload()
            ofd.InitialDirectory = My.Settings.Startfolder
        End If
        ofd.ShowDialog()
        fn = ofd.FileName
        If fn Is Nothing Then fn = ""
        If Not fn = "" Then
            If File.Exists(fn) Then
                ' The extension is the text after the last dot of the full path, lower-cased and
                ' trimmed, so C:\x\File.P7M gives p7m.
                sExt = LCase(Trim(Split(fn, ".", , CompareMethod.Binary)(UBound(Split(fn, ".", , CompareMethod.Binary), 1))))
                My.Settings.Startfolder = New IO.FileInfo(fn).Directory.FullName()
                My.Settings.Save()
                If LCase(Trim(sExt)) = "p7m" Then
                    ToolStripStatusLabel1.Text = "Selected file: " & fn
                    _actionFile = fn
                    _CurrentTask = CurrntlyDoing.decrypting
                    Button3.Enabled = True
                Else
                    enableall()
                End If
            Else
                enableall()
            End If
        Else
            enableall()
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Works like Button2 but for encryption: any existing file whose extension is not p7m is
    ''' accepted.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' On Error Resume Next
        Dim fn As String = ""
        Dim sExt As String = ""
        Dim ofd As OpenFileDialog = Nothing
        disableall()
        ToolStripStatusLabel1.Text = ""
        ListBox1.Items.Clear()
        _actionFile = ""
        Button3.Enabled = False
        ofd = Dialogs.GetOpenFileDialog(PlainHelper.Translate("Choose File to be encrypted"), False, "All Files (*.*)|*.*")
        If Not My.Settings.Startfolder = "" Then
            My.Settings.Reload()
            ofd.InitialDirectory = My.Settings.Startfolder
        End If
        ofd.ShowDialog()
        fn = ofd.FileName
        If fn Is Nothing Then fn = ""
        If Not fn = "" Then
            If File.Exists(fn) Then
                sExt = LCase(Trim(Split(fn, ".", , CompareMethod.Binary)(UBound(Split(fn, ".", , CompareMethod.Binary), 1))))
                My.Settings.Startfolder = New IO.FileInfo(fn).Directory.FullName()
                My.Settings.Save()
                If Not LCase(Trim(sExt)) = "p7m" Then
                    _actionFile = fn
                    ToolStripStatusLabel1.Text = "Selected file: " & fn
                    _CurrentTask = CurrntlyDoing.encrypting
                    Button3.Enabled = True
                Else
                    enableall()
                End If
            Else
                enableall()
            End If
        Else
            enableall()
        End If

        Err.Clear()
    End Sub
    Private Enum CurrntlyDoing
        none = 0
        encrypting = 1
        decrypting = 2
    End Enum

    ''' <summary>
    ''' Re-derives the task from _actionFile's extension, locks the controls on the UI thread, then
    ''' runs DoCryptoWork. On the worker thread InvokeRequired is True, so DoCryptoWork runs on the
    ''' UI thread through Me.Invoke and this thread waits for it. The one-element array supplies its
    ''' argument.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        ' On Error Resume Next
        Dim sExt As String = ""
        Dim sError As String = ""
        If Not _actionFile = "" Then
            If File.Exists(_actionFile) = True Then
                sExt = LCase(Trim(Split(_actionFile, ".", , CompareMethod.Binary)(UBound(Split(_actionFile, ".", , CompareMethod.Binary), 1))))
                If sExt = "p7m" Then
                    _CurrentTask = CurrntlyDoing.decrypting
                Else
                    _CurrentTask = CurrntlyDoing.encrypting
                End If
                If _CurrentTask = CurrntlyDoing.none Then GoTo noaction
                Err.Clear()
                Me.Invoke(New MethodInvoker(AddressOf disableall))
                Application.DoEvents()
                Dim actionfiles() As String = New String() {}
                Array.Resize(actionfiles, 1)
                actionfiles(0) = _actionFile
                If Me.InvokeRequired Then
                    Me.Invoke(New Do_CryptoWork(AddressOf DoCryptoWork), actionfiles)
                Else
                    DoCryptoWork(_actionFile)
                End If
                sError = Err.Description
            End If
        End If
noaction:
        Err.Clear()
    End Sub


    ''' <summary>
    ''' The 100 percent report sent at the end of DoCryptoWork re-enables the controls before the
    ''' worker completes.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        ' On Error Resume Next
        If e.ProgressPercentage = 100 Then ea()
        Err.Clear()
    End Sub

    Private Delegate Sub Enable_all()
    ''' <summary>
    ''' Re-enables the controls on completion as well. This covers runs where _actionFile was empty
    ''' or missing and no progress was reported.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' On Error Resume Next
        ea()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' When called off the UI thread it calls itself through Invoke, so enableall always touches
    ''' the controls on the thread that owns them.
    ''' </summary>
    Private Sub ea()
        If Me.InvokeRequired Then
            Me.Invoke(New Enable_all(AddressOf ea))
            Me.BringToFront()
        Else
            enableall()
            Me.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Disabled before the worker starts, so a second click cannot call RunWorkerAsync while it is
    ''' busy. Only picking a new file enables it again.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' On Error Resume Next
        Button3.Enabled = False
        BackgroundWorker1.RunWorkerAsync()
        Err.Clear()
    End Sub



End Class

End Namespace
