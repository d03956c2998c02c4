Imports System.Reflection
Imports System.Threading

' The console's tests drive Windows Forms, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's windows as the program does: on an STA thread with a Windows Forms message
''' loop, with the data folder (AppPaths) moved to a fresh folder for each test.
''' </summary>
Friend Module TestHost

    ' Mono's WindowsFormsSynchronizationContext posts every callback to the thread that first
    ' made one, so all the tests share one UI thread, as the program has.
    Private ReadOnly work As New Collections.Concurrent.BlockingCollection(Of Action)()
    Private uiThread As Thread

    ''' <summary>Runs body on the UI thread and throws what it threw.</summary>
    Public Sub RunUi(body As Action)
        SyncLock work
            If uiThread Is Nothing Then
                uiThread = New Thread(Sub()
                                          For Each job In work.GetConsumingEnumerable()
                                              job()
                                          Next
                                      End Sub) With {.IsBackground = True}
                uiThread.SetApartmentState(ApartmentState.STA)
                uiThread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using finished As New ManualResetEventSlim()
            work.Add(Sub()
                         SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                         Try
                             body()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                                 open.Dispose()
                             Next
                             finished.Set()
                         End Try
                     End Sub)
            finished.Wait()
        End Using
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>A new, empty data folder for AppPaths (Mono takes it from XDG_DATA_HOME).</summary>
    Public Function FreshData() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "selroRia-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Return folder
    End Function

    ''' <summary>A new, empty folder for media the test writes.</summary>
    Public Function MediaFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "selroRia-tests", Guid.NewGuid().ToString("N"), "Songs")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Opens the console as Program does and waits until it has loaded.</summary>
    Public Function OpenConsole() As OperatorForm
        Dim console As New OperatorForm()
        console.Show()
        Assert.True(WaitUntil(5000, Function() Status(console) <> "Starting"), "the console did not load")
        Return console
    End Function

    ''' <summary>Stops what is playing and closes the console, as File > Exit does.</summary>
    Public Sub CloseConsole(console As OperatorForm)
        Click(console, "Stop")
        console.Close()
    End Sub

    ''' <summary>Pumps the message loop until ready gives True or the time is up.</summary>
    Public Function WaitUntil(timeoutMs As Integer, ready As Func(Of Boolean)) As Boolean
        Dim started = Environment.TickCount
        Do
            Application.DoEvents()
            If ready() Then Return True
            Thread.Sleep(20)
        Loop While Environment.TickCount - started < timeoutMs
        Return ready()
    End Function

    ''' <summary>
    ''' Answers the next window titled title once it is shown (a modal dialog included): act runs
    ''' on it from the dialog's own message loop.
    ''' </summary>
    Public Sub Answer(title As String, act As Action(Of Form))
        Dim poll As New System.Windows.Forms.Timer With {.Interval = 40}
        AddHandler poll.Tick, Sub()
                                  Dim shown = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                                  If shown Is Nothing Then Return
                                  poll.Stop()
                                  poll.Dispose()
                                  act(shown)
                              End Sub
        poll.Start()
    End Sub

    ''' <summary>Every control below root, depth first.</summary>
    Public Function All(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In root.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(All(Of T)(child))
        Next
        Return found
    End Function

    ''' <summary>Clicks the first button below root that shows text.</summary>
    Public Sub Click(root As Control, text As String)
        All(Of Button)(root).First(Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>Runs a menu command, e.g. Menu(console, "Library", "Scan folders...").</summary>
    Public Sub Menu(form As Form, top As String, item As String)
        Dim strip = All(Of MenuStrip)(form).First()
        Dim parent = strip.Items.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = top)
        parent.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(m) m.Text = item).PerformClick()
    End Sub

    ''' <summary>Types into the text box of a dialog, in the order the boxes sit on screen.</summary>
    Public Sub Type(dialog As Form, ParamArray values As String())
        Dim boxes = All(Of TextBox)(dialog).OrderBy(Function(b) b.PointToScreen(Point.Empty).Y).ToList()
        For i = 0 To values.Length - 1
            boxes(i).Text = values(i)
        Next
    End Sub

    ''' <summary>A private field of the program's object, for what no control shows.</summary>
    Public Function Field(Of T)(target As Object, name As String) As T
        Return DirectCast(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    ''' <summary>The text of the console's status strip.</summary>
    Public Function Status(console As OperatorForm) As String
        Return Field(Of Label)(console, "_status").Text
    End Function

    ''' <summary>The rows of a list view as text, one array of cells per row.</summary>
    Public Function Rows(list As ListView) As List(Of String())
        Dim result As New List(Of String())
        For i = 0 To (If(list.VirtualMode, list.VirtualListSize, list.Items.Count)) - 1
            result.Add(list.Items(i).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text).ToArray())
        Next
        Return result
    End Function

    ''' <summary>
    ''' Answers a file dialog titled title with path, typed into its file name box, and presses
    ''' its button (Open or Save).
    ''' </summary>
    Public Sub AnswerFile(title As String, path As String, button As String)
        Answer(title, Sub(dialog)
                          All(Of ComboBox)(dialog).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                          Click(dialog, button)
                      End Sub)
    End Sub

    ''' <summary>
    ''' Test media made by the program's own self-test writers in PlaybackVerifier: a 440 Hz WAV
    ''' tone, a one-second colour AVI, or a CD+G of the given length.
    ''' </summary>
    Public Sub WriteTone(path As String, seconds As Double)
        Writer("WriteSineWav", path, 440.0, seconds, 44100)
    End Sub

    Public Sub WriteVideo(path As String)
        Writer("WriteColorAvi", path)
    End Sub

    Public Sub WriteCdg(path As String, seconds As Integer)
        Writer("WriteCdg", path, seconds)
    End Sub

    Private Sub Writer(name As String, ParamArray args As Object())
        GetType(PlaybackVerifier).GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, args)
    End Sub

End Module
