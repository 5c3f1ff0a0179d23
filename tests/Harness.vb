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

    ''' <summary>
    ''' Runs the action on a new STA thread and rethrows what it throws.
    ''' </summary>
    Sub OnUiThread(ByVal Action As Action)
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Worker As New Thread(Sub()
                                     Try
                                         Action()
                                     Catch ex As Exception
                                         Failure = ExceptionDispatchInfo.Capture(ex)
                                     End Try
                                 End Sub)
        Worker.SetApartmentState(ApartmentState.STA)
        Worker.Start()
        Worker.Join()
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    ''' <summary>
    ''' While the action runs, every modal window that opens is handed to Answer once; the texts of
    ''' the windows that were closed unanswered are returned.
    ''' </summary>
    Function AnsweringDialogs(ByVal Answer As Func(Of Form, Boolean), ByVal Action As Action) As List(Of String)
        Dim Titles As New List(Of String)
        Dim Seen As New HashSet(Of Form)
        Using Ticker As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler Ticker.Tick, Sub()
                                        For Each Open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            If Open.Modal AndAlso Seen.Add(Open) AndAlso Not Answer(Open) Then
                                                Titles.Add(Open.Text)
                                                Open.Close()
                                            End If
                                        Next
                                    End Sub
            Ticker.Start()
            Action()
        End Using
        Return Titles
    End Function

    ''' <summary>
    ''' Records the first use DaysAgo days back for the user and the machine, where the licence
    ''' code keeps it.
    ''' </summary>
    Sub FirstUse(ByVal DaysAgo As Integer)
        Dim Day As Integer = DateDiff(DateInterval.Day, #11/15/2014#, Now) - DaysAgo
        Registry.CurrentUser.CreateSubKey("Software").SetValue(FirstUseValue, Day)
        Registry.LocalMachine.CreateSubKey("Software").SetValue(FirstUseValue, Day)
    End Sub

End Module
