Public Class cAVITests

    Private Shared Function Pixels(ByVal count As Int32, ByVal b As Byte, ByVal g As Byte, ByVal r As Byte) As IEnumerable(Of Byte)
        Return Enumerable.Repeat(New Byte() {b, g, r, 255}, count).SelectMany(Function(p) p)
    End Function

    <Fact>
    Public Sub OpenVideoReadsTheFileAndGivesTheFrameTopDown()
        Dim avi As New cAVI()
        Assert.True(avi.openVideo(WriteAvi(5, 3, 4, 4)))
        Assert.Equal({5, 3, 4, 4, 60}, {avi.frameWidth, avi.frameHeight, avi.totalFrames, avi.playSpeed, avi.frameSize})

        Dim frame(avi.frameSize - 1) As Byte
        avi.returnFrameBytes(frame)
        Assert.Equal(Pixels(5, 1, 2, 3).Concat(Pixels(10, 0, 100, 200)), frame)

        avi.closeStream()
        Assert.False(avi.IsAVIOpen)
    End Sub

    <Fact>
    Public Sub OpenVideoRefusesWhatItCannotPlay()
        Dim notAvi As String = Path.GetTempFileName()
        File.WriteAllText(notAvi, "not an AVI file")
        For Each fileName As String In {notAvi & ".missing", notAvi, WriteAvi(5, 3, 4, 4, &H47504A4D)}
            Dim avi As New cAVI()
            Assert.False(avi.openVideo(fileName), fileName)
            Assert.False(avi.IsAVIOpen)
        Next
        Assert.False(New MyDerivedMediaStreamSource().startVideo(notAvi & ".missing"))
    End Sub

    <Fact>
    Public Sub ReturnFrameBytesGivesTheFrameThatTheTimeCallsForAndLoops()
        Dim avi As New cAVI()
        avi.openVideo(WriteAvi(5, 3, 4, 4))
        Dim frame(avi.frameSize - 1) As Byte
        avi.returnFrameBytes(frame)
        Assert.Equal(0, frame(avi.frameSize - 4))

        Threading.Thread.Sleep(500)
        avi.returnFrameBytes(frame)
        Assert.Equal(120, frame(avi.frameSize - 4))

        Threading.Thread.Sleep(600)
        avi.returnFrameBytes(frame)
        Assert.Equal(0, frame(avi.frameSize - 4))
        avi.closeStream()
    End Sub

End Class
