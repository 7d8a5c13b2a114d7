' Stands in for the WebView2 runtime's WinForms control, used when building off Windows, where the
' runtime's loader cannot run. It fetches no page: it keeps the address it is sent to and draws it.
Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Private p_Source As Uri
        Private p_CoreWebView2 As Core.CoreWebView2

        Public Property AllowExternalDrop As Boolean
        Public Property CreationProperties As CoreWebView2CreationProperties
        Public Property DefaultBackgroundColor As Color
        Public Property ZoomFactor As Double

        ''' <summary>
        ''' Nothing until EnsureCoreWebView2Async has run.
        ''' </summary>
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2
            Get
                Return p_CoreWebView2
            End Get
        End Property

        Public Property Source As Uri
            Get
                Return p_Source
            End Get
            Set(value As Uri)
                p_Source = value
                Invalidate()
            End Set
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As Core.CoreWebView2Environment = Nothing) As Task
            If p_CoreWebView2 Is Nothing Then p_CoreWebView2 = New Core.CoreWebView2(Me)
            Return Task.FromResult(True)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If p_Source IsNot Nothing Then TextRenderer.DrawText(e.Graphics, p_Source.ToString, Font, ClientRectangle, ForeColor)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class CoreWebView2CreationProperties
    End Class

End Namespace
