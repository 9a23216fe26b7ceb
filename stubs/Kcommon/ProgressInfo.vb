' Stand-in for the maker's common library Kcommon (not available): progress report payload.
Namespace Kcommon
    ''' <summary>
    ''' 進捗報告の内容(メッセージ1行または複数行)
    ''' </summary>
    Public Class ProgressInfo
        Public ReadOnly Property Messages As String()

        Public Sub New(pMessage As String)
            Messages = New String() {pMessage}
        End Sub

        Public Sub New(pMessages As String())
            Messages = pMessages
        End Sub

    End Class
End Namespace
