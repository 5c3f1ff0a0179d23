Imports Microsoft.Win32

Namespace Licensing
''' <summary>
''' The licence dialog, and the licence component when one is installed.
''' </summary>
Module EasyLicensing

    ''' <summary>
    ''' The licence component, or Nothing when it can't be created.
    ''' </summary>
    Public ReadOnly Property LicenseModule() As Object
        Get
            On Error Resume Next
            Return CreateObject("SelravioLic.Licensing")
        End Get
    End Property

    ''' <summary>
    ''' Shows the key and lets the user enter another. A key that LicKey accepts is stored for its
    ''' product, where IsAnythingLicensed reads it; another is refused with a message. Returns the
    ''' entered key, or "" when cancelled.
    ''' </summary>
    Public Function ShowLicenseDialog(ByVal Owner As IWin32Window, ByVal Key As String) As String
        Dim Entered As String = ""
        Using Dialog As New Form
            Dialog.Text = "License"
            Dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            Dialog.MaximizeBox = False
            Dialog.MinimizeBox = False
            Dialog.ClientSize = New Size(420, 110)
            Dialog.StartPosition = FormStartPosition.CenterParent
            Dim KeyLabel As New Label
            KeyLabel.Text = "License key:"
            KeyLabel.Location = New Point(12, 15)
            KeyLabel.AutoSize = True
            Dim KeyBox As New TextBox
            KeyBox.Name = "KeyBox"
            KeyBox.Text = Key
            KeyBox.Location = New Point(12, 35)
            KeyBox.Width = 396
            Dim OKButton As New Button
            OKButton.Text = "OK"
            OKButton.DialogResult = DialogResult.OK
            OKButton.Location = New Point(252, 72)
            Dim CancelButton As New Button
            CancelButton.Text = "Cancel"
            CancelButton.DialogResult = DialogResult.Cancel
            CancelButton.Location = New Point(333, 72)
            Dialog.Controls.AddRange(New Control() {KeyLabel, KeyBox, OKButton, CancelButton})
            Dialog.AcceptButton = OKButton
            Dialog.CancelButton = CancelButton
            If Dialog.ShowDialog(Owner) <> DialogResult.OK Then Return ""
            Entered = Trim(KeyBox.Text)
        End Using
        If Entered = "" Then Return ""
        Dim Checker As New LicKey("PhiNieJoe")
        Checker.KeyCode = Entered
        Dim Product As LicKey.Products = Checker.LicenseProduct(Entered)
        If Checker.SerialNo > 0 AndAlso Checker.LicenseValid(Entered) AndAlso Product <> LicKey.Products.unknown Then
            Registry.CurrentUser.CreateSubKey("Software\Selravio").Close()
            Checker.RegistryLicenseCSV(Product) = Entered
            MsgBox("The license key is stored.", MsgBoxStyle.Information, "License")
        Else
            MsgBox("This license key is not valid.", MsgBoxStyle.Critical, "No License")
        End If
        Return Entered
    End Function

End Module
End Namespace
