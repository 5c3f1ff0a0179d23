' Signs a chosen file into a PKCS #7/CMS signature, or opens an existing .p7m and writes out the
' content it wraps. Files arrive through an open dialog, a command-line argument or Explorer
' drag-and-drop; drops reach PreFilterMessage as WM_DROPFILES and pass through HandleDroppedFiles
' into Button1_Click. Button1_Click works as a two-state handler keyed on Button1's caption:
' File2Sign means pick or inspect a file, and SignatureDestination means sign File2beSigned and
' save the result. The fields File2beSigned, fname, DragFileName and CommandlineFile carry the
' selection between these calls, while My.Settings keeps the start folder, hash, radio and UU
' choices across runs. Almost every method runs under On Error Resume Next, so a failing statement
' continues at the next one instead of leaving the method.
Imports System.Security.Cryptography.Pkcs
Imports Licensing
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class CMSSignerForm
    Implements IMessageFilter
    ''' <summary>
    ''' LK is declared before the License field near the end of the class, and VB runs field
    ''' initializers in declaration order, so IsLicensed can already call LK.IsEvalVersion when
    ''' License is initialized.
    ''' </summary>
    Private LK As New LicKey("<license-key>")

#Region "WM_DropFiles"
    ' IMessage interface implementation for WM_DropFiles
    Private Declare Function DragAcceptFiles Lib "shell32.dll" (ByVal hwnd As IntPtr, ByVal accept As Boolean) As Long

    Private Declare Function DragQueryFile Lib "shell32.dll" (ByVal hdrop As IntPtr, ByVal ifile As Integer, ByVal fname As StringBuilder, ByVal fnsize As Integer) As Integer

    Private Declare Sub DragFinish Lib "shell32.dll" (ByVal hdrop As IntPtr)

    ''' <summary>
    ''' WM_DROPFILES is the message PreFilterMessage intercepts; its WParam is the drop handle that
    ''' DragQueryFile and DragFinish receive.
    ''' </summary>
    Private Const WM_DROPFILES As Integer = &H233, WM_SYSCOMMAND As Integer = &H112, SC_MINIMIZE As Integer = &HF020, SC_MAXIMIZE As Integer = &HF030, SC_RESTORE As Integer = &HF120

    ''' <summary>
    ''' The two captions below double as state, because Button1_Click compares Button1.Text against
    ''' them to decide whether to select a file or sign one, so they must stay distinct and be
    ''' assigned only through these constants.
    ''' </summary>
    Private Const Title As String = "Selravio PKCS #7 Signer"
    Private Const File2Sign As String = "Select file to be signed" & vbCrLf & "or" & vbCrLf & "validated/extracted"
    Private Const SignatureDestination As String = "Sign and Save" & vbCrLf & vbCrLf & "previously selected file"


    ''' <summary>
    ''' HandleDroppedFilesLock is set while a dropped file is being handled. File2beSigned is the
    ''' full path that the signing branch reads, and fname is its last path segment, used to build
    ''' the default output name.
    ''' </summary>
    Private HandleDroppedFilesLock As String = "", File2beSigned As String = "", fname As String = ""
    ''' <summary>
    ''' Returns True as soon as one source reports a licence, trying in turn the cached License
    ''' field, LK.IsEvalVersion, LicKey.IsAnythingLicensed, a positive Crypto.LicensedHighestCount
    ''' or the PlainHelper drive check, and finally PlainHelper.LicensedHighestCount. Each success
    ''' is written back to License, so once it is True every later read stops at the first test.
    ''' </summary>
    Private ReadOnly Property IsLicensed() As Boolean
        Get
            On Error Resume Next
            Dim a As DateTime = Now
            Dim Jahr As String = Microsoft.VisualBasic.Right(a.Year, 2)
            If Jahr Is Nothing Then Jahr = ""
            If Jahr = "" Then Jahr = "16"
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
                If (Crypto.LicensedHighestCount > 0) Or (PlainHelper.HasGemaltoDrive) Then
                    License = True
                    IsLicensed = True
                End If
            End If
            If License = False Then
                If (PlainHelper.LicensedHighestCount > 0) Then
                    License = True
                    IsLicensed = True
                End If
            End If

            Return License
Err1:
            Err.Clear()
        End Get
    End Property
    ''' <summary>
    ''' Opens only strings that contain "http" in any letter case, and an empty string returns at
    ''' once. If Process.Start raises, the error is swallowed and the same URL goes to xdg-open
    ''' instead.
    ''' </summary>
    Private Sub OpenURL(ByVal URL$)
        On Error Resume Next
        If URL = "" Then Exit Sub
        If InStr(LCase(URL), "http") > 0 Then
            Process.Start(URL)
            If Err.Number <> 0 Then Process.Start("xdg-open", URL)
        End If
