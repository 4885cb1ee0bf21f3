' Stands in for Silverlight 5's System.Windows.Controls namespace, with only the elements and members
' that the project uses. The media element shows each sample as a line on standard output.

Namespace System.Windows.Controls

    Public Class UserControl
        Inherits FrameworkElement
    End Class

    Public Class StackPanel
        Inherits FrameworkElement

        Public ReadOnly Property Children As IList(Of UIElement)
            Get
                Return Inner
            End Get
        End Property
    End Class

    Public Class Button
        Inherits FrameworkElement

        Public Property Content As Object
        Public Event Click As RoutedEventHandler

        Friend Sub OnClick()
            RaiseEvent Click(Me, New RoutedEventArgs())
        End Sub
    End Class

    Public Class MediaElement
        Inherits FrameworkElement

        Private source As MediaStreamSource
        Private player As Thread
        Private stopping As ManualResetEvent

        ''' <summary>
        ''' Closes the source it had, opens the new one, seeks it to 0 and plays it on a background
        ''' thread.
        ''' </summary>
        Public Sub SetSource(ByVal mediaStreamSource As MediaStreamSource)
            [Stop]()
            source = mediaStreamSource
            stopping = New ManualResetEvent(False)
            source.OpenMediaAsync()
            source.SeekAsync(0)
            player = New Thread(AddressOf Play) With {.IsBackground = True}
            player.Start()
        End Sub

        ''' <summary>
        ''' Asks for one video sample at a time and renders it when the clock reaches its time
        ''' stamp: the time in seconds, width x height, and the top-left pixel as R,G,B (the raw
        ''' RGBA sample holds B, G, R, A). Playback stalls when the source reports no sample, and
        ''' ends with "Media failed" when it reports an error.
        ''' </summary>
        Private Sub Play()
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Do
                source.Sample = Nothing
                source.GetSampleAsync(MediaStreamType.Video)
                Dim sample As MediaStreamSample = source.Sample
                If source.ErrorDescription IsNot Nothing Then
                    Console.WriteLine("Media failed: " & source.ErrorDescription)
                    Return
                End If
                If sample Is Nothing OrElse stopping.WaitOne(TimeSpan.FromTicks(Math.Max(0, sample.Timestamp - clock.Elapsed.Ticks))) Then
                    Return
                End If
                Dim pixel(2) As Byte
                sample.Stream.Position = sample.Offset
                sample.Stream.Read(pixel, 0, 3)
                Dim attributes As IDictionary(Of MediaStreamAttributeKeys, String) = sample.Description.MediaAttributes
                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0:0.000}s {1}x{2} {3},{4},{5}",
                    sample.Timestamp / TimeSpan.TicksPerSecond, attributes(MediaStreamAttributeKeys.Width),
                    attributes(MediaStreamAttributeKeys.Height), pixel(2), pixel(1), pixel(0)))
            Loop
        End Sub

        ''' <summary>Stops playback and closes the source.</summary>
        Friend Sub [Stop]()
            If source IsNot Nothing Then
                stopping.Set()
                player.Join()
                source.CloseMedia()
                source = Nothing
            End If
        End Sub
    End Class

    Public Class OpenFileDialog
        Public Property Filter As String
        Public Property File As FileInfo

        ''' <summary>
        ''' Reads the chosen path from the next input line; an empty line or the end of input is
        ''' Cancel.
        ''' </summary>
        Public Function ShowDialog() As Boolean?
            Console.WriteLine("Open file (" & Filter & "):")
            Dim path As String = Console.ReadLine()
            If String.IsNullOrEmpty(path) Then
                Return False
            End If
            File = New FileInfo(path)
            Return True
        End Function
    End Class

End Namespace
