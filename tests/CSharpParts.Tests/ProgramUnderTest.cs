using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using GPSMissionWM5PPC;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>
    /// The program as Main starts it, on a UI thread of its own, against the server stand-in;
    /// the test looks at its controls and taps them on the UI thread.
    /// </summary>
    public sealed class ProgramUnderTest : IDisposable
    {
        public readonly StandInServer Server = new StandInServer();
        public MainForm Form;
        private readonly Thread ui;

        public ProgramUnderTest(params string[] settings) : this(true, null, settings)
        {
        }

        /// <summary>
        /// Starts the program with the configuration written (or with none), and runs
        /// beforeShown while the start-up dialogs are up.
        /// </summary>
        public ProgramUnderTest(bool writeConfig, Action<ProgramUnderTest> beforeShown, params string[] settings)
        {
            if (writeConfig)
            {
                Game.WriteConfig(Server, settings);
            }
            else
            {
                File.Delete(Path.Combine(LocalDirectoryManager.EnsureDirectory("Config"), GPSMission.GPSMission.ConfigFile));
            }
            bool shown = false;
            ui = new Thread(delegate()
            {
                Form = new MainForm(new Size(240, 320));
                Form.Shown += delegate { shown = true; };
                Application.Run(Form);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Xunit.Assert.True(Game.WaitFor(() => Form != null && Form.IsHandleCreated, 30000), "the main form was not made");
            if (Array.IndexOf(settings, "cheating") >= 0)
            {
                // With cheating the Testrunner comes first; the tests here go on to the game.
                Click("Skip");
            }
            if (beforeShown != null)
            {
                beforeShown(this);
            }
            Xunit.Assert.True(Game.WaitFor(() => shown || !ui.IsAlive, 30000), "the main form did not come up");
        }

        public bool Closed
        {
            get { return !ui.IsAlive; }
        }

        public T OnUi<T>(Func<T> function)
        {
            return (T)Form.Invoke(function);
        }

        public bool WaitFor(Func<bool> condition)
        {
            return Game.WaitFor(() => OnUi(condition), 40000);
        }

        /// <summary>The first control of the type among the form's children, or null.</summary>
        public T Find<T>() where T : Control
        {
            return OnUi(() => Find<T>(Form));
        }

        private static T Find<T>(Control parent) where T : Control
        {
            foreach (Control child in parent.Controls)
            {
                T found = child as T ?? Find<T>(child);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>The first control with the type name among the form's children, or null.</summary>
        public Control Find(string typeName)
        {
            return OnUi(() => Find(Form, typeName));
        }

        private static Control Find(Control parent, string typeName)
        {
            foreach (Control child in parent.Controls)
            {
                Control found = child.GetType().Name == typeName ? child : Find(child, typeName);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>
        /// Taps the control (or its child) at the point, as the player would; the tap runs on the
        /// UI thread without waiting for it, since it may open a dialog.
        /// </summary>
        public void Tap(Control parent, int x, int y)
        {
            Control target = OnUi(() => parent.GetChildAtPoint(new Point(x, y)) ?? parent);
            Form.BeginInvoke(new MethodInvoker(delegate
            {
                typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, new object[] { EventArgs.Empty });
            }));
        }

        /// <summary>Types the text into the control's text box.</summary>
        public void SetText(Control parent, string text)
        {
            OnUi(delegate
            {
                foreach (Control child in parent.Controls)
                {
                    if (child is TextBox)
                    {
                        child.Text = text;
                    }
                }
                return true;
            });
        }

        /// <summary>The texts of the control's children, joined.</summary>
        public string TextsOf(Control control)
        {
            return OnUi(delegate
            {
                string texts = "";
                foreach (Control child in control.Controls)
                {
                    texts += child.Text + "|";
                }
                return texts;
            });
        }

        /// <summary>Presses a key on the main form.</summary>
        public void Press(Keys key)
        {
            Form.BeginInvoke(new MethodInvoker(delegate
            {
                Message message = new Message();
                typeof(Form).GetMethod("ProcessCmdKey", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Form, new object[] { message, key });
            }));
        }

        /// <summary>Clicks the button with the text in any open window (dialogs included).</summary>
        public void Click(string text)
        {
            Button button = null;
            Xunit.Assert.True(WaitFor(delegate
            {
                foreach (System.Windows.Forms.Form open in Application.OpenForms)
                {
                    button = button ?? FindButton(open, text);
                }
                return button != null;
            }), "no button " + text);
            Form.BeginInvoke(new MethodInvoker(button.PerformClick));
        }

        private static Button FindButton(Control parent, string text)
        {
            foreach (Control child in parent.Controls)
            {
                Button found = child is Button && child.Text.Replace("&", "") == text ? (Button)child : FindButton(child, text);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        /// <summary>Teleports with the debug panel (left soft key) to one of its places.</summary>
        public void Teleport(string place)
        {
            Press(Keys.F1);
            Click(place);
            Click("Close");
            Xunit.Assert.True(WaitFor(() => Find<Cheating>() == null), "the debug panel did not close");
        }

        /// <summary>Starts the program with cheating on (the Testrunner skipped) and starts playing.</summary>
        public static ProgramUnderTest Playing()
        {
            ProgramUnderTest program = new ProgramUnderTest("cheating", "True");
            program.StartPlaying();
            return program;
        }

        /// <summary>Waits for the news and taps "start playing".</summary>
        public void StartPlaying()
        {
            Xunit.Assert.True(WaitFor(() => Find<NewsPopup>() != null && Find<NewsPopup>().GetChildAtPoint(new Point(120, 275)) != null), "no start button on the news");
            Tap(Find<NewsPopup>(), 120, 275);
            Xunit.Assert.True(WaitFor(() => Find<NewsPopup>() == null), "the news did not close");
        }

        public void Dispose()
        {
            if (ui.IsAlive)
            {
                OnUi(delegate
                {
                    Form.Close();
                    return true;
                });
                ui.Join(10000);
            }
            Server.Dispose();
        }
    }
}