Err1:
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Runs for every message the application dispatches, because New registers the form with
    ''' Application.AddMessageFilter. Returning True consumes WM_DROPFILES so no control sees it,
    ''' while every other message returns False and passes on unchanged.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        On Error Resume Next
        If m.Msg = WM_DROPFILES Then
            ' Passing &HFFFFFFFF as the index makes DragQueryFile return the number of dropped
            ' files instead of copying a name.
            Dim nFilesDropped As Integer = DragQueryFile(m.WParam, &HFFFFFFFF, Nothing, 0)
            For i As Integer = 0 To nFilesDropped
                Dim dropfile As New StringBuilder(256)
                ' A name longer than the 256-character buffer is cut to fit it.
                DragQueryFile(m.WParam, i, dropfile, 256)
                ' "Den File String haben wir jetzt im StringBuilder in 'dropfile'
                If Not CBool(HandleDroppedFilesLock) Then
                    HandleDroppedFiles(dropfile.ToString)
                End If
            Next
            ' DragFinish frees the drop handle, and it runs once, after the names have been read.
            DragFinish(m.WParam)
            Return True
        End If
        Return False
    End Function
    Dim DragFileName As String = ""
    Dim CommandLineArgs As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' Hands one existing path to Button1_Click, with the lock set for the whole call so that drops
    ''' arriving while the click logic runs are skipped. A path that does not exist is ignored, and
    ''' either way the drop and command-line fields are reset before the lock is released.
    ''' </summary>
    Public Sub HandleDroppedFiles(ByVal file As String)
        On Error Resume Next


        If Not CBool(HandleDroppedFilesLock) Then
            HandleDroppedFilesLock = True
            If Len(file) > 0 Then
                If IO.File.Exists(file) Then
                    ' Button1_Click reads DragFileName to tell that a file came from a drop. It and
                    ' CommandlineFile are cleared afterwards so a later plain click shows the open
                    ' dialog again.
                    DragFileName = file
                    Button1_Click(Nothing, Nothing)
                End If

            End If
            DragFileName = ""
            CommandlineFile = ""
            HandleDroppedFilesLock = False
        End If
        Err.Clear()
    End Sub
#End Region
    ''' <summary>
    ''' With the File2Sign caption this picks a file from a drop, the command line or an open
    ''' dialog. An ordinary file is stored in File2beSigned and flips the caption to
    ''' SignatureDestination, while a .p7m is opened and its content is extracted or decrypted. With
    ''' the SignatureDestination caption it checks the licence, asks for a destination and writes
    ''' the signature. Button1 stays disabled until the run ends.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Dim sign As OpenFileDialog = Nothing, destsign As SaveFileDialog = Nothing
        Dim SignatureBytes() As Byte = {}
        Dim sfile As String = "", destf As String = ""
        Dim bContent() As Byte = {}
        Dim sDoc As String = "", sDescr As String = ""
        Dim BReturn() As Byte = {}
        Button1.Enabled = False
        Dim Signer As System.Security.Cryptography.Pkcs.SignerInfo
        ' A dropped file is copied into CommandlineFile, so the selection code below treats it
        ' like a command-line argument and skips the open dialog.
        If Trim(DragFileName) <> "" Then
            If File.Exists(DragFileName) Then
                CommandlineFile = DragFileName
                ' A dropped non-.p7m file switches the caption to SignatureDestination here, so
                ' this same call falls through to the signing branch without waiting for a second
                ' click.
                If (Strings.Right(LCase(DragFileName), 4) <> ".p7m") Then
                    ' The path is split on a backslash, so C:\docs\report.pdf gives fname
                    ' report.pdf.
                    fname = Split(DragFileName, "\")(UBound(Split(DragFileName, "\")))
                    File2beSigned = DragFileName
                    Button1.Text = SignatureDestination
                Else
                    '*.p7m

                    RadioButton1.Checked = True
                    RadioButton2.Checked = False
                    RadioButton3.Checked = False
                    File2beSigned = DragFileName
                    Button1.Text = File2Sign

                End If
            End If
        End If
        If Button1.Text = File2Sign Then
            ' The open dialog is built only when no file came from a drop or the command line.
            If Trim(CommandlineFile) = "" Then
                sign = Dialogs.GetOpenFileDialog(File2Sign, False, "All Files (*.*)|*.*|Attached P7M Signature (*.p7m)|*.p7m")
                If My.Settings.Startfolder <> "" Then
                    sign.InitialDirectory = My.Settings.Startfolder
                End If
            End If
Err2:
            Err.Clear()
            If Trim(CommandlineFile) = "" Then
                sign.ShowDialog()
                Application.DoEvents()
                sfile = sign.FileName
            Else
                sfile = CommandlineFile
            End If
            ' Cancelling the dialog leaves sfile empty, which lands in the Else at the bottom and
            ' restores the File2Sign caption.
            If sfile <> "" And Err.Number = 0 Then
                If File.Exists(sfile) And Err.Number = 0 Then
                    ' Any name not ending in .p7m, in any letter case, is taken as a file to sign.
                    If (Strings.Right(LCase(sfile), 4) <> ".p7m") Then
                        fname = Split(sfile, Path.DirectorySeparatorChar)(UBound(Split(sfile, Path.DirectorySeparatorChar)))
                        ' The start folder is the path minus fname. For C:\docs\a.txt (13
                        ' characters) and fname a.txt (5), Left keeps 8 characters, giving
                        ' C:\docs\, which already ends in the separator so nothing is appended.
                        My.Settings.Startfolder = Strings.Left(sfile, Len(sfile) - Len(fname))
                        If My.Settings.Startfolder <> "" Then
                            If Strings.Right(My.Settings.Startfolder, 1) <> Path.DirectorySeparatorChar Then
                                My.Settings.Startfolder &= Path.DirectorySeparatorChar
                            End If
                            My.Settings.Save()
                        End If
                        File2beSigned = sfile
                        Button1.Text = SignatureDestination
                        Button1.Enabled = True
                        ' Returning here leaves Button1 enabled with the new caption, and the next
                        ' click signs File2beSigned.
                        Exit Sub

                    End If

                    '*.p7m

                    File2beSigned = ""
                    Button1.Text = File2Sign
                    Signer = Crypto.CMS_Signer(File.ReadAllBytes(sfile), bContent)
                    ' When bContent is still empty after CMS_Signer, the file is not handled as a
                    ' signed container and goes to DecryptBytesWithCerts instead.
                    If bContent.Count = 0 Then
                        'not a CMS-Signature-File or at least no signer
                        'try to decrypt it!
                        BReturn = Crypto.DecryptBytesWithCerts(File.ReadAllBytes(sfile), "", Nothing)

                        If BReturn.Count > 1 Then
                            ' Dropping the last four characters removes the .p7m extension, so
                            ' C:\x\a.pdf.p7m becomes C:\x\a.pdf.
                            sfile = Strings.Left(sfile, Len(sfile) - 4)
                            ' The decrypted bytes are written without asking only when the
                            ' stripped path still contains a dot and no file of that name exists.
                            ' Otherwise a save dialog asks where to put them.
                            If InStr(sfile, ".") > 0 And File.Exists(sfile) = False Then
                                File.WriteAllBytes(sfile, BReturn)
Disaster:
                            Else
                                destsign = Dialogs.GetSaveFileDialog("Choose destination for orginal file", "All Files (*.*)|*.*", "")
                                If My.Settings.Startfolder <> "" Then
                                    destsign.InitialDirectory = My.Settings.Startfolder
                                End If
                                If sfile <> "" Then
                                    If InStr(sfile, ".") > 0 Then
                                        ' The default extension is the text after the last dot of
                                        ' the path, so C:\x\a.pdf gives pdf.
                                        destsign.DefaultExt = Split(sfile, ".")(UBound(Split(sfile, ".")))
                                        destsign.AddExtension = True
                                    End If

                                End If
                                destsign.FileName = sfile
Err3:
                                Err.Clear()
                                ' Anything but OK writes nothing.
                                If destsign.ShowDialog() = DialogResult.OK Then
                                    Application.DoEvents()
                                    sfile = destsign.FileName
                                    If File.Exists(sfile & ".p7m") Then
                                        File.Delete(sfile)
                                    End If
                                    File.WriteAllBytes(sfile, BReturn)
                                End If
                            End If

                        End If
                    Else
                        Err.Clear()
                        ' Extraction goes ahead only with a signer certificate that has a serial
                        ' number and with content longer than one byte.
                        If Signer.Certificate.SerialNumber <> "" And bContent.Count > 1 Then
                            If Err.Number = 0 Then
                                ' An attribute carrying either of the two OIDs below has its first
                                ' value read as a Pkcs9DocumentName and as a
                                ' Pkcs9DocumentDescription. The first one yielding non-blank text
                                ' ends the search.
                                For Each c As CryptographicAttributeObject In Signer.SignedAttributes
                                    If c.Oid.Value = "1.3.6.1.4.1.311.88.2.1" Or c.Oid.Value = "1.3.6.1.4.1.311.88.2.2" Then

                                        If c.Values.Count > 0 Then


                                            Dim dn As System.Security.Cryptography.Pkcs.Pkcs9DocumentName = CType(c.Values(0), Pkcs9DocumentName)
                                            Dim dd As System.Security.Cryptography.Pkcs.Pkcs9DocumentDescription = CType(c.Values(0), Pkcs9DocumentDescription)
                                            sDoc = Trim(dn.DocumentName)
                                            sDescr = Trim(dd.DocumentDescription)
                                            If Trim(sDoc) <> "" Or Trim(sDescr) <> "" Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next

                                ' The unsigned attributes are searched the same way only when the
                                ' signed attributes gave no name or description.
                                If Trim(sDoc) = "" And Trim(sDescr) = "" Then


                                    For Each c As CryptographicAttributeObject In Signer.UnsignedAttributes
                                        If c.Oid.Value = "1.3.6.1.4.1.311.88.2.1" Or c.Oid.Value = "1.3.6.1.4.1.311.88.2.2" Then

                                            If c.Values.Count > 0 Then


                                                Dim dn As System.Security.Cryptography.Pkcs.Pkcs9DocumentName = CType(c.Values(0), Pkcs9DocumentName)
                                                Dim dd As System.Security.Cryptography.Pkcs.Pkcs9DocumentDescription = CType(c.Values(0), Pkcs9DocumentDescription)
                                                sDoc = Trim(dn.DocumentName)
                                                sDescr = Trim(dd.DocumentDescription)
                                                If Trim(sDoc) <> "" Or Trim(sDescr) <> "" Then
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next


                                End If

                                ' Each text fills the other when it is blank, so a lone
                                ' description still suggests an output file name.
                                If sDoc = "" And sDescr <> "" Then
                                    sDoc = sDescr

                                End If

                                If sDoc <> "" And sDescr = "" Then
                                    sDescr = sDoc
                                End If

                                ' The recovered name is offered as the default file name, with its
                                ' last dot segment as the extension, only when a start folder is
                                ' known.
                                destsign = Dialogs.GetSaveFileDialog("Choose destination for orginal file", "All Files (*.*)|*.*", "")
                                If My.Settings.Startfolder <> "" Then
                                    destsign.InitialDirectory = My.Settings.Startfolder
                                    If sDoc <> "" Then
                                        If InStr(sDoc, ".") > 0 Then
                                            destsign.DefaultExt = Split(sDoc, ".")(UBound(Split(sDoc, ".")))
                                            destsign.AddExtension = True
                                        End If

                                        destsign.FileName = My.Settings.Startfolder & sDoc
                                    End If
                                End If
Err4:
                                Err.Clear()
                                ' Anything but OK leaves no name, so nothing is written.
                                If destsign.ShowDialog() <> DialogResult.OK Then destsign.FileName = ""
                                Application.DoEvents()
                                destf = destsign.FileName
                                If destf <> "" Then
                                    If File.Exists(destf) Then
                                        File.Delete(destf)
                                    End If
                                    ' bContent is the content that was wrapped in the signature,
                                    ' and it is written unchanged.
                                    File.WriteAllBytes(destf, bContent)
                                    If Err.Number <> 0 Then
                                        MsgBox("File: " & vbCrLf & vbCrLf & destf & vbCrLf & vbCrLf & "could not be written", MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, "Error")
                                        ' On a write failure the jump skips both the success
                                        ' message and DoExit.
                                        GoTo Disaster4
                                    End If
                                    MsgBox("Orignally signed file: " & vbCrLf & vbCrLf & destf & vbCrLf & vbCrLf & "written", MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, "OK")
                                    If CommandlineFile <> "" Then
                                        If File.Exists(CommandlineFile) Then
                                            ' CMSSignerForm_Load checks DoExit after its own Button1_Click
                                            ' call, so a run started with a file closes once the
                                            ' content is written.
                                            DoExit = True
                                        End If
                                    End If
Disaster4:
                                End If


                            End If
                        End If
                    End If

                Else
                    File2beSigned = ""
                    Button1.Text = File2Sign

                End If
            Else
                File2beSigned = ""
                Button1.Text = File2Sign

            End If
        Else
            '******************************************************************
            Crypto.LicModule = Licensing.EasyLicensing.LicenseModule
            ' The licence is checked on every signing attempt. Without a positive
            ' Crypto.LicensedHighestCount or the PlainHelper drive check, signing is refused and
            ' NoLicense resets the form to File2Sign.
            If Crypto.LicensedHighestCount < 1 And PlainHelper.HasGemaltoDrive = False Then
                MsgBox("To use this tool you need ANY licensed Selravio Application installed", MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, "No License")
                GoTo NoLicense
            End If
            If Button1.Text = SignatureDestination And File2beSigned <> "" Then
                Err.Clear()
                ' RadioButton1 selects an attached .p7m output, and any other choice produces a
                ' detached .p7s.
                If RadioButton1.Checked = True Then
                    destsign = Dialogs.GetSaveFileDialog(SignatureDestination, "Attached P7M Signature (*.p7m)|*.p7m", ".p7m")
                Else
                    destsign = Dialogs.GetSaveFileDialog(SignatureDestination, "Detached P7S Signature (*.p7s)|*.p7s", ".p7s")
                End If
                If My.Settings.Startfolder <> "" Then
                    destsign.InitialDirectory = My.Settings.Startfolder
                    If File2beSigned <> "" And fname <> "" Then
                        If RadioButton1.Checked = True Then
                            ' The default name keeps only the part of fname before its first dot,
                            ' so report.v2.pdf becomes report.p7m in the start folder.
                            destsign.FileName = My.Settings.Startfolder & Split(fname, ".")(0) & ".p7m"
                        Else
                            destsign.FileName = My.Settings.Startfolder & Split(fname, ".")(0) & ".p7s"
                        End If
                    End If
                End If
Err5:
                Err.Clear()
                ' Anything but OK leaves no name, so nothing is signed or written.
                If destsign.ShowDialog() <> DialogResult.OK Then destsign.FileName = ""
                Application.DoEvents()
                destf = destsign.FileName
                If destf <> "" And Err.Number = 0 Then
                    ' A stored hash value outside 1..5 is reset to 2 and saved before it reaches
                    ' CMS_Signature.
                    If My.Settings.hash < 1 Or My.Settings.hash > 5 Then
                        My.Settings.hash = 2
                        My.Settings.Save()
                    End If
                    ' File2beSigned is passed as the input path and again as a later argument,
                    ' together with the RadioButton2 and UU states. The returned byte array is
                    ' what gets written as the signature.
                    SignatureBytes = Crypto.CMS_Signature(File2beSigned, Nothing, My.Settings.hash, RadioButton2.Checked, File2beSigned, "", UU.Checked)
                    Application.DoEvents()
                    ' A result of 100 bytes or fewer is treated as a failed signature, so the
                    ' existing destination file is left in place and nothing is written.
                    If File.Exists(destf) And SignatureBytes.Count > 100 Then
                        File.Delete(destf)
                    End If

                    Err.Clear()
                    If SignatureBytes.Count > 100 Then

                        If Err.Number = 0 Then

                            File.WriteAllBytes(destf, SignatureBytes)
                            If Err.Number <> 0 Then
                                MsgBox("File: " & vbCrLf & vbCrLf & destf & vbCrLf & vbCrLf & "could not be written", MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, "Error")
                                GoTo Disaster5
                            End If

                            MsgBox("File: " & vbCrLf & vbCrLf & destf & vbCrLf & vbCrLf & "Signed OK", MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, "OK")

                            If CommandlineFile <> "" Then
                                If File.Exists(CommandlineFile) Then
                                    DoExit = True
                                End If
                            End If

                        End If
Disaster5:
                    End If
                End If

            End If
' Normal fall-through after signing also reaches this label, so every pass through the signing
' branch ends with File2beSigned cleared and the File2Sign caption, ready for the next file.
NoLicense:
            File2beSigned = ""
            Button1.Text = File2Sign
        End If

        ' DragFileName is cleared on every path that reaches this point.
        DragFileName = ""
        Button1.Enabled = True
    End Sub
    ''' <summary>
    ''' CommandlineFile holds a path from the command line or a drop and makes Button1_Click skip
    ''' its open dialog. DoExit is set after a successful write in such a run and is read by
    ''' CMSSignerForm_Load.
    ''' </summary>
    Dim CommandlineFile As String = ""
    Dim DoExit As Boolean = False

    ''' <summary>
    ''' Restores the hash, radio and UU choices from My.Settings and resolves a command-line path.
    ''' If that path names an existing file, it runs Button1_Click at once in attached mode, then
    ''' exits the application if that run set DoExit.
    ''' </summary>
    Private Sub CMSSignerForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim s As String = ""
        CommandlineFile = ""

        Me.Text = Title
        hash.Items.Clear()
        hash.Items.Add("SHA-1")
        hash.Items.Add("SHA-256")


        ' The stored hash is 1-based, so 1 selects SHA-1 and 2 selects SHA-256. Setting
        ' SelectedIndex also raises hash_SelectedIndexChanged, which saves the same value back.
        hash.SelectedIndex = My.Settings.hash - 1

        RadioButton3.Visible = False

        RadioButton2.Visible = True
        RadioButton1.Visible = True

        Button1.Text = File2Sign
        ' A stored radio value of 3 maps to no selection, and the check below then falls back to
        ' RadioButton1.
        Select Case My.Settings.radio
            Case 1
                RadioButton1.Checked = True
                RadioButton2.Checked = False
                RadioButton3.Checked = False

            Case 2
                RadioButton1.Checked = False
                RadioButton2.Checked = True
                RadioButton3.Checked = False

            Case 3
                RadioButton1.Checked = False
                RadioButton2.Checked = False
                RadioButton3.Checked = False

            Case Else
                RadioButton1.Checked = True
                RadioButton2.Checked = False
                RadioButton3.Checked = False

        End Select


        ' Setting Checked raises the CheckedChanged handlers, which save the resulting choice to
        ' My.Settings.radio.
        If RadioButton1.Checked = False And RadioButton2.Checked = False And RadioButton3.Checked = False Then
            RadioButton1.Checked = True
        End If
        If RadioButton1.Checked = True And RadioButton2.Checked = True And RadioButton3.Checked = True Then
            RadioButton1.Checked = True
        End If
        UU.Checked = My.Settings.UU



        ' A single argument is used as given if it names an existing file or folder.
        If CommandLineArgs.Count = 1 Then
            If CommandLineArgs(0) <> "" Then
                If File.Exists(CommandLineArgs(0)) Or Directory.Exists(CommandLineArgs(0)) Then
                    CommandlineFile = CommandLineArgs(0)
                End If
            End If

        End If
        ' Several arguments are joined with single spaces so that an unquoted path containing
        ' spaces is rebuilt, for example C:\My and Files\a.pdf become C:\My Files\a.pdf.
        If CommandLineArgs.Count > 1 Then
            s = ""
            For Each t As String In CommandLineArgs
                s &= t & " "
            Next
            s = Trim(s)
            If File.Exists(s) Or Directory.Exists(s) Then
                CommandlineFile = s
            End If
        End If
        If CommandlineFile <> "" Then
            ' Only an existing file goes further; a folder path stays in CommandlineFile but
            ' starts nothing here.
            If File.Exists(CommandlineFile) Then
                fname = Split(CommandlineFile, Path.DirectorySeparatorChar)(UBound(Split(CommandlineFile, Path.DirectorySeparatorChar)))
                ' A non-.p7m argument gets the SignatureDestination caption, so the Button1_Click
                ' call goes straight to signing, while a .p7m keeps File2Sign and is extracted.
                If (Strings.Right(LCase(CommandlineFile), 4) <> ".p7m") Then
                    Button1.Text = SignatureDestination
                Else
                    '*.p7m

                End If
                ' Command-line runs always force attached output, and through
                ' RadioButton1_CheckedChanged that choice is saved as well.
                RadioButton1.Checked = True
                RadioButton2.Checked = False
                RadioButton3.Checked = False
                File2beSigned = CommandlineFile
                Button1_Click(sender, e)
            End If
        End If


Err1:
        Err.Clear()
        ' DoExit is True only when the Button1_Click call above wrote its output for the
        ' command-line file.
        If DoExit = True Then
            Application.Exit()
        End If

Err2:
        Err.Clear()
    End Sub
    Private WebShown As Boolean = False
    ''' <summary>
    ''' Evaluated once, when the form is constructed. At that point License still holds its default
    ''' False, so IsLicensed runs its whole chain of checks.
    ''' </summary>
    Private License As Boolean = IsLicensed

    ''' <summary>
    ''' Each radio handler saves only when its own button becomes checked, so the stored value
    ''' follows the last selection: 1, 2 or 3.
    ''' </summary>
    Private Sub RadioButton3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged
        On Error Resume Next
        If RadioButton3.Checked = True Then
            My.Settings.radio = 3
            My.Settings.Save()
        End If
Err1:
        Err.Clear()
    End Sub

    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        On Error Resume Next
        If RadioButton1.Checked = True Then
            My.Settings.radio = 1
            My.Settings.Save()
        End If
Err1:
        Err.Clear()
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        On Error Resume Next
        If RadioButton2.Checked = True Then
            My.Settings.radio = 2
            My.Settings.Save()
        End If
Err1:
        Err.Clear()
    End Sub


    Private Sub hash_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hash.SelectedIndexChanged
        On Error Resume Next
        ' The +1 keeps the stored value 1-based, matching the rule in CMSSignerForm_Load.
        My.Settings.hash = hash.SelectedIndex + 1
        My.Settings.Save()
Err1:
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Registers the form as a message filter and as a drop target before the window is shown.
    ''' Reading Me.Handle here creates the window handle that DragAcceptFiles needs.
    ''' </summary>
    Public Sub New()
        On Error Resume Next
        ' Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        Application.AddMessageFilter(Me)
        DragAcceptFiles(Me.Handle, True)



        OpenToolStripMenuItem.ShortcutKeyDisplayString = "CTRL-O"
        OpenToolStripMenuItem.ShowShortcutKeys = True
        ' Ctrl+O runs OpenToolStripMenuItem_Click.
        OpenToolStripMenuItem.ShortcutKeys = (Keys.Control Or Keys.O)

    End Sub

    ''' <summary>
    ''' The UU state is saved on every change and restored in CMSSignerForm_Load.
    ''' </summary>
    Private Sub UU_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UU.CheckedChanged
        On Error Resume Next
        My.Settings.UU = UU.Checked
        My.Settings.Save()
