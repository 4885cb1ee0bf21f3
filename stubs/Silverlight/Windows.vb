' Stands in for Silverlight 5's System.Windows namespace: the application, the element tree, the
' deployment's dispatcher and the message box, with only the members that the project calls.

Namespace System.Windows

    Public Class Application
        Public Property RootVisual As UIElement

        Public Event Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        Public Event [Exit](ByVal sender As Object, ByVal e As EventArgs)
        Public Event UnhandledException(ByVal sender As Object, ByVal e As ApplicationUnhandledExceptionEventArgs)

        ''' <summary>
        ''' Reads the XAML that the component's assembly embeds under the path after ";component/"
        ''' and builds what it names into the component.
        ''' </summary>
        Public Shared Sub LoadComponent(ByVal component As Object, ByVal resourceLocator As Uri)
            Dim path As String = resourceLocator.OriginalString
            Using stream As Stream = component.GetType().Assembly.GetManifestResourceStream(path.Substring(path.IndexOf(";component/") + 11))
                Build(component, XElement.Load(stream), component)
            End Using
        End Sub

        ''' <summary>
        ''' Sets the element's x:Name, Content and Click (to the component's method of that name),
        ''' then creates the child elements by tag and puts them inside it. Property elements such
        ''' as Application.Resources are passed over.
        ''' </summary>
        Private Shared Sub Build(ByVal target As Object, ByVal xaml As XElement, ByVal component As Object)
            For Each attribute As XAttribute In xaml.Attributes()
                Select Case attribute.Name.LocalName
                    Case "Name"
                        CType(target, FrameworkElement).Name = attribute.Value
                    Case "Content"
                        CType(target, Button).Content = attribute.Value
                    Case "Click"
                        AddHandler CType(target, Button).Click, CType([Delegate].CreateDelegate(GetType(RoutedEventHandler), component, attribute.Value), RoutedEventHandler)
                End Select
            Next
            For Each element As XElement In xaml.Elements().Where(Function(e) Not e.Name.LocalName.Contains("."))
                Dim child As UIElement = Activator.CreateInstance(GetType(Application).Assembly.GetTypes().First(Function(t) t.Name = element.Name.LocalName))
                Build(child, element, component)
                CType(target, UIElement).Inner.Add(child)
            Next
        End Sub

        Friend Sub OnStartup()
            RaiseEvent Startup(Me, New StartupEventArgs())
        End Sub

        Friend Sub OnExit()
            RaiseEvent [Exit](Me, EventArgs.Empty)
        End Sub

        ''' <summary>Returns whether a handler marked the exception handled.</summary>
        Friend Function OnUnhandledException(ByVal ex As Exception) As Boolean
            Dim e As New ApplicationUnhandledExceptionEventArgs(ex, False)
            RaiseEvent UnhandledException(Me, e)
            Return e.Handled
        End Function
    End Class

    Public Class StartupEventArgs
        Inherits EventArgs
    End Class

    Public Class ApplicationUnhandledExceptionEventArgs
        Inherits EventArgs

        Public Sub New(ByVal ex As Exception, ByVal handled As Boolean)
            ExceptionObject = ex
            Me.Handled = handled
        End Sub

        Public Property ExceptionObject As Exception
        Public Property Handled As Boolean
    End Class

    Public Class Deployment
        Public Shared ReadOnly Property Current As New Deployment()
        Public ReadOnly Property Dispatcher As New Dispatcher()
    End Class

    Public Class UIElement
        ''' <summary>The elements inside this one: a panel's children or a user control's content.</summary>
        Friend ReadOnly Inner As New List(Of UIElement)

        ''' <summary>This element and all the elements inside it, in document order.</summary>
        Friend Iterator Function Tree() As IEnumerable(Of UIElement)
            Yield Me
            For Each child As UIElement In Inner
                For Each element As UIElement In child.Tree()
                    Yield element
                Next
            Next
        End Function
    End Class

    Public Class FrameworkElement
        Inherits UIElement

        Public Property Name As String

        Public Function FindName(ByVal name As String) As Object
            Return Tree().OfType(Of FrameworkElement)().FirstOrDefault(Function(e) e.Name = name)
        End Function
    End Class

    Public Class RoutedEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub RoutedEventHandler(ByVal sender As Object, ByVal e As RoutedEventArgs)

    Public NotInheritable Class MessageBox
        ''' <summary>There is no window here: the message is written to standard output.</summary>
        Public Shared Sub Show(ByVal messageBoxText As String)
            Console.WriteLine(messageBoxText)
        End Sub
    End Class

End Namespace
