''' <summary>BroadcastForm and ScreenPicker: the audience screen. AboutForm: Help > About.</summary>
Public Class BroadcastTests

    <Fact>
    Public Sub SendToScreenFillsTheAudienceScreenAndStopBroadcastClosesIt()
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim air = Field(Of Label)(console, "_air")
                  Menu(console, "Broadcast", "Send to screen")
                  ' Single both finds the window and asserts that exactly one broadcast window was
                  ' opened by the menu item.
                  Dim broadcast = Application.OpenForms.OfType(Of BroadcastForm)().Single()
                  Dim audience = ScreenPicker.AudienceScreen(console)
                  ' With a single screen, AudienceScreen falls back to the console's own screen,
                  ' so the two screens are only required to differ when a second one exists.
                  If Screen.AllScreens.Length > 1 Then Assert.NotEqual(Screen.FromControl(console).DeviceName, audience.DeviceName)
                  Assert.True(broadcast.Visible)
                  ' The window's bounds must equal the chosen screen's full bounds, which is what
                  ' BroadcastForm.Place assigns.
                  Assert.Equal(audience.Bounds, broadcast.Bounds)
                  Assert.Equal("On air   " & audience.DeviceName, air.Text)
                  Assert.Equal("Stop broadcast", Field(Of GoldButton)(console, "_broadcastButton").Text)

                  Click(console, "Blackout")
                  Assert.True(Field(Of StageState)(console, "_stage").Blackout)
                  Click(console, "Show picture")
                  Assert.False(Field(Of StageState)(console, "_stage").Blackout)

                  Click(console, "Stop broadcast")
                  ' The test polls for up to two seconds for the broadcast window to be disposed
                  ' rather than checking straight after the click.
                  Assert.True(WaitUntil(2000, Function() broadcast.IsDisposed))
                  ' Once the window has gone, the console's label and button are expected back at
                  ' their off-air texts.
                  Assert.Equal("Off air", air.Text)
                  Assert.Equal("Broadcast", Field(Of GoldButton)(console, "_broadcastButton").Text)
                  CloseConsole(console)
              End Sub)
    End Sub

    <Fact>
    Public Sub AboutShowsTheNameAndVersionAndCloses()
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Dim shown As String() = Nothing
                  ' The handler is registered before the menu opens the dialog, and it is matched
                  ' by the title AboutForm sets.
                  Answer("About selroRia", Sub(dialog)
                                               ' The label texts are captured while the dialog is
                                               ' still open, before Close is clicked.
                                               shown = All(Of Label)(dialog).Select(Function(l) l.Text).ToArray()
                                               Click(dialog, "Close")
                                           End Sub)
                  Menu(console, "Help", "About...")
                  Assert.Contains("selroRia", shown)
                  Assert.Contains("Version " & GetType(OperatorForm).Assembly.GetName().Version.ToString(), shown)
                  ' After Close, no About window may remain among the open forms.
                  Assert.Empty(Application.OpenForms.OfType(Of AboutForm)())
                  CloseConsole(console)
              End Sub)
    End Sub

End Class
