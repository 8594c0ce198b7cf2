''' <summary>
''' nicolive2OBS.exe run as a user runs it: under Mono with MONO_IOMAP=all, from a folder of its own
''' holding setting.txt and the OBS profile Main, against the niconico and OBS Studio stand-ins
''' (stubs/). Its message boxes are answered through the X display (xdotool) and counted.
''' </summary>
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' Each value appears verbatim in the expected file contents and program output, so changing
    ''' one here changes what the assertions require.
    ''' </summary>
    Const Session As String = "user_session_1001_8f3a2c"
    Const Mail As String = "streamer@example.com"
    Const Password As String = "correct-horse"
    Const RtmpUrl As String = "rtmp://publish.example.net/live/co1001"
    Const StreamKey As String = "lv3141592?key=7d1e0c55a9"
    Const Obs64 As String = "C:\Program Files\obs-studio\bin\64bit\obs64.exe"
    Const ServiceJson As String = "{""settings"":{""key"":""old-key"",""server"":""rtmp://old.example/live""},""type"":""rtmp_custom""}"
    ''' <summary>
    ''' Uses bare LF line ends because Profile normalizes CRLF to LF before any comparison with this
    ''' text.
    ''' </summary>
    Const BasicIni As String = "[General]" & vbLf & "Name=Main" & vbLf & "[AdvOut]" & vbLf & "FFURL=rtmp://old.example/live/old-key" & vbLf & "FFFormat=flv" & vbLf

    ''' <summary>
    ''' A fresh folder per test-class instance keeps setting.txt and the profile files of one test
    ''' from leaking into another; Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "nicolive2OBS-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly profiles As String = Path.Combine(folder, "profiles")
    ''' <summary>
    ''' Set by Run to the number of distinct OK windows it clicked. Each Run overwrites it, so after
    ''' two runs it holds only the second run's count.
    ''' </summary>
    Private messages As Integer

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(profiles, "Main"))
        File.WriteAllText(Path.Combine(profiles, "Main", "service.json"), ServiceJson)
        File.WriteAllText(Path.Combine(profiles, "Main", "basic.ini"), BasicIni)
        ' Climbs five levels from the test binary folder to reach the stubs folder.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        ' WaitForExit makes the install script finish before any test calls Run.
        Process.Start("bash", """" & Path.Combine(stubs, "obs-studio", "install.sh") & """ " & folder).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Every optional argument defaults to a session login that streams and replaces the streaming
    ''' settings, so each test names only what it changes.
    ''' </summary>
    Private Function Run(Optional usersession As String = Session, Optional address As String = "", Optional pass As String = "",
                         Optional community As String = "co1001", Optional obs As String = Obs64, Optional profile As String = "Main",
                         Optional streaming As String = "yes", Optional recording As String = "no",
                         Optional replaceStreaming As String = "yes", Optional replaceRecording As String = "no") As String
        ' Rewritten on every call, so a second Run in one test sees only its own settings. Tags
        ' are followed directly by their values, and an empty value leaves the bare tag.
        File.WriteAllText(Path.Combine(folder, "setting.txt"), String.Join(vbCrLf,
            "-----[NicoNico]---------------", "[ADDRESS]" & address, "[PASSWORD]" & pass, "[USER_SESSION]" & usersession,
            "[COMMUNITY_ID]" & community, "", "-----[OBS Studio]-------------", "[OBS_PASS]" & obs, "[OBS_PROFILE_PASS]" & profiles,
            "[OBS_SELECTED_PROFILE]" & profile, "", "-----[Streaming/Recording]----", "[STREAMING]" & streaming,
            "[RECORDING]" & recording, "[REPLACE_STREAMING]" & replaceStreaming, "[REPLACE_RECORDING]" & replaceRecording))
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nicolive2OBS.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
        ' Makes Mono accept backslash paths and resolve them case-insensitively. That is why the
        ' expected output shows the Windows OBS path in slash form.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            ' Reading stdout asynchronously before waiting keeps the child from blocking on a full
            ' pipe while the loop polls.
            Dim output = program.StandardOutput.ReadToEndAsync()
            Dim answered As New HashSet(Of String)
            Dim deadline = DateTime.Now.AddSeconds(90)
            ' Polls every 300 ms. Each pass fails the test once 90 seconds have passed, otherwise
            ' it clicks any new OK windows.
            Do Until program.WaitForExit(300)
                Assert.True(DateTime.Now < deadline, "nicolive2OBS.exe did not end")
                ' Lists the ids of visible windows titled exactly OK, one id per line.
                For Each ok In Xdotool("search --onlyvisible --name ^OK$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' The set ensures each window is clicked only once, even if it is still
                    ' visible on the next poll.
                    If answered.Add(ok) Then Xdotool("mousemove --window " & ok & " 5 5 click 1")
                Next
            Loop
            messages = answered.Count
            Return output.Result
        End Using
    End Function

    ''' <summary>
    ''' Blocks until xdotool exits and returns its whole stdout. An empty string yields no window
    ''' ids.
    ''' </summary>
    Private Shared Function Xdotool(arguments As String) As String
        Using x As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Return output
        End Using
    End Function

    Private Function Profile(name As String) As String
        ' Drops CRLF and a leading byte order mark so comparisons do not depend on how the program
        ' writes line ends or encoding.
        Return File.ReadAllText(Path.Combine(profiles, "Main", name)).Replace(vbCrLf, vbLf).TrimStart(ChrW(&HFEFF))
    End Function

    ''' <summary>
    ''' Defaults to one message, the box for the single reason the run stopped.
    ''' </summary>
    Private Sub AssertNothingChangedOrStarted(output As String, Optional expectedMessages As Integer = 1)
        Assert.Equal(ServiceJson, Profile("service.json"))
        Assert.Equal(BasicIni, Profile("basic.ini"))
        Assert.DoesNotContain(" started in ", output)
        Assert.Equal(expectedMessages, messages)
    End Sub

    Private Sub AssertServiceJsonHoldsTheBroadcast()
        Dim service = Newtonsoft.Json.Linq.JObject.Parse(Profile("service.json"))
        Assert.Equal(RtmpUrl, service("settings")("server").ToString())
        Assert.Equal(StreamKey, service("settings")("key").ToString())
    End Sub

    Private Shared Function WithTheBroadcast(basicIniText As String) As String
        Return basicIniText.Replace("FFURL=rtmp://old.example/live/old-key", "FFURL=" & RtmpUrl & "/" & StreamKey)
    End Function

    <Theory>
    <InlineData("no", "no", "--profile Main")>
    <InlineData("yes", "yes", "--startstreaming --startrecording --profile Main")>
    Public Sub Obs_gets_the_start_arguments_of_STREAMING_and_RECORDING(streaming As String, recording As String, arguments As String)
        Dim output = Run(streaming:=streaming, recording:=recording)
        ' With both flags set to no, only the profile argument remains.
        Assert.Contains("obs64 started in /Program Files/obs-studio/bin/64bit with: " & arguments & vbLf, output)
    End Sub

    <Fact>
    Public Sub User_session_login_writes_the_broadcast_into_service_json_and_restarts_obs64()
        Dim output = Run()

        AssertServiceJsonHoldsTheBroadcast()
        Assert.Equal(BasicIni, Profile("basic.ini"))
        Assert.Contains("obs64 started in /Program Files/obs-studio/bin/64bit with: --startstreaming --profile Main" & vbLf, output)
        Assert.Equal(0, messages)
    End Sub

    <Fact>
    Public Sub Mail_and_password_login_writes_the_broadcast_into_basic_ini()
        ' Only the recording settings are replaced here, so service.json must stay as written.
        Dim output = Run(usersession:="", address:=Mail, pass:=Password, streaming:="no", recording:="yes",
                         replaceStreaming:="no", replaceRecording:="yes")

        Assert.Equal(WithTheBroadcast(BasicIni), Profile("basic.ini"))
        Assert.Equal(ServiceJson, Profile("service.json"))
        Assert.Contains("with: --startrecording --profile Main" & vbLf, output)
        Assert.Equal(0, messages)
    End Sub

    <Fact>
    Public Sub The_OBS_path_chooses_obs32()
        Dim output = Run(obs:="C:\Program Files\obs-studio\bin\32bit\obs32.exe")
        Assert.Contains("obs32 started in /Program Files/obs-studio/bin/32bit with: --startstreaming --profile Main" & vbLf, output)
    End Sub

    <Fact>
    Public Sub A_refused_user_session_falls_back_to_mail_and_password_after_its_message()
        ' The refused session costs one message, and the mail login still completes.
        Dim output = Run(usersession:="expired", address:=Mail, pass:=Password)
        Assert.Equal(1, messages)
        Assert.Contains("obs64 started in", output)
        AssertServiceJsonHoldsTheBroadcast()

        ' Restores the original, since the first run rewrote it, so the unchanged check below
        ' compares against the starting text.
        File.WriteAllText(Path.Combine(profiles, "Main", "service.json"), ServiceJson)
        ' Two messages in this run: the session refusal, then the wrong password.
        AssertNothingChangedOrStarted(Run(usersession:="expired", address:=Mail, pass:="wrong"), expectedMessages:=2)
    End Sub

    <Fact>
    Public Sub A_profile_with_an_empty_key_or_a_long_basic_ini_is_rewritten()
        File.WriteAllText(Path.Combine(profiles, "Main", "service.json"), ServiceJson.Replace("old-key", ""))
        Dim longIni As String = String.Concat(Enumerable.Range(1, 150).Select(Function(i) "Key" & i & "=" & i & vbLf)) & BasicIni
        File.WriteAllText(Path.Combine(profiles, "Main", "basic.ini"), longIni)
        ' Also turning on replaceRecording means both files must be rewritten.
        Run(replaceRecording:="yes")

        AssertServiceJsonHoldsTheBroadcast()
        Assert.Equal(WithTheBroadcast(longIni), Profile("basic.ini"))
        Assert.Equal(0, messages)
    End Sub

    <Fact>
    Public Sub A_stream_key_that_cannot_be_read_after_a_password_login_stops_with_a_message()
        AssertNothingChangedOrStarted(Run(usersession:="", address:=Mail, pass:=Password, community:="co1002"))

        ' Adds the session-refusal message before the stream-key message.
        AssertNothingChangedOrStarted(Run(usersession:="expired", address:=Mail, pass:=Password, community:="co1002"), expectedMessages:=2)
    End Sub

    <Fact>
    Public Sub A_wrong_password_stops_with_a_message()
        AssertNothingChangedOrStarted(Run(usersession:="", address:=Mail, pass:="wrong"))
    End Sub

    <Fact>
    Public Sub A_community_off_air_stops_with_a_message()
        AssertNothingChangedOrStarted(Run(community:="co2002"))
    End Sub

    <Fact>
    Public Sub A_missing_profile_folder_stops_with_a_message()
        ' The profile named Other has no folder under profiles.
        AssertNothingChangedOrStarted(Run(profile:="Other"))
    End Sub
End Class
