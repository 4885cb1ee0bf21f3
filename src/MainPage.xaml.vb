Partial Public Class MainPage
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Lets the user choose an AVI file and plays it in the media element. startVideo opens the
    ''' file before the media element opens the source, as MyDerivedMediaStreamSource requires.
    ''' </summary>
    Private Sub openButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog()
        dialog.Filter = "AVI files (*.avi)|*.avi"
        If dialog.ShowDialog() = True Then
            Dim source As New MyDerivedMediaStreamSource()
            If source.startVideo(dialog.File.FullName) Then
                mediaElement1.SetSource(source)
            Else
                MessageBox.Show("The file " + dialog.File.Name + " cannot be played.")
            End If
        End If
    End Sub

End Class
