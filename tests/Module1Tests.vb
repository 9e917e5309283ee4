' Runs Module1.Main as the command line does, on temp files, and reads what it prints.
' The tests share Console, so they stay in one class and run one at a time.
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp file, since xUnit creates a fresh instance per test
    ''' case; Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.GetTempFileName()
    ''' <summary>
    ''' Passing False means no byte order mark is written, so files begin directly with the text and
    ''' the byte comparisons below hold.
    ''' </summary>
    Private Shared ReadOnly Utf8 As New UTF8Encoding(False)
    Private Shared ReadOnly Sjis As Encoding = Encoding.GetEncoding("shift_jis")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(path)
    End Sub

    ''' <summary>
    ''' Swaps Console.Out for a StringWriter while Main runs. The Finally restores it even if Main
    ''' throws, so later tests print to the real console again.
    ''' </summary>
    Private Shared Function Run(ParamArray args() As String) As String
        Dim saved = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Try
            Module1.Main(args)
        Finally
            Console.SetOut(saved)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub WrapsFullWidthRunsInUtf8File()
        File.WriteAllText(path, "ab漢字c" & vbCrLf, Utf8)
        ' On success nothing is printed and the file is rewritten in place.
        Assert.Equal("", Run("/SOSI={}", "/UTF8", path))
        Assert.Equal(Utf8.GetBytes("ab{漢字}c" & vbCrLf), File.ReadAllBytes(path))
    End Sub

    <Fact>
    Public Sub WrapsFullWidthRunsInShiftJisFile()
        File.WriteAllBytes(path, Sjis.GetBytes("ab漢字c" & vbCrLf))
        Assert.Equal("", Run("/SJIS", "/SOSI={}", path))
        Assert.Equal(Sjis.GetBytes("ab{漢字}c" & vbCrLf), File.ReadAllBytes(path))
    End Sub

    <Fact>
    Public Sub PrintsUsage()
        Dim output = Run("/?")
        Assert.StartsWith("INSSOSI [/SOSI=", output)
        Assert.Contains("テキストファイルにシフトコードに代わる文字を挿入します。", output)
    End Sub

    <Fact>
    Public Sub PrintsVersion()
        Dim output = Run("/v")
        Assert.Contains("INSSOSI バージョン 1.0.0.0", output)
        Assert.Contains("INSSOSI Copyright © 2026", output)
        Assert.Contains("テキストファイルにシフトコードに代わる文字を挿入します。", output)
    End Sub

    <Theory>
    <InlineData("コマンドの構文が誤っています。")>
    <InlineData("パラメーターの形式が誤っています - abc", "/SOSI=abc")>
    <InlineData("指定されたファイルが見つかりません。", "no-such-file.txt")>
    Public Sub ReportsErrors(message As String, ParamArray args() As String)
        ' The first case passes no arguments at all, and each error is exactly one printed line.
        Assert.Equal(message & Environment.NewLine, Run(args))
    End Sub

    ''' <summary>
    ''' Half-width katakana stays unwrapped. A run that ends a line is closed before the break, and
    ''' a last line without a break gains CRLF. A one-character /SOSI value goes before the run with
    ''' a space after, and no /SOSI puts spaces on both sides.
    ''' </summary>
    <Theory>
    <InlineData("abc" & vbCrLf & "ｱｲ" & vbCrLf, "abc" & vbCrLf & "ｱｲ" & vbCrLf, "/SOSI={}")>
    <InlineData("a漢" & vbCrLf & "漢" & vbCrLf, "a{漢}" & vbCrLf & "{漢}" & vbCrLf, "/SOSI={}")>
    <InlineData("漢a", "{漢}a" & vbCrLf, "/SOSI={}")>
    <InlineData("a漢b" & vbCrLf, "ax漢 b" & vbCrLf, "/SOSI=x")>
    <InlineData("a漢b" & vbCrLf, "a 漢 b" & vbCrLf)>
    Public Sub AppliesRewriteRules(input As String, expected As String, ParamArray args() As String)
        File.WriteAllText(path, input, Utf8)
        ' The file path goes after the options.
        Run(args.Concat({path}).ToArray())
        Assert.Equal(expected, File.ReadAllText(path, Utf8))
    End Sub
End Class
