/*
 * Shows a registration dialog that stands between startup and the main window. On load it reads a
 * status string from TrialImageVersion.Regedit(10) and branches on its prefix: "123" shows the
 * rest as a notice and keeps the dialog open, "456" opens frmMain at once, and any other non-null
 * value is shown as an error before closing. Register checks the typed key against a fixed string
 * and writes the registered value; Skip proceeds without either. Every path to frmMain hides this
 * form, shows frmMain modally, and closes this form only after frmMain returns.
 */
namespace ImageLabeler
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    using TrialImage;

    public class frmRegister : Form
    {
        private IContainer components;
        private Label label1;
        private TextBox txtKey;
        private Button btnSkip;
        private Button btnRegister;

        public frmRegister()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// An empty key is rejected first. Otherwise the text must match the fixed string exactly,
        /// including case and spaces. If WriteRegisteredValue returns false, the dialog stays open.
        /// </summary>
        private void btnRegister_Click(object sender, EventArgs e)
        {
            if (this.txtKey.Text.Length <= 0)
            {
                MessageBox.Show("Please enter a valid key to register.", "LabelUrPic : Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            else
            {
                if (this.txtKey.Text.ToString() == "1234567890")
                {
                    bool flag = new TrialImageVersion().WriteRegisteredValue();
                    if (flag)
                    {
                        // ShowDialog blocks until frmMain closes, so Close runs only after the
                        // main window is dismissed.
                        base.Hide();
                        new frmMain().ShowDialog();
                        base.Close();
                    }
                    else
                    {
                        MessageBox.Show("Failed to register.", "LabelUrPic : Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    }
                }
                else
                {
                    MessageBox.Show("Invalid Key.", "LabelUrPic : Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
            }
        }

        private void btnSkip_Click(object sender, EventArgs e)
        {
            base.Hide();
            new frmMain().ShowDialog();
            base.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// A null result matches no branch, so the dialog stays open for key entry.
        /// </summary>
        private void frmRegister_Load(object sender, EventArgs e)
        {
            TrialImageVersion version = new TrialImageVersion();
            string str = version.Regedit(10);
            if (str != null)
            {
                if (str.StartsWith("123"))
                {
                    // Substring(3) drops the three-character prefix; for example, "123abc" shows
                    // "abc".
                    MessageBox.Show(str.Substring(3), "LabelUrPic", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    base.BringToFront();
                }
                else
                {
                    if (str.StartsWith("456"))
                    {
                        base.Hide();
                        new frmMain().ShowDialog();
                        base.Close();
                    }
                    else
                    {
                        MessageBox.Show(str, "LabelUrPic", MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        base.Close();
                    }
                }
            }
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager manager = new System.ComponentModel.ComponentResourceManager(typeof(frmRegister));
            this.label1 = new Label();
            this.txtKey = new TextBox();
            this.btnSkip = new Button();
            this.btnRegister = new Button();
            base.SuspendLayout();
            this.label1.AutoSize = true;
            this.label1.BackColor = Color.Transparent;
            this.label1.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.label1.Location = new Point(28, 41);
            this.label1.Name = "label1";
            this.label1.Size = new Size(83, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Register Key:";
            this.txtKey.Location = new Point(113, 38);
            this.txtKey.Name = "txtKey";
            this.txtKey.Size = new Size(401, 20);
            this.txtKey.TabIndex = 1;
            this.btnSkip.BackgroundImage = (Image) manager.GetObject("btnSkip.BackgroundImage");
            this.btnSkip.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.btnSkip.Location = new Point(201, 74);
            this.btnSkip.Name = "btnSkip";
            this.btnSkip.Size = new Size(75, 23);
            this.btnSkip.TabIndex = 2;
            this.btnSkip.Text = "Skip";
            this.btnSkip.UseVisualStyleBackColor = true;
            this.btnSkip.Click += new EventHandler(this.btnSkip_Click);
            this.btnRegister.BackgroundImage = (Image) manager.GetObject("btnRegister.BackgroundImage");
            this.btnRegister.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Bold, GraphicsUnit.Point, 0);
            this.btnRegister.Location = new Point(291, 74);
            this.btnRegister.Name = "btnRegister";
            this.btnRegister.Size = new Size(75, 23);
            this.btnRegister.TabIndex = 3;
            this.btnRegister.Text = "Register";
            this.btnRegister.UseVisualStyleBackColor = true;
            this.btnRegister.Click += new EventHandler(this.btnRegister_Click);
            base.AutoScaleDimensions = new SizeF(6f, 13f);
            base.AutoScaleMode = AutoScaleMode.Font;
            this.BackgroundImage = (Image) manager.GetObject("$this.BackgroundImage");
            base.ClientSize = new Size(589, 118);
            base.Controls.Add(this.btnRegister);
            base.Controls.Add(this.btnSkip);
            base.Controls.Add(this.txtKey);
            base.Controls.Add(this.label1);
            base.Icon = (Icon) manager.GetObject("$this.Icon");
            base.MaximumSize = new Size(597, 152);
            base.MinimumSize = new Size(597, 152);
            base.Name = "frmRegister";
            this.Text = "Register";
            base.Load += new EventHandler(this.frmRegister_Load);
            base.ResumeLayout(false);
            base.PerformLayout();
        }

        /// <summary>
        /// Application.Run starts a separate message loop for frmMain. Nothing in this file calls
        /// it.
        /// </summary>
        public static void ThreadProc()
        {
            Application.Run(new frmMain());
        }
    }
}
