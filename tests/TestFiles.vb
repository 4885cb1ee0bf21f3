' What the tests share: AVI files that they write, and a run of the launcher on given input.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestFiles

    ''' <summary>
    ''' Writes an uncompressed 24-bit AVI file, bottom-up as usual, and returns its path. The top
    ''' row of every frame is B, G, R = 1, 2, 3; the other rows of frame k are k * 60, 100, 200.
    ''' The stream header gives the frame rate as fps * scale / scale.
    ''' </summary>
    Function WriteAvi(ByVal width As Int32, ByVal height As Int32, ByVal fps As Int32, ByVal frames As Int32, Optional ByVal compression As Int32 = 0, Optional ByVal scale As Int32 = 1, Optional ByVal type As String = "vids") As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".avi")
        Dim stride As Int32 = (width * 3 + 3) And Not 3
        Using w As New BinaryWriter(File.Create(path))
            Dim tag = Sub(id As String, size As Int32)
                          w.Write(Text.Encoding.ASCII.GetBytes(id))
                          w.Write(size)
                      End Sub
            tag("RIFF", 4 + 8 + 4 + 64 + 8 + 4 + 64 + 48 + 8 + 4 + frames * (8 + stride * height))
            w.Write(Text.Encoding.ASCII.GetBytes("AVI "))
            tag("LIST", 4 + 64 + 8 + 4 + 64 + 48)
            w.Write(Text.Encoding.ASCII.GetBytes("hdrl"))
            tag("avih", 56)
            For Each value As Int32 In {1000000 \ fps, 0, 0, 0, frames, 0, 1, 0, width, height, 0, 0, 0, 0}
                w.Write(value)
            Next
            tag("LIST", 4 + 64 + 48)
            w.Write(Text.Encoding.ASCII.GetBytes("strl"))
            tag("strh", 56)
            w.Write(Text.Encoding.ASCII.GetBytes(type & "DIB "))
            For Each value As Int32 In {0, 0, 0, scale, fps * scale, 0, frames, 0, 0, 0, 0, width Or height << 16}
                w.Write(value)
            Next
            tag("strf", 40)
            For Each value As Int32 In {40, width, height, 1 Or 24 << 16, compression, stride * height, 0, 0, 0, 0}
                w.Write(value)
            Next
            tag("LIST", 4 + frames * (8 + stride * height))
            w.Write(Text.Encoding.ASCII.GetBytes("movi"))
            For k As Int32 = 0 To frames - 1
                tag("00db", stride * height)
                For y As Int32 = 0 To height - 1
                    For x As Int32 = 0 To width - 1
                        w.Write(If(y = height - 1, New Byte() {1, 2, 3}, New Byte() {CByte(k * 60), 100, 200}))
                    Next
                    w.Write(New Byte(stride - width * 3 - 1) {})
                Next
            Next
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Runs the launcher on the given input lines, each read after a pause, and returns what it
    ''' wrote to standard output and to standard error.
    ''' </summary>
    Function RunLauncher(ByVal app As Application, ByVal pause As Int32, ByVal ParamArray lines As String()) As String()
        Dim output As New StringWriter(), errors As New StringWriter()
        Dim stdin As TextReader = Console.In, stdout As TextWriter = Console.Out, stderr As TextWriter = Console.Error
        Console.SetIn(New PausingReader(lines, pause))
        Console.SetOut(output)
        Console.SetError(errors)
        Try
            Launcher.Run(app)
        Finally
            Console.SetIn(stdin)
            Console.SetOut(stdout)
            Console.SetError(stderr)
        End Try
        Return {output.ToString(), errors.ToString()}
    End Function

    Private Class PausingReader
        Inherits TextReader

        Private ReadOnly lines As Queue(Of String)
        Private ReadOnly pause As Int32

        Sub New(ByVal lines As String(), ByVal pause As Int32)
            Me.lines = New Queue(Of String)(lines)
            Me.pause = pause
        End Sub

        Public Overrides Function ReadLine() As String
            Threading.Thread.Sleep(pause)
            Return If(lines.Count = 0, Nothing, lines.Dequeue())
        End Function
    End Class

End Module
