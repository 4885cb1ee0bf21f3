' The program's start: creates the application and hands it to the launcher, as the Silverlight
' host does out of the browser.
Module Program
    Sub Main()
        System.Windows.Launcher.Run(New Silverlight5_SampleVB1.App())
    End Sub
End Module
