// Stand-in for the Windows CE message window (Microsoft.WindowsCE.Forms.MessageWindow).
// It lets the hot-key code run: a hidden desktop window (a NativeWindow) whose handle is Hwnd and
// whose messages reach the overridable WndProc. Messages are System.Windows.Forms.Message, so
// this namespace has no Message type of its own and code importing both namespaces sees one.
using System;
using System.Windows.Forms;

namespace Microsoft.WindowsCE.Forms
{
    /// <summary>
    /// Hidden window that receives messages; subclasses override WndProc and pass on what they do
    /// not handle with base.WndProc.
    /// </summary>
    public class MessageWindow : NativeWindow
    {
        public MessageWindow()
        {
            // Mono's window code needs a caption; an empty one will do.
            CreateParams cp = new CreateParams();
            cp.Caption = "";
            CreateHandle(cp);
        }

        /// <summary>
        /// The window handle, e.g. for registering a hot key to this window.
        /// </summary>
        public IntPtr Hwnd
        {
            get { return Handle; }
        }
    }
}
