' Stand-in for System.Security.Cryptography.X509Certificates.X509Certificate2UI, whose
' SelectFromCollection Mono does not implement. It lives in the global namespace, so the Crypto
' modules find it before their imported one. It shows a plain list of the certificates and returns
' the ones the user chose: one or several, as the selection flag asks; none when cancelled.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class X509Certificate2UI

    Public Shared Function SelectFromCollection(ByVal Certificates As X509Certificate2Collection, ByVal Title As String,
                                                ByVal Message As String, ByVal SelectionFlag As X509SelectionFlag) As X509Certificate2Collection
        Dim Chosen As New X509Certificate2Collection
        Using Dialog As New Form With {.Text = Title, .ClientSize = New Size(560, 300), .StartPosition = FormStartPosition.CenterScreen,
                                       .MinimizeBox = False, .MaximizeBox = False}
            Dim Prompt As New Label With {.Text = Message, .Dock = DockStyle.Top, .Height = 36}
            Dim List As New ListBox With {.Name = "Certificates", .Dock = DockStyle.Fill, .IntegralHeight = False,
                                          .SelectionMode = If(SelectionFlag = X509SelectionFlag.MultiSelection, SelectionMode.MultiExtended, SelectionMode.One)}
            Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim CancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim OKButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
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
