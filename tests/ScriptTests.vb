' Each test starts the built program as a user does, with stubs/ first on PATH, in a new working
' folder that holds the settings file and dictionary written here.
Public Class ScriptTests

    ' From 日本人, the only chain that fills 4 x 4 is 日本人 人生 生日 日本 本人 人間 間食 食事 事実
    ' 実生活 活殺自在, so the sheets are fixed.
    Private Shared ReadOnly Words As String() = {
        "人生 じんせい", "生日 せいじつ", "日本 にほん", "本人 ほんにん", "人間 にんげん",
        "間食 かんしょく", "食事 しょくじ", "事実 じじつ", "実生活 じつせいかつ", "活殺自在 かっさつじざい"}
    Private Shared ReadOnly Settings As String() = {
        "START 日本人", "SEIKAI 日本人", "X_SIZE 4", "Y_SIZE 4", "TRY_MAX 1", "DEBUG 1"}

    Private Shared Function Run(settings As String(), dictionary As String()) As (Output As String, Errors As String, Folder As String)
        Dim folder = Directory.CreateTempSubdirectory("shiritori").FullName
        Dim psi As New ProcessStartInfo("dotnet")
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "App.dll"))
        If settings IsNot Nothing Then
            File.WriteAllLines(Path.Combine(folder, "Qconfig.txt"), settings)
            psi.ArgumentList.Add("Qconfig.txt")
        End If
        If dictionary IsNot Nothing Then
            File.WriteAllLines(Path.Combine(folder, "KANJI_WordDic.txt"), dictionary)
            psi.ArgumentList.Add("KANJI_WordDic.txt")
        End If
        Dim top = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(top.FullName, "stubs"))
            top = top.Parent
        Loop
        psi.Environment("PATH") = Path.Combine(top.FullName, "stubs") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        psi.WorkingDirectory = folder
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardOutputEncoding = Text.Encoding.UTF8
        psi.StandardErrorEncoding = Text.Encoding.UTF8
        Using p = Process.Start(psi)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEndAsync()
            ' A run that never ends is stopped, so that its test fails instead of hanging.
            If Not p.WaitForExit(60000) Then p.Kill(True)
            Return (output.Result, errors.Result, folder)
        End Using
    End Function

    ' The lines of the first puzzle's sheet with this title, up to the blank line that ends it.
    Private Shared Function Sheet(output As String, title As String) As String
        Dim head = vbLf & title & " ( 1 )" & vbLf
        Dim start = output.IndexOf(head)
        If start < 0 Then Return Nothing
        start += head.Length
        Dim finish = output.IndexOf(vbLf & vbLf, start)
        Return If(finish < 0, output.Substring(start), output.Substring(start, finish - start))
    End Function

    Private Shared Function HtmlFiles(folder As String) As String()
        Return Directory.GetFiles(folder, "*.html").Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub TooFewArgumentsPrintTheUsage()
        ' A dictionary alone would be read as the settings file, leaving no word to start from.
        For Each r In {Run(Nothing, Nothing), Run(Nothing, Words)}
            Assert.Contains("USAGE:" & vbLf & "Shiritori.exe  Qconfig.txt KANJI_WordDic.txt", r.Output)
            Assert.Empty(HtmlFiles(r.Folder))
        Next
    End Sub

    <Fact>
    Public Sub SheetsShowTheChainAlongTheSpiral()
        Dim r = Run(Settings, Words)
        Assert.Equal(String.Join(vbLf,
            "┯━┯━┯━┯━┓",
            "  日│本│人→生┃",
            "┏━┿━┿━┓↓┨",
            "┃生│活→殺┃日┃",
            "┠↑┏━┼─╂↓┨",
            "┃実┃在│自┃本┃",
            "┠↑┗━┿━┛↓┨",
            "┃事←食←間←人┃",
            "┗━┷━┷━┷━┛"), Sheet(r.Output, "漢字しりとりナンクロ正解図"))
        Assert.Equal(String.Join(vbLf,
            "┯━┯━┯━┯━┓",
            "   1│ 2│ 3→ 4┃",
            "┏━┿━┿━┓↓┨",
            "┃ 4│活→殺┃ 1┃",
            "┠↑┏━┼─╂↓┨",
            "┃実┃在│自┃ 2┃",
            "┠↑┗━┿━┛↓┨",
            "┃事←食←間← 3┃",
            "┗━┷━┷━┷━┛"), Sheet(r.Output, "漢字しりとりナンクロ問題図"))
        Assert.Contains("┃ 1┃ 2┃ 3┃ 4┃  ┃", Sheet(r.Output, "正解漢字対応表"))
        Assert.Contains("┃日┃本┃人┃生┃  ┃", Sheet(r.Output, "正解漢字対応表"))
        Assert.DoesNotMatch("[日本人生]", Sheet(r.Output, "漢字対応表"))
        Assert.Equal(String.Join(vbLf, "┏━┳━┳━┓", "┃ 1┃ 2┃ 3┃", "┣─╂─╂─┫", "┃日┃本┃人┃", "┗━┻━┻━┛"),
                     Sheet(r.Output, "正解回答欄"))
        Assert.Contains("┃  ┃  ┃  ┃", Sheet(r.Output, "回答欄"))
    End Sub

    <Fact>
    Public Sub EachPuzzleIsWrittenAsHtml()
        Dim r = Run(Settings.Append("TRY_MAX 2").ToArray(), Words)
        Assert.Equal({"1_SHIRITOTRI_NANKURO_Qconfig.html", "2_SHIRITOTRI_NANKURO_Qconfig.html"}, HtmlFiles(r.Folder))
        For n = 1 To 2
            Dim html = File.ReadAllText(Path.Combine(r.Folder, n & "_SHIRITOTRI_NANKURO_Qconfig.html"))
            For Each caption In {"漢字しりとりナンクロ問題図", "文字対応表(問題)", "正解回答欄", "文字対応表(正解)", "漢字しりとりナンクロ正解図"}
                Assert.Contains("<caption align=""top"">" & caption & "(" & n & ")</caption>", html)
            Next
            Assert.Equal(32, html.Split("<td class=""td-k").Length - 1)
            Assert.Contains("<td class=""td-k0101 "" width=""30"" height=""30"" valign=""top"" align=""left"" ><sup> 1</sup></td>", html)
            Assert.Contains("<td class=""td-k0101"" width=""30"" height=""30"" align=""center"" >日</td>", html)
            Assert.Contains("<div class=""box_head"">活</div>", html)
        Next
    End Sub

    <Fact>
    Public Sub DebugListsTheWordsWithTheirText()
        Dim listed = Sheet(Run(Settings, Words).Output, "単語一覧")
        For Each line In Words
            Assert.Contains(line.Replace(" ", " " & vbTab & " "), listed)
        Next
        Dim quiet = Run(Settings.Append("DEBUG 0").ToArray(), Words).Output
        Assert.Null(Sheet(quiet, "単語一覧"))
        Assert.NotNull(Sheet(quiet, "漢字しりとりナンクロ正解図"))
    End Sub

    <Fact>
    Public Sub ForcedWordJoinsTheChain()
        Dim r = Run(Settings.Append("活殺自在").ToArray(), Words.Take(9).ToArray())
        Assert.Contains(vbTab & "-------> 活殺自在 " & vbTab, Sheet(r.Output, "単語一覧"))
        Assert.Contains("┃生│活→殺┃日┃", Sheet(r.Output, "漢字しりとりナンクロ正解図"))
    End Sub

    ' Unskipped, the comment line would make ＃人 a forced word, marked in the list.
    <Fact>
    Public Sub CommentAndBlankSettingsLinesAreSkipped()
        Dim r = Run({"START ＃人", "＃人", "", "SEIKAI 人生", "X_SIZE 5", "Y_SIZE 3", "TRY_MAX 1"}, Words)
        Assert.StartsWith("11   15" & vbLf & "＃人 " & vbTab & " " & vbLf, Sheet(r.Output, "単語一覧"))
        Assert.DoesNotContain("------->", r.Output)
    End Sub

    <Fact>
    Public Sub ChainWithASeikaiKanjiStandingOnceIsSkipped()
        Dim r = Run({"START 日本人", "SEIKAI 日本人", "X_SIZE 3", "Y_SIZE 3"}, {"人生 a", "生日 b", "日本酒屋台 c"})
        Assert.Contains("SEIKAI char missing error skipped.", r.Errors)
        Assert.Null(Sheet(r.Output, "漢字しりとりナンクロ問題図"))
        Assert.Empty(HtmlFiles(r.Folder))
    End Sub

    <Fact>
    Public Sub DictionaryDropsShortWordsAndWordsEndingAsTheyStart()
        ' Without its two-kanji words the dictionary holds no chain.
        Dim r = Run(Settings.Append("WORD_SIZE 3").ToArray(), Words)
        Assert.Null(Sheet(r.Output, "漢字しりとりナンクロ問題図"))
        Assert.Empty(HtmlFiles(r.Folder))
        ' 日本日 starts the chain as given; left out of the dictionary, it is listed without its text.
        r = Run({"START 日本日", "SEIKAI 日本", "X_SIZE 7", "Y_SIZE 2", "TRY_MAX 1"}, Words.Append("日本日 にほんび").ToArray())
        Assert.StartsWith("9   14" & vbLf & "日本日 " & vbTab & " " & vbLf, Sheet(r.Output, "単語一覧"))
    End Sub

End Class
