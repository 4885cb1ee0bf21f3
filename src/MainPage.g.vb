' Stands where the Silverlight build would generate it from MainPage.xaml; there is no XAML
' compiler here.
Partial Public Class MainPage
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As System.Windows.Controls.StackPanel
    Friend WithEvents mediaElement1 As System.Windows.Controls.MediaElement
    Friend WithEvents openButton As System.Windows.Controls.Button

    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/Silverlight5SampleVB1;component/MainPage.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.StackPanel)
        Me.mediaElement1 = CType(Me.FindName("mediaElement1"), System.Windows.Controls.MediaElement)
        Me.openButton = CType(Me.FindName("openButton"), System.Windows.Controls.Button)
    End Sub
End Class
