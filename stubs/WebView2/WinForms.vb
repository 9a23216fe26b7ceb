' Stand-in for the WebView2 SDK's Microsoft.Web.WebView2.WinForms control (renderer), as on a machine without the WebView2 Runtime.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms

    ''' <summary>
    ''' The browser control. It paints only its background: the browser inside it (CoreWebView2)
    ''' needs the runtime, so it stays Nothing and starting it fails with
    ''' WebView2RuntimeNotFoundException.
    ''' </summary>
    Public Class WebView2
        Inherits Control

        Public ReadOnly Property CoreWebView2 As CoreWebView2

        Public Property DefaultBackgroundColor As Color
            Get
                Return BackColor
            End Get
            Set(value As Color)
                BackColor = value
            End Set
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            ' Without the runtime neither an environment nor a browser can be made.
            Return Task.FromException(New WebView2RuntimeNotFoundException())
        End Function

        Public Function ExecuteScriptAsync(javaScript As String) As Task(Of String)
            Return Task.FromException(Of String)(New InvalidOperationException("CoreWebView2 is not initialized."))
        End Function
    End Class

End Namespace
