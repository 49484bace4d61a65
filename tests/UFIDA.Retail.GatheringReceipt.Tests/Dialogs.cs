using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

namespace UFIDA.Retail.GatheringReceipt.Tests
{
    /// <summary>
    /// Answers the dialogs the payment screen opens while a test runs: a timer on the test's thread hands
    /// each dialog that opens to the handler given for its type, once; message boxes (Mono's
    /// MessageBoxForm) are closed and their texts kept.
    /// </summary>
    internal sealed class Dialogs : IDisposable
    {
        private readonly Timer timer = new Timer();
        private readonly Dictionary<string, Action<Form>> handlers = new Dictionary<string, Action<Form>>();
        private readonly List<Form> handled = new List<Form>();
        public readonly List<string> Messages = new List<string>();
        /// <summary>What the message boxes get: OK (a question takes it as No) unless a test answers Yes.</summary>
        public DialogResult Answer = DialogResult.OK;

        public Dialogs()
        {
            timer.Interval = 100;
            timer.Tick += delegate
            {
                foreach (Form form in Open())
                {
                    if (!form.Visible || handled.Contains(form))
                    {
                        continue;
                    }
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                        Messages.Add(text == null ? form.Text : Convert.ToString(text.GetValue(form)));
                        handled.Add(form);
                        form.DialogResult = Answer;
                        form.Close();
                        continue;
                    }
                    Action<Form> handler;
                    if (handlers.TryGetValue(form.GetType().Name, out handler))
                    {
                        // Queued, so that the timer keeps answering the message boxes the handler's
                        // clicks open.
                        handled.Add(form);
                        form.BeginInvoke(handler, form);
                    }
                }
            };
            timer.Start();
        }

        /// <summary>What to do with a dialog of this type when it opens.</summary>
        public void On(string formType, Action<Form> handler)
        {
            handlers[formType] = handler;
        }

        private static List<Form> Open()
        {
            List<Form> forms = new List<Form>();
            foreach (Form form in Application.OpenForms)
            {
                forms.Add(form);
            }
            return forms;
        }

        /// <summary>Raises a key on a control as if typed.</summary>
        public static void Key(Control control, Keys key)
        {
            MethodInfo onKeyDown = typeof(Control).GetMethod("OnKeyDown", BindingFlags.Instance | BindingFlags.NonPublic);
            onKeyDown.Invoke(control, new object[] { new KeyEventArgs(key) });
        }

        /// <summary>The text box a cashier types into: the control itself, or the one inside its frame.</summary>
        public static TextBox InnerBox(Control control)
        {
            if (control is TextBox)
            {
                return (TextBox)control;
            }
            foreach (Control child in control.Controls)
            {
                TextBox box = InnerBox(child);
                if (box != null)
                {
                    return box;
                }
            }
            return null;
        }

        /// <summary>Types a bill number into a reference and presses Enter.</summary>
        public static void Enter(Control reference, string text)
        {
            TextBox box = InnerBox(reference);
            box.Text = text;
            Key(box, Keys.Enter);
        }

        public static void Press(Control control, char keyChar)
        {
            MethodInfo onKeyPress = typeof(Control).GetMethod("OnKeyPress", BindingFlags.Instance | BindingFlags.NonPublic);
            onKeyPress.Invoke(control, new object[] { new KeyPressEventArgs(keyChar) });
        }

        public static T Field<T>(object owner, string name)
        {
            for (Type type = owner.GetType(); type != null; type = type.BaseType)
            {
                FieldInfo field = type.GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
                if (field != null)
                {
                    return (T)field.GetValue(owner);
                }
            }
            throw new MissingFieldException(owner.GetType().Name, name);
        }

        /// <summary>Lets the form's events and the dialog timer run.</summary>
        public static void Pump(int milliseconds)
        {
            DateTime end = DateTime.Now.AddMilliseconds(milliseconds);
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(10);
            }
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
        }
    }
}
