/*
 * Polls the open forms every 50 ms on the UI thread that created it, so it only answers boxes
 * shown while that thread pumps messages, as it does inside ShowDialog. Texts collects the message
 * of each box it closes, in order, for tests to assert on. After Dispose stops the timer, new
 * boxes stay open.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

namespace UFIDA.Retail.Components.Tests
{
    /// <summary>
    /// Answers the program's message boxes while a test runs: a timer on the test's thread closes each
    /// message box that opens (Mono's MessageBoxForm) and keeps its text.
    /// </summary>
    internal sealed class MessageBoxes : IDisposable
    {
        /// <summary>
        /// A Windows Forms timer, so Tick runs on the creating thread's message loop and never at
        /// the same time as the code under test.
        /// </summary>
        private readonly Timer timer = new Timer();
        public readonly List<string> Texts = new List<string>();

        public MessageBoxes()
        {
            timer.Interval = 50;
            timer.Tick += delegate
            {
                // The open forms are copied to a list first, because closing a form removes it
                // from Application.OpenForms during the loop.
                foreach (Form form in new List<Form>(EnumerateOpenForms()))
                {
                    if (form.GetType().Name != "MessageBoxForm" || !form.Visible)
                    {
                        continue;
                    }
                    // The message comes from the private field msgbox_text by reflection; if that
                    // field is not found, the box's title is kept instead.
                    FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                    Texts.Add(text == null ? form.Text : Convert.ToString(text.GetValue(form)));
                    // Setting DialogResult before Close makes the ShowDialog call that opened the
                    // box return OK.
                    form.DialogResult = DialogResult.OK;
                    form.Close();
                }
            };
            timer.Start();
        }

        private static IEnumerable<Form> EnumerateOpenForms()
        {
            foreach (Form form in Application.OpenForms)
            {
                yield return form;
            }
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
        }
    }
}
