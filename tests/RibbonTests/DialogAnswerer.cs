using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace RibbonTests
{
    /// <summary>
    /// Answers the modal windows that the code under test shows, as a person would: a timer on the
    /// test's thread (it ticks inside the modal message loop) presses, on each new modal form in turn,
    /// the button with the next answer's text, and records the form's title and text.
    /// </summary>
    public sealed class DialogAnswerer : IDisposable
    {
        private readonly Queue<string> answers;
        private readonly HashSet<Form> handled = new HashSet<Form>();
        private readonly Timer ticker = new Timer { Interval = 200 };
        /// <summary>"title: text" of each modal form seen.</summary>
        public readonly List<string> Seen = new List<string>();

        public DialogAnswerer(params string[] buttonTexts)
        {
            answers = new Queue<string>(buttonTexts);
            ticker.Tick += (sender, e) => Answer();
            ticker.Start();
        }

        private void Answer()
        {
            foreach (Form dialog in Application.OpenForms.Cast<Form>().ToList())
            {
                if (!dialog.Modal || !dialog.Visible || !handled.Add(dialog)) continue;
                // A message box draws its text, held in a private field, instead of showing a label.
                var text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(dialog);
                Seen.Add(dialog.Text + ": " + text);
                var button = dialog.Controls.OfType<Button>().FirstOrDefault(b => answers.Count > 0 && b.Text.Replace("&", "") == answers.Peek());
                if (button == null) dialog.Close();
                else
                {
                    answers.Dequeue();
                    button.PerformClick();
                }
            }
        }

        public void Dispose()
        {
            ticker.Stop();
            ticker.Dispose();
        }
    }
}