Err1:
        Err.Clear()
    End Sub

    Private Sub EnterLicenseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnterLicenseToolStripMenuItem.Click
        On Error Resume Next
        Dim ff As IWin32Window = Nothing
        ' The licence dialog is opened with no owner window.
        EasyLicensing.ShowLicenseDialog(ff, "")
Err1:
        Err.Clear()
    End Sub

    Private Sub BlogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error Resume Next
        OpenURL("http://blog.signer-vendor.example/category/pdf-signator/")
Err1:
        Err.Clear()
    End Sub

    Private Sub WebToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WebToolStripMenuItem.Click
        On Error Resume Next
        OpenURL("http://www.signer-vendor.example/security-solutions/cms-signer/")
Err1:
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Resetting the caption and CommandlineFile sends Button1_Click down the open-dialog path,
    ''' even right after a drop or a command-line run.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        On Error Resume Next
        Button1.Text = File2Sign
        CommandlineFile = ""
        Button1_Click(sender, e)
Err2:
        Err.Clear()
    End Sub

    Private Sub CreateCertificateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CreateCertificateToolStripMenuItem.Click
        On Error Resume Next
        ' Form1 is shown modally with this form as its owner, and control returns here when it
        ' closes.
        Form1.ShowDialog(Me)
Err1:
        Err.Clear()
    End Sub

End Class
