' Stands in for the Silverlight host that runs an application out of the browser, as a console
' program: buttons are clicked by typing their content, one line at a time.

Namespace System.Windows

    Public NotInheritable Class Launcher
        ''' <summary>
        ''' Raises Startup, lists the RootVisual's buttons, then clicks the button that each input
        ''' line names and runs the work queued on the dispatcher. An exception from a click is
        ''' raised as UnhandledException and ends the launcher if nobody handles it. At the end of
        ''' input the media is stopped and Exit is raised.
        ''' </summary>
        Public Shared Sub Run(ByVal app As Application)
            app.OnStartup()
            Console.WriteLine("Buttons: " & String.Join(", ", app.RootVisual.Tree().OfType(Of Button)().Select(Function(b) b.Content)))
            Dim line As String = Console.ReadLine()
            Do Until line Is Nothing
                Dim button As Button = app.RootVisual.Tree().OfType(Of Button)().FirstOrDefault(Function(b) line.Equals(b.Content))
                Try
                    button?.OnClick()
                Catch ex As Exception When app.OnUnhandledException(ex)
                End Try
                Deployment.Current.Dispatcher.RunQueued()
                line = Console.ReadLine()
            Loop
            For Each media As MediaElement In app.RootVisual.Tree().OfType(Of MediaElement)()
                media.Stop()
            Next
            app.OnExit()
        End Sub
    End Class

End Namespace
