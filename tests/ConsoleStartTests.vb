''' <summary>Job 1: the console starts, on a fresh database and on one it used before.</summary>
Public Class ConsoleStartTests

    <Fact>
    Public Sub OperatorWindowLoadsOnAFreshDatabase()
        FreshData()
        RunUi(Sub()
                  Dim console = OpenConsole()
                  Assert.Equal("Ready. 0 songs in the local library.", Status(console))
                  Assert.True(File.Exists(AppPaths.DatabaseFile()))
                  CloseConsole(console)
              End Sub)
    End Sub

End Class
