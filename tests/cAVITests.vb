''' <summary>
''' Tests cAVI on AVI files written by WriteAvi: opening, refusing what it cannot play, frames given
''' top-down with four bytes per pixel, and the frame chosen by elapsed time.
''' </summary>
Public Class cAVITests

    ''' <summary>
    ''' Each expected pixel is B, G, R, 255.
    ''' </summary>
    Private Shared Function Pixels(ByVal count As Int32, ByVal b As Byte, ByVal g As Byte, ByVal r As Byte) As IEnumerable(Of Byte)
        Return Enumerable.Repeat(New Byte() {b, g, r, 255}, count).SelectMany(Function(p) p)
    End Function

    <Fact>
    Public Sub OpenVideoReadsTheFileAndGivesTheFrameTopDown()
        Dim avi As New cAVI()
        Assert.True(avi.openVideo(WriteAvi(5, 3, 4, 4)))
        ' The frame size is 5 x 3 pixels x 4 bytes = 60.
        Assert.Equal({5, 3, 4, 4, 60}, {avi.frameWidth, avi.frameHeight, avi.totalFrames, avi.playSpeed, avi.frameSize})

        Dim frame(avi.frameSize - 1) As Byte
        avi.returnFrameBytes(frame)
        ' The first 5 pixels are the file's last row; frame 0's other 10 pixels are 0, 100, 200.
        Assert.Equal(Pixels(5, 1, 2, 3).Concat(Pixels(10, 0, 100, 200)), frame)

        avi.closeStream()
        Assert.False(avi.IsAVIOpen)

        Dim scaled As New cAVI()
        ' A scale of 1000 gives a rate of 4000 / 1000, which is still 4.
        Assert.True(scaled.openVideo(WriteAvi(5, 3, 4, 4, scale:=1000)))
        Assert.Equal(4, scaled.playSpeed)
        scaled.closeStream()
    End Sub

    <Fact>
    Public Sub OpenVideoRefusesWhatItCannotPlay()
        Dim notAvi As String = Path.GetTempFileName()
        File.WriteAllText(notAvi, "not an AVI file")
        ' A missing file, a text file, and an AVI file whose compression field is not 0.
        For Each fileName As String In {notAvi & ".missing", notAvi, WriteAvi(5, 3, 4, 4, &H47504A4D)}
            Dim avi As New cAVI()
            Assert.False(avi.openVideo(fileName), fileName)
            Assert.False(avi.IsAVIOpen)
        Next
        Dim source As New MyDerivedMediaStreamSource()
        Assert.False(source.startVideo(notAvi & ".missing"))

        ' Played all the same, the source fails the media instead of leaving it waiting.
        Dim output As New StringWriter(), stdout As TextWriter = Console.Out
        Console.SetOut(output)
        Try
            Call New MediaElement().SetSource(source)
            Threading.SpinWait.SpinUntil(Function() output.ToString().Contains("Media failed"), 5000)
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("Media failed", output.ToString())
    End Sub

    <Fact>
    Public Sub ReturnFrameBytesGivesTheFrameThatTheTimeCallsForAndLoops()
        Dim closed As New cAVI()
        closed.openVideo(WriteAvi(5, 3, 4, 4))
        closed.closeStream()
        Dim avi As New cAVI()
        avi.openVideo(WriteAvi(5, 3, 4, 4))
        Dim frame(avi.frameSize - 1) As Byte
        avi.returnFrameBytes(frame)
        ' frameSize - 4 is the blue byte of the last pixel, which holds k * 60 for frame k.
        Assert.Equal(0, frame(avi.frameSize - 4))
        ' Opened again and failing, the closed one releases nothing of the playing one.
        Assert.False(closed.openVideo(WriteAvi(5, 3, 4, 4, type:="auds")))

        Threading.Thread.Sleep(500)
        avi.returnFrameBytes(frame)
        ' After 500 ms at 4 frames a second, frame 2 is due: 2 * 60 = 120.
        Assert.Equal(120, frame(avi.frameSize - 4))

        Threading.Thread.Sleep(600)
        avi.returnFrameBytes(frame)
        ' After 1100 ms, frame 4 is due, which wraps to frame 0 of 4.
        Assert.Equal(0, frame(avi.frameSize - 4))
        avi.closeStream()
    End Sub

End Class
