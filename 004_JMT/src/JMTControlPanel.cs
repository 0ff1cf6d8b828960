/*
 * Starts, shows and stops a JMT_Code server from a small window, with the static Mode deciding
 * whether this process owns the server. Load calls OnStart only in Start mode and then paints once
 * through UpdateForm; the timer reuses UpdateForm as its Tick handler. Both session end (WndProc)
 * and FormClosing pass through StopServer, which does nothing outside Start mode, so a status
 * window never stops a server it did not start. Mode must be set before the form loads.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace JMT
{
    /// <summary>
    /// The "Solvetra Server" window of --start, --start2 and --status. In Start mode it runs the
    /// server in this process (the logon mode) and stops it on WM_ENDSESSION or when it closes.
    /// The state shown comes from JMT_Code's public state on each 250 ms timer tick.
    /// </summary>
    public class JMTControlPanel : Form
    {
        /// <summary>
        /// Compared with "Start" exactly; any other value, the empty default included, leaves the
        /// window display-only with Restart disabled.
        /// </summary>
        public static string Mode = "";

        private const int WM_ENDSESSION = 0x0016;

        /// <summary>
        /// Each panel has its own JMT_Code, but the state shown comes from its static members.
        /// </summary>
        private JMT_Code jmtCode = new JMT_Code();

        private IContainer components;
        private Label lblServerState;
        private Button btnRestart;
        private Button btnShowHideJMS;
        private System.Windows.Forms.Timer timer1;

        public JMTControlPanel()
        {
            InitializeComponent();
        }

        private void JMTControlPanel_Load(object sender, EventArgs e)
        {
            if (Mode == "Start")
                jmtCode.OnStart();
            UpdateForm(sender, e);
        }

        /// <summary>
        /// Three cases: ServerRunning true gives "Running"; not running and ServerDown false gives
        /// "Starting"; ServerDown true gives "Stopped".
        /// </summary>
        private void UpdateForm(Object sender, EventArgs e)
        {
            if (JMT_Code.ServerRunning)
                lblServerState.Text = "Running";
            else if (!JMT_Code.ServerDown)
                lblServerState.Text = "Starting";
            else
                lblServerState.Text = "Stopped";
            btnRestart.Enabled = Mode == "Start";
            btnShowHideJMS.Enabled = JMT_Code.ServerRunning;
        }

        private void StopServer()
        {
            if (Mode == "Start")
                jmtCode.OnStop(false);
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_ENDSESSION)
                StopServer();
            base.WndProc(ref m);
        }

        private void JMTControlPanel_FormClosing(object sender, FormClosingEventArgs e)
        {
            StopServer();
        }

        private void btnRestart_Click(object sender, EventArgs e)
        {
            // OnRestart runs on its own thread so the UI thread keeps ticking and repainting the
            // state while the server restarts.
            new System.Threading.Thread(jmtCode.OnRestart).Start();
        }

        private void btnShowHideJMS_Click(object sender, EventArgs e)
        {
            jmtCode.ShowHideJMS(false);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new Container();
            this.lblServerState = new Label();
            this.btnRestart = new Button();
            this.btnShowHideJMS = new Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // lblServerState
            // 
            this.lblServerState.Location = new System.Drawing.Point(12, 20);
            this.lblServerState.Name = "lblServerState";
            this.lblServerState.Size = new System.Drawing.Size(100, 29);
            this.lblServerState.TabIndex = 0;
            this.lblServerState.Text = "Stopped";
            // 
            // btnRestart
            // 
            this.btnRestart.Location = new System.Drawing.Point(118, 16);
            this.btnRestart.Name = "btnRestart";
            this.btnRestart.Size = new System.Drawing.Size(77, 29);
            this.btnRestart.TabIndex = 1;
            this.btnRestart.Text = "Restart";
            this.btnRestart.UseVisualStyleBackColor = true;
            this.btnRestart.Click += new EventHandler(this.btnRestart_Click);
            // 
            // btnShowHideJMS
            // 
            this.btnShowHideJMS.Location = new System.Drawing.Point(201, 16);
            this.btnShowHideJMS.Name = "btnShowHideJMS";
            this.btnShowHideJMS.Size = new System.Drawing.Size(77, 29);
            this.btnShowHideJMS.TabIndex = 2;
            this.btnShowHideJMS.Text = "JMS";
            this.btnShowHideJMS.UseVisualStyleBackColor = true;
            this.btnShowHideJMS.Click += new EventHandler(this.btnShowHideJMS_Click);
            // 
            // timer1
            // 
            this.timer1.Enabled = true;
            this.timer1.Interval = 250;
            this.timer1.Tick += new EventHandler(this.UpdateForm);
            // 
            // JMTControlPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(290, 61);
            this.Controls.Add(this.lblServerState);
            this.Controls.Add(this.btnRestart);
            this.Controls.Add(this.btnShowHideJMS);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "JMTControlPanel";
            this.ShowIcon = false;
            this.Text = "Solvetra Server";
            this.Load += new EventHandler(this.JMTControlPanel_Load);
            this.FormClosing += new FormClosingEventHandler(this.JMTControlPanel_FormClosing);
            this.ResumeLayout(false);
        }
    }
}
