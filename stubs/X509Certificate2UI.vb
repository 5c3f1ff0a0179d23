' Stand-in for System.Security.Cryptography.X509Certificates.X509Certificate2UI, whose
' SelectFromCollection Mono does not implement. It lives in the global namespace, so the Crypto
' modules find it before their imported one. It shows a plain list of the certificates and returns
' the ones the user chose: one or several, as the selection flag asks; none when cancelled.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class X509Certificate2UI

    Public Shared Function SelectFromCollection(ByVal Certificates As X509Certificate2Collection, ByVal Title As String,
                                                ByVal Message As String, ByVal SelectionFlag As X509SelectionFlag) As X509Certificate2Collection
        Dim Chosen As New X509Certificate2Collection
        Using Dialog As New Form
            Dialog.Text = Title
            Dialog.ClientSize = New Size(560, 300)
            Dialog.StartPosition = FormStartPosition.CenterScreen
            Dialog.MinimizeBox = False
            Dialog.MaximizeBox = False
            Dim Prompt As New Label
            Prompt.Text = Message
            Prompt.Dock = DockStyle.Top
            Prompt.Height = 36
            Dim List As New ListBox
            List.Name = "Certificates"
            List.Dock = DockStyle.Fill
            List.IntegralHeight = False
            List.SelectionMode = If(SelectionFlag = X509SelectionFlag.MultiSelection, SelectionMode.MultiExtended, SelectionMode.One)
            Dim Buttons As New FlowLayoutPanel
            Buttons.Dock = DockStyle.Bottom
            Buttons.Height = 36
            Buttons.FlowDirection = FlowDirection.RightToLeft
            Dim CancelButton As New Button
            CancelButton.Text = "Cancel"
            CancelButton.DialogResult = DialogResult.Cancel
            Dim OKButton As New Button
            OKButton.Text = "OK"
            OKButton.DialogResult = DialogResult.OK
            Buttons.Controls.AddRange(New Control() {CancelButton, OKButton})
            For Each Certificate As X509Certificate2 In Certificates
                List.Items.Add(Certificate.GetNameInfo(X509NameType.SimpleName, False) & "   (" & Certificate.Issuer & ", " &
                               Certificate.NotAfter.ToShortDateString() & ")")
            Next
            Dialog.Controls.AddRange(New Control() {List, Prompt, Buttons})
            Dialog.AcceptButton = OKButton
            Dialog.CancelButton = CancelButton
            If Dialog.ShowDialog() = DialogResult.OK Then
                For Each Index As Integer In List.SelectedIndices
                    Chosen.Add(Certificates(Index))
                Next
            End If
        End Using
        Return Chosen
    End Function

End Class
