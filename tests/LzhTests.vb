Imports System.IO

''' <summary>
''' LZH の展開 (unlha.LhaExtractArchive)。書庫は tests/data/lzh/ に jlha で作ったもの。
''' </summary>
Public Class LzhTests
    Private Shared ReadOnly DataDir As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "data", "lzh"))

    Private Shared Function NewDir(name As String) As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "lzhtest " & Guid.NewGuid.ToString("N"), name)
        Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub LhaExtractArchive_WritesStoredNameIntoFolderWithSpace()
        Dim outDir As String = NewDir("out dir")
        Dim archive As String = Path.Combine(outDir, "..", "b 250105.lzh")
        File.Copy(Path.Combine(DataDir, "b250105.lzh"), archive)

        unlha.LhaExtractArchive(archive, outDir)

        ' 大文字で格納された名前のまま(番組表は B<yyMMdd>.TXT を開く)
        Assert.Equal({"B250105.TXT"}, Directory.GetFiles(outDir).Select(Function(f) Path.GetFileName(f)).ToArray())
        Dim text As String = File.ReadAllText(Path.Combine(outDir, "B250105.TXT"), System.Text.Encoding.GetEncoding("Shift-JIS"))
        Assert.StartsWith("STARTB" & vbCrLf & "02BBGN" & vbCrLf, text)
        Assert.EndsWith("24BEND" & vbCrLf & "FINALB" & vbCrLf, text)
    End Sub

    <Fact>
    Public Sub LhaExtractArchive_MissingFileAndNonArchive_Throw()
        Dim outDir As String = NewDir("out")
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() unlha.LhaExtractArchive(Path.Combine(outDir, "none.lzh"), outDir))
        Assert.Equal("ファイルが見つかりません", ex.Message)

        Dim notLzh As String = Path.Combine(outDir, "x.lzh")
        File.WriteAllText(notLzh, "<html>not found</html>")
        ex = Assert.Throws(Of ApplicationException)(Sub() unlha.LhaExtractArchive(notLzh, outDir))
        Assert.Equal("対応書庫ではありません", ex.Message)
    End Sub
End Class
