/*
 * Drives Form1 end to end: each test gets a fresh temp folder as the current directory, writes a
 * setting.txt there through Open or goes without one, shows the form and reads its public controls
 * back. A button whose click raises a modal window is paired with an xdotool process started
 * first, because PerformClick returns only once that window is answered. Done then requires that
 * process to end cleanly within a minute.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace nicolive2OBS_Setting.Tests
{
    // The settings window as Main shows it, in a folder of its own holding setting.txt. Its dialogs
    // and message box are answered through the X display (xdotool), as a user would.
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// {0} is filled with SystemInformation.UserName, as the second test does.
        /// </summary>
        const string DefaultProfiles = "C:\\Users\\{0}\\AppData\\Roaming\\obs-studio\\basic\\profiles";
        /// <summary>
        /// xUnit builds one instance per test, so every test gets its own folder; format N gives 32
        /// hex digits without hyphens.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "setting-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Field initializers run before the constructor body, so this holds the directory from
        /// before the change.
        /// </summary>
        readonly string previous = Environment.CurrentDirectory;
        Form1 form;

        public Form1Tests()
        {
            Directory.CreateDirectory(folder);
            // The tests name setting.txt relatively and expect Form1 to find it, so the current
            // directory decides which file it sees.
            Environment.CurrentDirectory = folder;
        }

        public void Dispose()
        {
            form?.Dispose();
            Environment.CurrentDirectory = previous;
            // Recursive, so setting.txt and any profile folder a test made inside go with it.
            Directory.Delete(folder, true);
        }

        /// <summary>
        /// Writes sixteen CRLF-joined lines in three blank-separated sections, five values from the
        /// arguments and the rest fixed (session abc, community co1001, profile Main, RECORDING and
        /// REPLACE_STREAMING no), then shows a new form so its Load runs against that file.
        /// </summary>
        void Open(string address, string password, string profiles, string streaming, string replaceRecording)
        {
            File.WriteAllText("setting.txt", string.Join("\r\n", "-----[NicoNico]---------------", "[ADDRESS]" + address,
                "[PASSWORD]" + password, "[USER_SESSION]abc", "[COMMUNITY_ID]co1001", "", "-----[OBS Studio]-------------",
                "[OBS_PASS]C:\\obs\\obs64.exe", "[OBS_PROFILE_PASS]" + profiles, "[OBS_SELECTED_PROFILE]Main", "",
                "-----[Streaming/Recording]----", "[STREAMING]" + streaming, "[RECORDING]no", "[REPLACE_STREAMING]no",
                "[REPLACE_RECORDING]" + replaceRecording));
            form = new Form1();
            form.Show();
        }

        // Starts xdotool to answer the next window, while the test's click waits on it.
        static Process Answer(string xdotool) =>
            Process.Start(new ProcessStartInfo("timeout", "60 sh -c \"" + xdotool + "\"") { UseShellExecute = false });

        /// <summary>
        /// Finds a visible window named exactly OK, waits half a second and left-clicks at 5,5
        /// inside it.
        /// </summary>
        static Process ClickOk() => Answer("xdotool search --sync --onlyvisible --name ^OK$ sleep 0.5 mousemove --window %1 5 5 click 1");

        static void Done(Process answer)
        {
            // Matches the 60-second timeout wrapper, so a window that never appears fails the test
            // instead of hanging it.
            Assert.True(answer.WaitForExit(60000));
            // Non-zero means xdotool failed or timeout ended it.
            Assert.Equal(0, answer.ExitCode);
        }

        [Fact]
        public void Opens_with_the_values_of_setting_txt_and_the_password_masked()
        {
            Open("me@example.com", "secret", "/home/me/profiles", "yes", "yes");

            Assert.Equal("me@example.com", form.txtnico_address.Text);
            Assert.Equal("secret", form.txtnico_password.Text);
            // Text still returns the real password; only its display is masked.
            Assert.Equal('*', form.txtnico_password.PasswordChar);
            Assert.Equal("abc", form.txtnico_usersession.Text);
            Assert.Equal("co1001", form.txtnico_communityid.Text);
            Assert.Equal("C:\\obs\\obs64.exe", form.txtobs_pass.Text);
            Assert.Equal("/home/me/profiles", form.txtobs_profile_directory.Text);
            Assert.Equal("Main", form.txtobs_profilename.Text);
            Assert.True(form.chkstreaming.Checked);
            Assert.False(form.chkrecording.Checked);
            Assert.False(form.chkreplace_streaming.Checked);
            Assert.True(form.chkreplace_recording.Checked);
        }

        [Fact]
        public void An_empty_profile_folder_takes_OBS_profile_folder_only_where_it_exists()
        {
            Open("", "", "", "no", "no");
            // No profile value and no default folder present leaves the field empty.
            Assert.Equal("", form.txtobs_profile_directory.Text);
            // Open replaces form without disposing it, so the first form is disposed here.
            form.Dispose();

            // Under Mono the Windows path is a name in the current folder.
            var profiles = string.Format(DefaultProfiles, System.Windows.Forms.SystemInformation.UserName);
            // Created inside the test folder, so Dispose removes it with the rest.
            Directory.CreateDirectory(profiles);
            Open("", "", "", "no", "no");
            // The expected value is the formatted string as written, not a full path.
            Assert.Equal(profiles, form.txtobs_profile_directory.Text);
        }

        [Fact]
        public void The_path_button_picks_the_OBS_executable_in_a_file_dialog()
        {
            // A non-empty profile value keeps the default-folder case out of this test.
            Open("", "", "/p", "no", "no");
            // Mono's dialog opens in the current folder, remembers it and halts on an error box when
            // that folder is gone; the temp folder outlives this test's own.
            var exe = Path.Combine(Path.GetTempPath(), "obs64.exe");
            // The file only needs to exist for the dialog to take its name.
            File.WriteAllText(exe, "");
            Environment.CurrentDirectory = Path.GetTempPath();

            // Waits a second after the window appears, types the full path slowly, then sends
            // Return in a second xdotool call.
            var answer = Answer("xdotool search --sync --onlyvisible --name '^OBS Studio[^ ]' sleep 1 type --delay 20 " + exe + "; xdotool key Return");
            form.btnsearch_obspass.PerformClick();
            Done(answer);

            Assert.Equal(exe, form.txtobs_pass.Text);
            // It sits outside the test folder, so Dispose would not remove it.
            File.Delete(exe);
        }

        [Fact]
        public void The_profile_button_picks_a_folder_in_a_folder_dialog()
        {
            Open("", "", "/p", "no", "no");

            var answer = ClickOk();
            form.btnsearch_obs_profile.PerformClick();
            Done(answer);

            // With OK pressed at once, the dialog returns the folder it started in, the test
            // folder.
            Assert.Equal(folder, form.txtobs_profile_directory.Text);
        }

        [Fact]
        public void The_two_replace_boxes_exclude_each_other()
        {
            // Replace-recording starts checked so the first assignment has something to clear.
            Open("", "", "/p", "no", "yes");

            form.chkreplace_streaming.Checked = true;
            Assert.False(form.chkreplace_recording.Checked);
            // The rule holds in the reverse direction too.
            form.chkreplace_recording.Checked = true;
            Assert.False(form.chkreplace_streaming.Checked);
        }

        [Fact]
        public void A_first_start_without_setting_txt_opens_empty_and_apply_creates_it()
        {
            // Load's errors go to ThreadException; under Main's Application.Run they end the program.
            Exception failed = null;
            // Attached only around Show, where Load runs, and detached before asserting.
            System.Threading.ThreadExceptionEventHandler record = (s, e) => failed = e.Exception;
            System.Windows.Forms.Application.ThreadException += record;
            // No Open, so the folder holds no setting.txt.
            form = new Form1();
            form.Show();
            System.Windows.Forms.Application.ThreadException -= record;
            // A missing setting.txt must not make loading throw.
            Assert.Null(failed);
            Assert.Equal("", form.txtnico_address.Text);
            Assert.False(form.chkstreaming.Checked);

            form.txtnico_address.Text = "me@example.com";
            var answer = ClickOk();
            form.btnapply.PerformClick();
            Done(answer);

            // Index 1 is the ADDRESS line after the NicoNico header, so Apply writes the full
            // layout even from an empty start.
            Assert.Equal("[ADDRESS]me@example.com", File.ReadAllLines("setting.txt")[1]);
        }

        [Fact]
        public void Apply_writes_setting_txt_and_closes()
        {
            Open("me@example.com", "secret", "/home/me/profiles", "no", "no");
            form.txtnico_usersession.Text = "xyz";
            form.chkrecording.Checked = true;
            // Checking replace-streaming also clears replace-recording, which Open set to no
            // anyway.
            form.chkreplace_streaming.Checked = true;

            var answer = ClickOk();
            form.btnapply.PerformClick();
            Done(answer);

            // ReadAllLines splits on the line breaks, so all sixteen lines are checked in order;
            // only USER_SESSION, RECORDING and REPLACE_STREAMING differ from what Open wrote.
            Assert.Equal(new[] {
                "-----[NicoNico]---------------", "[ADDRESS]me@example.com", "[PASSWORD]secret", "[USER_SESSION]xyz",
                "[COMMUNITY_ID]co1001", "", "-----[OBS Studio]-------------", "[OBS_PASS]C:\\obs\\obs64.exe",
                "[OBS_PROFILE_PASS]/home/me/profiles", "[OBS_SELECTED_PROFILE]Main", "", "-----[Streaming/Recording]----",
                "[STREAMING]no", "[RECORDING]yes", "[REPLACE_STREAMING]yes", "[REPLACE_RECORDING]no" }, File.ReadAllLines("setting.txt"));
            // Closing a form shown with Show disposes it, so this shows that Apply closed it.
            Assert.True(form.IsDisposed);
        }
    }
}
