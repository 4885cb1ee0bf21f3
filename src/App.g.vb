' Stands where the Silverlight build would generate it from App.xaml; there is no XAML compiler
' here.
Partial Public Class App
    Inherits System.Windows.Application

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/Silverlight5SampleVB1;component/App.xaml", System.UriKind.Relative))
    End Sub
End Class
