' Stand-in for Microsoft's WebView2 control (the Edge renderer), which does not run on this
' machine. It renders nothing: initialization succeeds and raises its event, NavigateToString
' keeps the page and shows its HTML as text, and PostMessageFromPage delivers a message as the
' page's window.chrome.webview.postMessage would, so that a run or a test can play a click.

Namespace Microsoft.Web.WebView2.Core

    Public Enum CoreWebView2WebResourceContext
        All
    End Enum

    Public Class CoreWebView2Environment
        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As Object = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

    Public Class CoreWebView2Settings
        Public Property UserAgent As String = ""
    End Class

    Public Class CoreWebView2HttpRequestHeaders
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub SetHeader(name As String, value As String)
            values(name) = value
        End Sub
    End Class

    Public Class CoreWebView2WebResourceRequest
        Public Property Uri As String
        Public ReadOnly Property Headers As New CoreWebView2HttpRequestHeaders()
    End Class

    Public Class CoreWebView2WebResourceRequestedEventArgs
        Inherits EventArgs
        Public Property Request As CoreWebView2WebResourceRequest
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public Property WebMessageAsJson As String
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Public Property IsSuccess As Boolean
        Public Property InitializationException As Exception
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public Property IsSuccess As Boolean
    End Class

    Public Class CoreWebView2
        Private ReadOnly host As WinForms.WebView2
        Private ReadOnly resourceFilters As New List(Of String)

        Friend Sub New(owner As WinForms.WebView2)
            host = owner
        End Sub

        Public ReadOnly Property Settings As New CoreWebView2Settings()

        Public Event WebResourceRequested As EventHandler(Of CoreWebView2WebResourceRequestedEventArgs)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)

        ''' <summary>
        ''' The filter is only recorded. This stub never raises WebResourceRequested, while the
        ''' library raises it for each matching request.
        ''' </summary>
        Public Sub AddWebResourceRequestedFilter(uri As String, resourceContext As CoreWebView2WebResourceContext)
            resourceFilters.Add(uri)
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            host.ShowDocument(htmlContent)
        End Sub

        ''' <summary>
        ''' Delivers a message from the page, given as the JSON that postMessage would send.
        ''' </summary>
        Public Sub PostMessageFromPage(webMessageAsJson As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs With {.WebMessageAsJson = webMessageAsJson})
        End Sub
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As Object
        Public Property DefaultBackgroundColor As Color = Color.White
        Public Property ZoomFactor As Double = 1.0
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of Core.CoreWebView2InitializationCompletedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of Core.CoreWebView2NavigationCompletedEventArgs)

        ''' <summary>
        ''' The environment argument is ignored, and the initialization event is raised before the
        ''' method returns. The library completes initialization asynchronously and raises the event
        ''' afterwards.
        ''' </summary>
        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If _CoreWebView2 Is Nothing Then
                _CoreWebView2 = New Core.CoreWebView2(Me)
                RaiseEvent CoreWebView2InitializationCompleted(Me, New Core.CoreWebView2InitializationCompletedEventArgs With {.IsSuccess = True})
            End If
            Return Task.CompletedTask
        End Function

        ''' <summary>The page's HTML becomes the control's Text; its first lines are painted.</summary>
        Friend Sub ShowDocument(htmlContent As String)
            Text = htmlContent
            Invalidate()
            RaiseEvent NavigationCompleted(Me, New Core.CoreWebView2NavigationCompletedEventArgs With {.IsSuccess = True})
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim lineCount = Math.Max(1, ClientSize.Height \ Math.Max(1, Font.Height))
            Dim visible = String.Join(vbLf, If(Text, "").Split(ControlChars.Lf).Take(lineCount))
            TextRenderer.DrawText(e.Graphics, visible, Font, ClientRectangle, ForeColor, DefaultBackgroundColor, TextFormatFlags.NoPrefix)
        End Sub
    End Class

End Namespace
