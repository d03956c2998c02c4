''' <summary>Chooses the screen the audience watches.</summary>
Public Module ScreenPicker

    ''' <summary>
    ''' The first screen that is not the console's when there is another, else the console's own.
    ''' </summary>
    Public Function AudienceScreen(console As Control) As Screen
        Dim consoleScreen As Screen = Screen.FromControl(console)
        For Each candidate In Screen.AllScreens
            If candidate.DeviceName <> consoleScreen.DeviceName Then Return candidate
        Next
        Return consoleScreen
    End Function

End Module
