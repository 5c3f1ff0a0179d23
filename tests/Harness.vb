Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a UI thread as a WinForms program has, answers to the modal windows the
''' program opens, and the trial's first use in the tests' own registry (the test command gives
''' them a HOME and a machine registry of their own).
''' </summary>
Friend Module Harness

    Private Const FirstUseValue As String = "69087cc2-3689-4d5f-a7a0-c569010c2122"

    Private ReadOnly UiWork As New Concurrent.BlockingCollection(Of Action)
    Private ReadOnly UiThread As Thread = StartUiThread()

    Private Function StartUiThread() As Thread
        Dim Worker As New Thread(Sub()
                                     For Each Work As Action In UiWork.GetConsumingEnumerable()
                                         Work()
                                     Next
                                 End Sub) With {.IsBackground = True}
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        Return Worker
    End Function

    ''' <summary>
    ''' Runs the action on the one STA thread that all windows of the tests share, as in a WinForms
    ''' program, and rethrows what it throws.
    ''' </summary>
    Sub OnUiThread(ByVal Action As Action)
        Dim Failure As ExceptionDispatchInfo = Nothing
        Using Done As New ManualResetEventSlim()
            UiWork.Add(Sub()
                           Try
                               Action()
                           Catch ex As Exception
                               Failure = ExceptionDispatchInfo.Capture(ex)
                           Finally
                               Done.Set()
                           End Try
                       End Sub)
            Done.Wait()
        End Using
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    ''' <summary>
    ''' While the action runs, every modal window that opens is handed to Answer once, from the
    ''' window's own message loop, so that the windows Answer opens are answered too; the titles of
    ''' the windows that were closed unanswered are returned.
    ''' </summary>
    Function AnsweringDialogs(ByVal Answer As Func(Of Form, Boolean), ByVal Action As Action) As List(Of String)
        Dim Titles As New List(Of String)
        Dim Seen As New HashSet(Of Form)
        Using Ticker As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler Ticker.Tick, Sub()
                                        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If Open.Modal AndAlso Seen.Add(Open) Then
                                                Dim Dialog As Form = Open
                                                Dialog.BeginInvoke(New Action(Sub()
                                                                                  If Answer(Dialog) Then Exit Sub
                                                                                  Titles.Add(Dialog.Text)
                                                                                  Dialog.Close()
                                                                              End Sub))
                                            End If
                                        Next
                                    End Sub
            Ticker.Start()
            Action()
        End Using
        Return Titles
    End Function

    ''' <summary>
    ''' Answers a file dialog with the given path, a save dialog with SavePath where one is given
    ''' ("" keeps the name the program proposes); False for any other window.
    ''' </summary>
    Function ChooseFile(ByVal Dialog As Form, ByVal FilePath As String, Optional ByVal SavePath As String = Nothing) As Boolean
        Dim Controls As List(Of Control) = AllControls(Dialog)
        Dim NameBox = Controls.OfType(Of ComboBox)().FirstOrDefault(Function(Box) Box.DropDownStyle = ComboBoxStyle.DropDown)
        Dim Accept = Controls.OfType(Of Button)().FirstOrDefault(Function(Button) Button.Text = "Open" OrElse Button.Text = "Save")
        If NameBox Is Nothing OrElse Accept Is Nothing Then Return False
        If Accept.Text = "Open" OrElse SavePath Is Nothing Then
            NameBox.Text = FilePath
        ElseIf SavePath <> "" Then
            NameBox.Text = SavePath
        End If
        Accept.PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Presses Cancel in a save dialog; False for any other window.
    ''' </summary>
    Function CancelSave(ByVal Dialog As Form) As Boolean
        Dim Buttons = AllControls(Dialog).OfType(Of Button)().ToList()
        If Not Buttons.Any(Function(Button) Button.Text = "Save") Then Return False
        Buttons.First(Function(Button) Button.Text = "Cancel").PerformClick()
        Return True
    End Function

    Private Function AllControls(ByVal Dialog As Form) As List(Of Control)
        Dim Controls As New List(Of Control)
        Dim Pending As New Stack(Of Control)(Dialog.Controls.Cast(Of Control)())
        While Pending.Count > 0
            Dim Current As Control = Pending.Pop()
            Controls.Add(Current)
            For Each Child As Control In Current.Controls
                Pending.Push(Child)
            Next
        End While
        Return Controls
    End Function

    ''' <summary>
    ''' Picks the certificates whose names contain Name in the certificate selection window.
    ''' </summary>
    Function ChooseCertificate(ByVal Dialog As Form, ByVal Name As String) As Boolean
        Dim Found = Dialog.Controls.Find("Certificates", True)
        If Found.Length = 0 Then Return False
        Dim List = CType(Found(0), ListBox)
        For Index As Integer = 0 To List.Items.Count - 1
            List.SetSelected(Index, List.Items(Index).ToString().Contains(Name))
        Next
        CType(Dialog.AcceptButton, Button).PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Lets the window work until the background operation has finished.
    ''' </summary>
    Sub WaitFor(ByVal Worker As ComponentModel.BackgroundWorker)
        Dim Deadline As Date = Now.AddSeconds(30)
        Do
            Application.DoEvents()
            Thread.Sleep(20)
        Loop While Worker.IsBusy AndAlso Now < Deadline
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The folder of the test certificates that tests/run.sh makes.
    ''' </summary>
    ReadOnly Property Certificates As String
        Get
            Return Path.Combine(Environment.GetEnvironmentVariable("HOME"), "certs")
        End Get
    End Property

    ''' <summary>
    ''' alice's certificate alone, as recipient of an encryption.
    ''' </summary>
    Function ForAlice() As Security.Cryptography.X509Certificates.X509Certificate2Collection
        Return New Security.Cryptography.X509Certificates.X509Certificate2Collection(New Security.Cryptography.X509Certificates.X509Certificate2(Path.Combine(Certificates, "alice.cer")))
    End Function

    Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Starts the signer in an application domain of its own, as its users start it, with fresh
    ''' statics, the given command line and "Create UUEncoded" saved as given, and returns the titles
    ''' of the windows it showed.
    ''' </summary>
    Function RunSigner(ByVal Arguments As String(), ByVal SavePath As String, ByVal CloseWindowAfterDialogs As Boolean, Optional ByVal UUEncoded As Boolean = False) As String()
        Dim Domain As AppDomain = ProgramDomain("TelteFen")
        Try
            Dim User = CType(Domain.CreateInstanceAndUnwrap(GetType(ProgramUser).Assembly.FullName, GetType(ProgramUser).FullName), ProgramUser)
            User.SaveUU(UUEncoded)
            User.Start(SavePath, CloseWindowAfterDialogs)
            Domain.ExecuteAssemblyByName("TelteFen", Arguments)
            Return User.Seen()
        Finally
            AppDomain.Unload(Domain)
        End Try
    End Function

    ''' <summary>
    ''' An application domain for the program, with its configuration and fresh statics, as at its
    ''' start.
    ''' </summary>
    Function ProgramDomain(ByVal Program As String) As AppDomain
        Dim Folder As String = Path.GetDirectoryName(GetType(ProgramUser).Assembly.Location)
        Dim Setup As New AppDomainSetup With {.ApplicationBase = Folder, .ConfigurationFile = Path.Combine(Folder, Program & ".exe.config")}
        Return AppDomain.CreateDomain(Program, Nothing, Setup)
    End Function

    ''' <summary>
    ''' Records the first use DaysAgo days back for the user and the machine, where the licence
    ''' code keeps it.
    ''' </summary>
    Sub FirstUse(ByVal DaysAgo As Integer)
        Dim Day As Integer = DateDiff(DateInterval.Day, #11/15/2014#, Now) - DaysAgo
        For Each Hive As RegistryKey In {Registry.CurrentUser, Registry.LocalMachine}
            Using Software As RegistryKey = Hive.CreateSubKey("Software")
                Software.SetValue(FirstUseValue, Day)
                Software.Flush()
            End Using
        Next
    End Sub

End Module

''' <summary>
''' Lives in the program's application domain and answers its windows as a user does: file dialogs
''' with SavePath, every other dialog by closing it. It closes the main window after the dialogs
''' where asked to, and after a minute in any case.
''' </summary>
Public Class ProgramUser
    Inherits MarshalByRefObject

    Private ReadOnly Titles As New List(Of String)

    Public Sub Start(ByVal SavePath As String, ByVal CloseWindowAfterDialogs As Boolean)
        Dim Deadline As Date = Now.AddMinutes(1)
        Dim Worker As New Thread(Sub()
                                     Dim Answered As New HashSet(Of Form)
                                     Do
                                         Thread.Sleep(100)
                                         Dim Open As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
                                         For Each Dialog As Form In Open.Where(Function(Window) Window.Modal AndAlso Answered.Add(Window))
                                             Dialog.BeginInvoke(New Action(Sub()
                                                                          If ChooseFile(Dialog, SavePath) Then Exit Sub
                                                                          SyncLock Titles
                                                                              Titles.Add(Dialog.Text)
                                                                          End SyncLock
                                                                          Dialog.Close()
                                                                      End Sub))
                                         Next
                                         If Open.Count > 0 AndAlso Not Open.Any(Function(Window) Window.Modal) AndAlso
                                            ((CloseWindowAfterDialogs AndAlso Answered.Count > 0) OrElse Now > Deadline) Then
                                             Open(0).BeginInvoke(New Action(AddressOf Application.Exit))
                                         End If
                                     Loop
                                 End Sub) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub SaveUU(ByVal UUEncoded As Boolean)
        Global.TelteFen.My.MySettings.Default.UU = UUEncoded
        Global.TelteFen.My.MySettings.Default.Save()
    End Sub

    Public Function Seen() As String()
        SyncLock Titles
            Return Titles.ToArray()
        End SyncLock
    End Function

End Class
