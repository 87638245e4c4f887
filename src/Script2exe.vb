' Runs mawk on an awk program that this code writes line by line into mawk's standard input, and
' mawk prints an HTML check report for patent claim text. Main puts its own arguments after "-f
' -". When console input is redirected, it first saves that input to a temporary Shift_JIS file
' and passes the file name to mawk as the data file. In the awk program, BEGIN prints the HTML
' head, styles and script, and the main block turns bracketed terms into blue first-use anchors or
' red error spans, using find_ante, find_in_clm, daiN and variation_reg. Closing mawk's input lets
' the program run, and the temporary file is deleted after mawk exits.
Imports System.IO

Partial Class Script2exe

    Shared Sub Main(ByVal args As String())

        ' "-f -" makes mawk read its program text from standard input, which is where the awk
        ' source below is written.
        Dim cmd As String = " -f - "
        Dim mawk As String = "mawk.exe"
        Dim exeName As String
        Dim psi As ProcessStartInfo
        ' This text is used only in the error message printed when mawk cannot be started.
        Dim expectedVersion As String = " {1.3.3 Adaptation for MBCS (P. yedoensis R28) by YAMADA Taro} "
        Dim p As Process = Nothing


        ' Each argument is added after one space and is not quoted again, so an argument that
        ' contains spaces reaches mawk as several words after the program option.
        If args.Length > 0 Then
            For Each item As String In args
                cmd &= " " & item
            Next
        End If

        psi = New ProcessStartInfo(mawk)
        psi.Arguments = cmd
        psi.UseShellExecute = False
        ' Standard output is not redirected, so mawk prints the HTML straight to this process's
        ' console output.
        psi.RedirectStandardInput = True

        Dim tempInputFile As String = Nothing

        ' Redirected input is read completely and written to a temporary file in Shift_JIS,
        ' because mawk's standard input is already taken by the program text; the file name then
        ' goes after the other arguments as the data file.
        If Console.IsInputRedirected Then
            tempInputFile = Path.GetTempFileName()
            Dim sw As New StreamWriter(tempInputFile, False, System.Text.Encoding.GetEncoding("Shift_JIS"))
            sw.Write(Console.In.ReadToEnd())
            sw.Close()

            psi.Arguments = cmd & " """ & tempInputFile & """"
        End If

        ' The executable's file name is used only in the error message when mawk cannot be
        ' started.
        exeName = Path.GetFileName(
            System.Reflection.Assembly.GetExecutingAssembly().Location)

        Try

            ' If mawk.exe cannot be found or started, Process.Start throws and the Catch block
            ' prints the requirement message.
            p = Process.Start(psi)

            p.StandardInput.WriteLine("# =============================================================")
            p.StandardInput.WriteLine("# 特許請求の範囲チェックレポート生成スクリプト")
            p.StandardInput.WriteLine("# =============================================================")
            p.StandardInput.WriteLine("#")
            p.StandardInput.WriteLine("# 【変更履歴】")
            p.StandardInput.WriteLine("# 20260618 - 前記付き用語もエラー用語も先行詞として id_map に登録する基本方針を確立")
            p.StandardInput.WriteLine("# 20260619 - daiN() 関数追加。複数序数を分解してエイリアス登録")
            p.StandardInput.WriteLine("# 20260620 - id 登録タイミングの修正。単独序数語の面単独登録に対応")
            p.StandardInput.WriteLine("# 20260621 - Claude による一連のバグ修正 V10 ～ V18")
            p.StandardInput.WriteLine("# 20260703 - 修正：find_in_clm 内の序数誤判定（第4→第1への誤爆）ロジックを完全修正")
            p.StandardInput.WriteLine("# =============================================================")
            ' BEGIN runs once before any input line and prints the whole HTML head (styles plus
            ' script), the opening div, the title and the colour legend.
            p.StandardInput.WriteLine("BEGIN {")
            p.StandardInput.WriteLine("    # HTMLヘッダー：文字化け対策とレイアウトの再固定")
            p.StandardInput.WriteLine("    print ""<html><head><meta charset='Shift_JIS'>""")
            p.StandardInput.WriteLine("    print ""<style>""")
            ' The report body is a fixed 52-character-wide column with pre-wrap whitespace, so the
            ' claim text keeps its line breaks and wraps at any character.
            p.StandardInput.WriteLine("    print ""  html, body { margin: 0; padding: 0; background-color: #f4f7f9; text-align: left; }""")
            p.StandardInput.WriteLine("    print ""  div.pre { """)
            p.StandardInput.WriteLine("    print ""    background: #ffffff; """)
            p.StandardInput.WriteLine("    print ""    margin: 40px; """)
            p.StandardInput.WriteLine("    print ""    padding: 30px; """)
            p.StandardInput.WriteLine("    print ""    border: 1px solid #ccc; """)
            p.StandardInput.WriteLine("    print ""    width: 52ch; """)
            p.StandardInput.WriteLine("    print ""    min-width: 52ch; """)
            p.StandardInput.WriteLine("    print ""    font-family: 'Hiragino Kaku Gothic ProN', 'Meiryo', sans-serif; """)
            p.StandardInput.WriteLine("    print ""    font-size: 22px; """)
            p.StandardInput.WriteLine("    print ""    line-height: 1.35; """)
            p.StandardInput.WriteLine("    print ""    letter-spacing: -0.02em; """)
            p.StandardInput.WriteLine("    print ""    white-space: pre-wrap; """)
            p.StandardInput.WriteLine("    print ""    word-break: break-all; """)
            p.StandardInput.WriteLine("    print ""  }""")
            p.StandardInput.WriteLine("    print ""  .blue { color: #0055ff; font-weight: bold; }""")
            ' Red spans are error marks; the script further down shows their data-tip text in the
            ' #tip box on hover.
            p.StandardInput.WriteLine("    print ""  .red { color: #e60000; font-weight: bold; background-color: #fff0f0; border-bottom: 2px solid #e60000; cursor: help; }""")
            p.StandardInput.WriteLine("    print ""  #tip {""")
            p.StandardInput.WriteLine("    print ""    display: none;""")
            p.StandardInput.WriteLine("    print ""    position: fixed;""")
            p.StandardInput.WriteLine("    print ""    background: #333;""")
            p.StandardInput.WriteLine("    print ""    color: #fff;""")
            p.StandardInput.WriteLine("    print ""    font-size: 33px;""")
            p.StandardInput.WriteLine("    print ""    font-weight: normal;""")
            p.StandardInput.WriteLine("    print ""    white-space: nowrap;""")
            p.StandardInput.WriteLine("    print ""    padding: 4px 10px;""")
            p.StandardInput.WriteLine("    print ""    border-radius: 4px;""")
            p.StandardInput.WriteLine("    print ""    z-index: 9999;""")
            p.StandardInput.WriteLine("    print ""    pointer-events: none;""")
            p.StandardInput.WriteLine("    print ""    max-width: 95vw;""")
            p.StandardInput.WriteLine("    print ""    white-space: normal;""")
            p.StandardInput.WriteLine("    print ""    word-break: break-all;""")
            p.StandardInput.WriteLine("    print ""  }""")
            p.StandardInput.WriteLine("    print ""  a { text-decoration: none; }""")
            p.StandardInput.WriteLine("    print ""  a.clmlink { color: inherit; text-decoration: underline dotted; cursor: pointer; }""")
            ' Whatever element the URL fragment names gets a pale yellow background, including a
            ' claim anchor reached through a dependency link.
            p.StandardInput.WriteLine("    print ""  :target { background-color: #ffffcc; }""")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    print ""@keyframes flash-target{""")
            p.StandardInput.WriteLine("    print ""  0%  {background:transparent;box-shadow:none;}""")
            p.StandardInput.WriteLine("    print ""  15% {background:#fff176;box-shadow:0 0 0 4px #ffcc00,0 0 18px 6px #ffaa00;}""")
            p.StandardInput.WriteLine("    print ""  40% {background:#ffe082;box-shadow:0 0 0 5px #ff8800,0 0 28px 10px #ff6600;}""")
            p.StandardInput.WriteLine("    print ""  65% {background:#fff176;box-shadow:0 0 0 4px #ffcc00,0 0 18px 6px #ffaa00;}""")
            p.StandardInput.WriteLine("    print ""  100%{background:transparent;box-shadow:none;}""")
            p.StandardInput.WriteLine("    print ""}""")
            p.StandardInput.WriteLine("    print ""/* .flashing クラスでフラッシュ（JS付け外しで毎回リセット） */""")
            ' Both the clicked target anchor and its inner .ante span play the flash animation
            ' once; "forwards" keeps the last keyframe, which is transparent again.
            p.StandardInput.WriteLine("    print ""a.flashing, a.flashing > .ante {""")
            p.StandardInput.WriteLine("    print ""  animation:flash-target 1.6s ease 0.05s 1 forwards;""")
            p.StandardInput.WriteLine("    print ""  border-radius:3px;padding:1px 3px;""")
            p.StandardInput.WriteLine("    print ""}""")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    print ""</style>""")
            p.StandardInput.WriteLine("    print ""<script>""")
            ' The tooltip div is made once after the DOM loads and is shared by every red span
            ' that has a data-tip attribute.
            p.StandardInput.WriteLine("    print ""document.addEventListener('DOMContentLoaded',function(){""")
            p.StandardInput.WriteLine("    print ""  var tip=document.createElement('div');""")
            p.StandardInput.WriteLine("    print ""  tip.id='tip';""")
            p.StandardInput.WriteLine("    print ""  document.body.appendChild(tip);""")
            p.StandardInput.WriteLine("    print ""  document.querySelectorAll('.red[data-tip]').forEach(function(el){""")
            p.StandardInput.WriteLine("    print ""    el.addEventListener('mouseover',function(e){""")
            ' Error messages are stored with a leading "____", and this replace removes it before
            ' the text is shown.
            p.StandardInput.WriteLine("    print ""      tip.textContent=el.getAttribute('data-tip').replace(/^____/,'');""")
            p.StandardInput.WriteLine("    print ""      tip.style.display='block';""")
            p.StandardInput.WriteLine("    print ""      moveTip(e);""")
            p.StandardInput.WriteLine("    print ""    });""")
            p.StandardInput.WriteLine("    print ""    el.addEventListener('mousemove',moveTip);""")
            p.StandardInput.WriteLine("    print ""    el.addEventListener('mouseout',function(e){""")
            p.StandardInput.WriteLine("    print ""      tip.style.display='none';""")
            p.StandardInput.WriteLine("    print ""      moveTip(e);""")
            p.StandardInput.WriteLine("    print ""    });""")
            p.StandardInput.WriteLine("    print ""  });""")
            ' The tooltip sits 12px right of and below the pointer, and moves to the other side if
            ' it would leave the viewport; e.g. mx=900, tw=200, vw=1000 gives 900+12+200 > 1000,
            ' so x = 900-12-200 = 688. A negative result is clamped to 4px.
            p.StandardInput.WriteLine("    print ""  function moveTip(e){""")
            p.StandardInput.WriteLine("    print ""    var tw=tip.offsetWidth, th=tip.offsetHeight;""")
            p.StandardInput.WriteLine("    print ""    var vw=window.innerWidth,  vh=window.innerHeight;""")
            p.StandardInput.WriteLine("    print ""    var mx=e.clientX, my=e.clientY;""")
            p.StandardInput.WriteLine("    print ""    var GAP=12;""")
            p.StandardInput.WriteLine("    print ""    var x = (mx+GAP+tw <= vw) ? mx+GAP : mx-GAP-tw;""")
            p.StandardInput.WriteLine("    print ""    var y = (my+GAP+th <= vh) ? my+GAP : my-GAP-th;""")
            p.StandardInput.WriteLine("    print ""    if(x < 0) x=4;""")
            p.StandardInput.WriteLine("    print ""    if(y < 0) y=4;""")
            p.StandardInput.WriteLine("    print ""    tip.style.left=x+'px';""")
            p.StandardInput.WriteLine("    print ""    tip.style.top =y+'px';""")
            p.StandardInput.WriteLine("    print ""  }""")
            p.StandardInput.WriteLine("    print ""});""")
            ' Clicks on in-page "#" links are handled here. Links to ids starting with "clm"
            ' (claim headers) are left to the browser's normal jump.
            p.StandardInput.WriteLine("    print ""document.addEventListener('click',function(e){""")
            p.StandardInput.WriteLine("    print ""  var a=e.target.closest('a[href^=\""#\""]');""")
            p.StandardInput.WriteLine("    print ""  if(!a)return;""")
            p.StandardInput.WriteLine("    print ""  var id=a.getAttribute('href').slice(1),el=document.getElementById(id);""")
            p.StandardInput.WriteLine("    print ""  if(!el)return;""")
            p.StandardInput.WriteLine("    print ""  if(id.indexOf('clm')==0) return;""")
            p.StandardInput.WriteLine("    print ""  e.preventDefault();""")
            ' Pushing the bare path and then "#id" adds two history entries, so Alt+Left returns
            ' to the page state before the jump.
            p.StandardInput.WriteLine("    print ""  history.pushState(null,'',location.pathname+location.search);""")
            p.StandardInput.WriteLine("    print ""  history.pushState(null,'','#'+id);""")
            ' Removing the class, forcing a reflow through offsetWidth and adding the class back
            ' restarts the animation even if the same target is clicked again.
            p.StandardInput.WriteLine("    print ""  el.classList.remove('flashing');""")
            p.StandardInput.WriteLine("    print ""  void el.offsetWidth;""")
            p.StandardInput.WriteLine("    print ""  el.classList.add('flashing');""")
            p.StandardInput.WriteLine("    print ""  el.scrollIntoView({behavior:'smooth',block:'start'});""")
            p.StandardInput.WriteLine("    print ""  el.addEventListener('animationend',function(){el.classList.remove('flashing');},{once:true});""")
            p.StandardInput.WriteLine("    print ""});""")
            ' awk joins the two adjacent string literals, so the printed output is the ordinary
            ' closing script tag.
            p.StandardInput.WriteLine("    print ""</scr"" ""ipt>""")
            p.StandardInput.WriteLine("    print ""</head><body><div class=\""pre\"">""")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    print ""<h1>特許請求の範囲チェックレポート</h1>""")
            p.StandardInput.WriteLine("    print ""<p>◆青色：初出<br>◆赤色：エラー（マウスホバーで内容表示、クリックで先行詞へジャンプ)<br>◆Alt+矢印(←)キーで戻る</p><hr>""")
            p.StandardInput.WriteLine("")
            ' ZENKI matches one leading reference prefix and is used later to strip it from terms
            ' whose antecedent is missing.
            p.StandardInput.WriteLine("    ZENKI=""(^前記|^上記|^当該|^該)"";")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            ' The main block runs once for each input line and prints exactly one output line,
            ' except that lines containing ■ are dropped.
            p.StandardInput.WriteLine("{")
            p.StandardInput.WriteLine("    if($0~/■/){ next;}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # HTMLエスケープ（最初に行う）")
            ' Escaping is done before any markup is added, so only the input text is escaped and
            ' not the tags inserted later; "\&" in the replacement gives a literal ampersand.
            p.StandardInput.WriteLine("    gsub(/&/, ""\&amp;""); gsub(/</, ""\&lt;""); gsub(/>/, ""\&gt;"");")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # 1行を処理するワークエリア")
            p.StandardInput.WriteLine("    line = $0")
            p.StandardInput.WriteLine("    output = """"")
            p.StandardInput.WriteLine("")
            ' A claim header sets cur_claim for this line and all following lines until the next
            ' header; e.g. "【請求項１２】" gives s = "１２", which zen2n turns into 12.
            p.StandardInput.WriteLine("    if (index(line,""【請求項"")){")
            p.StandardInput.WriteLine("        s = line")
            p.StandardInput.WriteLine("        sub(/.*【請求項/, """", s); sub(/】.*/, """", s)")
            p.StandardInput.WriteLine("        cur_claim = zen2n(s)")
            p.StandardInput.WriteLine("        # 行末の数字カンマ列を従属先として検出")
            ' A 独 anywhere on the header line marks the claim as independent, with an empty
            ' dependency list, whatever digits the line ends with.
            p.StandardInput.WriteLine("        if (index(line,""独"") > 0) {")
            p.StandardInput.WriteLine("            dep_map[cur_claim] = """"")
            ' A trailing run of digits, commas and spaces is read as the list of claims this one
            ' depends on; e.g. "... 1, 3" is stored as "1,3".
            p.StandardInput.WriteLine("        } else if (match(line, /[0-9][0-9, ]*[0-9]*[ \t]*$/)) {")
            p.StandardInput.WriteLine("            deps = substr(line, RSTART, RLENGTH)")
            p.StandardInput.WriteLine("            gsub(/[ \t]/, """", deps)")
            p.StandardInput.WriteLine("            dep_map[cur_claim] = deps")
            p.StandardInput.WriteLine("            _dep_linked = """"")
            ' Each listed claim number becomes a link to "#clm" plus the number, and entries that
            ' convert to 0 are skipped. The rebuilt comma list then replaces the trailing digits
            ' in the line.
            p.StandardInput.WriteLine("            _nd = split(deps, _da, "","")")
            p.StandardInput.WriteLine("            for (_di = 1; _di <= _nd; _di++) {")
            p.StandardInput.WriteLine("                _num = _da[_di] + 0")
            p.StandardInput.WriteLine("                if (_num == 0) continue")
            p.StandardInput.WriteLine("                if (_dep_linked != """") _dep_linked = _dep_linked "",""")
            p.StandardInput.WriteLine("                _dep_linked = _dep_linked ""<a href=\""#clm"" _num ""\"">"" _da[_di] ""</a>""")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("            sub(/[0-9][0-9, ]*[0-9]*[ \t]*$/, _dep_linked, line)")
            p.StandardInput.WriteLine("        } else {")
            p.StandardInput.WriteLine("            dep_map[cur_claim] = """"")
            p.StandardInput.WriteLine("        }")
            ' The header becomes an anchor with the half-width number, e.g. name and id "clm12",
            ' which is the target of the dependency links made above.
            p.StandardInput.WriteLine("        sub(/【請求項[^】]*】/, ""<a name=\""clm"" cur_claim ""\"" id=\""clm"" cur_claim ""\"">【請求項"" cur_claim ""】</a>"", line)")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            ' Scans the line from left to right: text before each marked token is copied
            ' unchanged, the token is turned into markup, and scanning goes on after it. When no
            ' token is left, the rest is copied and the loop ends, so an empty line prints an
            ' empty line.
            p.StandardInput.WriteLine("    while (line != """") {")
            ' A token is either a ♪ marker (optional claim digits, optional "?") followed by a
            ' [..] or 「..」 term, or such a bracketed term alone; "[^]]" keeps ] as a literal
            ' inside the class.
            p.StandardInput.WriteLine("        if (match(line, /♪[0-9]*\??(\[[^]]+\]|「[^」]+」)|(\[[^]]+\]|「[^」]+」)/)) {")
            p.StandardInput.WriteLine("            output = output substr(line, 1, RSTART-1)")
            p.StandardInput.WriteLine("            target = substr(line, RSTART, RLENGTH)")
            p.StandardInput.WriteLine("            line = substr(line, RSTART+RLENGTH)")
            p.StandardInput.WriteLine("")
            ' ♪ tokens are error marks: "♪?" means a reference prefix with no antecedent, "♪N"
            ' means the antecedent is in claim N but the prefix is missing, and a bare ♪ means the
            ' antecedent is in the current claim.
            p.StandardInput.WriteLine("            if (target ~ /^♪/) {")
            p.StandardInput.WriteLine("                msg = ""エラー""")
            p.StandardInput.WriteLine("                nozenki=0;")
            p.StandardInput.WriteLine("                n = """";   ")
            p.StandardInput.WriteLine("                if (target ~ /♪\?/){")
            p.StandardInput.WriteLine("                    msg = ""____引用接頭辞あるも先行詞なし""")
            p.StandardInput.WriteLine("                    nozenki=1;")
            p.StandardInput.WriteLine("                }else if (target ~ /♪[0-9]/) {")
            ' The claim number is the text between ♪ and the opening bracket; e.g. "♪3[部品]" gives
            ' n = "3", then the number 3.
            p.StandardInput.WriteLine("                    n = target; sub(/^♪/, """", n); sub(/[\[「].*$/, """", n)")
            p.StandardInput.WriteLine("                    n = n + 0  ")
            p.StandardInput.WriteLine("                    if(n==cur_claim){")
            p.StandardInput.WriteLine("                        msg = ""____現請求項("" n "")内に先行詞あるも引用接頭辞欠落""")
            p.StandardInput.WriteLine("                    }else{")
            p.StandardInput.WriteLine("                        msg = ""____引用請求項("" n "")内に先行詞あるも引用接頭辞欠落""")
            p.StandardInput.WriteLine("                    }")
            p.StandardInput.WriteLine("                } else msg = ""____現請求項("" cur_claim "")内に先行詞あるも引用接頭辞欠落""")
            p.StandardInput.WriteLine("")
            ' visible keeps the brackets for display after the marker is removed, while pname is
            ' the bare term used in the id_map keys.
            p.StandardInput.WriteLine("                visible = target; sub(/^♪[0-9]*\??/, """", visible)")
            p.StandardInput.WriteLine("                pname = visible; sub(/^[\[「]/, """", pname); sub(/[\]」]$/, """", pname)")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("                # ── 先行詞の探索順序 ──────────────────────────────")
            p.StandardInput.WriteLine("                {")
            ' With a different claim n, the search looks at the exact key in n, then n's newest
            ' red entry, then find_ante from n. Otherwise it does the same in the current claim
            ' and calls find_ante only if the current claim has dependencies.
            p.StandardInput.WriteLine("                    _ante_id = """"")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("                    if (n != """" && n != cur_claim) {")
            ' id_map keys are the claim number followed directly by the term, e.g. claim 1 "部品" is
            ' "1部品"; red entries use "♪", the claim, the term and an occurrence count, e.g.
            ' "♪1部品2".
            p.StandardInput.WriteLine("                        if ((n pname) in id_map)")
            p.StandardInput.WriteLine("                            _ante_id = id_map[n pname]")
            p.StandardInput.WriteLine("                        if (_ante_id == """") {")
            ' EMEM keeps the newest occurrence count of each claim+term red entry, so the lookup
            ' finds the most recent red anchor.
            p.StandardInput.WriteLine("                            _ec = EMEM[n pname]")
            p.StandardInput.WriteLine("                            if (_ec > 0 && ((""♪"" n pname _ec) in id_map))")
            p.StandardInput.WriteLine("                                _ante_id = id_map[""♪"" n pname _ec]")
            p.StandardInput.WriteLine("                        }")
            p.StandardInput.WriteLine("                        if (_ante_id == """")")
            p.StandardInput.WriteLine("                            _ante_id = find_ante(pname, n+0)")
            p.StandardInput.WriteLine("                    } else {")
            p.StandardInput.WriteLine("                        if ((cur_claim pname) in id_map)")
            p.StandardInput.WriteLine("                            _ante_id = id_map[cur_claim pname]")
            p.StandardInput.WriteLine("                        if (_ante_id == """") {")
            p.StandardInput.WriteLine("                            _ec = EMEM[cur_claim pname]")
            p.StandardInput.WriteLine("                            if (_ec > 0 && ((""♪"" cur_claim pname _ec) in id_map))")
            p.StandardInput.WriteLine("                                _ante_id = id_map[""♪"" cur_claim pname _ec]")
            p.StandardInput.WriteLine("                        }")
            p.StandardInput.WriteLine("                        if (_ante_id == """" && (cur_claim in dep_map) && dep_map[cur_claim] != """")")
            p.StandardInput.WriteLine("                            _ante_id = find_ante(pname, cur_claim)")
            p.StandardInput.WriteLine("                    }")
            p.StandardInput.WriteLine("")
            ' When an antecedent is found, the red span links somewhere. A repeated error of the
            ' same term in the same claim links to the previous red occurrence; e.g. the second
            ' one in claim 2 links to id_map["♪2部品1"].
            p.StandardInput.WriteLine("                    if (_ante_id != """") {")
            ' id_cnt is one global counter for all anchors, blue and red, so every new anchor gets
            ' a distinct "id" number.
            p.StandardInput.WriteLine("                        id_cnt++;")
            p.StandardInput.WriteLine("                        Ecount[cur_claim pname]++")
            p.StandardInput.WriteLine("                        _ec = Ecount[cur_claim pname]")
            p.StandardInput.WriteLine("                        if (_ec > 1) {")
            p.StandardInput.WriteLine("                            _chain_href = id_map[""♪"" cur_claim pname (_ec-1)]")
            p.StandardInput.WriteLine("                        } else {")
            p.StandardInput.WriteLine("                        	#従属先に赤があればそこに飛ぶ、それ以外は青に")
            ' For the first occurrence, the link goes to the newest red occurrence of the term in
            ' claim n if there is one, and otherwise to the antecedent found above.
            p.StandardInput.WriteLine("                        	if(n != cur_claim && (Ecount[n pname]+0) >0){")
            p.StandardInput.WriteLine("                                _chain_href = id_map[""♪"" n pname Ecount[n pname]+0]")
            p.StandardInput.WriteLine("                        	}else  _chain_href = _ante_id")
            p.StandardInput.WriteLine("                        ")
            p.StandardInput.WriteLine("                        #    _chain_href = _ante_id")
            p.StandardInput.WriteLine("                        }")
            ' The red entry is registered only after the chain target is chosen, so the chain
            ' points to the previous occurrence and not to this one.
            p.StandardInput.WriteLine("                        id_map[""♪"" cur_claim pname _ec] = ""id"" id_cnt")
            p.StandardInput.WriteLine("                        EMEM[cur_claim pname] = _ec")
            p.StandardInput.WriteLine("                        output = output ""<a href=\""#"" _chain_href ""\"" id=\""id"" id_cnt ""\""><span class=\""red ante\"" data-tip=\"""" msg ""\"">"" visible ""</span></a>""")
            ' With no antecedent, the red span is only an anchor with no href, and its tooltip
            ' ends with its own counter value, so later uses can link back to it.
            p.StandardInput.WriteLine("                    } else {")
            p.StandardInput.WriteLine("                        id_cnt++;")
            p.StandardInput.WriteLine("                        if(nozenki==1){")
            ' The term is registered both with and without its reference prefix (via ZENKI), so
            ' later uses of either form find this red anchor. Aliases are made from the
            ' prefix-free form.
            p.StandardInput.WriteLine("                            nozp=pname; sub(ZENKI,"""",nozp);")
            p.StandardInput.WriteLine("                            Ecount[cur_claim pname]++")
            p.StandardInput.WriteLine("                            Ecount[cur_claim nozp] = Ecount[cur_claim pname]")
            p.StandardInput.WriteLine("                            _ec = Ecount[cur_claim pname]")
            p.StandardInput.WriteLine("                            EMEM[cur_claim pname] = _ec")
            p.StandardInput.WriteLine("                            EMEM[cur_claim nozp]  = _ec")
            p.StandardInput.WriteLine("                            id_map[""♪"" cur_claim pname _ec] = ""id"" id_cnt")
            p.StandardInput.WriteLine("                            id_map[""♪"" cur_claim nozp  _ec] = ""id"" id_cnt")
            p.StandardInput.WriteLine("                            daiN(nozp, cur_claim);")
            p.StandardInput.WriteLine("                            output = output ""<a id=\""id"" id_cnt ""\""><span class=\""red ante\"" data-tip=\"""" msg id_cnt ""\"">"" visible ""</span></a>""")
            p.StandardInput.WriteLine("                        }else{")
            p.StandardInput.WriteLine("                            Ecount[cur_claim pname]++")
            p.StandardInput.WriteLine("                            _ec = Ecount[cur_claim pname]")
            p.StandardInput.WriteLine("                            EMEM[cur_claim pname] = _ec")
            p.StandardInput.WriteLine("                            id_map[""♪"" cur_claim pname _ec] = ""id"" id_cnt")
            p.StandardInput.WriteLine("                            daiN(pname, cur_claim);")
            p.StandardInput.WriteLine("                            output = output ""<a id=\""id"" id_cnt ""\""><span class=\""red ante\"" data-tip=\"""" msg id_cnt ""\"">"" visible ""</span></a>""")
            p.StandardInput.WriteLine("                        }")
            p.StandardInput.WriteLine("                    }")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            } else {")
            ' A plain bracketed term is shown without its brackets and is treated as a first use,
            ' or as a reference to an earlier one.
            p.StandardInput.WriteLine("                pname = target; sub(/^[\[「]/, """", pname); sub(/[\]」]$/, """", pname)")
            p.StandardInput.WriteLine("                target=pname;")
            p.StandardInput.WriteLine("")
            ' The first time a term appears in the current claim: a prefixed term is looked up
            ' with find_ante in other claims and linked to the id found. Otherwise a new anchor is
            ' made and daiN adds alias keys for it.
            p.StandardInput.WriteLine("                if (!((cur_claim pname) in id_map)) {")
            p.StandardInput.WriteLine("                    ante_id = """"")
            p.StandardInput.WriteLine("                    if (pname ~ /^(前記|上記|当該|該)/)")
            p.StandardInput.WriteLine("                        ante_id = find_ante(pname, cur_claim);")
            p.StandardInput.WriteLine("                    if (ante_id != """") {")
            ' Storing the found id under the current claim's key means later uses of the same term
            ' in this claim link directly, without another search.
            p.StandardInput.WriteLine("                        id_map[cur_claim pname] = ante_id")
            p.StandardInput.WriteLine("                        output = output ""<a href=\""#"" ante_id ""\""><span class=\""blue ante\"">"" target ""</span></a>""")
            p.StandardInput.WriteLine("                    } else {")
            p.StandardInput.WriteLine("                        id_cnt++;  id_map[cur_claim pname] = ""id"" id_cnt")
            p.StandardInput.WriteLine("                        daiN(pname, cur_claim);")
            p.StandardInput.WriteLine("                        output = output ""<a id=\"""" id_map[cur_claim pname] ""\""><span class=\""blue ante\"">"" target ""</span></a>""")
            p.StandardInput.WriteLine("                    }")
            p.StandardInput.WriteLine("                } else {")
            ' A term already registered in this claim links back to its registered id.
            p.StandardInput.WriteLine("                    output = output ""<a href=\""#"" id_map[cur_claim pname] ""\""><span class=\""blue ante\"">"" target ""</span></a>""")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("        } else {")
            p.StandardInput.WriteLine("            output = output line")
            p.StandardInput.WriteLine("            line = """"")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("    print output")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            ' END closes the report div and the document after the last input line.
            p.StandardInput.WriteLine("END { print ""</div></body></html>"" }")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("# =========================================================")
            p.StandardInput.WriteLine("# find_in_clm(nozp, body, clm)")
            p.StandardInput.WriteLine("#   単一請求項 clm の id_map を探索。")
            p.StandardInput.WriteLine("# =========================================================")
            ' Extra parameters after the gap are awk locals. Steps are tried in order and the
            ' first hit is returned: exact blue key, newest red entry, then for ordinal terms a
            ' scan of every key in the claim.
            p.StandardInput.WriteLine("function find_in_clm(nozp, body, clm,    w, _ec, nozp_strip, w_strip) {")
            p.StandardInput.WriteLine("    # 1. 完全一致 (青先行詞)")
            p.StandardInput.WriteLine("    if ((clm nozp) in id_map)  return id_map[clm nozp];")
            p.StandardInput.WriteLine("    ")
            p.StandardInput.WriteLine("    # 2. 完全一致 (赤先行詞)")
            p.StandardInput.WriteLine("    _ec = EMEM[clm nozp]")
            p.StandardInput.WriteLine("    if (_ec > 0 && ((""♪"" clm nozp _ec) in id_map)) return id_map[""♪"" clm nozp _ec];")
            p.StandardInput.WriteLine("    ")
            p.StandardInput.WriteLine("    # 3. 検索語に「第」が含まれる場合（例：第4用語、第4の用語）")
            p.StandardInput.WriteLine("    if (nozp ~ /^第/) {")
            p.StandardInput.WriteLine("        # 「の」を排除して完全一致を比較（第4の用語 ? 第4用語 の揺らぎ吸収）")
            ' Removing every の lets "第4の部品" and "第4部品" compare equal; e.g. key "♪2第4部品1" in claim
            ' 2 becomes "第4部品1", then "第4部品" once the trailing count is removed, and matches.
            p.StandardInput.WriteLine("        nozp_strip = nozp; gsub(/の/, """", nozp_strip);")
            p.StandardInput.WriteLine("        ")
            p.StandardInput.WriteLine("        for (w in id_map) {")
            ' Both blue keys starting with the claim number and red keys starting with ♪ and the
            ' claim number are checked; the text after the claim number is then cleaned before the
            ' comparison.
            p.StandardInput.WriteLine("            if (index(w, clm) == 1 || index(w, ""♪"" clm) == 1) {")
            p.StandardInput.WriteLine("                w_strip = substr(w, index(w, clm) + length(clm));")
            p.StandardInput.WriteLine("                # 赤先行詞キー特有の「♪」やエラー連番等を除去して純粋な文字列にする")
            p.StandardInput.WriteLine("                sub(/^♪[0-9]*\??/, """", w_strip);")
            p.StandardInput.WriteLine("                sub(/[0-9]+$/, """", w_strip);")
            p.StandardInput.WriteLine("                gsub(/の/, """", w_strip);")
            p.StandardInput.WriteLine("                ")
            p.StandardInput.WriteLine("                if (w_strip == nozp_strip) {")
            p.StandardInput.WriteLine("                    return id_map[w];")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    } ")
            p.StandardInput.WriteLine("    # 4. 検索語に「第」が含まれない場合（単なる「用語」が、過去の「第1用語」等の本体に一致するか）")
            p.StandardInput.WriteLine("    else {")
            p.StandardInput.WriteLine("        if (body != nozp) {")
            p.StandardInput.WriteLine("            if ((clm body) in id_map)  return id_map[clm body];")
            p.StandardInput.WriteLine("            _ec = EMEM[clm body]")
            p.StandardInput.WriteLine("            if (_ec > 0 && ((""♪"" clm body _ec) in id_map)) return id_map[""♪"" clm body _ec];")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("    return """";")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("# =========================================================")
            p.StandardInput.WriteLine("# find_ante(pname, start_clm)")
            p.StandardInput.WriteLine("#   従属チェーンを優先しつつ上流請求項を探索。")
            p.StandardInput.WriteLine("# =========================================================")
            ' Returns the first id found, or "" if none. It removes the reference prefix and then
            ' the leading ordinal, e.g. "前記第1の部品" gives nozp "第1の部品" and body "部品". start_clm
            ' itself is never searched, only other claims.
            p.StandardInput.WriteLine("function find_ante(pname, start_clm,    nozp, body, found,")
            p.StandardInput.WriteLine("                    queue, qhead, qtail, clm,")
            p.StandardInput.WriteLine("                    deps, darr, dn, di, nd, w) {")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    nozp = pname; sub(/^(前記|上記|当該|該)/, """", nozp);")
            p.StandardInput.WriteLine("    body = nozp; sub(/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+の?/, """", body);")
            p.StandardInput.WriteLine("")
            ' _fa_visited is global, not in the parameter list, so it is cleared at the start of
            ' each call; queue is a local array and is cleared too.
            p.StandardInput.WriteLine("    delete _fa_visited;")
            p.StandardInput.WriteLine("    delete queue;")
            p.StandardInput.WriteLine("    qhead = 1; qtail = 0;")
            p.StandardInput.WriteLine("")
            ' Seeds a breadth-first walk with the direct dependencies of start_clm; e.g. if claim
            ' 5 depends on 3 and claim 3 depends on 1, the claims are searched in the order 3, 1.
            p.StandardInput.WriteLine("    _fa_visited[start_clm] = 1;")
            p.StandardInput.WriteLine("    if (start_clm in dep_map && dep_map[start_clm] != """") {")
            p.StandardInput.WriteLine("        dn = split(dep_map[start_clm], darr, "","");")
            p.StandardInput.WriteLine("        for (di = 1; di <= dn; di++) {")
            p.StandardInput.WriteLine("            nd = darr[di] + 0;")
            p.StandardInput.WriteLine("            if (nd > 0 && !(nd in _fa_visited)) {")
            p.StandardInput.WriteLine("                qtail++; queue[qtail] = nd;")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            ' Each claim is searched once, and its own dependencies are added to the queue, so the
            ' walk follows the whole dependency chain up to independent claims.
            p.StandardInput.WriteLine("    while (qhead <= qtail) {")
            p.StandardInput.WriteLine("        clm = queue[qhead++];")
            p.StandardInput.WriteLine("        if (clm in _fa_visited) continue;")
            p.StandardInput.WriteLine("        _fa_visited[clm] = 1;")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("        found = find_in_clm(nozp, body, clm);")
            p.StandardInput.WriteLine("        if (found != """") return found;")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("        if (clm in dep_map && dep_map[clm] != """") {")
            p.StandardInput.WriteLine("            dn = split(dep_map[clm], darr, "","");")
            p.StandardInput.WriteLine("            for (di = 1; di <= dn; di++) {")
            p.StandardInput.WriteLine("                nd = darr[di] + 0;")
            p.StandardInput.WriteLine("                if (nd > 0 && !(nd in _fa_visited)) {")
            p.StandardInput.WriteLine("                    qtail++; queue[qtail] = nd;")
            p.StandardInput.WriteLine("                }")
            p.StandardInput.WriteLine("            }")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            ' After the chain, all lower-numbered claims not yet visited are tried in descending
            ' order; in the example above that adds 4, then 2.
            p.StandardInput.WriteLine("    for (nd = start_clm - 1; nd >= 1; nd--) {")
            p.StandardInput.WriteLine("        if (nd in _fa_visited) continue;")
            p.StandardInput.WriteLine("        found = find_in_clm(nozp, body, nd);")
            p.StandardInput.WriteLine("        if (found != """") return found;")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("    return """";")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("# =========================================================")
            p.StandardInput.WriteLine("# 全角数字→半角")
            p.StandardInput.WriteLine("# =========================================================")
            ' Replaces each full-width digit with its ASCII digit and returns the numeric value,
            ' e.g. "１２" gives 12; awk's conversion uses only a leading numeric part, and text with
            ' none gives 0.
            p.StandardInput.WriteLine("function zen2n(s,    r) {")
            p.StandardInput.WriteLine("    r = s")
            p.StandardInput.WriteLine("    gsub(/０/,""0"",r); gsub(/１/,""1"",r); gsub(/２/,""2"",r); gsub(/３/,""3"",r)")
            p.StandardInput.WriteLine("    gsub(/４/,""4"",r); gsub(/５/,""5"",r); gsub(/６/,""6"",r); gsub(/７/,""7"",r)")
            p.StandardInput.WriteLine("    gsub(/８/,""8"",r); gsub(/９/,""9"",r)")
            p.StandardInput.WriteLine("    return r + 0")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("# =========================================================")
            p.StandardInput.WriteLine("# daiN(word, ccm)")
            p.StandardInput.WriteLine("# =========================================================")
            p.StandardInput.WriteLine("#function daiN(word,ccm,    body,dain,tmp_word){")
            p.StandardInput.WriteLine("#    tmp_word = word;")
            p.StandardInput.WriteLine("#    if(match(tmp_word,/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/)==0) return;")
            p.StandardInput.WriteLine("#")
            p.StandardInput.WriteLine("#    if(gsub(/第/,""第"",tmp_word)==1){")
            p.StandardInput.WriteLine("#        sub(/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+の?/,"""",word);")
            p.StandardInput.WriteLine("#        if(!((ccm word) in id_map))")
            p.StandardInput.WriteLine("#            id_map[ccm word]=""id"" id_cnt;")
            p.StandardInput.WriteLine("#        return;")
            p.StandardInput.WriteLine("#    }")
            p.StandardInput.WriteLine("#")
            p.StandardInput.WriteLine("#    match(word,/第[^第]+$/);")
            p.StandardInput.WriteLine("#    body=substr(word,RSTART,RLENGTH);")
            p.StandardInput.WriteLine("#    sub(/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/,"""",body);")
            p.StandardInput.WriteLine("#")
            p.StandardInput.WriteLine("#    while(match(word,/第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/)){")
            p.StandardInput.WriteLine("#        dain = substr(word,RSTART,RLENGTH);")
            p.StandardInput.WriteLine("#        sub(dain,"""",word);")
            p.StandardInput.WriteLine("#        if(!((ccm dain body) in id_map))")
            p.StandardInput.WriteLine("#            id_map[ccm dain body]=""id"" id_cnt;")
            p.StandardInput.WriteLine("#    }")
            p.StandardInput.WriteLine("#")
            p.StandardInput.WriteLine("#    sub(/^の/,"""",body);")
            p.StandardInput.WriteLine("#    if(!((ccm body) in id_map))")
            p.StandardInput.WriteLine("#        id_map[ccm body]=""id"" id_cnt;")
            p.StandardInput.WriteLine("#}")
            p.StandardInput.WriteLine("")
            ' There are four cases: a leading modifier or 各 with no 第, no modifier and no 第 (no
            ' alias, immediate return), exactly one 第, and several 第. Every alias maps to "id"
            ' id_cnt.
            p.StandardInput.WriteLine("function daiN(word,ccm,    body,dain){")
            p.StandardInput.WriteLine("    # 「第１の部品」「第一及び第２の部品」などの表記ゆれを")
            p.StandardInput.WriteLine("    # すべて同一 id_cnt のエイリアスとして登録する。")
            p.StandardInput.WriteLine("    # ★ id_cnt は呼び出し元がすでにインクリメント済みなので")
            p.StandardInput.WriteLine("    #    この関数内では絶対に変更しない。")
            p.StandardInput.WriteLine("    #    前記複数の云々もチェック可能に。")
            p.StandardInput.WriteLine("")
            ' A leading modifier such as "特定の" or "各", also after a reference prefix, is removed, and
            ' the remaining term is registered as an alias.
            p.StandardInput.WriteLine("	if(!match(word,/^第/) && match(word,/^前記の|^上記の|^(前記|上記|当該|該)?(特有|特定|不特定|不確定|未確定|任意|所定|既定|仮定|不定|所与|一定|未定|暫定|単数|複数|単一|各々|一対|複数対|一方|他方|一連)の|^各/)){")
            p.StandardInput.WriteLine("        # 「特定の〇〇」→ 「〇〇」単体をエイリアス登録")
            ' Removes a run of kanji followed by の, or a leading 各, so "各部品" is registered as "部品"
            ' in claim ccm if that key is still free.
            p.StandardInput.WriteLine("        sub(/^[亜-熙々]+の|^各/,"""",word);")
            p.StandardInput.WriteLine("        if(!(ccm word in id_map))")
            p.StandardInput.WriteLine("            id_map[ccm word]=""id"" id_cnt;")
            p.StandardInput.WriteLine("#print ""+html+tokutei"",ccm,word;")
            p.StandardInput.WriteLine("		variation_reg(ccm,word,id_cnt);")
            p.StandardInput.WriteLine("        return;")
            ' A term with no leading 第 ordinal and no modifier gets no alias keys.
            p.StandardInput.WriteLine("    }else if(match(word,/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/)==0){")
            p.StandardInput.WriteLine("	     return;")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            ' gsub with an identical replacement only counts the 第 characters and leaves word
            ' unchanged; exactly one means a single ordinal, e.g. "第１の部品" gives the alias "部品".
            p.StandardInput.WriteLine("    if(gsub(/第/,""第"",word)==1){")
            p.StandardInput.WriteLine("        # 「第Nの〇〇」→ 「〇〇」単体をエイリアス登録")
            p.StandardInput.WriteLine("        sub(/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+の?/,"""",word);")
            p.StandardInput.WriteLine("        if(!(ccm word in id_map))")
            p.StandardInput.WriteLine("            id_map[ccm word]=""id"" id_cnt;")
            p.StandardInput.WriteLine("#print ""+html+one"",ccm,word;")
            p.StandardInput.WriteLine("		variation_reg(ccm,word,id_cnt);")
            p.StandardInput.WriteLine("        return;")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # 「第一及び第２の部品」など複数序数の場合")
            ' body is the text after the last 第 with its ordinal removed, keeping any leading の;
            ' e.g. "第一及び第２の部品" gives body "の部品".
            p.StandardInput.WriteLine("    match(word,/第[^第]+$/);")
            p.StandardInput.WriteLine("    body=substr(word,RSTART,RLENGTH);")
            p.StandardInput.WriteLine("    sub(/^第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/,"""",body);")
            p.StandardInput.WriteLine("")
            ' Each ordinal in turn is joined to body and then removed from word, so the example
            ' registers "第一の部品" and "第２の部品". An alias is added only if the key is new; an existing
            ' registration is kept.
            p.StandardInput.WriteLine("    while(match(word,/第[0-9０-９一二三四五六七八九十○a-zA-Zａ-ｚＡ-Ｚ]+/)){")
            p.StandardInput.WriteLine("        dain = substr(word,RSTART,RLENGTH);")
            p.StandardInput.WriteLine("        sub(dain,"""",word);")
            p.StandardInput.WriteLine("        if(!(ccm dain body in id_map)){")
            p.StandardInput.WriteLine("            id_map[ccm dain body]=""id"" id_cnt;")
            p.StandardInput.WriteLine("		variation_reg(ccm,dain body,id_cnt);")
            p.StandardInput.WriteLine("        }")
            p.StandardInput.WriteLine("#print ""+html+"",dain,body,word;")
            p.StandardInput.WriteLine("    }")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("    # 「の」を除いた body 単体もエイリアス登録（★ ++id_cnt → id_cnt に修正）")
            ' The bare body is also registered, e.g. "部品"; unlike the ordinal aliases,
            ' variation_reg is called here even if the key already existed.
            p.StandardInput.WriteLine("    sub(/^の/,"""",body);")
            p.StandardInput.WriteLine("    if(!(ccm body in id_map))")
            p.StandardInput.WriteLine("        id_map[ccm body]=""id"" id_cnt;")
            p.StandardInput.WriteLine("		variation_reg(ccm,body,id_cnt);")
            p.StandardInput.WriteLine("#print ""+html+body"",dain,body,word,id_cnt;")
            p.StandardInput.WriteLine("}")
            p.StandardInput.WriteLine("")
            ' Splitting TAIL with an empty separator gives one array element per character. The
            ' term with 各 in front, and the term plus each character (with and without 各), are all
            ' set to the same id and replace any id stored before.
            p.StandardInput.WriteLine("function variation_reg(ccm,word,id,	n,i,va){")
            p.StandardInput.WriteLine("	n=split(TAIL,va,"""")")
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("	id_map[ccm ""各"" word] = ""id"" id;")
            p.StandardInput.WriteLine(" ")
            p.StandardInput.WriteLine(" 	for(i=1;i<=n;i++){")
            p.StandardInput.WriteLine("		id_map[ccm word va[i]] = ""id"" id;")
            p.StandardInput.WriteLine("		id_map[ccm ""各"" word va[i]] = ""id"" id;")
            p.StandardInput.WriteLine(" 	}")
            p.StandardInput.WriteLine(" ")
            p.StandardInput.WriteLine("}")
            ' Closing mawk's input marks the end of the program text, so mawk only starts reading
            ' the data file after this; WaitForExit keeps the temporary file in place until mawk
            ' is done.
            p.StandardInput.Close()
            p.WaitForExit()


        Catch ex As Exception
            ' The exception text goes to standard output, but the two requirement lines go to
            ' standard error.
            Console.WriteLine(ex.Message)
            Console.Error.WriteLine(exeName & "の実行には　" & mawk & "　が必要です。")
            Console.Error.WriteLine(mawk & expectedVersion & " expected for this EXE.")
        End Try

        ' The temporary file is deleted only when input was redirected, and this runs after the
        ' Try block even if starting mawk failed.
        If Console.IsInputRedirected Then
            My.Computer.FileSystem.DeleteFile(tempInputFile)
        End If

    End Sub

End Class
