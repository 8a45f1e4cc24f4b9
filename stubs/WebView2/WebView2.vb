' Stand-in for the WinForms control of Microsoft's WebView2 package, whose Edge runtime runs only on
' Windows. It holds just the members that WWRadar's form and its designer call, and hands the page on
' to Debian's headless chromium through CoreWebView2 (Core.vb).
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.WinForms

    Public Class CoreWebView2CreationProperties
    End Class

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Private core As CoreWebView2
        Private requestedSource As Uri
        Private formThread As SynchronizationContext

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double

        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return core
            End Get
        End Property

        ''' <summary>
        ''' Set before the browser is up, the page is navigated to once initialization completes.
        ''' </summary>
        Public Property Source As Uri
            Get
                Return requestedSource
            End Get
            Set(value As Uri)
                requestedSource = value
                If core IsNot Nothing Then core.Navigate(value.AbsoluteUri)
            End Set
        End Property

        ''' <summary>
        ''' Starts chromium off the form's thread; CoreWebView2InitializationCompleted and
        ''' NavigationCompleted are then raised on the thread that called this.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(environment As CoreWebView2Environment) As Task
            formThread = SynchronizationContext.Current
            Return Task.Run(Sub() formThread.Post(AddressOf OnInitialized, New CoreWebView2(environment, AddressOf OnLoadEventFired)))
        End Function

        Public Sub NavigateToString(htmlContent As String)
            core.Navigate("data:text/html;charset=utf-8;base64," & Convert.ToBase64String(Encoding.UTF8.GetBytes(htmlContent)))
        End Sub

        ''' <summary>
        ''' Gives the script's value as JSON text, and "null" where it has none, can't be put in JSON or
        ''' throws.
        ''' </summary>
        Public Async Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Dim answer As JObject = Await core.Send("Runtime.evaluate", JObject.FromObject(New With {.expression = "JSON.stringify(eval(" & JsonConvert.ToString(javaScript) & "))", .returnByValue = True}))
            If answer("exceptionDetails") IsNot Nothing Then Return "null"
            Return If(CStr(answer("result")("value")), "null")
        End Function

        Private Sub OnInitialized(started As Object)
            core = started
            FitViewport()
            RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs())
            If requestedSource IsNot Nothing Then Source = requestedSource
        End Sub

        Private Sub OnLoadEventFired()
            formThread.Post(Sub(state) RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs()), Nothing)
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            FitViewport()
        End Sub

        ''' <summary>
        ''' The page's viewport, and so its capture, follows the control's size.
        ''' </summary>
        Private Sub FitViewport()
            If core IsNot Nothing Then core.Send("Emulation.setDeviceMetricsOverride", JObject.FromObject(New With {.width = Width, .height = Height, .deviceScaleFactor = 1, .mobile = False}))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace
