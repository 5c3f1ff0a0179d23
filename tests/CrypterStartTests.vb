Public Class CrypterStartTests

    <Fact>
    Public Sub StartShowsTheWindowAndSwitchesBothStoresOnWhenNothingIsChosen()
        Dim Settings = Global.My.MySettings.Default
        Settings.MyStore = False
        Settings.AddressbookStore = False
        Settings.FolderStore = ""
        Settings.AlwaysFolderStore = ""
        Settings.WindowPos = New Point(60, 70)
        Settings.Save()
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.Equal("Selravio PKCS #7 Crypter", Window.Text)
                           Assert.NotNull(Window.logo.BackgroundImage)
                           Assert.True(Window.MyStore.Checked)
                           Assert.True(Window.AddressbookStore.Checked)
                           Assert.Equal(New Point(60, 70), Window.Location)
                           Assert.False(Window.Button3.Enabled)
                       End Using
                   End Sub)
        Settings.Reload()
        Assert.True(Settings.MyStore)
        Assert.True(Settings.AddressbookStore)
    End Sub

End Class
