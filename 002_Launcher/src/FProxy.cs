/*
 * Shows a borderless dialog for the launcher's proxy settings: the mode (off, IPS or manual), the
 * credentials mode, the server URL and port, and the local-bypass flag. On load it reads the saved
 * settings from the ini file into p, translates the control captions and fills the controls while
 * lock_events is set. Every handled edit re-enables Test and disables Save through handle_buttons.
 * Test checks the manual input, rebuilds p from the controls in set_proxy and probes a test URL,
 * and only a successful probe enables Save. Save closes the dialog with OK and the close button
 * closes it with Cancel, and the form can be dragged by pressing on its background, its panels or
 * its titles.
 */
using CModule;
using ToolKit;
using System;
using System.Net;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Launcher
{
    /// <summary>
    /// TS 4 - hack sulla gestione del proxy
    /// </summary>
    public class FProxy : Form
    {
        //Controlli
        private bool drag;
        /// <summary>
        /// This holds the cursor's offset from the form's top-left corner, taken at mouse-down, so
        /// the form keeps the same grab point under the cursor while it is dragged.
        /// </summary>
        private int mousex;
        private int mousey;

        /// <summary>
        /// TimeStudio proxy
        /// </summary>
        public ts_proxy p;

        /// <summary>
        /// This is true only while populate copies the saved settings into the controls, so
        /// handle_buttons ignores the change events that this copying raises.
        /// </summary>
        bool lock_events = false;
        private System.ComponentModel.IContainer components = null;
        internal Panel pa_tutto;
        internal Button quit;
        internal Button Bu_Save;
        internal Button Bu_Test;
        internal Panel Pa_Settings;
        internal Label la_title_settings;
        internal NumericUpDown nud_port;
        CheckBox cb_proxy_bypass_local;
        Label Label6;
        Label label3;
        TextBox tb_proxy_url;
        Panel pa_cred_manual;
        TextBox tb_proxy_psw;
        TextBox tb_proxy_user;
        Label label5;
        Label label4;
        internal RadioButton rb_proxy_cred_manual;
        internal RadioButton rb_proxy_cred_ad;
        internal RadioButton rb_proxy_cred_off;
        internal Label la_title_cred;
        internal Label la_title;
        internal RadioButton rb_proxy_on;
        internal RadioButton rb_proxy_ie;
        internal RadioButton rb_proxy_off;

        /// <summary>
        /// Initialize TS 4 proxy
        /// </summary>
        public FProxy()
        {
            // The controls are built and their events wired here, but they hold no saved data
            // until FProxy_Load runs.
            InitializeComponent();
        }

        #region Gestione form come finestra

        /// <summary>
        /// Gestione finestra - rilasciato il mouse
        /// </summary>
        /// <param name="sender">Option button</param>
        /// <param name="e">Argomenti</param>
        private void FrmMouseUp(System.Object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // Clearing the flag stops FrmMouseMove from moving the form after the button is
            // released.
            this.drag = false;
        }

        /// <summary>
        /// Gestione finestra - mouse premuto
        /// </summary>
        /// <param name="sender">Option button</param>
        /// <param name="e">Argomenti</param>
        private void FrmMouseDown(System.Object sender, System.Windows.Forms.MouseEventArgs e)
        {
            this.drag = true;
            // For example, a cursor at screen X 500 over a form whose Left is 420 gives mousex 80;
            // if the cursor then moves to X 530, FrmMouseMove sets Left to 450.
            this.mousex = System.Windows.Forms.Cursor.Position.X - this.Left;
            this.mousey = System.Windows.Forms.Cursor.Position.Y - this.Top;
        }

        /// <summary>
        /// Gestione finestra - mouse in movimento
        /// </summary>
        /// <param name="sender">Option button</param>
        /// <param name="e">Argomenti</param>
        private void FrmMouseMove(System.Object sender, System.Windows.Forms.MouseEventArgs e)
        {
            // Move events also arrive without a press, so the form moves only during a drag
            // started in FrmMouseDown.
            if (this.drag)
            {
                this.Top = System.Windows.Forms.Cursor.Position.Y - this.mousey;
                this.Left = System.Windows.Forms.Cursor.Position.X - this.mousex;
            }
        }

        #endregion Gestione form come finestra

        /// <summary>
        /// The order matters here: p must be read before populate copies it into the controls, and
        /// SetUI sets only captions, so it does not depend on p.
        /// </summary>
        private void FProxy_Load(object sender, EventArgs e)
        {
            // icona dell'applicazione
            this.Icon = Program.appInstance.Icon;

            //legge l'attuale stato del proxy
            p = ts_proxy.from_ini(IniCommands.iniPath);

            // imposta la user interface
            SetUI();
            // The CheckedChanged handlers still enable or disable the panels during this call,
            // because lock_events suppresses only handle_buttons.
            populate();

            //disabilita il pulsante salva
            Bu_Save.Enabled = false;
        }

        /// <summary>
        /// set the user interface
        /// </summary>
        private void SetUI()
        {
            // Each caption is looked up with the control's own name as the key, so renaming a
            // control also changes the text key it fetches.
            Bu_Save.Text                  = tsglobal.GLS(Program.LauncherLanguageSection, nameof(Bu_Save));
            la_title_settings.Text        = tsglobal.GLS(Program.LauncherLanguageSection, nameof(la_title_settings));
            cb_proxy_bypass_local.Text    = tsglobal.GLS(Program.LauncherLanguageSection, nameof(cb_proxy_bypass_local));
            Label6.Text                   = tsglobal.GLS(Program.LauncherLanguageSection, nameof(Label6));
            label3.Text                   = tsglobal.GLS(Program.LauncherLanguageSection, nameof(label3));
            label5.Text                   = tsglobal.GLS(Program.LauncherLanguageSection, nameof(label5));
            label4.Text                   = tsglobal.GLS(Program.LauncherLanguageSection, nameof(label4));
            rb_proxy_cred_manual.Text     = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_cred_manual));
            rb_proxy_cred_ad.Text         = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_cred_ad));
            rb_proxy_cred_off.Text        = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_cred_off));
            la_title_cred.Text            = tsglobal.GLS(Program.LauncherLanguageSection, nameof(la_title_cred));
            la_title.Text                 = tsglobal.GLS(Program.LauncherLanguageSection, nameof(la_title));
            rb_proxy_on.Text              = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_on));
            rb_proxy_ie.Text              = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_ie));
            rb_proxy_off.Text             = tsglobal.GLS(Program.LauncherLanguageSection, nameof(rb_proxy_off));
        }

        /// <summary>
        /// When the form is shown modally, setting DialogResult closes it, and with Cancel the
        /// caller is told the edits are rejected.
        /// </summary>
        private void quit_Click(object sender, EventArgs e)
        {
            //rifiuta le modifiche, e chiude la finestra di dialogo
            DialogResult = DialogResult.Cancel;
        }

        /// <summary>
        /// Riempie i campi in base allo stato del proxy salvato
        /// </summary>
        private void populate()
        {
            // The lock keeps handle_buttons from turning on Test while the saved values are copied
            // into the controls.
            lock_events = true;

            // modalità
            switch (p.mode)
            {
                // Any mode value not matched here changes no radio button, so the designer's
                // checked Off option stays selected.
                case ts_proxy_mode.Off:
                    rb_proxy_off.Checked = true;
                    break;
                case ts_proxy_mode.IPS:
                    rb_proxy_ie.Checked = true;
                    break;
                case ts_proxy_mode.Manual:
                    rb_proxy_on.Checked = true;
                    break;
            }

            // parametri di configurazione
            tb_proxy_url.Text = p.url;
            // NumericUpDown.Value throws if it is given a number outside its Minimum and Maximum,
            // which here are 0 and the designer's 65353.
            nud_port.Value = p.port;

            // credenziali
            switch (p.credentials_mode)
            {
                // Any credentials mode not matched here leaves the designer's default, where no
                // credentials are selected.
                case ts_proxy_credentials.Off:
                    rb_proxy_cred_off.Checked = true;
                    break;
                case ts_proxy_credentials.DefCred:
                    rb_proxy_cred_ad.Checked = true;
                    break;
                case ts_proxy_credentials.Specific:
                    rb_proxy_cred_manual.Checked = true;
                    break;
            }
            // User and password are filled whatever the credentials mode is, and set_proxy later
            // builds credentials from them whenever both are non-empty.
            tb_proxy_user.Text = p.user;
            tb_proxy_psw.Text = p.pass;

            // flag - ByPass sul proxy locale
            cb_proxy_bypass_local.Checked = p.BypassProxyOnLocal;

            lock_events = false;
        }

        /// <summary>
        /// All three mode radios share this handler, and it runs for the radio that loses its check
        /// as well as for the one that gains it. The result depends only on rb_proxy_on, so running
        /// it twice gives the same panel state.
        /// </summary>
        private void rb_proxy_CheckedChanged(object sender, EventArgs e)
        {
            // abilita il blocco di parametri
            if (rb_proxy_on.Checked)
            {
                // abilita il pannello con i parametri di configurazione
                Pa_Settings.Enabled = true;

                // seleziona l'utente
                tb_proxy_user.SelectAll();
                tb_proxy_user.Focus();
            } // if
            else
            {
                // disabilita il pannello con i parametri di configurazione
                Pa_Settings.Enabled = false;
            } // if else

            // abilita/disabilita pulsanti in base alla presenza di modifiche
            handle_buttons();
        }

        /// <summary>
        /// All three credentials radios share this handler, and only rb_proxy_cred_manual decides
        /// whether the user and password panel is enabled.
        /// </summary>
        private void rb_proxy_cred_CheckedChanged(object sender, EventArgs e)
        {
            // abilita il blocco delle credenziali manuali
            if (rb_proxy_cred_manual.Checked)
            {
                // abilita il pannello in cui inserire manualmente le credenziali
                pa_cred_manual.Enabled = true;

                // seleziona l'utente
                tb_proxy_user.SelectAll();
                tb_proxy_user.Focus();
            } // if
            else
            {
                // disabilita il pannello in cui inserire manualmente le credenziali
                pa_cred_manual.Enabled = false;
            } // if else

            // abilita/disabilita pulsanti in base alla presenza di modifiche
            handle_buttons();
        }

        /// <summary>
        /// This replaces p with a new object built only from the controls, so values loaded from
        /// the ini survive only as far as they are still shown in the controls. The radios in each
        /// group are mutually exclusive, so at most one branch per group assigns a value.
        /// </summary>
        private void set_proxy()
        {
            p = new ts_proxy();

            // modalità
            if (rb_proxy_off.Checked)
            {
                p.mode = ts_proxy_mode.Off;
            }
            if (rb_proxy_ie.Checked)
            {
                p.mode = ts_proxy_mode.IPS;
            }
            if (rb_proxy_on.Checked)
            {
                p.mode = ts_proxy_mode.Manual;
            }

            // parametri di configurazione
            p.url = tb_proxy_url.Text.Trim();
            // The control's range of 0 to 65353 fits in an int, so this cast loses nothing except
            // any fractional part.
            p.port = (int)nud_port.Value;

            // credenziali
            if (rb_proxy_cred_off.Checked)
            {
                p.credentials_mode = ts_proxy_credentials.Off;
            }
            if (rb_proxy_cred_ad.Checked)
            {
                p.credentials_mode = ts_proxy_credentials.DefCred;
            }
            if (rb_proxy_cred_manual.Checked)
            {
                p.credentials_mode = ts_proxy_credentials.Specific;
            }

            // testo
            string user = tb_proxy_user.Text.Trim();
            string psw = tb_proxy_psw.Text.Trim();

            // crea le credenziali
            if ((user.Length > 0) && (psw.Length > 0))
            {
                // Credentials are built whenever both trimmed fields are non-empty, whatever
                // credentials mode was chosen; for example, user "u1" with a blank password gives
                // null.
                p.credentials = new NetworkCredential(user, psw);
            }
            else
            {
                p.credentials = null;
            }

            // flag - ByPass sul proxy locale
            p.BypassProxyOnLocal = cb_proxy_bypass_local.Checked;
        }

        /// <summary>
        /// Input is checked only in manual mode, and off and IPS go straight to the test. A failed
        /// check returns before set_proxy, so p and the button states are left as they were.
        /// </summary>
        private void Bu_Test_Click(object sender, EventArgs e)
        {
            // controlla la validità dell'URL del proxy
            if (rb_proxy_on.Checked)
            {
                // controlla la validità dell'indirizzo del proxy
                if (!common.IsValidUri(tb_proxy_url.Text.Trim()))
                {
                    // notifica l'utente
                    MessageBox.Show(tsglobal.GLS(Program.LauncherLanguageSection, "url_notValid"), tsglobal.GLS(Program.LauncherLanguageSection, "proxySettings"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                    // seleziona il puntatore
                    tb_proxy_url.SelectAll();
                    tb_proxy_url.Focus();
                    return;
                } // if

                // controlla la validità della coppia user/password
                if (rb_proxy_cred_manual.Checked)
                {
                    // The values are trimmed the same way as in set_proxy, so a password made only
                    // of spaces counts as empty here.
                    string user = tb_proxy_user.Text.Trim();
                    string psw = tb_proxy_psw.Text.Trim();

                    // verifica che l'utente abbia inserito dati validi
                    if ((user.Length == 0) || (psw.Length == 0))
                    {
                        // notifica l'utente
                        MessageBox.Show(tsglobal.GLS(Program.LauncherLanguageSection, "credential_notValid"), tsglobal.GLS(Program.LauncherLanguageSection, "proxySettings"), MessageBoxButtons.OK, MessageBoxIcon.Warning);

                        // seleziona il puntatore
                        tb_proxy_user.SelectAll();
                        tb_proxy_user.Focus();
                        return;
                    } // if
                } // if
            }

            // imposta il proxy in base all'attuale stato del form
            set_proxy();

            // verifica la connessione HTTP
            if (p.test_http(Program.appInstance.URL_Test))
            {
                // notifica l'utente
                MessageBox.Show(tsglobal.GLS(Program.LauncherLanguageSection, "connection_success"), tsglobal.GLS(Program.LauncherLanguageSection, "validProxy"), MessageBoxButtons.OK, MessageBoxIcon.Information);

                // disattiva il pulsante test
                Bu_Test.Enabled = false;

                // attiva il pulsante salva
                Bu_Save.Enabled = true;
                // Test is disabled after a success, so it is enabled again only when a handled
                // edit calls handle_buttons, and that same call disables Save.
                Bu_Save.Focus();
            } // if
            else
            {
                // notifica l'utente
                MessageBox.Show(tsglobal.GLS(Program.LauncherLanguageSection, "check_inserted_params"), tsglobal.GLS(Program.LauncherLanguageSection, "connection_fail"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            } // if
        }

        /// <summary>
        /// Nothing is written to the ini file here; the dialog only closes with OK, and p holds
        /// whatever set_proxy built at the last test.
        /// </summary>
        private void Bu_Save_Click(object sender, EventArgs e)
        {
            //chiude la finestra e conferma le modifiche
            DialogResult = DialogResult.OK;
        }

        private void tb_proxy_url_TextChanged(object sender, EventArgs e)
        {
            // abilita/disabilita pulsanti in base alla presenza di modifiche
            handle_buttons();
        }

        private void nud_port_ValueChanged(object sender, EventArgs e)
        {
            // abilita/disabilita pulsanti in base alla presenza di modifiche
            handle_buttons();
        }

        /// <summary>
        /// abilita/disabilita pulsanti in base alla presenza di modifiche
        /// </summary>
        public void handle_buttons()
        {
            // While populate holds the lock, nothing changes, so Save keeps the disabled state
            // that FProxy_Load sets.
            if (!lock_events)
            {
                // abilita il pulsante
                Bu_Test.Enabled = true;

                // disabilita il pulsante
                Bu_Save.Enabled = false;
            } // if
        }

        /// <summary>
        /// Only components is disposed here; the child controls are released by the base Form
        /// disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The designer defaults are a disabled settings panel and credentials panel, Off selected
        /// in both groups, port 3128, bypass checked and Save disabled. The form, pa_tutto, both
        /// panels and both titles are wired to the three drag handlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.pa_tutto = new System.Windows.Forms.Panel();
            this.quit = new System.Windows.Forms.Button();
            this.Bu_Save = new System.Windows.Forms.Button();
            this.Bu_Test = new System.Windows.Forms.Button();
            this.Pa_Settings = new System.Windows.Forms.Panel();
            this.la_title_settings = new System.Windows.Forms.Label();
            this.nud_port = new System.Windows.Forms.NumericUpDown();
            this.cb_proxy_bypass_local = new System.Windows.Forms.CheckBox();
            this.Label6 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.tb_proxy_url = new System.Windows.Forms.TextBox();
            this.pa_cred_manual = new System.Windows.Forms.Panel();
            this.tb_proxy_psw = new System.Windows.Forms.TextBox();
            this.tb_proxy_user = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.rb_proxy_cred_manual = new System.Windows.Forms.RadioButton();
            this.rb_proxy_cred_ad = new System.Windows.Forms.RadioButton();
            this.rb_proxy_cred_off = new System.Windows.Forms.RadioButton();
            this.la_title_cred = new System.Windows.Forms.Label();
            this.la_title = new System.Windows.Forms.Label();
            this.rb_proxy_on = new System.Windows.Forms.RadioButton();
            this.rb_proxy_ie = new System.Windows.Forms.RadioButton();
            this.rb_proxy_off = new System.Windows.Forms.RadioButton();
            this.pa_tutto.SuspendLayout();
            this.Pa_Settings.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nud_port)).BeginInit();
            this.pa_cred_manual.SuspendLayout();
            this.SuspendLayout();
            // 
            // pa_tutto
            // 
            this.pa_tutto.BackColor = System.Drawing.Color.White;
            this.pa_tutto.Controls.Add(this.quit);
            this.pa_tutto.Controls.Add(this.Bu_Save);
            this.pa_tutto.Controls.Add(this.Bu_Test);
            this.pa_tutto.Controls.Add(this.Pa_Settings);
            this.pa_tutto.Controls.Add(this.la_title);
            this.pa_tutto.Controls.Add(this.rb_proxy_on);
            this.pa_tutto.Controls.Add(this.rb_proxy_ie);
            this.pa_tutto.Controls.Add(this.rb_proxy_off);
            this.pa_tutto.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pa_tutto.Location = new System.Drawing.Point(3, 3);
            this.pa_tutto.Name = "pa_tutto";
            this.pa_tutto.Size = new System.Drawing.Size(391, 458);
            this.pa_tutto.TabIndex = 1;
            this.pa_tutto.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.pa_tutto.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.pa_tutto.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // quit
            // 
            this.quit.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            this.quit.AutoSize = true;
            this.quit.BackColor = System.Drawing.Color.Transparent;
            this.quit.Cursor = System.Windows.Forms.Cursors.Hand;
            this.quit.FlatAppearance.BorderSize = 0;
            this.quit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.quit.Image = global::Launcher.Properties.Resources.close;
            this.quit.Location = new System.Drawing.Point(355, 0);
            this.quit.Name = "quit";
            this.quit.Size = new System.Drawing.Size(36, 36);
            this.quit.TabIndex = 101;
            this.quit.UseVisualStyleBackColor = false;
            this.quit.Click += new System.EventHandler(this.quit_Click);
            // 
            // Bu_Save
            // 
            this.Bu_Save.Enabled = false;
            this.Bu_Save.Image = global::Launcher.Properties.Resources.save_4_32x32;
            this.Bu_Save.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.Bu_Save.Location = new System.Drawing.Point(199, 410);
            this.Bu_Save.Name = "Bu_Save";
            this.Bu_Save.Size = new System.Drawing.Size(175, 35);
            this.Bu_Save.TabIndex = 22;
            this.Bu_Save.Text = "  Applica e Chiudi";
            this.Bu_Save.UseVisualStyleBackColor = true;
            this.Bu_Save.Click += new System.EventHandler(this.Bu_Save_Click);
            // 
            // Bu_Test
            // 
            this.Bu_Test.AutoSize = true;
            this.Bu_Test.FlatAppearance.BorderSize = 0;
            this.Bu_Test.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bu_Test.Image = global::Launcher.Properties.Resources.verifica_connessione;
            this.Bu_Test.Location = new System.Drawing.Point(10, 410);
            this.Bu_Test.Name = "Bu_Test";
            this.Bu_Test.Size = new System.Drawing.Size(175, 35);
            this.Bu_Test.TabIndex = 21;
            this.Bu_Test.UseVisualStyleBackColor = false;
            this.Bu_Test.Click += new System.EventHandler(this.Bu_Test_Click);
            // 
            // Pa_Settings
            // 
            this.Pa_Settings.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            this.Pa_Settings.Controls.Add(this.la_title_settings);
            this.Pa_Settings.Controls.Add(this.nud_port);
            this.Pa_Settings.Controls.Add(this.cb_proxy_bypass_local);
            this.Pa_Settings.Controls.Add(this.Label6);
            this.Pa_Settings.Controls.Add(this.label3);
            this.Pa_Settings.Controls.Add(this.tb_proxy_url);
            this.Pa_Settings.Controls.Add(this.pa_cred_manual);
            this.Pa_Settings.Controls.Add(this.rb_proxy_cred_manual);
            this.Pa_Settings.Controls.Add(this.rb_proxy_cred_ad);
            this.Pa_Settings.Controls.Add(this.rb_proxy_cred_off);
            this.Pa_Settings.Controls.Add(this.la_title_cred);
            this.Pa_Settings.Enabled = false;
            this.Pa_Settings.Location = new System.Drawing.Point(0, 108);
            this.Pa_Settings.Name = "Pa_Settings";
            this.Pa_Settings.Size = new System.Drawing.Size(391, 291);
            this.Pa_Settings.TabIndex = 4;
            this.Pa_Settings.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.Pa_Settings.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.Pa_Settings.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // la_title_settings
            // 
            this.la_title_settings.AutoSize = true;
            this.la_title_settings.Font = new System.Drawing.Font("Dax-Regular", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.la_title_settings.Location = new System.Drawing.Point(3, 6);
            this.la_title_settings.Name = "la_title_settings";
            this.la_title_settings.Size = new System.Drawing.Size(136, 21);
            this.la_title_settings.TabIndex = 21;
            this.la_title_settings.Text = "Parametri Proxy";
            // 
            // nud_port
            // 
            this.nud_port.Location = new System.Drawing.Point(317, 52);
            this.nud_port.Maximum = new decimal(new int[] { 65353, 0, 0, 0 });
            this.nud_port.Name = "nud_port";
            this.nud_port.Size = new System.Drawing.Size(71, 25);
            this.nud_port.TabIndex = 2;
            this.nud_port.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.nud_port.UpDownAlign = System.Windows.Forms.LeftRightAlignment.Left;
            this.nud_port.Value = new decimal(new int[] { 3128, 0, 0, 0 });
            this.nud_port.ValueChanged += new System.EventHandler(this.nud_port_ValueChanged);
            // 
            // cb_proxy_bypass_local
            // 
            this.cb_proxy_bypass_local.AutoSize = true;
            this.cb_proxy_bypass_local.Checked = true;
            this.cb_proxy_bypass_local.CheckState = System.Windows.Forms.CheckState.Checked;
            this.cb_proxy_bypass_local.Location = new System.Drawing.Point(7, 83);
            this.cb_proxy_bypass_local.Name = "cb_proxy_bypass_local";
            this.cb_proxy_bypass_local.Size = new System.Drawing.Size(146, 21);
            this.cb_proxy_bypass_local.TabIndex = 3;
            this.cb_proxy_bypass_local.Text = "BypassProxyOnLocal";
            this.cb_proxy_bypass_local.UseVisualStyleBackColor = true;
            // 
            // Label6
            // 
            this.Label6.AutoSize = true;
            this.Label6.Location = new System.Drawing.Point(314, 32);
            this.Label6.Name = "Label6";
            this.Label6.Size = new System.Drawing.Size(74, 17);
            this.Label6.TabIndex = 19;
            this.Label6.Text = "Server port";
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(9, 32);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(64, 17);
            this.label3.TabIndex = 18;
            this.label3.Text = "Server url";
            // 
            // tb_proxy_url
            // 
            this.tb_proxy_url.Location = new System.Drawing.Point(7, 52);
            this.tb_proxy_url.MaxLength = 255;
            this.tb_proxy_url.Name = "tb_proxy_url";
            this.tb_proxy_url.Size = new System.Drawing.Size(303, 25);
            this.tb_proxy_url.TabIndex = 1;
            this.tb_proxy_url.TextChanged += new System.EventHandler(this.tb_proxy_url_TextChanged);
            // 
            // pa_cred_manual
            // 
            this.pa_cred_manual.Controls.Add(this.tb_proxy_psw);
            this.pa_cred_manual.Controls.Add(this.tb_proxy_user);
            this.pa_cred_manual.Controls.Add(this.label5);
            this.pa_cred_manual.Controls.Add(this.label4);
            this.pa_cred_manual.Enabled = false;
            this.pa_cred_manual.Location = new System.Drawing.Point(8, 207);
            this.pa_cred_manual.Name = "pa_cred_manual";
            this.pa_cred_manual.Size = new System.Drawing.Size(381, 78);
            this.pa_cred_manual.TabIndex = 8;
            this.pa_cred_manual.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.pa_cred_manual.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.pa_cred_manual.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // tb_proxy_psw
            // 
            this.tb_proxy_psw.Location = new System.Drawing.Point(45, 41);
            this.tb_proxy_psw.MaxLength = 128;
            this.tb_proxy_psw.Name = "tb_proxy_psw";
            this.tb_proxy_psw.Size = new System.Drawing.Size(325, 25);
            this.tb_proxy_psw.TabIndex = 3;
            this.tb_proxy_psw.UseSystemPasswordChar = true;
            // 
            // tb_proxy_user
            // 
            this.tb_proxy_user.Location = new System.Drawing.Point(45, 12);
            this.tb_proxy_user.MaxLength = 128;
            this.tb_proxy_user.Name = "tb_proxy_user";
            this.tb_proxy_user.Size = new System.Drawing.Size(325, 25);
            this.tb_proxy_user.TabIndex = 2;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(9, 44);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(30, 17);
            this.label5.TabIndex = 1;
            this.label5.Text = "Psw";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(4, 15);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(35, 17);
            this.label4.TabIndex = 0;
            this.label4.Text = "User";
            // 
            // rb_proxy_cred_manual
            // 
            this.rb_proxy_cred_manual.AutoSize = true;
            this.rb_proxy_cred_manual.Location = new System.Drawing.Point(8, 180);
            this.rb_proxy_cred_manual.Name = "rb_proxy_cred_manual";
            this.rb_proxy_cred_manual.Size = new System.Drawing.Size(145, 21);
            this.rb_proxy_cred_manual.TabIndex = 7;
            this.rb_proxy_cred_manual.Text = "Specifica Credenziali";
            this.rb_proxy_cred_manual.UseVisualStyleBackColor = true;
            this.rb_proxy_cred_manual.CheckedChanged += new System.EventHandler(this.rb_proxy_cred_CheckedChanged);
            // 
            // rb_proxy_cred_ad
            // 
            this.rb_proxy_cred_ad.AutoSize = true;
            this.rb_proxy_cred_ad.Location = new System.Drawing.Point(8, 158);
            this.rb_proxy_cred_ad.Name = "rb_proxy_cred_ad";
            this.rb_proxy_cred_ad.Size = new System.Drawing.Size(303, 21);
            this.rb_proxy_cred_ad.TabIndex = 6;
            this.rb_proxy_cred_ad.Text = "Usa Credenziali Predefinite dell'utente Windows";
            this.rb_proxy_cred_ad.UseVisualStyleBackColor = true;
            this.rb_proxy_cred_ad.CheckedChanged += new System.EventHandler(this.rb_proxy_cred_CheckedChanged);
            // 
            // rb_proxy_cred_off
            // 
            this.rb_proxy_cred_off.AutoSize = true;
            this.rb_proxy_cred_off.Checked = true;
            this.rb_proxy_cred_off.Location = new System.Drawing.Point(8, 136);
            this.rb_proxy_cred_off.Name = "rb_proxy_cred_off";
            this.rb_proxy_cred_off.Size = new System.Drawing.Size(146, 21);
            this.rb_proxy_cred_off.TabIndex = 5;
            this.rb_proxy_cred_off.TabStop = true;
            this.rb_proxy_cred_off.Text = "Nessuna credenziale";
            this.rb_proxy_cred_off.UseVisualStyleBackColor = true;
            this.rb_proxy_cred_off.CheckedChanged += new System.EventHandler(this.rb_proxy_cred_CheckedChanged);
            // 
            // la_title_cred
            // 
            this.la_title_cred.AutoSize = true;
            this.la_title_cred.Font = new System.Drawing.Font("Dax-Regular", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.la_title_cred.Location = new System.Drawing.Point(3, 112);
            this.la_title_cred.Name = "la_title_cred";
            this.la_title_cred.Size = new System.Drawing.Size(146, 21);
            this.la_title_cred.TabIndex = 4;
            this.la_title_cred.Text = "Credenziali Proxy";
            this.la_title_cred.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.la_title_cred.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.la_title_cred.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // la_title
            // 
            this.la_title.AutoSize = true;
            this.la_title.Font = new System.Drawing.Font("Dax-Regular", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.la_title.Location = new System.Drawing.Point(3, 8);
            this.la_title.Name = "la_title";
            this.la_title.Size = new System.Drawing.Size(54, 21);
            this.la_title.TabIndex = 3;
            this.la_title.Text = "Proxy";
            this.la_title.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.la_title.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.la_title.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            // 
            // rb_proxy_on
            // 
            this.rb_proxy_on.AutoSize = true;
            this.rb_proxy_on.Location = new System.Drawing.Point(8, 81);
            this.rb_proxy_on.Name = "rb_proxy_on";
            this.rb_proxy_on.Size = new System.Drawing.Size(210, 21);
            this.rb_proxy_on.TabIndex = 2;
            this.rb_proxy_on.Text = "Attivo (configurazione manuale)";
            this.rb_proxy_on.UseVisualStyleBackColor = true;
            this.rb_proxy_on.CheckedChanged += new System.EventHandler(this.rb_proxy_CheckedChanged);
            // 
            // rb_proxy_ie
            // 
            this.rb_proxy_ie.AutoSize = true;
            this.rb_proxy_ie.Location = new System.Drawing.Point(8, 59);
            this.rb_proxy_ie.Name = "rb_proxy_ie";
            this.rb_proxy_ie.Size = new System.Drawing.Size(256, 21);
            this.rb_proxy_ie.TabIndex = 1;
            this.rb_proxy_ie.Text = "Usa le impostazioni di Internet Explorer";
            this.rb_proxy_ie.UseVisualStyleBackColor = true;
            this.rb_proxy_ie.CheckedChanged += new System.EventHandler(this.rb_proxy_CheckedChanged);
            // 
            // rb_proxy_off
            // 
            this.rb_proxy_off.AutoSize = true;
            this.rb_proxy_off.Checked = true;
            this.rb_proxy_off.Location = new System.Drawing.Point(8, 37);
            this.rb_proxy_off.Name = "rb_proxy_off";
            this.rb_proxy_off.Size = new System.Drawing.Size(44, 21);
            this.rb_proxy_off.TabIndex = 0;
            this.rb_proxy_off.TabStop = true;
            this.rb_proxy_off.Text = "Off";
            this.rb_proxy_off.UseVisualStyleBackColor = true;
            this.rb_proxy_off.CheckedChanged += new System.EventHandler(this.rb_proxy_CheckedChanged);
            // 
            // FProxy
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.LightSteelBlue;
            this.ClientSize = new System.Drawing.Size(397, 464);
            this.ControlBox = false;
            this.Controls.Add(this.pa_tutto);
            this.Font = new System.Drawing.Font("Segoe UI", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FProxy";
            this.Padding = new System.Windows.Forms.Padding(3);
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Proxy Settings";
            this.Load += new System.EventHandler(this.FProxy_Load);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmMouseDown);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmMouseMove);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmMouseUp);
            this.pa_tutto.ResumeLayout(false);
            this.pa_tutto.PerformLayout();
            this.Pa_Settings.ResumeLayout(false);
            this.Pa_Settings.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.nud_port)).EndInit();
            this.pa_cred_manual.ResumeLayout(false);
            this.pa_cred_manual.PerformLayout();
            this.ResumeLayout(false);
        }
    } //FProxy
}
