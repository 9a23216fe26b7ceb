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

        Public ReadOnly Property LogFilePath As String
            Get
                Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _AppID)
                Return Path.Combine(dir, Now.ToString("yyyyMMdd") & ".log")
            End Get
        End Property

        Public Sub LogFileWrite(pText As String)
            Dim file As String = LogFilePath
            SyncLock GetType(LogCom)
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                System.IO.File.AppendAllText(file, Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & pText & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
