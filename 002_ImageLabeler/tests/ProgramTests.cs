/*
 * Runs the real program end to end: each test clears or seeds the trial record under
 * HKLM\Software\SecurityApp, starts a message loop, and a polling timer records and drives each
 * form that reaches the top. Assertions compare that ordered list and the record read back through
 * SimpleCrypt. Tests run one at a time because they share the registry key and
 * Application.OpenForms.
 */
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace ImageLabeler.Tests
{
    using System;
    using System.Collections.Generic;
    using System.Reflection;
    using System.Windows.Forms;
    using Microsoft.Win32;
    using TrialImage;
    using Xunit;

    public class ProgramTests
    {
        /// <summary>
        /// Recorded as caption "LabelUrPic", a colon, then the message; shown when the stored day
        /// of use lies after today, as in P3.
        /// </summary>
        private const string Refused = "LabelUrPic: You have change your system Date manually,you are un-authorized to use the application.";
        private readonly TrialImageVersion trial = new TrialImageVersion();

        // Every test starts with no record, or one that it writes the way WriteValue writes it.
        public ProgramTests()
        {
            Registry.LocalMachine.DeleteSubKeyTree(@"Software\SecurityApp", false);
        }

        private static string Day(int offset)
        {
            return DateTime.Today.AddDays(offset).ToString("dd/MM/yyyy");
        }

        private static RegistryKey Key()
        {
            return Registry.LocalMachine.CreateSubKey(@"Software\SecurityApp");
        }

        private void WriteRecord(int firstOffset, int lastOffset, int usedOffset)
        {
            Key().SetValue("System_In", trial.SimpleCrypt(Day(firstOffset)) + ";" + trial.SimpleCrypt(Day(lastOffset)));
            Key().SetValue("System_Used", trial.SimpleCrypt(Day(usedOffset)));
        }

        private string Read(string name)
        {
            return trial.SimpleCrypt((string)Key().GetValue(name));
        }

        private static void Click(Form form, string button)
        {
            ((Button)form.Controls[button]).PerformClick();
        }

        private static Action<Form> TypeKeyAndRegister(string key)
        {
            return form => { form.Controls["txtKey"].Text = key; Click(form, "btnRegister"); };
        }

        // Runs start under a timer that, each time another form comes to the top, records it
        // (a message box as "caption: text") and hands it to the next step; with no step left it closes it.
        private static List<string> Run(Action start, params Action<Form>[] steps)
        {
            var seen = new List<string>();
            Form top = null;
            using (var timer = new Timer { Interval = 200 })
            {
                timer.Tick += (sender, e) =>
                {
                    // Skips a tick when nothing is open or the top form was already handled, so a
                    // form is handled once each time it reaches the top.
                    if (Application.OpenForms.Count == 0 || Application.OpenForms[Application.OpenForms.Count - 1] == top)
                    {
                        return;
                    }
                    var form = top = Application.OpenForms[Application.OpenForms.Count - 1];
                    // Message boxes are told apart by a private msgbox_text field; other forms are
                    // recorded by Name.
                    var text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(form);
                    seen.Add(text == null ? form.Name : form.Text + ": " + text);
                    // The nth form seen gets the nth step; a null step, or none left, closes the
                    // form, which is how P5 dismisses each error box and how the last form ends
                    // the run.
                    var step = seen.Count <= steps.Length ? steps[seen.Count - 1] : null;
                    if (step == null)
                    {
                        form.Close();
                    }
                    else
                    {
                        // BeginInvoke lets this tick handler return first; the step then runs from
                        // the message loop.
                        form.BeginInvoke((Action)(() => step(form)));
                    }
                };
                timer.Start();
                start();
            }
            return seen;
        }

        private static List<string> StartProgram(params Action<Form>[] steps)
        {
            return Run(() => Application.Run(new frmRegister()), steps);
        }

        [Fact]
        public void P1_P6_FirstStartOpensRegisterAndSkipOpensMainWindow()
        {
            var seen = StartProgram(form => Click(form, "btnSkip"));

            Assert.Equal(new[] { "frmRegister", "frmMain" }, seen);
            // Read decrypts the whole stored string, so the plain separator comes back as
            // SimpleCrypt(";") between the two dates; a first start records today through ten days
            // ahead.
            Assert.Equal(Day(0) + trial.SimpleCrypt(";") + Day(10), Read("System_In"));
        }

        [Fact]
        public void P2_StartWithinTrialShowsDaysLeftThenRegister()
        {
            // Window from three days ago to seven days ahead, last used yesterday, so seven days
            // remain.
            WriteRecord(-3, 7, -1);

            Assert.Equal(new[] { "LabelUrPic: You have 7 days remaining in your free trial period.", "frmRegister" }, StartProgram());
        }

        [Fact]
        public void P3_RefusedStartShowsTheRefusalAndEnds()
        {
            WriteRecord(-3, 7, 1);

            Assert.Equal(new[] { Refused }, StartProgram());
            Assert.Equal(Day(1), Read("System_Used"));
        }

        [Fact]
        public void P4_P7_RegisteredStartOpensMainWindowAndClosingRecordsTheDayOfUse()
        {
            WriteRecord(-3, 7, -1);
            trial.WriteRegisteredValue();

            Assert.Equal(new[] { "frmMain" }, StartProgram());
            // Closing the main window replaced yesterday's day of use with today.
            Assert.Equal(Day(0), Read("System_Used"));
        }

        [Fact]
        public void P5_RegisterRefusesEmptyAndWrongKeysThenRegistersTheRightOne()
        {
            // Each null step closes the error box after a failed attempt, bringing the register
            // form back on top for the next key.
            var seen = StartProgram(
                TypeKeyAndRegister(""), null,
                TypeKeyAndRegister("123"), null,
                TypeKeyAndRegister("1234567890"));

            Assert.Equal(new[]
            {
                "frmRegister", "LabelUrPic : Error: Please enter a valid key to register.",
                "frmRegister", "LabelUrPic : Error: Invalid Key.",
                "frmRegister", "frmMain",
            }, seen);
            Assert.Equal("456", trial.Regedit(10));
        }

        [Fact]
        public void P8_ThreadProcRunsTheMainWindow()
        {
            // ThreadProc runs as the start action; with no steps its main window is closed as soon
            // as it is seen.
            Assert.Equal(new[] { "frmMain" }, Run(frmRegister.ThreadProc));
        }
    }
}
