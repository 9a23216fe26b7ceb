' Stand-in for the WebView2 SDK's Microsoft.Web.WebView2.Core (renderer), as on a machine without the WebView2 Runtime.
Imports System.IO

Namespace Microsoft.Web.WebView2.Core

    ''' <summary>Thrown when no WebView2 Runtime is installed: here always, for there is none.</summary>
    Public Class WebView2RuntimeNotFoundException
        Inherits Exception

        Public Sub New()
            MyBase.New("WebView2 Runtime is not installed on this machine.")
        End Sub
    End Class

    Public Class CoreWebView2EnvironmentOptions
        Public Property AdditionalBrowserArguments As String
        Public Property Language As String
        Public Property TargetCompatibleBrowserVersion As String
        Public Property AllowSingleSignOnUsingOSPrimaryAccount As Boolean

        ''' <summary>
        ''' The SDK keeps customSchemeRegistrations for the environment it creates, but this stub
        ''' drops that argument.
        ''' </summary>
        Public Sub New(Optional additionalBrowserArguments As String = Nothing,
                       Optional language As String = Nothing,
                       Optional targetCompatibleBrowserVersion As String = Nothing,
                       Optional allowSingleSignOnUsingOSPrimaryAccount As Boolean = False,
                       Optional customSchemeRegistrations As Object = Nothing)
            Me.AdditionalBrowserArguments = additionalBrowserArguments
            Me.Language = language
            Me.TargetCompatibleBrowserVersion = targetCompatibleBrowserVersion
            Me.AllowSingleSignOnUsingOSPrimaryAccount = allowSingleSignOnUsingOSPrimaryAccount
        End Sub
    End Class

    ''' <summary>The browser environment. Creating one needs the runtime, so it always fails here.</summary>
    Public NotInheritable Class CoreWebView2Environment
        Private Shared _LoaderFolder As String

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The SDK loads WebView2Loader.dll from this folder, but here the path is only stored and
        ''' never read.
        ''' </summary>
        Public Shared Sub SetLoaderDllFolderPath(folderPath As String)
            _LoaderFolder = folderPath
        End Sub

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing,
                                           Optional userDataFolder As String = Nothing,
                                           Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromException(Of CoreWebView2Environment)(New WebView2RuntimeNotFoundException())
        End Function

        Public Function CreateWebResourceResponse(content As Stream, statusCode As Integer,
                                                  reasonPhrase As String, headers As String) As CoreWebView2WebResourceResponse
            Return New CoreWebView2WebResourceResponse With {.Content = content, .StatusCode = statusCode,
                                                             .ReasonPhrase = reasonPhrase, .Headers = headers}
        End Function
    End Class

    Public Enum CoreWebView2WebResourceContext
        All = 0
        Image = 4
        Media = 5
        Font = 6
    End Enum

    Public Class CoreWebView2WebResourceResponse
        Public Property Content As Stream
        Public Property StatusCode As Integer
        Public Property ReasonPhrase As String
        Public Property Headers As String
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultScriptDialogsEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Private ReadOnly _Message As String

        Friend Sub New(message As String)
            _Message = message
        End Sub

        Public Function TryGetWebMessageAsString() As String
            Return _Message
        End Function
    End Class

    Public Class CoreWebView2WebResourceRequestedEventArgs
        Inherits EventArgs
        Public Property Response As CoreWebView2WebResourceResponse
    End Class

    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
    End Class

    ''' <summary>The browser of one control. It exists only inside an environment, so never here.</summary>
    Public NotInheritable Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings
        Public Property IsMuted As Boolean

        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        Public Event WebResourceRequested As EventHandler(Of CoreWebView2WebResourceRequestedEventArgs)
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Private Sub New()
        End Sub

        Public Sub Navigate(uri As String)
            Throw New WebView2RuntimeNotFoundException()
        End Sub

        Public Sub Reload()
            Throw New WebView2RuntimeNotFoundException()
        End Sub

        Public Sub AddWebResourceRequestedFilter(uri As String, resourceContext As CoreWebView2WebResourceContext)
            Throw New WebView2RuntimeNotFoundException()
        End Sub

        Public Function AddScriptToExecuteOnDocumentCreatedAsync(javaScript As String) As Task(Of String)
            Return Task.FromException(Of String)(New WebView2RuntimeNotFoundException())
        End Function
    End Class

End Namespace
