using System;
using System.Drawing;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using GPSMissionWM5PPC;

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

        public ProgramUnderTest(params string[] settings)
        {
            Game.WriteConfig(Server, settings);
            ManualResetEvent shown = new ManualResetEvent(false);
            ui = new Thread(delegate()
            {
                Form = new MainForm(new Size(240, 320));
                Form.Shown += delegate { shown.Set(); };
                Application.Run(Form);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            Xunit.Assert.True(shown.WaitOne(30000), "the main form did not come up");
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

        /// <summary>Taps the child of the control at the point, as the player would.</summary>
        public void Tap(Control parent, int x, int y)
        {
            OnUi(delegate
            {
                Control target = parent.GetChildAtPoint(new Point(x, y));
                Xunit.Assert.True(target != null, "nothing to tap at " + x + "," + y);
                typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, new object[] { EventArgs.Empty });
                return true;
            });
        }

        public void Dispose()
        {
            OnUi(delegate
            {
                Form.Close();
                return true;
            });
            ui.Join(10000);
            Server.Dispose();
        }
    }
}
