' Sets up the application: on startup MainPage becomes the root visual, and an unhandled exception
' that occurs with no debugger attached is marked handled and then reported to the hosting page as
' a JavaScript error.
Imports System.Windows

Partial Public Class App
    Inherits Application

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Application_Startup(ByVal o As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Me.RootVisual = New MainPage()
    End Sub

    Private Sub Application_Exit(ByVal o As Object, ByVal e As EventArgs) Handles Me.Exit

    End Sub

    Private Sub Application_UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs) Handles Me.UnhandledException
        If Not System.Diagnostics.Debugger.IsAttached Then

            ' ApplicationUnhandledExceptionEventArgs でハンドルされていない例外を処理できます。
            e.Handled = True
            ' BeginInvoke queues the report on the dispatcher, so it runs after this handler has
            ' returned.
            Deployment.Current.Dispatcher.BeginInvoke(New Action(Of ApplicationUnhandledExceptionEventArgs)(AddressOf ReportErrorToDOM), e)
        End If
    End Sub

    Private Sub ReportErrorToDOM(ByVal e As ApplicationUnhandledExceptionEventArgs)
        ' Any failure while reporting is swallowed.
        Try
            Dim errorMsg As String = e.ExceptionObject.Message + e.ExceptionObject.StackTrace
            ' Double quotes and CRLF pairs are replaced so the text stays inside the double-quoted
            ' JavaScript string that Eval receives.
            errorMsg = errorMsg.Replace(ControlChars.Quote, "'"c).Replace(ControlChars.CrLf, "\n")

            System.Windows.Browser.HtmlPage.Window.Eval("throw new Error(""Unhandled Error in Silverlight Application " + errorMsg + """);")
        Catch
        End Try
    End Sub

End Class
