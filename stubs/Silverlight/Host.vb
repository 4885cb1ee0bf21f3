' Stands in for Silverlight 5's System.Windows.Threading.Dispatcher and System.Windows.Browser
' HTML bridge, with only the members that the project calls. There is no web page here: a script
' handed to Eval is written to standard error, where a browser's console would show it.
Namespace System.Windows.Threading

    Public Class Dispatcher
        Private ReadOnly queue As New Queue(Of Action)

        Public Sub BeginInvoke(ByVal d As [Delegate], ByVal ParamArray args As Object())
            SyncLock queue
                queue.Enqueue(Sub() d.DynamicInvoke(args))
            End SyncLock
        End Sub

        ''' <summary>Runs the queued work, including work that it queues in turn.</summary>
        Friend Sub RunQueued()
            Do
                Dim work As Action
                SyncLock queue
                    If queue.Count = 0 Then
                        Return
                    End If
                    work = queue.Dequeue()
                End SyncLock
                work()
            Loop
        End Sub
    End Class

End Namespace

Namespace System.Windows.Browser

    Public NotInheritable Class HtmlPage
        Public Shared ReadOnly Property Window As New HtmlWindow()
    End Class

    Public Class HtmlWindow
        Public Sub Eval(ByVal code As String)
            Console.Error.WriteLine(code)
        End Sub
    End Class

End Namespace
