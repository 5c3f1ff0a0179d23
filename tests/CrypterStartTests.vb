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

    <Fact>
    Public Sub StartKeepsTheChosenSourcesDropsAMissingFolderAndSavesChanges()
        Dim Settings = Global.My.MySettings.Default
        Dim Always As String = Path.Combine(Certificates, "always")
        Settings.MyStore = True
        Settings.AddressbookStore = False
        Settings.FolderStore = Path.Combine(Certificates, "gone")
        Settings.AlwaysFolderStore = Always
        Settings.Save()
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Assert.True(Window.MyStore.Checked)
                           Assert.False(Window.AddressbookStore.Checked)
                           Assert.Equal("", Window.folder.Text)
                           Assert.Equal(Always, Window.AlwaysFolder.Text)
                           Window.AddressbookStore.Checked = True
                       End Using
                   End Sub)
        Settings.Reload()
        Assert.Equal("", Settings.FolderStore)
        Assert.Equal(Always, Settings.AlwaysFolderStore)
        Assert.True(Settings.AddressbookStore)
    End Sub

    <Fact>
    Public Sub CancelInOneFolderChoiceDoesNotTakeTheOtherFolder()
        Dim Chosen As String = NewFolder()
        OnUiThread(Sub()
                       Using Window As New PKCS7Crypter.IxdaRen()
                           Window.Show()
                           Window.folder.Text = Chosen
                           Window.AlwaysFolder.Text = ""
                           ' One answering run for each button, as both show the same dialog window.
                           AnsweringDialogs(Function(Dialog) False, AddressOf Window.FolderButton.PerformClick)
                           AnsweringDialogs(Function(Dialog) False, AddressOf Window.AlwaysFolderButton.PerformClick)
                           Assert.Equal({Chosen, ""}, {Window.folder.Text, Window.AlwaysFolder.Text})
                           Window.folder.Text = ""
                       End Using
                   End Sub)
        Global.My.MySettings.Default.Reload()
        Assert.Equal("", Global.My.MySettings.Default.AlwaysFolderStore)
    End Sub

End Class
