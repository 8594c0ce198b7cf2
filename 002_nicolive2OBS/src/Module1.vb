' Reads setting.txt, logs in to niconico live with either a user_session cookie or mail and
' password, finds the community's current broadcast, and pulls its RTMP URL and stream key into
' _rtmpurl and _streamkey. It then writes those values into the chosen OBS profile's service.json
' and basic.ini and restarts OBS with start flags. Main runs every stage in order; the Nico_
' helpers fill the two fields, and the OBS_ helpers receive them as arguments. Check_trigger is
' shared state: helpers set it False on failure, and Main tests it after each stage so it stops
' before OBS is touched.
Imports System.IO
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json 'jsonを扱う場合の参照：NuGet コンソールからのインストールコマンド Install-Package Newtonsoft.Json 

Module Module1
    ''' <summary>
    ''' Login cookies from NicoVideoAPI.Login; only the mail-and-password path fills it, and only
    ''' Nico_getlv and Nico_getstreamkey read it.
    ''' </summary>
    Private _cookie As CookieContainer
    ''' <summary>
    ''' _rtmpurl and _streamkey start as Nothing and are overwritten by each regex match in the
    ''' stream-key helpers, so the last match in a response wins.
    ''' </summary>
    Private _rtmpurl As String
    Private _streamkey As String
    ''' <summary>
    ''' Goes False on a rejected login, a failed stream-key fetch on the user_session path, or a
    ''' missing profile file.
    ''' </summary>
    Private Check_trigger As Boolean = True

    Public Sub Main()
        Console.WriteLine("Hello CUI world!")
        Dim settingfilepath As String = "./setting.txt"
        ' setting.txt must have at least 16 lines; indexes 1 to 4, 7 to 9 and 12 to 15 are used,
        ' and a missing used line is Nothing, so its Replace call throws.
        Dim setting_line(17) As String

        Dim sr As New IO.StreamReader(settingfilepath, System.Text.Encoding.UTF8)
        For i As Integer = 0 To 15
            setting_line(i) = sr.ReadLine
        Next
        sr.Close()

        'ログイン情報II(メールアドレスとパスワード)
        Dim Mailadress As String

        ' Each used line holds a bracketed tag plus its value, and removing the tag leaves the
        ' value, e.g. "[COMMUNITY_ID]co123" becomes "co123".
        Mailadress = setting_line(1).Replace("[ADDRESS]", "")
        Dim Password As String
        Password = setting_line(2).Replace("[PASSWORD]", "")
        Dim user_session As String
        user_session = setting_line(3).Replace("[USER_SESSION]", "")
        Dim Com_ID As String
        Com_ID = setting_line(4).Replace("[COMMUNITY_ID]", "")
        'ログイン情報I(配信ツールI(OBS))
        Dim Pass_OBS As String
        Pass_OBS = setting_line(7).Replace("[OBS_PASS]", "")
        'ログイン情報II(配信ツールII(OBSのプロファイル))
        Dim Pass_profile As String 'profile.jsonが格納されているファイル名まで
        Pass_profile = setting_line(8).Replace("[OBS_PROFILE_PASS]", "")
        Dim profilename As String 'profile.json指定されているファイル名
        profilename = setting_line(9).Replace("[OBS_SELECTED_PROFILE]", "")

        Dim streaming_y_or_n As String
        Dim recording_y_or_n As String
        streaming_y_or_n = setting_line(12).Replace("[STREAMING]", "")
        recording_y_or_n = setting_line(13).Replace("[RECORDING]", "")
        Dim Streaming_json As String
        Dim Recording_ini As String
        Streaming_json = setting_line(14).Replace("[REPLACE_STREAMING]", "")
        Recording_ini = setting_line(15).Replace("[REPLACE_RECORDING]", "")


        Dim obs_argument As String

        ' The comparisons are exact and case-sensitive: only "yes" and "no" count, and any other
        ' value leaves obs_argument Nothing.
        If streaming_y_or_n = "no" And recording_y_or_n = "no" Then '配信も録画もしない
            ' The profile name is quoted so a name with spaces reaches OBS as one argument, e.g.
            ' My Stream with both flags gives --startstreaming --startrecording --profile "My
            ' Stream".
            obs_argument = "--profile """ & profilename & """"
        ElseIf streaming_y_or_n = "yes" And recording_y_or_n = "no" Then '配信のみ
            obs_argument = "--startstreaming --profile """ & profilename & """"
        ElseIf streaming_y_or_n = "no" And recording_y_or_n = "yes" Then '録画のみ
            obs_argument = "--startrecording --profile """ & profilename & """"
        ElseIf streaming_y_or_n = "yes" And recording_y_or_n = "yes" Then '配信と録画
            obs_argument = "--startstreaming --startrecording --profile """ & profilename & """"
        End If

        Console.WriteLine("obs_argument:" & obs_argument)
        Console.WriteLine()


        'lvを取得、Rtmpurl、streamkeyを取得
        If user_session <> "" Then 'user_sessionが記入されているならば
            Dim wc As New System.Net.WebClient()
            wc.Headers.Add("Cookie", "user_session=" & user_session)

            'Webリソースを取得する。UTF-8の文字が受け取れる。
            Dim values As Byte() =
                wc.DownloadData("https://watch.live.nicovideo.jp/api/getplayerstatus?v=co1")
            If Encoding.UTF8.GetString(values).IndexOf("<code>notlogin</code>") < 0 Then 'ログインに成功したなら
                Console.WriteLine("クッキー取得成功")
                ' This call sits outside any Try; stream-key errors on this path are caught inside
                ' Nico_getstreamkey_usersession, which sets Check_trigger instead of clearing
                ' _rtmpurl.
                Call Nico_getlv_usersession(Com_ID, user_session)
            Else 'user_sessionによるログインに失敗したなら
                Console.WriteLine("クッキー取得失敗")
                ' MsgBox blocks until the user closes it, then the mail-and-password login is
                ' tried.
                MsgBox("ユーザーセッションを使用したログインに失敗しました。" & vbCrLf & "メールアドレスとパスワードを使用したログインを施行します。")
                ' The Catch takes login, network and stream-key errors and clears _rtmpurl, so Main
                ' stops before the profile files.
                Try 'ログインに失敗した場合のエラーを想定
                    _cookie = NicoVideoAPI.NicoVideoAPI.Login(Mailadress, Password)
                    Dim text As String = NicoVideoAPI.NicoVideoAPI.Read(_cookie, "https://watch.live.nicovideo.jp/api/getplayerstatus?v=co1")
                    If text.IndexOf("<code>notlogin</code>") >= 0 Then 'ログインに失敗した場合
                        Console.WriteLine("クッキー取得失敗")
                        MsgBox("ニコニコにログインできませんでした。" & vbCrLf & "メールアドレス、パスワードが間違っていないか確認してください。")
                        ' Exit Sub leaves Main itself, so neither profile file nor OBS is touched.
                        Check_trigger = False
                        Exit Sub
                    Else
                        Console.WriteLine("クッキー取得成功")
                        Call Nico_getlv(Com_ID)
                    End If
                Catch
                    _rtmpurl = Nothing
                End Try
            End If
        ElseIf user_session = "" Then 'user_sessionの記載がない場合
            Try 'メールアドレス・パスワードによるログインが失敗する場合を想定
                _cookie = NicoVideoAPI.NicoVideoAPI.Login(Mailadress, Password)
                Dim text As String = NicoVideoAPI.NicoVideoAPI.Read(_cookie, "https://watch.live.nicovideo.jp/api/getplayerstatus?v=co1")
                If text.IndexOf("<code>notlogin</code>") >= 0 Then 'ログインに失敗した場合
                    Console.WriteLine("クッキー取得失敗")
                    MsgBox("ニコニコにログインできませんでした。" & vbCrLf & "メールアドレス、パスワードが間違っていないか確認してください。")
                    Check_trigger = False
                    Exit Sub
                Else
                    Console.WriteLine("クッキー取得成功")
                    Call Nico_getlv(Com_ID)
                End If
            Catch
                _rtmpurl = Nothing
            End Try
        End If

        'rtmpurl、streamkeyが取得されていることを確認
        Console.WriteLine("rtmpurl:{0}、streamkey:{1}", _rtmpurl, _streamkey)
        Console.WriteLine()

        ' Only Nico_getstreamkey_usersession's Catch can have set the flag by now, because the
        ' login failures leave Main directly.
        If Check_trigger = False Then
            MsgBox("放送を検知できませんでした。")
            Exit Sub
        End If

        ' Comparing a String with "" is True for Nothing too, so this catches a value cleared by a
        ' Catch, a community ID without "co", and a response with no <id> or <url> match.
        If _rtmpurl = "" Then
            MsgBox("rtmpurl、streamkeyを取得できませんでした。")
        Else
            '配信の設定ファイルを調整
            If Streaming_json = "yes" Then
                Console.WriteLine("service.jsonを書き換える")
                Console.WriteLine()
                Call OBS_Json_replace_streaming(Pass_profile, profilename, _rtmpurl, _streamkey)
            End If

            '録画の設定ファイル調整
            'basic.iniを書き換える（FFURL=rtmp://(rtmpurl)/(streamkey)に書き換え、ファイルを閉じる）
            If Recording_ini = "yes" Then
                Console.WriteLine("basic.iniを書き換える")
                Console.WriteLine()
                Call OBS_Ini_replace_recording(Pass_profile, profilename, _rtmpurl, _streamkey)
            End If

            ' Both profile helpers run before this test, so basic.ini is still rewritten when only
            ' service.json is missing, yet OBS is not restarted.
            If Check_trigger = False Then
                MsgBox("指定されたプロファイルが存在しないようです。")
                Exit Sub
            End If

            'OBS再起動
            Console.WriteLine("OBSの再起動を始める")
            Console.WriteLine()
            ' Pass_OBS selects which OBS build is restarted, and obs_argument decides whether the
            ' new instance starts streaming, recording, both or neither.
            Call OBS_restart(Pass_OBS, obs_argument)
        End If

    End Sub

    ''' <summary>
    ''' Runs only when the ID contains "co" anywhere; otherwise neither field is set. It needs
    ''' _cookie from Login, and each &lt;id&gt; in the player-status response triggers a stream-key
    ''' fetch.
    ''' </summary>
    Private Sub Nico_getlv(coid As String)
        If coid.IndexOf("co") >= 0 Then
            Console.WriteLine("lv番号取得を試みます : " + coid)
            Dim html As String = NicoVideoAPI.NicoVideoAPI.Read(_cookie, "https://watch.live.nicovideo.jp/api/getplayerstatus?v=" + coid) 'co1が必要
            Console.WriteLine(html)
            Console.WriteLine("")

            ' The pattern reads <id, any extra > characters, then text up to the next <, so
            ' "<id>lv123</id>" captures "lv123"; IgnoreCase also accepts <ID>.
            Dim sPattern As String = "<id>*>(?<text>[^<]*)</id>"
            Dim sTarget As String = html
            Dim rReg As New System.Text.RegularExpressions.Regex( _
                       sPattern, _
                       System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim rMatches As System.Text.RegularExpressions.MatchCollection = rReg.Matches(sTarget)
            Dim rMatch As System.Text.RegularExpressions.Match
            ' Each match calls Nico_getstreamkey, which overwrites both fields, so with several
            ' <id> elements the last one's values remain.
            For Each rMatch In rMatches
                Console.WriteLine("放送lv：" + rMatch.Groups("text").Value.Trim())
                Call Nico_getstreamkey(rMatch.Groups("text").Value.Trim())
            Next

        End If
    End Sub

    ''' <summary>
    ''' Same as Nico_getlv, but the user_session cookie goes in a header through WebClient and the
    ''' bytes are decoded as UTF-8 before matching.
    ''' </summary>
    Private Sub Nico_getlv_usersession(coid As String, usersession As String)
        If coid.IndexOf("co") >= 0 Then
            Dim wc As New System.Net.WebClient()
            Console.WriteLine("lv番号取得を試みます : " + coid)

            wc.Headers.Add("Cookie", "user_session=" & usersession) 'user_sessionというクッキーを設定
            Dim values As Byte() =
                wc.DownloadData("https://watch.live.nicovideo.jp/api/getplayerstatus?v=" + coid)

            Dim sPattern As String = "<id>*>(?<text>[^<]*)</id>"
            Dim sTarget As String = Encoding.UTF8.GetString(values)
            Dim rReg As New System.Text.RegularExpressions.Regex( _
                       sPattern, _
                       System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim rMatches As System.Text.RegularExpressions.MatchCollection = rReg.Matches(sTarget)
            Dim rMatch As System.Text.RegularExpressions.Match
            For Each rMatch In rMatches
                Console.WriteLine("放送lv：" + rMatch.Groups("text").Value.Trim())
                Call Nico_getstreamkey_usersession(rMatch.Groups("text").Value.Trim(), usersession)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills _rtmpurl and _streamkey from the publish-status response for broadcast lvxx using
    ''' _cookie; it has no Try, so its exceptions reach Main's Catch.
    ''' </summary>
    Private Sub Nico_getstreamkey(lvxx As String)
        Console.WriteLine("aaa")
        Console.WriteLine("")
        Dim html1 As String = NicoVideoAPI.NicoVideoAPI.Read(_cookie, "https://live.nicovideo.jp/api/getpublishstatus?v=" + lvxx)

        Dim sPattern As String = "<url>*>(?<rtmpurl>[^<]*)</url>"
        Dim sTarget As String = html1
        Console.WriteLine(sTarget)
        Dim rReg As New System.Text.RegularExpressions.Regex( _
                   sPattern, _
                   System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim rMatches As System.Text.RegularExpressions.MatchCollection = rReg.Matches(sTarget)
        Dim rMatch As System.Text.RegularExpressions.Match
        For Each rMatch In rMatches
            Console.WriteLine("rtmpurl：" + rMatch.Groups("rtmpurl").Value.Trim())
            _rtmpurl = rMatch.Groups("rtmpurl").Value.Trim()
        Next

        ' Because [^<]* excludes '<', only a <stream> whose content is plain text matches; a
        ' <stream> wrapping child elements is skipped.
        Dim sPattern2 As String = "<stream>*>(?<streamkey>[^<]*)</stream>"
        ' Remove throws when the text, after line breaks are stripped, is shorter than 700
        ' characters; in this method the exception reaches Main's Catch, which clears _rtmpurl.
        Dim sTarget2 As String = html1.Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "").Remove(0, 700)
        Console.WriteLine(sTarget2)
        Dim rReg2 As New System.Text.RegularExpressions.Regex( _
                   sPattern2, _
                   System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim rMatches2 As System.Text.RegularExpressions.MatchCollection = rReg2.Matches(sTarget2)
        Dim rMatch2 As System.Text.RegularExpressions.Match
        For Each rMatch2 In rMatches2
            Console.WriteLine("streamkey：" + rMatch2.Groups("streamkey").Value.Trim())
            _streamkey = rMatch2.Groups("streamkey").Value.Trim()
        Next
    End Sub

    ''' <summary>
    ''' Like Nico_getstreamkey but authenticated by the user_session header; every exception,
    ''' including Remove's on a short response, is caught here, shown and passed to Main through
    ''' Check_trigger.
    ''' </summary>
    Private Sub Nico_getstreamkey_usersession(lvxx As String, usersession As String)
        Try
            Dim wc As New System.Net.WebClient()
            Console.WriteLine("")
            wc.Headers.Add("Cookie", "user_session=" & usersession) 'user_sessionというクッキーを設定
            Dim values As Byte() =
                wc.DownloadData("https://live.nicovideo.jp/api/getpublishstatus?v=" + lvxx)

            Dim stream_response As String = Encoding.UTF8.GetString(values)
            Dim sPattern As String = "<url>*>(?<rtmpurl>[^<]*)</url>"
            Dim sTarget As String = stream_response
            Console.WriteLine(sTarget)
            Dim rReg As New System.Text.RegularExpressions.Regex( _
                       sPattern, _
                       System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim rMatches As System.Text.RegularExpressions.MatchCollection = rReg.Matches(sTarget)
            Dim rMatch As System.Text.RegularExpressions.Match
            For Each rMatch In rMatches
                Console.WriteLine("rtmpurl：" + rMatch.Groups("rtmpurl").Value.Trim())
                _rtmpurl = rMatch.Groups("rtmpurl").Value.Trim()
            Next

            Dim sPattern2 As String = "<stream>*>(?<streamkey>[^<]*)</stream>"
            ' If this throws, _rtmpurl may already hold a URL from the loop above, but Main still
            ' stops because Check_trigger is False.
            Dim sTarget2 As String = stream_response.Replace(vbCr, "").Replace(vbLf, "").Replace(vbCrLf, "").Remove(0, 700)
            Console.WriteLine(sTarget2)
            Dim rReg2 As New System.Text.RegularExpressions.Regex( _
                       sPattern2, _
                       System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim rMatches2 As System.Text.RegularExpressions.MatchCollection = rReg2.Matches(sTarget2)
            Dim rMatch2 As System.Text.RegularExpressions.Match
            For Each rMatch2 In rMatches2
                Console.WriteLine("streamkey：" + rMatch2.Groups("streamkey").Value.Trim())
                _streamkey = rMatch2.Groups("streamkey").Value.Trim()
            Next
        Catch ex As Exception
            MsgBox("放送を検知できませんでした。")
            Check_trigger = False
        End Try

    End Sub

    ''' <summary>
    ''' The untyped parameters are Object, so the JSON access is late-bound. service.json must hold
    ''' a settings object, whose key and server values are replaced before the file is rewritten in
    ''' place.
    ''' </summary>
    Private Sub OBS_Json_replace_streaming(pass_profile, profilename, rtmpurl, streamkey)
        '配信「放送を始める時」への処置
        Dim strJsonText As String = ""
        Dim jsonFilePath As String = pass_profile & "\" & profilename & "\service.json"
        If File.Exists(jsonFilePath) = False Then
            Console.WriteLine("指定されたプロファイルが存在しません。")
            Check_trigger = False
            Exit Sub
        End If
        Console.WriteLine("jsonFilePath:" & jsonFilePath)
        Console.WriteLine()
        '1.ファイルから読込む場合
        Using sr As IO.StreamReader = New System.IO.StreamReader(
                    jsonFilePath,
                    Encoding.UTF8)

            strJsonText = sr.ReadToEnd()
        End Using

        'JSON文字列をオブジェクトに変換する
        Dim jsonData = JsonConvert.DeserializeObject(strJsonText)

        Console.WriteLine("key={0}", jsonData("settings")("key"))
        Console.WriteLine("server={0}", jsonData("settings")("server"))
        Console.WriteLine()

        '変換する
        jsonData("settings")("key") = streamkey
        jsonData("settings")("server") = rtmpurl
        ' ToString gives indented JSON, and parsing that same text again yields an object
        ' equivalent to the edited jsonData, whose text is what gets written.
        Dim replaceText As String = jsonData.ToString
        Dim replacejsonData
        replacejsonData = JsonConvert.DeserializeObject(replaceText)

        'オブジェクトをJSONに変換する
        Dim writeJson = replacejsonData.Parse(replaceText)

        'ファイルに書き込む
        System.IO.File.WriteAllText(jsonFilePath, writeJson.ToString)
    End Sub

    Private Sub OBS_Ini_replace_recording(pass_profile, profilename, rtmpurl, streamkey)
        '録画の処置（basic.iniのパス作る→ファイル読み込み→該当行が記述されている場所探索→該当行が存在する場合は上書き）
        Dim Recording_filename As String = pass_profile & "\" & profilename & "\basic.ini"
        ' The array grows with each line read, so a basic.ini of any length fits.
        Dim Recording_line(100) As String
        Dim count As Integer = 0
        If File.Exists(Recording_filename) = False Then
            Console.WriteLine("指定されたプロファイルが存在しません。")
            Check_trigger = False
            Exit Sub
        End If

        Dim sr As New IO.StreamReader(Recording_filename, System.Text.Encoding.UTF8)
        Do While sr.Peek() <> -1 'iniファイルの1行めは変数：Recording_line(0)に格納される
            ' The first pass shrinks the 101-slot array to one slot, and each later pass adds one
            ' while keeping earlier lines.
            ReDim Preserve Recording_line(count)
            Recording_line(count) = sr.ReadLine
            count = count + 1
        Loop
        sr.Close()
        For i As Integer = 0 To count - 1
            If Recording_line(i).IndexOf("FFURL") >= 0 Then
                Console.WriteLine("Found.")
                Recording_line(i) = "FFURL=" & rtmpurl & "/" & streamkey
                Exit For
            End If
        Next

        ' False overwrites the file; a StreamWriter with Encoding.UTF8 writes a byte order mark,
        ' and WriteLine ends every line, the last included, with Environment.NewLine.
        Dim sW As New IO.StreamWriter(Recording_filename, False, Encoding.UTF8)
        For i As Integer = 0 To count - 1
            sW.WriteLine(Recording_line(i))
        Next
        sW.Close()

    End Sub

    ''' <summary>
    ''' pass only selects the branch by containing obs32.exe or obs64.exe, with 32-bit winning if
    ''' both appear; the program started is a fixed path, and a pass with neither name does nothing.
    ''' </summary>
    Private Sub OBS_restart(pass As String, arg As String)
        If pass.IndexOf("obs32.exe") >= 0 Then
            ' Each running instance gets a close request and up to 10 seconds to exit; one still
            ' running is only logged, and a new instance starts regardless.
            Dim ps() As System.Diagnostics.Process =
                System.Diagnostics.Process.GetProcessesByName("obs32")
            '閉じるプロセスがない場合でも、エラーにはならない
            For Each p As System.Diagnostics.Process In ps
                'ウィンドウへ閉じるメッセージを送信する
                p.CloseMainWindow()
                '閉じるのを10秒待つ
                p.WaitForExit(10000)
                If p.HasExited = True Then
                    Console.WriteLine("OBS32終了した")
                Else
                    Console.WriteLine("OBS32終了せず")
                End If
            Next p
            Dim sinfo As New System.Diagnostics.ProcessStartInfo()
            sinfo.FileName = "C:\Program Files\obs-studio\bin\32bit\obs32.exe"
            sinfo.WorkingDirectory = "C:\Program Files\obs-studio\bin\32bit\"
            sinfo.Arguments = arg
            System.Diagnostics.Process.Start(sinfo)
        ElseIf pass.IndexOf("obs64.exe") >= 0 Then
            ' Same steps as the 32-bit branch, using the obs64 process name and folder.
            Dim ps() As System.Diagnostics.Process =
                System.Diagnostics.Process.GetProcessesByName("obs64")
            '閉じるプロセスがない場合でも、エラーにはならない
            For Each p As System.Diagnostics.Process In ps
                'ウィンドウへ閉じるメッセージを送信する
                p.CloseMainWindow()
                '閉じるのを10秒待つ
                p.WaitForExit(10000)
                If p.HasExited = True Then
                    Console.WriteLine("OBS64終了した")
                Else
                    Console.WriteLine("OBS64終了せず")
                End If
            Next p
            Dim sinfo As New System.Diagnostics.ProcessStartInfo()
            sinfo.FileName = "C:\Program Files\obs-studio\bin\64bit\obs64.exe"
            sinfo.WorkingDirectory = "C:\Program Files\obs-studio\bin\64bit\"
            sinfo.Arguments = arg
            System.Diagnostics.Process.Start(sinfo)
        End If
    End Sub

End Module
