' Stand-in for the maker's common library Kcommon (not available): application log file.
Imports System.IO

Namespace Kcommon
    ''' <summary>
    ''' アプリケーションごとのログファイル(アプリケーションデータ\アプリID\yyyyMMdd.log)に書く
    ''' </summary>
    Public Class LogCom
        Private ReadOnly _AppID As String

        Public Sub New(pAppID As String)
            _AppID = pAppID
        End Sub

        Public Sub LogFileWrite(pText As String)
            Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _AppID)
            Dim file As String = Path.Combine(dir, Now.ToString("yyyyMMdd") & ".log")
            SyncLock GetType(LogCom)
                Directory.CreateDirectory(dir)
                System.IO.File.AppendAllText(file, Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & pText & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
