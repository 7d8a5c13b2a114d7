' Stands in for the WebView2 runtime's core browser objects, used when building off Windows, where
' the runtime's loader cannot run. No browser process is started.
Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2
        Private ReadOnly p_View As WinForms.WebView2

        Friend Sub New(view As WinForms.WebView2)
            p_View = view
        End Sub

        ''' <summary>
        ''' The objects that page script may call, by the name it calls them.
        ''' </summary>
        Public ReadOnly Property HostObjects As New Dictionary(Of String, Object)

        Public Sub AddHostObjectToScript(name As String, rawObject As Object)
            HostObjects(name) = rawObject
        End Sub

        Public Sub OpenDevToolsWindow()
            Dim tools As New Form With {.Text = "DevTools"}
            tools.Controls.Add(New Label With {.Text = p_View.Source?.ToString, .Dock = DockStyle.Fill})
            tools.Show()
        End Sub
    End Class

    Public Class CoreWebView2Environment
        ''' <summary>
        ''' Creates the user data folder, where the browser would keep its profile. Like the runtime,
        ''' it completes through the calling thread's message loop.
        ''' </summary>
        Public Shared Async Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing, Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            IO.Directory.CreateDirectory(userDataFolder)
            Await Task.Yield()
            Return New CoreWebView2Environment
        End Function
    End Class

    Public Class CoreWebView2EnvironmentOptions
    End Class

End Namespace
