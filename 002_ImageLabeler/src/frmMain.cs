/*
 * Main application window titled LabelUrPic; closing it stores the access time through
 * TrialImageVersion, which the tests read back as today's day of use.
 */
namespace ImageLabeler
{
    using System;
    using System.Windows.Forms;
    using TrialImage;

    public class frmMain : Form
    {
        public frmMain()
        {
            this.InitializeComponent();
        }

        private void frmMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            new TrialImageVersion().SaveLastAceessDateTime();
        }

        private void InitializeComponent()
        {
            base.SuspendLayout();
            base.Name = "frmMain";
            this.Text = "LabelUrPic";
            base.FormClosed += new FormClosedEventHandler(this.frmMain_FormClosed);
            base.ResumeLayout(false);
        }
    }
}
