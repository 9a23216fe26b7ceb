' Stand-in for the maker's common library Kcommon (not available): lenient type conversions.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Kcommon
    ''' <summary>
    ''' 文字列・バイト列から数値・文字列への変換
    ''' </summary>
    Public Class TypeChangeCom
        Private Shared ReadOnly LeadingNumber As New Regex("^\s*[-+]?(\d+(\.\d*)?|\.\d+)")

        ''' <summary>文字列の先頭の数値(なければ0)</summary>
        Public Function str2Dec(pStr As String) As Decimal
            Dim m As Match = LeadingNumber.Match(If(pStr, ""))
            If Not m.Success Then Return 0D
            Return Decimal.Parse(m.Value.Trim(), Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>文字列の先頭の数値の整数部(なければ0)</summary>
        Public Function str2Int(pStr As String) As Integer
            Return CInt(Decimal.Truncate(str2Dec(pStr)))
        End Function

        ''' <summary>Shift-JISのバイト列のpStart(1始まり)からpLengthバイトを文字列にする</summary>
        Public Function byte2str(pBytes As Byte(), pStart As Integer, pLength As Integer) As String
            Dim start As Integer = pStart - 1
            If start >= pBytes.Length Then Return ""
            Dim len As Integer = Math.Min(pLength, pBytes.Length - start)
            Return Encoding.GetEncoding("shift-jis").GetString(pBytes, start, len)
        End Function

        ''' <summary>Shift-JISのバイト列のpStart(1始まり)からpLengthバイトを数値にする</summary>
        Public Function byte2Dec(pBytes As Byte(), pStart As Integer, pLength As Integer) As Decimal
            Return str2Dec(byte2str(pBytes, pStart, pLength))
        End Function
    End Class
End Namespace
