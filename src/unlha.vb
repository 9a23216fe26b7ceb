' Extracts an LHA archive through the native unlha32 library. LhaExtractArchive checks that the
' file exists, that the library loads and is idle, and that the file is an archive it supports. It
' then quotes the paths and runs a single extract command. It throws ApplicationException at the
' first step that fails.
Imports System.Runtime.InteropServices

Public Class unlha
    ''' <summary>
    ''' lhaファイルを展開する
    ''' </summary>
    ''' <param name="archiveFile">展開するlhaファイル名</param>
    ''' <param name="extractDir">lhaファイルの展開先ディレクトリ名</param>
    Public Shared Sub LhaExtractArchive(archiveFile As String, extractDir As String)
        If System.IO.File.Exists(archiveFile) = False Then
            Throw New ApplicationException("ファイルが見つかりません")
        End If

        'unlha32.dllのバージョンを確認
        Try
            ' Calling any import forces the DLL to load, so a missing library surfaces here; any
            ' failure in this call is reported as not installed.
            Dim ver As UShort = UnlhaGetVersion()
            Console.WriteLine("バージョン：{0}", ver)
        Catch
            Throw New ApplicationException("Unlha32.dllがインストールされていません")
        End Try
        If UnlhaGetRunning() = True Then
            Throw New ApplicationException("DLLが動作中")
        End If
        'ファイルが実際に書庫かを確認する
        If UnlhaCheckArchive(archiveFile, 0) = False Then
            Throw New ApplicationException("対応書庫ではありません")
        End If

        '展開する
        If archiveFile.IndexOf(" "c) > 0 Then
            archiveFile = """" & archiveFile & """"
        End If
        ' The trailing backslash is added before quoting, so C:\My Dir\out is passed as "C:\My
        ' Dir\out\" wrapped in quotes.
        If extractDir.EndsWith("\") = False Then
            extractDir = extractDir & "\"
        End If
        If extractDir.IndexOf(" "c) > 0 Then
            extractDir = """" & extractDir & """"
        End If

        ' No window handle and no output buffer (Nothing, size 0) are passed, and any non-zero
        ' return is treated as failure.
        Dim res As Integer =
            Unlha(0, String.Format("x -q {0} {1} *", archiveFile, extractDir), Nothing, 0)
        If res <> 0 Then
            Throw New ApplicationException("書庫の展開に失敗しました")
        End If
    End Sub

    'dllのバージョンを返す
    <DllImport("unlha32")>
    Private Shared Function UnlhaGetVersion() As UShort
    End Function
    'dllが実行中かどうか調べる
    <DllImport("unlha32")>
    Private Shared Function UnlhaGetRunning() As Boolean
    End Function
    'ファイルが対応書庫かどうか調べる
    <DllImport("unlha32")>
    Private Shared Function UnlhaCheckArchive(szFileName As String, iMode As Integer) As Boolean
    End Function
    '"Unlha"関数は書庫操作に使用する
    <DllImport("unlha32")>
    Private Shared Function Unlha(hwnd As Integer, szCmdLine As String, szOutput As String, dwSize As Integer) As Integer
    End Function
End Class
