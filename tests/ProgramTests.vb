Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Runs the built program as its own process in a fresh folder, as a user does.
''' </summary>
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty temporary
    ''' folder, and Dispose deletes it with all its contents afterwards.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("ssarepfont").FullName

    ''' <summary>
    ''' Registering the code-pages provider lets Encoding.GetEncoding("gb2312") work on .NET Core.
    ''' Without it, the encoding test would throw before running the program.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Builds a script with CRLF line endings and one style per font, named S0, S1 and so on by
    ''' index. Every dialogue uses S0 and has five format fields, so Text is the last one and keeps
    ''' its commas. The title holds a comma, and the expected outputs require it to come back
    ''' unchanged.
    ''' </summary>
    Private Shared Function Ass(ByVal fonts As String(), ByVal texts As String()) As String
        Return "[Script Info]" & vbCrLf & "Title: fonts, tags" & vbCrLf & vbCrLf &
            "[V4+ Styles]" & vbCrLf & "Format: Name, Fontname, Fontsize" & vbCrLf &
            String.Concat(fonts.Select(Function(f, i) $"Style: S{i},{f},20" & vbCrLf)) & vbCrLf &
            "[Events]" & vbCrLf & "Format: Layer, Start, End, Style, Text" & vbCrLf &
            String.Concat(texts.Select(Function(t) $"Dialogue: 0,0:00:01.00,0:00:02.00,S0,{t}" & vbCrLf))
    End Function

    ''' <summary>
    ''' Runs the built SSARepFont.dll through dotnet with _dir as the working directory, so relative
    ''' file names in args resolve there. Only standard output is captured.
    ''' </summary>
    Private Function Run(ByVal stdin As String, ParamArray args As String()) As (Code As Integer, Output As String)
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = _dir, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "SSARepFont.dll"))
        For Each arg In args
            info.ArgumentList.Add(arg)
        Next
        Using p As Process = Process.Start(info)
            ' Closing standard input after writing marks the end of input, so a program reading
            ' pairs from it stops instead of waiting.
            p.StandardInput.Write(stdin)
            p.StandardInput.Close()
            ' Standard output is read to its end before WaitForExit, because a full pipe would
            ' otherwise block the child while the test waits for it.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    Private Function PathOf(ByVal name As String) As String
        Return Path.Combine(_dir, name)
    End Function

    ''' <summary>
    ''' "ARIAL" and the lower-case "times new roman" in the replace argument both expect a match
    ''' regardless of case. "{\fnArial Black}" stays unchanged, because a tag must name the whole
    ''' font. "\fnArial" between other tags must still be found.
    ''' </summary>
    Private ReadOnly _arial As String = Ass({"Arial", "ARIAL", "Times New Roman"}, {"{\fnArial}Hi, there", "{\b1\fnArial\i1}x", "{\fnArial Black}y", "{\fnTimes New Roman}z"})
    ''' <summary>_arial after Arial->Verdana and Times New Roman->Georgia.</summary>
    Private ReadOnly _replaced As String = Ass({"Verdana", "Verdana", "Georgia"}, {"{\fnVerdana}Hi, there", "{\b1\fnVerdana\i1}x", "{\fnArial Black}y", "{\fnGeorgia}z"})

    <Fact>
    Public Sub ReplacesFontsInStylesAndFnTagsOfEachFile()
        File.WriteAllText(PathOf("a.ass"), _arial)
        File.WriteAllText(PathOf("b.ass"), _arial)
        ' Mixes the -f, --file and /f forms. The missing input only draws a warning: the run still
        ' exits with 0 and the other files are written. Files are given as input::output and fonts
        ' as old->new.
        Dim r = Run("", "-f", "a.ass::a2.ass", "--file", "missing.ass::m2.ass", "/f", "b.ass::b2.ass", "-r", "Arial->Verdana", "--replace", "times new roman->Georgia")
        Assert.Equal(0, r.Code)
        Assert.Contains("Warning: File ""missing.ass"" doesn't exist, skipping...", r.Output)
        Assert.Contains("Processing ""b.ass""...Done", r.Output)
        Assert.Contains("All Done", r.Output)
        Assert.Equal(_replaced, File.ReadAllText(PathOf("a2.ass")))
        Assert.Equal(_replaced, File.ReadAllText(PathOf("b2.ass")))
        Assert.False(File.Exists(PathOf("m2.ass")))
        ' Here "A.B" must match only literally: "{\fnAxB}" stays, so the dot may not act as a
        ' pattern wildcard.
        File.WriteAllText(PathOf("c.ass"), Ass({"A.B"}, {"{\fnAxB}x{\fnA.B}y"}))
        Assert.Equal(0, Run("", "-f", "c.ass::c2.ass", "-r", "A.B->E").Code)
        Assert.Equal(Ass({"E"}, {"{\fnAxB}x{\fnE}y"}), File.ReadAllText(PathOf("c2.ass")))
    End Sub

    <Fact>
    Public Sub ReadsPairsFromStandardInputSkippingMalformedLines()
        File.WriteAllText(PathOf("a.ass"), _arial)
        ' No -r is given, so the pairs come from standard input. The line "broken" is reported,
        ' but the run still exits with 0 and both valid pairs around it apply.
        Dim r = Run("###RDMN" & vbLf & "Arial->Verdana" & vbLf & "broken" & vbLf & vbLf & "Times New Roman->Georgia" & vbLf, "-f", "a.ass::a2.ass")
        Assert.Equal(0, r.Code)
        Assert.Contains("Error: Wrong parameter format: broken", r.Output)
        Assert.Equal(_replaced, File.ReadAllText(PathOf("a2.ass")))
    End Sub

    <Fact>
    Public Sub DecodesBase64Pair()
        File.WriteAllText(PathOf("a.ass"), Ass({"Arial"}, {"{\fnArial}x"}))
        ' The pair is passed as Base64 of its UTF-8 bytes. The input file is pure ASCII, yet the
        ' result must hold the decoded non-ASCII name when read back as UTF-8.
        Dim r = Run("", "-f", "a.ass::a2.ass", "-r", Convert.ToBase64String(Encoding.UTF8.GetBytes("Arial->微软雅黑")))
        Assert.Equal(0, r.Code)
        Assert.Equal(Ass({"微软雅黑"}, {"{\fn微软雅黑}x"}), File.ReadAllText(PathOf("a2.ass")))
    End Sub

    <Fact>
    Public Sub ReadsAndSavesInDetectedOrGivenEncodings()
        Dim gb As Encoding = Encoding.GetEncoding("gb2312")
        Dim before As String = Ass({"宋体"}, {"{\fn宋体}你好，世界。这是一个用来测试编码的中文字幕文件。"})
        Dim after As String = before.Replace("宋体", "黑体")
        File.WriteAllBytes(PathOf("gb.ass"), gb.GetBytes(before))
        ' The first run converts to UTF-8 with -oe, and the second, with no -oe, must write gb2312
        ' bytes identical to encoding the expected text.
        Assert.Equal(0, Run("", "-f", "gb.ass::u8.ass", "-oe", "utf-8", "-r", "宋体->黑体").Code)
        Assert.Equal(after, File.ReadAllText(PathOf("u8.ass"), Encoding.UTF8))
        Assert.Equal(0, Run("", "-f", "gb.ass::same.ass", "-r", "宋体->黑体").Code)
        Assert.Equal(gb.GetBytes(after), File.ReadAllBytes(PathOf("same.ass")))
        ' Forcing -ie utf-8 on gb2312 bytes misreads the font name, so neither the old nor the new
        ' name appears in the output.
        Assert.Equal(0, Run("", "-f", "gb.ass::ie.ass", "-ie", "utf-8", "-oe", "gb2312", "-r", "宋体->黑体").Code)
        Dim misread As String = gb.GetString(File.ReadAllBytes(PathOf("ie.ass")))
        Assert.DoesNotContain("宋体", misread)
        Assert.DoesNotContain("黑体", misread)
    End Sub

    <Fact>
    Public Sub PrintsUsageWithoutArguments()
        ' With no arguments the run must exit with 1. The expected forms follow the layout that
        ' DoHelp prints in the GetOptions stub: one dash before short and alternate forms, two
        ' before long forms, then ":" and the braced word from the description. "--about" must be
        ' absent from the list.
        Dim r = Run("")
        Assert.Equal(1, r.Code)
        Assert.Contains("Usage: SSARepFont", r.Output)
        For Each form In {"-f --file:file", "-r --replace:font name", "-ie --inputencoding:encoding", "-oe --outputencoding:encoding", "--help"}
            Assert.Contains(form, r.Output)
        Next
        Assert.DoesNotContain("--about", r.Output)
    End Sub

    <Theory>
    <InlineData("Error: Wrong parameter format: a.ass", "", "-f", "a.ass", "-r", "Arial->Verdana")>
    <InlineData("Error: Wrong parameter format: Arial->", "", "-f", "a.ass::a2.ass", "-r", "Arial->")>
    <InlineData("Error: No file specified.", "", "-r", "Arial->Verdana")>
    <InlineData("Error: No font name specified.", "Arial->Verdana", "-f", "a.ass::a2.ass")>
    <InlineData("Error: Invalid encoding name ""nope""", "", "-f", "a.ass::a2.ass", "-ie", "nope", "-r", "Arial->Verdana")>
    Public Sub FailsWithoutWritingAFile(ByVal message As String, ByVal stdin As String, ParamArray args As String())
        ' a.ass exists in each case, so each failure comes from the arguments alone. The fourth
        ' case passes a pair on standard input without the first line used in
        ' ReadsPairsFromStandardInputSkippingMalformedLines, and it still expects "No font name
        ' specified."
        File.WriteAllText(PathOf("a.ass"), _arial)
        Dim r = Run(stdin, args)
        Assert.Equal(1, r.Code)
        Assert.Contains(message, r.Output)
        Assert.False(File.Exists(PathOf("a2.ass")))
    End Sub
End Class
