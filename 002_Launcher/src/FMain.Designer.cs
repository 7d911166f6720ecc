namespace Launcher
{
    partial class FMain
    {
        /// <summary>
        /// Variabile di progettazione necessaria.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Pulire le risorse in uso.
        /// </summary>
        /// <param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Codice generato da Progettazione Windows Form

        /// <summary>
        /// Metodo necessario per il supporto della finestra di progettazione. Non modificare
        /// il contenuto del metodo con l'editor di codice.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FMain));
            this.startApp = new System.Windows.Forms.Button();
            this.dlUpdate = new System.Windows.Forms.Button();
            this.lLog = new System.Windows.Forms.Label();
            this.pbStart = new System.Windows.Forms.ProgressBar();
            this.PictureBox1 = new System.Windows.Forms.PictureBox();
            this.flp_buttons = new System.Windows.Forms.FlowLayoutPanel();
            this.btn_proxy = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).BeginInit();
            this.flp_buttons.SuspendLayout();
            this.SuspendLayout();
            // 
            // startApp
            // 
            this.startApp.AutoSize = true;
            this.startApp.Location = new System.Drawing.Point(80, 3);
            this.startApp.Name = "startApp";
            this.startApp.Size = new System.Drawing.Size(83, 28);
            this.startApp.TabIndex = 9;
            this.startApp.Text = "Avvia";
            this.startApp.UseVisualStyleBackColor = true;
            this.startApp.Visible = false;
            this.startApp.Click += new System.EventHandler(this.startApp_Click);
            // 
            // dlUpdate
            // 
            this.dlUpdate.AllowDrop = true;
            this.dlUpdate.Location = new System.Drawing.Point(80, 37);
            this.dlUpdate.Name = "dlUpdate";
            this.dlUpdate.Size = new System.Drawing.Size(83, 28);
            this.dlUpdate.TabIndex = 8;
            this.dlUpdate.Tag = "0";
            this.dlUpdate.Text = "Aggiorna";
            this.dlUpdate.UseVisualStyleBackColor = true;
            this.dlUpdate.Visible = false;
            this.dlUpdate.Click += new System.EventHandler(this.dlUpdate_Click);
            // 
            // lLog
            // 
            this.lLog.BackColor = System.Drawing.Color.Transparent;
            this.lLog.Font = new System.Drawing.Font("DaxCondensed", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lLog.Location = new System.Drawing.Point(24, 122);
            this.lLog.Name = "lLog";
            this.lLog.Size = new System.Drawing.Size(290, 19);
            this.lLog.TabIndex = 7;
            this.lLog.Text = ".";
            this.lLog.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.lLog.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.lLog.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // pbStart
            // 
            this.pbStart.Location = new System.Drawing.Point(27, 99);
            this.pbStart.Name = "pbStart";
            this.pbStart.Size = new System.Drawing.Size(283, 18);
            this.pbStart.Step = 1;
            this.pbStart.TabIndex = 6;
            this.pbStart.Visible = false;
            this.pbStart.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.pbStart.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.pbStart.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // PictureBox1
            // 
            this.PictureBox1.Image = global::Launcher.Properties.Resources.lanneVex2012_small;
            this.PictureBox1.Location = new System.Drawing.Point(27, 12);
            this.PictureBox1.Name = "PictureBox1";
            this.PictureBox1.Size = new System.Drawing.Size(450, 82);
            this.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.PictureBox1.TabIndex = 5;
            this.PictureBox1.TabStop = false;
            this.PictureBox1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.PictureBox1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.PictureBox1.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // flp_buttons
            // 
            this.flp_buttons.AutoScroll = true;
            this.flp_buttons.BackColor = System.Drawing.Color.Transparent;
            this.flp_buttons.Controls.Add(this.startApp);
            this.flp_buttons.Controls.Add(this.dlUpdate);
            this.flp_buttons.Controls.Add(this.btn_proxy);
            this.flp_buttons.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft;
            this.flp_buttons.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.flp_buttons.Location = new System.Drawing.Point(312, 106);
            this.flp_buttons.Name = "flp_buttons";
            this.flp_buttons.Size = new System.Drawing.Size(183, 33);
            this.flp_buttons.TabIndex = 10;
            this.flp_buttons.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.flp_buttons.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.flp_buttons.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // btn_proxy
            // 
            this.btn_proxy.AutoSize = true;
            this.btn_proxy.Location = new System.Drawing.Point(80, 71);
            this.btn_proxy.Name = "btn_proxy";
            this.btn_proxy.Size = new System.Drawing.Size(83, 28);
            this.btn_proxy.TabIndex = 10;
            this.btn_proxy.Text = "Set Proxy";
            this.btn_proxy.UseVisualStyleBackColor = true;
            this.btn_proxy.Visible = false;
            this.btn_proxy.Click += new System.EventHandler(this.btn_proxy_Click);
            // 
            // FMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 17F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(504, 143);
            this.ControlBox = false;
            this.Controls.Add(this.flp_buttons);
            this.Controls.Add(this.lLog);
            this.Controls.Add(this.pbStart);
            this.Controls.Add(this.PictureBox1);
            this.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Launching lanneVex TimeStudio ...";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FMain_FormClosing);
            this.Load += new System.EventHandler(this.FMain_Load);
            this.Shown += new System.EventHandler(this.FMain_Shown);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).EndInit();
            this.flp_buttons.ResumeLayout(false);
            this.flp_buttons.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        internal System.Windows.Forms.Label lLog;
        internal System.Windows.Forms.ProgressBar pbStart;
        internal System.Windows.Forms.PictureBox PictureBox1;
        private System.Windows.Forms.FlowLayoutPanel flp_buttons;
        private System.Windows.Forms.Button btn_proxy;
        private System.Windows.Forms.Button startApp;
        private System.Windows.Forms.Button dlUpdate;

        #endregion Codice generato da Progettazione Windows Form
    }
}
