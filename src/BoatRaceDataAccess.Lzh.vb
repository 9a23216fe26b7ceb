Imports System.IO

Partial Public Class BoatRaceDataAccess

    ''' <summary>
    ''' ダウンロードしたファイルがLZH書庫かを調べる(先頭のヘッダーに "-lh?-" / "-lz?-" があるか)
    ''' </summary>
    Private Function LzhDesuka(ByVal pPath As String) As Boolean
        If File.Exists(pPath) = False Then Return False
        Dim head(6) As Byte
        Using fs As New FileStream(pPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' Reading fewer than 7 bytes means there is no full header, so the file is not treated
            ' as an archive.
            If fs.Read(head, 0, 7) < 7 Then Return False
        End Using
        Dim method As String = System.Text.Encoding.ASCII.GetString(head, 2, 5)
        ' Bytes 2 to 6 must read like "-lh5-" or "-lz4-", where the fourth character may be
        ' anything.
        Return method Like "-l[hz]?-"
    End Function

    ''' <summary>
    ''' 期別成績のLZH(fan期別.lzh)をテキストと同じフォルダーに解凍し、選手1行ごとに1件にする
    ''' </summary>
    Private Function FantechoProc(ByVal pKikan As String, ByVal pTextPath As String) As FantechoStruct()
        Dim strFolder As String = Path.GetDirectoryName(pTextPath)
        ' The archive name comes from pKikan, and the archive is unpacked into the folder that
        ' holds pTextPath.
        unlha.LhaExtractArchive(Path.Combine(strFolder, String.Format("fan{0}.lzh", pKikan)), strFolder)

        ' fanYY04 は前年11月1日～4月30日、fanYY10 は5月1日～10月31日
        Dim nen As Integer = 2000 + CInt(Left(pKikan, 2))
        Dim kikanFrom As String
        Dim kikanTo As String
        If Mid(pKikan, 3, 2) = "04" Then
            kikanFrom = (nen - 1).ToString() & "1101"
            kikanTo = nen.ToString() & "0430"
        Else
            kikanFrom = nen.ToString() & "0501"
            kikanTo = nen.ToString() & "1031"
        End If

        Dim list As New List(Of FantechoStruct)
        For Each line As String In File.ReadAllLines(pTextPath, System.Text.Encoding.GetEncoding("Shift-JIS"))
            ' 選手の行は登録番号(4桁)で始まる
            If line.Length < 4 OrElse Not Left(line, 4) Like "####" Then Continue For
            Dim rec As New FantechoStruct
            rec.kikan = pKikan
            rec.torokuBango = Left(line, 4)
            rec.kikanFrom = kikanFrom
            rec.kikanTo = kikanTo
            rec.naiyo = line
            list.Add(rec)
        Next
        Return list.ToArray()
    End Function

End Class
