''' <summary>
''' Starts the application by installing handlers that log unhandled exceptions. It then either runs
''' one of the two verification probes and exits with that probe's code, or initializes SQLite and
''' runs the operator window.
''' </summary>
Module Program

    ''' <summary>Entry point. The application starts on the Operator window.</summary>
    <STAThread>
    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        AddHandler Application.ThreadException, AddressOf OnThreadException
        ' CatchException routes UI-thread exceptions to OnThreadException rather than ending the
        ' process; exceptions on other threads reach OnDomainException, which only logs them.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainException
        If HasArg(args, "--verify-playback") Then
            ' The probe result becomes the process exit code (0 pass, 1 fail), and SQLite is not
            ' initialized on either probe path.
            Environment.Exit(PlaybackVerifier.Run())
        ElseIf HasArg(args, "--verify-pitch") Then
            Environment.Exit(PlaybackVerifier.ProbePitch())
        Else
            SQLitePCL.Batteries_V2.Init()
            Application.Run(New OperatorForm())
        End If
    End Sub

    Private Function HasArg(ByVal args As String(), ByVal name As String) As Boolean
        If args Is Nothing Then Return False
        For Each arg In args
            ' Flags are matched whole and case-insensitively, in any position.
            If String.Equals(arg, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ' Safety net: a stray exception never crashes a running show - it is logged and shown to the operator.
    Private Sub OnThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        AppLog.Write("UI exception: " & e.Exception.ToString())
        VenueDialog.Alert(Nothing, "selroRia", e.Exception.Message)
    End Sub

    Private Sub OnDomainException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex = TryCast(e.ExceptionObject, Exception)
        AppLog.Write("Unhandled: " & (If(ex Is Nothing, "unknown", ex.ToString())))
    End Sub

End Module
