using System;
using System.Windows.Forms;
using SeldeTor;
using System.Drawing;
using System.Collections;

namespace GPSMissionWM5PPC
{
    /// <summary>
    /// Base for every screen. Subclasses supply a layout for each supported resolution, and the
    /// host forwards key presses through ProcessKeyEvent.
    /// </summary>
    public abstract class BaseScreen : UserControl
    {
        public BaseScreen() : base() 
        {
        }


        private System.ComponentModel.IContainer components;


        public abstract void RefreshMedia();
        protected void Layout(Resolution resolution)
        {
            // Any resolution other than the two listed leaves the controls at their default
            // positions and sizes, and loads no artwork.
            switch (resolution)
            {
                case Resolution.WIDTH_240_HEIGHT_320: Layout_240x320();
                    break;
                case Resolution.WIDTH_480_HEIGHT_640: Layout_480x640();
                    break;
                default: break;
            }
        }

        protected abstract void Layout_240x320();
        protected abstract void Layout_480x640();
        public virtual void ProcessKeyEvent(KeyEventArgs e) { }
        public virtual void enableUpdates() { }
        public virtual void disableUpdates() { }


        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
        }
        #endregion

        /// <summary>
        /// Draws each wrapped line one text-height lower than the last. For example, with a line
        /// height of 13, line 2 starts at position.Y + 26 and its rectangle is 26 pixels shorter
        /// than size.Height.
        /// </summary>
        protected void DrawText(String[] paragraphs, Graphics graph, Font font, Brush brush, Point position, Size size)
        {
            ArrayList lines = WrapText(paragraphs, graph, font, size);
            // The height of one capital letter is used as the line spacing for every line.
            SizeF sf = graph.MeasureString("A", font);

            for (int i = 0; i < lines.Count; i++)
            {
                Rectangle d = new Rectangle(position.X,
      position.Y + (i * (int)sf.Height),
size.Width,
size.Height - (i * (int)sf.Height));

                graph.DrawString((string)lines[i], font, brush, d);

            }

        }

        /// <summary>
        /// Returns one entry per wrapped line. Every paragraph adds at least one entry, even an
        /// empty paragraph.
        /// </summary>
        protected ArrayList WrapText(String[] paragraphs, Graphics graph, Font font, Size size)
        {
            ArrayList output = new ArrayList();

            foreach (string paragraph in paragraphs)
            {

                // Split the text by words using System.String.Split().
                string[] words = paragraph.Split(' ');

                // This integer stores the position of the next word to 
                // be added to the current line.
                int currentWord = 0;
                string currentString = "";
                float currentWidth = 0;
                // Each pass either consumes a word or flushes the current line. If the word is
                // flushed while the line is non-empty, it is retried on the next pass against an
                // empty line.
                while (currentWord <= words.GetUpperBound(0))
                {

                    SizeF stringSize = graph.MeasureString(words[currentWord] + " ", font);

                    bool forceNewLine = false;
                    // A word that contains a line break still goes through the fit test below.
                    // When it fits, it is added first and the line is ended after it.
                    if (words[currentWord].IndexOf("\n")!=-1)
                    {
                        forceNewLine = true;
                    }

                    // The width includes a trailing space. The test is strictly less than the area
                    // width, so a word that exactly fills the width moves to the next line.
                    if (currentWidth + stringSize.Width < size.Width)
                    {
                        // The string still fits are the area, so we add this word
                        // and move to the next.
                        currentString = currentString + words[currentWord] + " ";
                        currentWidth = currentWidth + stringSize.Width;
                        currentWord = currentWord + 1;
                    }
                    else
                    {
                        // current string len is zero
                        // also - this code will only work correctly as long as you
                        // wrap with the largest needed string width first. Otherwise
                        // overflow will occur
                        if (currentWidth == 0)
                        {
                            // A single word wider than the area becomes a line of its own without
                            // wrapping, and it may be drawn past the right edge.
                            currentString = words[currentWord];
                            currentWord = currentWord + 1;
                        }
                        // The string would be too long if we added this word, so
                        // we add the string to the list of lines and reset it.
                        forceNewLine = true;
                    }

                    if (forceNewLine)
                    {
                        // When the last word itself forces a new line, the paragraph ends with an
                        // empty line added after the loop.
                        output.Add(currentString);
                        currentString = "";
                        currentWidth = 0;
                    }
}

               // Add the last string we constructed to the set of output lines.
               output.Add(currentString);
            }


            return output;
        }
    }
}
