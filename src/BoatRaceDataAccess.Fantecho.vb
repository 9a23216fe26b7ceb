Imports System.IO
Imports AngleSharp
Imports AngleSharp.Dom
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class BoatRaceDataAccess
	Implements IDisposable

	''' <summary>
	''' pKikan is used verbatim in the archive name, the text file name and the download URL. Only
	''' pKikan and the text path are passed on to FantechoProc; the archive path is not.
	''' </summary>
	Public Async Function GetFantechoAsync(ByVal pKikan As String, Optional ByVal pProgress As IProgress(Of Kcommon.ProgressInfo) = Nothing) As Task(Of FantechoStruct())
		Dim fantecho As FantechoStruct() = Array.Empty(Of FantechoStruct)()
		Dim strFolder As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
		Dim strTempFile As String = Path.Combine(strFolder, String.Format("fan{0}.lzh", pKikan))
		Dim strTextFile As String = Path.Combine(strFolder, String.Format("fan{0}.txt", pKikan))
		Dim strUrl As String = String.Format("https://www.boatrace.jp/static_extra/pc_static/download/data/kibetsu/fan{0}.lzh", pKikan)
		Try
			' Placeholder season: return empty before any download or progress report.
			If pKikan = "0000" Then
				Return fantecho
			End If
			If pProgress Is Nothing Then
			Else
				pProgress.Report(New Kcommon.ProgressInfo("選手期別成績データをダウンロードしています…"))
			End If
			' The short delay gives the UI time to show the message before the download starts.
			Await Task.Delay(50)
			Await DownloadFileAsync(strUrl, strTempFile)
			' No file after the download counts as failure.
			If My.Computer.FileSystem.FileExists(strTempFile) = False Then
				' The failure is reported as progress text and the empty array is returned, so no
				' exception reaches the caller on this path.
				If pProgress Is Nothing Then
				Else
					pProgress.Report(New Kcommon.ProgressInfo("選手期別成績データが取得できませんでした"))
				End If
				Await Task.Delay(50)
				Return fantecho
			End If
			' Parsing runs on a pool thread through Task.Run, so the awaiting caller is not
			' blocked, and its result replaces the empty array.
			fantecho = Await Task.Run(Function()
												Return FantechoProc(pKikan, strTextFile)
											End Function)
			If pProgress Is Nothing Then
			Else
				pProgress.Report(New Kcommon.ProgressInfo("完了"))
			End If
			Await Task.Delay(50)
		Catch ex As OperationCanceledException
			Throw
		Catch ex As Exception
			' Only this exact message is swallowed; the result held so far is returned, empty
			' unless parsing finished.
			If ex.Message = "ファイルが見つかりません" Then
			Else
				Throw
			End If
		End Try
		Return fantecho
	End Function

End Class
