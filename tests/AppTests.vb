''' <summary>
''' Runs the whole program through the launcher on scripted input and checks what it writes: the
''' main page built from its XAML, playback of an opened AVI file, the message for a file that
''' cannot be played, and an exception from a click reaching standard error. Rendered picks the
''' played samples out of standard output.
''' </summary>
Public Class AppTests

    ''' <summary>
    ''' Keeps lines such as "0.250s 5x3 3,2,1"; TrimEnd drops the carriage return that $ leaves in a
    ''' line ending with CR LF.
    ''' </summary>
    Private Shared Function Rendered(ByVal output As String) As String()
        Return Regex.Matches(output, "^\d+\.\d{3}s .*$", RegexOptions.Multiline).Cast(Of Match)().Select(Function(m) m.Value.TrimEnd()).ToArray()
    End Function

    <Fact>
    Public Sub StartShowsTheMainPage()
        Dim app As New App()
        Dim output As String = RunLauncher(app, 0)(0)

        Dim page As MainPage = Assert.IsType(Of MainPage)(app.RootVisual)
        Assert.IsType(Of MediaElement)(page.FindName("mediaElement1"))
        Assert.Equal("Open", Assert.IsType(Of Button)(page.FindName("openButton")).Content)
        Assert.StartsWith("Buttons: Open", output)
    End Sub

    <Fact>
    Public Sub OpenPlaysTheFileUntilAnotherIsOpened()
        ' With a 400 ms pause before each line, the first file plays for about two reads, 800 ms,
        ' before the second Open replaces it.
        Dim lines As String() = Rendered(RunLauncher(New App(), 400, "Open", WriteAvi(5, 3, 4, 4), "Open", WriteAvi(7, 2, 4, 4))(0))

        ' WriteAvi stores rows bottom-up, so its top row of B, G, R = 1, 2, 3 is shown as R,G,B =
        ' 3,2,1.
        Assert.Equal("0.000s 5x3 3,2,1", lines(0))
        Dim second As Int32 = Array.IndexOf(lines, "0.000s 7x2 3,2,1")
        Assert.True(second > 1, String.Join("|", lines))
        ' After the second file starts, no line of the first file appears, so SetSource stopped
        ' the first file.
        Assert.All(lines.Skip(second), Sub(line) Assert.Contains(" 7x2 ", line))
    End Sub

    <Fact>
    Public Sub OpenTellsTheUserWhenTheFileCannotBePlayed()
        Dim notAvi As String = Path.GetTempFileName()
        File.WriteAllText(notAvi, "not an AVI file")
        Dim output As String = RunLauncher(New App(), 0, "Open", notAvi)(0)

        Assert.Contains("cannot be played", output)
        ' startVideo failed, so nothing was ever played.
        Assert.Empty(Rendered(output))
    End Sub

    <Fact>
    Public Sub ErrorInAClickIsReportedToThePage()
        Dim app As New App()
        AddHandler app.Startup, Sub()
                                    Dim fail As New Button With {.Content = "Fail"}
                                    AddHandler fail.Click, Sub() Throw New InvalidOperationException("a ""quoted"" word")
                                    CType(CType(app.RootVisual, MainPage).FindName("LayoutRoot"), StackPanel).Children.Add(fail)
                                End Sub
        ' The launcher reaches the second click only if the first exception was marked handled.
        Dim errors As String = RunLauncher(app, 0, "Fail", "Fail")(1)

        Assert.Equal(2, Regex.Matches(errors, "throw new Error\(""Unhandled Error in Silverlight Application a 'quoted' word").Count)
    End Sub

End Class
