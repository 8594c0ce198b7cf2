/*
 * Edits a line-based settings file, ./setting.txt, through a Windows Forms dialog with three
 * groups: NicoNico account fields, OBS Studio paths and profile name, and streaming/recording
 * flags. When the form loads, Form1_Load reads the first sixteen lines and strips a fixed
 * bracketed tag from each line it uses. It then copies the values into the text boxes and check
 * boxes. The two "replace" check boxes handle each other's CheckedChanged so that at most one
 * stays checked. Btnapply_Click turns the check boxes into "yes"/"no" fields, builds the same
 * sixteen-line layout in the txtsetting box, overwrites the file and closes the form.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows.Forms;

namespace nicolive2OBS_Setting
{
    public class Form1 : Form
    {
        /// <summary>
        /// Each holds "yes" or "no". Only Btnapply_Click sets them, from the four check boxes, just
        /// before they are written after their tags.
        /// </summary>
        private string G_Stream_YN;
        private string G_Record_YN;
        private string G_Replace_Stream_YN;
        private string G_Replace_Record_YN;

        /// <summary>
        /// These backing fields are reached through same-named properties. For the two browse
        /// buttons, the apply button and the two replace check boxes, the property setters also
        /// move an event handler to the newly assigned control.
        /// </summary>
        [AccessedThroughProperty("Label1")]
        private Label _Label1;
        [AccessedThroughProperty("txtnico_address")]
        private TextBox _txtnico_address;
        [AccessedThroughProperty("btnsearch_obspass")]
        private Button _btnsearch_obspass;
        [AccessedThroughProperty("GroupBox1")]
        private GroupBox _GroupBox1;
        [AccessedThroughProperty("Label3")]
        private Label _Label3;
        [AccessedThroughProperty("txtnico_communityid")]
        private TextBox _txtnico_communityid;
        [AccessedThroughProperty("Label2")]
        private Label _Label2;
        [AccessedThroughProperty("txtnico_password")]
        private TextBox _txtnico_password;
        [AccessedThroughProperty("GroupBox2")]
        private GroupBox _GroupBox2;
        [AccessedThroughProperty("Label6")]
        private Label _Label6;
        [AccessedThroughProperty("txtobs_profilename")]
        private TextBox _txtobs_profilename;
        [AccessedThroughProperty("Label5")]
        private Label _Label5;
        [AccessedThroughProperty("txtobs_profile_directory")]
        private TextBox _txtobs_profile_directory;
        [AccessedThroughProperty("btnsearch_obs_profile")]
        private Button _btnsearch_obs_profile;
        [AccessedThroughProperty("Label4")]
        private Label _Label4;
        [AccessedThroughProperty("txtobs_pass")]
        private TextBox _txtobs_pass;
        [AccessedThroughProperty("btnapply")]
        private Button _btnapply;
        [AccessedThroughProperty("GroupBox3")]
        private GroupBox _GroupBox3;
        [AccessedThroughProperty("chkreplace_recording")]
        private CheckBox _chkreplace_recording;
        [AccessedThroughProperty("chkreplace_streaming")]
        private CheckBox _chkreplace_streaming;
        [AccessedThroughProperty("chkrecording")]
        private CheckBox _chkrecording;
        [AccessedThroughProperty("chkstreaming")]
        private CheckBox _chkstreaming;
        [AccessedThroughProperty("txtsetting")]
        private TextBox _txtsetting;
        [AccessedThroughProperty("Label7")]
        private Label _Label7;
        [AccessedThroughProperty("txtnico_usersession")]
        private TextBox _txtnico_usersession;

        // overrides dispose to clean up the component list.
        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components is object)
                    components.Dispose();
            }
            finally
            {
                // Runs in finally so the base form still releases its resources even if disposing
                // the component container throws.
                base.Dispose(disposing);
            }
        }

        // Required by the Windows Form Designer
        private IContainer components;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            Label1 = new Label();
            txtnico_address = new TextBox();
            btnsearch_obspass = new Button();
            GroupBox1 = new GroupBox();
            Label7 = new Label();
            txtnico_usersession = new TextBox();
            Label3 = new Label();
            txtnico_communityid = new TextBox();
            Label2 = new Label();
            txtnico_password = new TextBox();
            GroupBox2 = new GroupBox();
            Label6 = new Label();
            txtobs_profilename = new TextBox();
            Label5 = new Label();
            txtobs_profile_directory = new TextBox();
            btnsearch_obs_profile = new Button();
            Label4 = new Label();
            txtobs_pass = new TextBox();
            btnapply = new Button();
            GroupBox3 = new GroupBox();
            chkreplace_recording = new CheckBox();
            chkreplace_streaming = new CheckBox();
            chkrecording = new CheckBox();
            chkstreaming = new CheckBox();
            txtsetting = new TextBox();
            GroupBox1.SuspendLayout();
            GroupBox2.SuspendLayout();
            GroupBox3.SuspendLayout();
            SuspendLayout();
            // 
            // Label1
            // 
            Label1.AutoSize = true;
            Label1.Location = new System.Drawing.Point(15, 27);
            Label1.Name = "Label1";
            Label1.Size = new System.Drawing.Size(70, 15);
            Label1.TabIndex = 0;
            Label1.Text = "メールアドレス";
            // 
            // txtnico_address
            // 
            txtnico_address.Location = new System.Drawing.Point(143, 24);
            txtnico_address.Name = "txtnico_address";
            txtnico_address.Size = new System.Drawing.Size(300, 23);
            txtnico_address.TabIndex = 1;
            // 
            // btnsearch_obspass
            // 
            btnsearch_obspass.Location = new System.Drawing.Point(458, 24);
            btnsearch_obspass.Name = "btnsearch_obspass";
            btnsearch_obspass.Size = new System.Drawing.Size(33, 24);
            btnsearch_obspass.TabIndex = 2;
            btnsearch_obspass.Text = "...";
            btnsearch_obspass.UseVisualStyleBackColor = true;
            // 
            // GroupBox1
            // 
            GroupBox1.BackColor = System.Drawing.SystemColors.ControlLight;
            GroupBox1.Controls.Add(Label7);
            GroupBox1.Controls.Add(txtnico_usersession);
            GroupBox1.Controls.Add(Label3);
            GroupBox1.Controls.Add(txtnico_communityid);
            GroupBox1.Controls.Add(Label2);
            GroupBox1.Controls.Add(txtnico_password);
            GroupBox1.Controls.Add(Label1);
            GroupBox1.Controls.Add(txtnico_address);
            GroupBox1.Location = new System.Drawing.Point(12, 12);
            GroupBox1.Name = "GroupBox1";
            GroupBox1.Size = new System.Drawing.Size(514, 175);
            GroupBox1.TabIndex = 3;
            GroupBox1.TabStop = false;
            GroupBox1.Text = "NicoNico";
            // 
            // Label7
            // 
            Label7.AutoSize = true;
            Label7.Location = new System.Drawing.Point(15, 85);
            Label7.Name = "Label7";
            Label7.Size = new System.Drawing.Size(89, 15);
            Label7.TabIndex = 6;
            Label7.Text = "ユーザーセッション";
            // 
            // txtnico_usersession
            // 
            txtnico_usersession.Location = new System.Drawing.Point(143, 82);
            txtnico_usersession.Name = "txtnico_usersession";
            txtnico_usersession.Size = new System.Drawing.Size(300, 23);
            txtnico_usersession.TabIndex = 7;
            // 
            // Label3
            // 
            Label3.AutoSize = true;
            Label3.Location = new System.Drawing.Point(15, 114);
            Label3.Name = "Label3";
            Label3.Size = new System.Drawing.Size(69, 15);
            Label3.TabIndex = 4;
            Label3.Text = "コミュニティID";
            // 
            // txtnico_communityid
            // 
            txtnico_communityid.Location = new System.Drawing.Point(143, 111);
            txtnico_communityid.Name = "txtnico_communityid";
            txtnico_communityid.Size = new System.Drawing.Size(200, 23);
            txtnico_communityid.TabIndex = 5;
            txtnico_communityid.Text = "co";
            // 
            // Label2
            // 
            Label2.AutoSize = true;
            Label2.Location = new System.Drawing.Point(15, 56);
            Label2.Name = "Label2";
            Label2.Size = new System.Drawing.Size(53, 15);
            Label2.TabIndex = 2;
            Label2.Text = "パスワード";
            // 
            // txtnico_password
            // 
            txtnico_password.Location = new System.Drawing.Point(143, 53);
            txtnico_password.Name = "txtnico_password";
            txtnico_password.Size = new System.Drawing.Size(300, 23);
            txtnico_password.TabIndex = 3;
            // 
            // GroupBox2
            // 
            GroupBox2.BackColor = System.Drawing.SystemColors.ControlLight;
            GroupBox2.Controls.Add(Label6);
            GroupBox2.Controls.Add(txtobs_profilename);
            GroupBox2.Controls.Add(Label5);
            GroupBox2.Controls.Add(txtobs_profile_directory);
            GroupBox2.Controls.Add(btnsearch_obs_profile);
            GroupBox2.Controls.Add(Label4);
            GroupBox2.Controls.Add(txtobs_pass);
            GroupBox2.Controls.Add(btnsearch_obspass);
            GroupBox2.Location = new System.Drawing.Point(12, 193);
            GroupBox2.Name = "GroupBox2";
            GroupBox2.Size = new System.Drawing.Size(514, 123);
            GroupBox2.TabIndex = 4;
            GroupBox2.TabStop = false;
            GroupBox2.Text = "OBS Studio";
            // 
            // Label6
            // 
            Label6.AutoSize = true;
            Label6.Location = new System.Drawing.Point(15, 86);
            Label6.Name = "Label6";
            Label6.Size = new System.Drawing.Size(119, 15);
            Label6.TabIndex = 12;
            Label6.Text = "プロファイル名（英字）";
            // 
            // txtobs_profilename
            // 
            txtobs_profilename.Location = new System.Drawing.Point(143, 83);
            txtobs_profilename.Name = "txtobs_profilename";
            txtobs_profilename.Size = new System.Drawing.Size(200, 23);
            txtobs_profilename.TabIndex = 13;
            // 
            // Label5
            // 
            Label5.AutoSize = true;
            Label5.Location = new System.Drawing.Point(15, 57);
            Label5.Name = "Label5";
            Label5.Size = new System.Drawing.Size(95, 15);
            Label5.TabIndex = 9;
            Label5.Text = "プロファイル保存先";
            // 
            // txtobs_profile_directory
            // 
            txtobs_profile_directory.Location = new System.Drawing.Point(143, 54);
            txtobs_profile_directory.Name = "txtobs_profile_directory";
            txtobs_profile_directory.Size = new System.Drawing.Size(300, 23);
            txtobs_profile_directory.TabIndex = 10;
            // 
            // btnsearch_obs_profile
            // 
            btnsearch_obs_profile.Location = new System.Drawing.Point(458, 53);
            btnsearch_obs_profile.Name = "btnsearch_obs_profile";
            btnsearch_obs_profile.Size = new System.Drawing.Size(33, 24);
            btnsearch_obs_profile.TabIndex = 8;
            btnsearch_obs_profile.Text = "...";
            btnsearch_obs_profile.UseVisualStyleBackColor = true;
            // 
            // Label4
            // 
            Label4.AutoSize = true;
            Label4.Location = new System.Drawing.Point(15, 28);
            Label4.Name = "Label4";
            Label4.Size = new System.Drawing.Size(26, 15);
            Label4.TabIndex = 6;
            Label4.Text = "パス";
            // 
            // txtobs_pass
            // 
            txtobs_pass.Location = new System.Drawing.Point(143, 25);
            txtobs_pass.Name = "txtobs_pass";
            txtobs_pass.Size = new System.Drawing.Size(300, 23);
            txtobs_pass.TabIndex = 7;
            // 
            // btnapply
            // 
            btnapply.Font = new System.Drawing.Font("Meiryo UI", 11F);
            btnapply.Location = new System.Drawing.Point(373, 420);
            btnapply.Name = "btnapply";
            btnapply.Size = new System.Drawing.Size(153, 33);
            btnapply.TabIndex = 5;
            btnapply.Text = "適用";
            btnapply.UseVisualStyleBackColor = true;
            // 
            // GroupBox3
            // 
            GroupBox3.BackColor = System.Drawing.SystemColors.ControlLight;
            GroupBox3.Controls.Add(chkreplace_recording);
            GroupBox3.Controls.Add(chkreplace_streaming);
            GroupBox3.Controls.Add(chkrecording);
            GroupBox3.Controls.Add(chkstreaming);
            GroupBox3.Location = new System.Drawing.Point(12, 322);
            GroupBox3.Name = "GroupBox3";
            GroupBox3.Size = new System.Drawing.Size(514, 87);
            GroupBox3.TabIndex = 14;
            GroupBox3.TabStop = false;
            GroupBox3.Text = "OBS Studio Streaming / Recording";
            // 
            // chkreplace_recording
            // 
            chkreplace_recording.AutoSize = true;
            chkreplace_recording.Location = new System.Drawing.Point(273, 47);
            chkreplace_recording.Name = "chkreplace_recording";
            chkreplace_recording.Size = new System.Drawing.Size(184, 19);
            chkreplace_recording.TabIndex = 18;
            chkreplace_recording.Text = "録画設定をニコ生用に書き換える";
            chkreplace_recording.UseVisualStyleBackColor = true;
            // 
            // chkreplace_streaming
            // 
            chkreplace_streaming.AutoSize = true;
            chkreplace_streaming.Location = new System.Drawing.Point(18, 47);
            chkreplace_streaming.Name = "chkreplace_streaming";
            chkreplace_streaming.Size = new System.Drawing.Size(184, 19);
            chkreplace_streaming.TabIndex = 17;
            chkreplace_streaming.Text = "配信設定をニコ生用に書き換える";
            chkreplace_streaming.UseVisualStyleBackColor = true;
            // 
            // chkrecording
            // 
            chkrecording.AutoSize = true;
            chkrecording.Location = new System.Drawing.Point(273, 22);
            chkrecording.Name = "chkrecording";
            chkrecording.Size = new System.Drawing.Size(119, 19);
            chkrecording.TabIndex = 16;
            chkrecording.Text = "起動時に録画開始";
            chkrecording.UseVisualStyleBackColor = true;
            // 
            // chkstreaming
            // 
            chkstreaming.AutoSize = true;
            chkstreaming.Location = new System.Drawing.Point(18, 22);
            chkstreaming.Name = "chkstreaming";
            chkstreaming.Size = new System.Drawing.Size(119, 19);
            chkstreaming.TabIndex = 15;
            chkstreaming.Text = "起動時に配信開始";
            chkstreaming.UseVisualStyleBackColor = true;
            // 
            // txtsetting
            // 
            txtsetting.Location = new System.Drawing.Point(557, 12);
            txtsetting.Multiline = true;
            txtsetting.Name = "txtsetting";
            txtsetting.Size = new System.Drawing.Size(200, 38);
            txtsetting.TabIndex = 14;
            // 
            // Form1
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(538, 466);
            Controls.Add(txtsetting);
            Controls.Add(GroupBox3);
            Controls.Add(btnapply);
            Controls.Add(GroupBox2);
            Controls.Add(GroupBox1);
            Font = new System.Drawing.Font("Meiryo UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 128);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            Margin = new Padding(3, 4, 3, 4);
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "Form1";
            this.Text = "Nicolive2OBS Setting";
            GroupBox1.ResumeLayout(false);
            GroupBox1.PerformLayout();
            GroupBox2.ResumeLayout(false);
            GroupBox2.PerformLayout();
            GroupBox3.ResumeLayout(false);
            GroupBox3.PerformLayout();
            ResumeLayout(false);
            PerformLayout();
        }

        internal virtual Label Label1 { get => _Label1; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label1 = value; }

        internal virtual TextBox txtnico_address { get => _txtnico_address; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtnico_address = value; }

        /// <summary>
        /// Detaches the click handler from the previous button and attaches it to the new one, so
        /// it stays bound to exactly the current control and is never subscribed twice. A null on
        /// either side is skipped. The assignment in InitializeComponent is what first wires the
        /// click.
        /// </summary>
        internal virtual Button btnsearch_obspass
        {
            get => _btnsearch_obspass;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler obj = Btnsearch_obspass_Click;
                var withBlock = _btnsearch_obspass;
                if (withBlock is object)
                    withBlock.Click -= obj;
                _btnsearch_obspass = value;
                withBlock = _btnsearch_obspass;
                if (withBlock is object)
                    withBlock.Click += obj;
            }
        }

        internal virtual GroupBox GroupBox1 { get => _GroupBox1; [MethodImpl(MethodImplOptions.Synchronized)] set => _GroupBox1 = value; }

        internal virtual Label Label3 { get => _Label3; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label3 = value; }

        internal virtual TextBox txtnico_communityid { get => _txtnico_communityid; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtnico_communityid = value; }

        internal virtual Label Label2 { get => _Label2; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label2 = value; }

        internal virtual TextBox txtnico_password { get => _txtnico_password; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtnico_password = value; }

        internal virtual GroupBox GroupBox2 { get => _GroupBox2; [MethodImpl(MethodImplOptions.Synchronized)] set => _GroupBox2 = value; }

        internal virtual Label Label6 { get => _Label6; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label6 = value; }

        internal virtual TextBox txtobs_profilename { get => _txtobs_profilename; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtobs_profilename = value; }

        internal virtual Label Label5 { get => _Label5; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label5 = value; }

        internal virtual TextBox txtobs_profile_directory { get => _txtobs_profile_directory; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtobs_profile_directory = value; }

        internal virtual Button btnsearch_obs_profile
        {
            get => _btnsearch_obs_profile;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler obj = Btnsearch_obs_profile_Click;
                var withBlock = _btnsearch_obs_profile;
                if (withBlock is object)
                    withBlock.Click -= obj;
                _btnsearch_obs_profile = value;
                withBlock = _btnsearch_obs_profile;
                if (withBlock is object)
                    withBlock.Click += obj;
            }
        }

        internal virtual Label Label4 { get => _Label4; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label4 = value; }

        internal virtual TextBox txtobs_pass { get => _txtobs_pass; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtobs_pass = value; }

        /// <summary>
        /// Same rewiring pattern as the browse buttons: assigning the control moves Btnapply_Click
        /// from the old button to the new one.
        /// </summary>
        internal virtual Button btnapply { get => _btnapply; [MethodImpl(MethodImplOptions.Synchronized)] set { EventHandler obj = Btnapply_Click; var withBlock = _btnapply; if (withBlock is object) withBlock.Click -= obj; _btnapply = value; withBlock = _btnapply; if (withBlock is object) withBlock.Click += obj; } }

        internal virtual GroupBox GroupBox3 { get => _GroupBox3; [MethodImpl(MethodImplOptions.Synchronized)] set => _GroupBox3 = value; }

        /// <summary>
        /// Moves the CheckedChanged handler to the new check box. This is why setting Checked in
        /// Form1_Load already triggers the mutual-exclusion logic.
        /// </summary>
        internal virtual CheckBox chkreplace_recording
        {
            get => _chkreplace_recording;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler obj = Chkreplace_recording_CheckedChanged;
                var withBlock = _chkreplace_recording;
                if (withBlock is object)
                    withBlock.CheckedChanged -= obj;
                _chkreplace_recording = value;
                withBlock = _chkreplace_recording;
                if (withBlock is object)
                    withBlock.CheckedChanged += obj;
            }
        }

        internal virtual CheckBox chkreplace_streaming
        {
            get => _chkreplace_streaming;
            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                EventHandler obj = Chkreplace_streaming_CheckedChanged;
                var withBlock = _chkreplace_streaming;
                if (withBlock is object)
                    withBlock.CheckedChanged -= obj;
                _chkreplace_streaming = value;
                withBlock = _chkreplace_streaming;
                if (withBlock is object)
                    withBlock.CheckedChanged += obj;
            }
        }

        internal virtual CheckBox chkrecording { get => _chkrecording; [MethodImpl(MethodImplOptions.Synchronized)] set => _chkrecording = value; }

        internal virtual CheckBox chkstreaming { get => _chkstreaming; [MethodImpl(MethodImplOptions.Synchronized)] set => _chkstreaming = value; }

        /// <summary>
        /// txtsetting sits at x = 557, beyond the 538-pixel client width, so the user never sees
        /// it; it only serves as the buffer that the saved text is built in.
        /// </summary>
        internal virtual TextBox txtsetting { get => _txtsetting; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtsetting = value; }

        internal virtual Label Label7 { get => _Label7; [MethodImpl(MethodImplOptions.Synchronized)] set => _Label7 = value; }

        internal virtual TextBox txtnico_usersession { get => _txtnico_usersession; [MethodImpl(MethodImplOptions.Synchronized)] set => _txtnico_usersession = value; }
        public Form1()
        {
            // Load is subscribed before InitializeComponent, but Form1_Load only runs when the
            // form is first shown, by which time every control exists.
            Load += Form1_Load;
            InitializeComponent();
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            txtnico_password.PasswordChar = '*';
            string filePath = "./setting.txt";
            // The loop below fills indices 0 through 15, sixteen lines in all.
            string[] setting_text_line = new string[18];
            // If the file is missing, a reader over Stream.Null returns null on the first read, so
            // every line becomes "". Every text box then starts empty and every check box
            // unchecked.
            System.IO.StreamReader filestream = File.Exists(filePath) ? new StreamReader(filePath, Encoding.UTF8) : new StreamReader(Stream.Null);
            int linecount = 0;
            do
            {
                // Substituting "" for null lets a short or missing file be read without the
                // Replace calls below throwing on a null line.
                setting_text_line[linecount] = filestream.ReadLine() ?? "";
                linecount = linecount + 1;
            }
            while (linecount <= 15);
            filestream.Close();
            // These indices mirror the layout written by Btnapply_Click: 0, 6 and 11 are headers,
            // 5 and 10 are blank, and 1–4, 7–9 and 12–15 are values. Replace removes the tag
            // wherever it occurs, so "[ADDRESS]x" yields "x". A line without its tag is kept whole
            // as the value.
            string nico_address = setting_text_line[1].Replace("[ADDRESS]", "");
            string nico_password = setting_text_line[2].Replace("[PASSWORD]", "");
            string nico_usersession = setting_text_line[3].Replace("[USER_SESSION]", "");
            string nico_communityid = setting_text_line[4].Replace("[COMMUNITY_ID]", "");
            string obs_pass = setting_text_line[7].Replace("[OBS_PASS]", "");
            string obs_profile_pass = setting_text_line[8].Replace("[OBS_PROFILE_PASS]", "");
            string obs_profile = setting_text_line[9].Replace("[OBS_SELECTED_PROFILE]", "");
            string stream = setting_text_line[12].Replace("[STREAMING]", "");
            string rec = setting_text_line[13].Replace("[RECORDING]", "");
            string replace_stream = setting_text_line[14].Replace("[REPLACE_STREAMING]", "");
            string replace_rec = setting_text_line[15].Replace("[REPLACE_RECORDING]", "");
            txtnico_address.Text = nico_address;
            txtnico_password.Text = nico_password;
            txtnico_usersession.Text = nico_usersession;
            txtnico_communityid.Text = nico_communityid;
            txtobs_pass.Text = obs_pass;
            txtobs_profile_directory.Text = obs_profile_pass;
            txtobs_profilename.Text = obs_profile;
            // Only the exact string "yes" checks the box; "Yes", "no" or "" all leave it
            // unchecked.
            if (stream == "yes")
            {
                chkstreaming.Checked = true;
            }
            else
            {
                chkstreaming.Checked = false;
            }

            if (rec == "yes")
            {
                chkrecording.Checked = true;
            }
            else
            {
                chkrecording.Checked = false;
            }

            // Setting these two boxes fires their CheckedChanged handlers. If the file marks both
            // as "yes", checking streaming first unchecks recording, and then checking recording
            // unchecks streaming, so recording ends up as the only one checked.
            if (replace_stream == "yes")
            {
                chkreplace_streaming.Checked = true;
            }
            else
            {
                chkreplace_streaming.Checked = false;
            }

            if (replace_rec == "yes")
            {
                chkreplace_recording.Checked = true;
            }
            else
            {
                chkreplace_recording.Checked = false;
            }

            // A default is tried only when the file gave no profile directory. The path is built
            // from the current user name under C:\Users, and it is filled in only if that
            // directory exists; otherwise the box stays empty.
            if (txtobs_profile_directory.Text == "")
            {
                string username = SystemInformation.UserName;
                string profile_directory = "C:\\Users\\" + username + "\\AppData\\Roaming\\obs-studio\\basic\\profiles";
                if (Directory.Exists(profile_directory) == true)
                {
                    Console.WriteLine(profile_directory + " 存在する");
                    txtobs_profile_directory.Text = profile_directory;
                }
                else
                {
                    Console.WriteLine(profile_directory + " 存在しない");
                }
            }
        }

        /// <summary>
        /// Checking one replace option clears the other. Unchecking does nothing, so both may be
        /// off. Clearing the other box fires its handler, but that handler sees Checked as false
        /// and stops, so there is no loop.
        /// </summary>
        private void Chkreplace_streaming_CheckedChanged(object sender, EventArgs e)
        {
            if (chkreplace_streaming.Checked==true)
            {
                chkreplace_recording.Checked = false;
            }
        }

        private void Chkreplace_recording_CheckedChanged(object sender, EventArgs e)
        {
            if (chkreplace_recording.Checked == true)
            {
                chkreplace_streaming.Checked = false;
            }
        }

        /// <summary>
        /// Lets the user pick an .exe file; the chosen path, with any double quotes removed, goes
        /// into txtobs_pass. On cancel the method returns before the success message, leaving the
        /// box unchanged.
        /// </summary>
        private void Btnsearch_obspass_Click(object sender, EventArgs e)

        {
            var dialog = new OpenFileDialog();

            dialog.FileName = "";
            dialog.Filter = "実行ファイル (*.exe)|*.exe";
            dialog.Title = "OBS Studioの実行ファイルを指定してください。";
            dialog.RestoreDirectory = true;

            if (dialog.ShowDialog() == DialogResult.OK)
            {
                txtobs_pass.Text = dialog.FileName.Replace("\"", "");
                Console.WriteLine(System.IO.Path.GetDirectoryName(txtobs_pass.Text));
            }
            else
            {
                Console.WriteLine("キャンセルされました。");
                return;
            }

            Console.WriteLine(dialog.FileName + "の読み込みに成功しました。");
        }

        /// <summary>
        /// The folder dialog starts at the process's current directory. Only on OK does the
        /// selected path replace the profile directory text; a cancel leaves it as it was.
        /// </summary>
        private void Btnsearch_obs_profile_Click(object sender, EventArgs e)
        {
            var fbd = new FolderBrowserDialog();

            fbd.Description = "フォルダを指定してください。";

            fbd.RootFolder = Environment.SpecialFolder.Desktop;

            string currentDirectory = System.IO.Directory.GetCurrentDirectory();
            fbd.SelectedPath = currentDirectory;

            fbd.ShowNewFolderButton = true;

            if (fbd.ShowDialog(this) == DialogResult.OK)
            {
                Console.WriteLine(fbd.SelectedPath);
                txtobs_profile_directory.Text = fbd.SelectedPath;
            }
        }

        /// <summary>
        /// The four flags are converted first, because the text built below writes the G_ fields
        /// rather than reading the check boxes directly.
        /// </summary>
        private void Btnapply_Click(object sender, EventArgs e)
        {
            if (chkstreaming.Checked == true)
            {
                G_Stream_YN = "yes";
            }
            else
            {
                G_Stream_YN = "no";
            }

            if (chkrecording.Checked == true)
            {
                G_Record_YN = "yes";
            }
            else
            {
                G_Record_YN = "no";
            }

            if (chkreplace_streaming.Checked == true)
            {
                G_Replace_Stream_YN = "yes";
            }
            else
            {
                G_Replace_Stream_YN = "no";
            }

            if (chkreplace_recording.Checked == true)
            {
                G_Replace_Record_YN = "yes";
            }
            else
            {
                G_Replace_Record_YN = "no";
            }

            // Appends sixteen lines whose order must match the indices read in Form1_Load;
            // inserting or removing a line shifts every later value. AppendText adds to whatever
            // txtsetting already holds, and the last line gets no trailing line break.
            txtsetting.AppendText("-----[NicoNico]---------------" + "\r\n");
            txtsetting.AppendText("[ADDRESS]" + txtnico_address.Text + "\r\n");
            txtsetting.AppendText("[PASSWORD]" + txtnico_password.Text + "\r\n");
            txtsetting.AppendText("[USER_SESSION]" + txtnico_usersession.Text + "\r\n");
            txtsetting.AppendText("[COMMUNITY_ID]" + txtnico_communityid.Text + "\r\n");
            txtsetting.AppendText("" + "\r\n");

            txtsetting.AppendText("-----[OBS Studio]-------------" + "\r\n");
            txtsetting.AppendText("[OBS_PASS]" + txtobs_pass.Text + "\r\n");
            txtsetting.AppendText("[OBS_PROFILE_PASS]" + txtobs_profile_directory.Text + "\r\n");
            txtsetting.AppendText("[OBS_SELECTED_PROFILE]" + txtobs_profilename.Text + "\r\n");
            txtsetting.AppendText("" + "\r\n");

            txtsetting.AppendText("-----[Streaming/Recording]----" + "\r\n");
            txtsetting.AppendText("[STREAMING]" + G_Stream_YN + "\r\n");
            txtsetting.AppendText("[RECORDING]" + G_Record_YN + "\r\n");
            txtsetting.AppendText("[REPLACE_STREAMING]" + G_Replace_Stream_YN + "\r\n");
            txtsetting.AppendText("[REPLACE_RECORDING]" + G_Replace_Record_YN + "");

            string filePath = "./setting.txt";
            File.WriteAllText(filePath, txtsetting.Text, Encoding.UTF8);
            // The form closes right after the message, whether or not anything changed.
            MessageBox.Show("現在の設定で保存しました。アプリケーションを終了します。");
            Close();
        }
    }
}
