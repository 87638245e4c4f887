Imports System.IO
Imports System.Text
Imports Xunit

' Each test starts the built program under mono as a user does: Shift_JIS locale, claims text on
' standard input, the report read as Shift_JIS, and the mawk.exe stand-in on PATH.
Public Class ReportTests

    ''' <summary>
    ''' Shift_JIS (code page 932) is available only after the code-pages provider is registered, so
    ''' this field gets it through CodePages and not from a plain GetEncoding call.
    ''' </summary>
    Private Shared ReadOnly Sjis As Encoding = CodePages()
    ' tests/bin/<Configuration>/net10.0/
    Private Shared ReadOnly Config As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
    ''' <summary>
    ''' BaseDirectory is tests/bin/&lt;Configuration&gt;/net10.0/ with a trailing separator, so four
    ''' steps up reach the folder that holds src and stubs.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' The program and the stub are taken from the same configuration as the running tests, so a
    ''' Debug test run drives Debug builds.
    ''' </summary>
    Private Shared ReadOnly Program As String = Path.Combine(Root, "src/bin", Config, "net48/Script2exe.exe")
    Private Shared ReadOnly StubDir As String = Path.Combine(Root, "stubs/mawk/bin", Config, "net48")

    Private Shared Function CodePages() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(932)
    End Function

    ' Runs the program; on a terminal made by script(1), its standard input is not redirected and the
    ' claims are typed there. Returns standard output and standard error, and checks that no temp
    ' file is left in the temp folder, whose path holds a space.
    Private Shared Function Run(claims As String, Optional args As String() = Nothing, Optional withMawk As Boolean = True, Optional terminal As Boolean = False) As (Out As String, Err As String)
        ' Each run gets its own folder named "claims …", so the temp path holds a space; TMPDIR
        ' points here below, so the emptiness check sees anything the program or the stub leaves
        ' behind.
        Dim tmp As String = Directory.CreateTempSubdirectory("claims ").FullName
        Dim psi As New ProcessStartInfo("mono")
        ' script runs mono on a fresh pseudo-terminal: -q keeps it quiet, -e returns the child's
        ' exit code, -c gives the command, and /dev/null discards the typescript; args are not
        ' passed in this mode.
        If terminal Then
            psi.FileName = "script"
            psi.ArgumentList.Add("-qec")
            psi.ArgumentList.Add("mono '" & Program & "'")
            psi.ArgumentList.Add("/dev/null")
        Else
            psi.ArgumentList.Add(Program)
            For Each arg As String In If(args, {})
                psi.ArgumentList.Add(arg)
            Next
        End If
        ' In terminal mode the redirected input feeds script, not the program, which is how the
        ' claims arrive as typed text.
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.StandardInputEncoding = Sjis
        psi.StandardOutputEncoding = Sjis
        psi.StandardErrorEncoding = Sjis
        ' LANG selects the Shift_JIS locale, and LC_ALL is removed because it would override LANG.
        psi.Environment("LANG") = "ja_JP.SJIS"
        psi.Environment.Remove("LC_ALL")
        psi.Environment("TMPDIR") = tmp
        ' Putting StubDir first on PATH makes the stub the mawk.exe that is found; when withMawk
        ' is False no mawk.exe is placed there.
        If withMawk Then psi.Environment("PATH") = StubDir & ":" & psi.Environment("PATH")
        Using p As Process = Process.Start(psi)
            p.StandardInput.Write(claims)
            p.StandardInput.Close()
            ' Both streams are read asynchronously before waiting, so a child that fills one pipe
            ' cannot stall while the test waits on the other or on exit.
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim err = p.StandardError.ReadToEndAsync()
            ' After 60 seconds the whole process tree is killed, including script's child, before
            ' the assertion fails.
            Dim ended As Boolean = p.WaitForExit(60000)
            If Not ended Then p.Kill(True)
            Assert.True(ended, "the program did not end")
            Assert.Empty(Directory.GetFileSystemEntries(tmp))
            Directory.Delete(tmp)
            ' Carriage returns are stripped from standard output so expected lines can be written
            ' with LF alone; standard error is returned unchanged.
            Return (out.Result.Replace(vbCr, ""), err.Result)
        End Using
    End Function

    ' The report's lines after the legend, up to the end.
    Private Shared Function Body(report As String) As String()
        Dim lines As String() = report.Split(vbLf)
        Dim start As Integer = Array.FindIndex(lines, Function(l) l.EndsWith("</p><hr>")) + 1
        Dim [end] As Integer = Array.IndexOf(lines, "</div></body></html>")
        Return lines.Skip(start).Take([end] - start).ToArray()
    End Function

    ''' <summary>
    ''' Full-width claim numbers become ASCII with clm&lt;n&gt; anchors, HTML specials are escaped,
    ''' the ■ line is dropped, and cited numbers link to their claims, "2,,1" keeping one comma;
    ''' claim 4 is independent, so its trailing 1 stays plain.
    ''' </summary>
    <Fact>
    Sub Report_EscapesDropsMarkedLinesAndLinksParentClaims()
        Dim report As String = Run(
            "【請求項１】（独）" & vbLf &
            "A&B<C>D" & vbLf &
            "削除■" & vbLf &
            "【請求項２】請求項1に記載の装置、1" & vbLf &
            "【請求項３】請求項2又は1に記載の装置、2,,1" & vbLf &
            "【請求項４】（独）請求項1とは別の装置 1" & vbLf).Out
        Assert.StartsWith("<html><head><meta charset='Shift_JIS'>", report)
        Assert.Contains("<style>", report)
        Assert.Contains("tip.id='tip';", report)
        Assert.Contains("el.classList.add('flashing');", report)
        Assert.Contains("</script>", report)
        Assert.Contains("<h1>特許請求の範囲チェックレポート</h1>", report)
        Assert.Equal({
            "<a name=""clm1"" id=""clm1"">【請求項1】</a>（独）",
            "A&amp;B&lt;C&gt;D",
            "<a name=""clm2"" id=""clm2"">【請求項2】</a>請求項1に記載の装置、<a href=""#clm1"">1</a>",
            "<a name=""clm3"" id=""clm3"">【請求項3】</a>請求項2又は1に記載の装置、<a href=""#clm2"">2</a>,<a href=""#clm1"">1</a>",
            "<a name=""clm4"" id=""clm4"">【請求項4】</a>（独）請求項1とは別の装置 1"}, Body(report))
    End Sub

    ''' <summary>
    ''' Ids are given in order of first use, and a repeat in the same claim links back; prefixed
    ''' terms in claim 2 still match when the ordinal part or 一対の differs or is dropped, and 前記ばね,
    ''' which has no antecedent, gets a new id6.
    ''' </summary>
    <Fact>
    Sub AntecedentLinks_FirstUseGetsIdLaterUsesAndPrefixedTermsLinkThroughParents()
        Dim report As String = Run(
            "【請求項１】（独）" & vbLf &
            "[第１の部材]と[第一及び第２の歯車]と「特定の装置」と[一対の車輪]と[軸]と[軸]" & vbLf &
            "【請求項２】請求項1に記載の装置、1" & vbLf &
            "[前記第１の部材]と[前記部材]と[前記第２の歯車]と[前記第一の歯車]と[前記装置]と[前記車輪]と[前記ばね]" & vbLf).Out
        Assert.Equal({
            "<a name=""clm1"" id=""clm1"">【請求項1】</a>（独）",
            "<a id=""id1""><span class=""blue ante"">第１の部材</span></a>と<a id=""id2""><span class=""blue ante"">第一及び第２の歯車</span></a>と" &
            "<a id=""id3""><span class=""blue ante"">特定の装置</span></a>と<a id=""id4""><span class=""blue ante"">一対の車輪</span></a>と" &
            "<a id=""id5""><span class=""blue ante"">軸</span></a>と<a href=""#id5""><span class=""blue ante"">軸</span></a>",
            "<a name=""clm2"" id=""clm2"">【請求項2】</a>請求項1に記載の装置、<a href=""#clm1"">1</a>",
            "<a href=""#id1""><span class=""blue ante"">前記第１の部材</span></a>と<a href=""#id1""><span class=""blue ante"">前記部材</span></a>と" &
            "<a href=""#id2""><span class=""blue ante"">前記第２の歯車</span></a>と<a href=""#id2""><span class=""blue ante"">前記第一の歯車</span></a>と" &
            "<a href=""#id3""><span class=""blue ante"">前記装置</span></a>と<a href=""#id4""><span class=""blue ante"">前記車輪</span></a>と" &
            "<a id=""id6""><span class=""blue ante"">前記ばね</span></a>"}, Body(report))
    End Sub

    ''' <summary>
    ''' Claim 3 cites claim 2, so its [前記軸] links to claim 2's id2 rather than id1; claim 4 cites
    ''' nothing and still reaches id2, the nearest earlier claim.
    ''' </summary>
    <Fact>
    Sub AntecedentLinks_NearestParentFirstThenNearestEarlierClaim()
        Dim report As String = Run(
            "【請求項１】（独）" & vbLf & "[軸]" & vbLf &
            "【請求項２】請求項1に記載の装置、1" & vbLf & "[軸]" & vbLf &
            "【請求項３】請求項2に記載の装置、2" & vbLf & "[前記軸]" & vbLf &
            "【請求項４】（独）" & vbLf & "[前記軸]" & vbLf).Out
        Dim lines As String() = Body(report)
        Assert.Equal("<a href=""#id2""><span class=""blue ante"">前記軸</span></a>", lines(5))
        Assert.Equal("<a href=""#id2""><span class=""blue ante"">前記軸</span></a>", lines(7))
    End Sub

    ''' <summary>
    ''' A ♪ mark turns a term red, with a data-tip message and its own id; a second ♪[軸] links to
    ''' the previous red id5, and the later unmarked 前記ばね links to red id3.
    ''' </summary>
    <Fact>
    Sub ErrorMarks_RedSpansWithMessagesLinkToAntecedentOrPreviousRed()
        Dim report As String = Run(
            "【請求項１】（独）" & vbLf &
            "[部材]と[軸]と♪?[前記ばね]" & vbLf &
            "【請求項２】請求項1に記載の装置、1" & vbLf &
            "♪1[部材]と♪[軸]と♪[軸]と[前記ばね]" & vbLf).Out
        Dim lines As String() = Body(report)
        Assert.Equal("<a id=""id1""><span class=""blue ante"">部材</span></a>と<a id=""id2""><span class=""blue ante"">軸</span></a>と" &
            "<a id=""id3""><span class=""red ante"" data-tip=""____引用接頭辞あるも先行詞なし3"">[前記ばね]</span></a>", lines(1))
        Assert.Equal(
            "<a href=""#id1"" id=""id4""><span class=""red ante"" data-tip=""____引用請求項(1)内に先行詞あるも引用接頭辞欠落"">[部材]</span></a>と" &
            "<a href=""#id2"" id=""id5""><span class=""red ante"" data-tip=""____現請求項(2)内に先行詞あるも引用接頭辞欠落"">[軸]</span></a>と" &
            "<a href=""#id5"" id=""id6""><span class=""red ante"" data-tip=""____現請求項(2)内に先行詞あるも引用接頭辞欠落"">[軸]</span></a>と" &
            "<a href=""#id3""><span class=""blue ante"">前記ばね</span></a>", lines(3))
    End Sub

    ''' <summary>
    ''' The extra -v TAIL=はが reaches mawk; with it the trailing は is set aside and 前記部材は links to
    ''' id1, while without it the term gets the new id2.
    ''' </summary>
    <Fact>
    Sub ExtraArguments_GoToMawkSoThatTailCharactersResolve()
        Dim claims As String =
            "【請求項１】（独）" & vbLf & "[第１の部材]" & vbLf &
            "【請求項２】請求項1に記載の装置、1" & vbLf & "[前記部材は]" & vbLf
        Assert.Equal("<a href=""#id1""><span class=""blue ante"">前記部材は</span></a>", Body(Run(claims, {"-v", "TAIL=はが"}).Out)(3))
        Assert.Equal("<a id=""id2""><span class=""blue ante"">前記部材は</span></a>", Body(Run(claims).Out)(3))
    End Sub

    ''' <summary>
    ''' Without the stub the notice goes to standard error; the trailing LF leaves an empty last
    ''' element after Split.
    ''' </summary>
    <Fact>
    Sub MawkMissing_PrintsRequirementAndExpectedVersion()
        Dim result = Run("【請求項１】（独）" & vbLf, withMawk:=False)
        Assert.Equal({
            "Script2exe.exeの実行には　mawk.exe　が必要です。",
            "mawk.exe {1.3.3 Adaptation for MBCS (P. yedoensis R28) by YAMADA Taro}  expected for this EXE.",
            ""}, result.Err.Split(vbLf))
    End Sub

    ''' <summary>
    ''' With input left on the terminal, no claim text is processed, so the report keeps its heading
    ''' and closing tags and has no term spans.
    ''' </summary>
    <Fact>
    Sub NoRedirectedInput_ReportHasHeadAndEndOnly()
        Dim report As String = Run("[部材]" & vbLf, terminal:=True).Out
        Assert.Contains("<h1>特許請求の範囲チェックレポート</h1>", report)
        Assert.DoesNotContain("blue ante", report)
        Assert.EndsWith("</div></body></html>" & vbLf, report)
    End Sub

End Class
