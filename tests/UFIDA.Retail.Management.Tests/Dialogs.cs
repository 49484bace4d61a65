using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

namespace UFIDA.Retail.Management.Tests
{
    /// <summary>
    /// Answers the windows a screen opens while a test runs: a timer on the test's thread hands each
    /// window that opens to the handler given for its type, once; message boxes (Mono's MessageBoxForm)
    /// are answered Yes or OK and their texts kept.
    /// </summary>
    internal sealed class Dialogs : IDisposable
    {
        private readonly Timer timer = new Timer();
        private readonly Dictionary<string, Action<Form>> handlers = new Dictionary<string, Action<Form>>();
        private readonly List<Form> handled = new List<Form>();
        public readonly List<string> Messages = new List<string>();

        public Dialogs()
        {
            timer.Interval = 100;
            timer.Tick += delegate
            {
                List<Form> forms = new List<Form>();
                foreach (Form form in Application.OpenForms)
                {
                    forms.Add(form);
                }
                foreach (Form form in forms)
                {
                    if (!form.Visible || handled.Contains(form))
                    {
                        continue;
                    }
                    handled.Add(form);
                    if (form.GetType().Name == "MessageBoxForm")
                    {
                        Messages.Add(Convert.ToString(Field<object>(form, "msgbox_text")));
                        MessageBoxButtons buttons = (MessageBoxButtons)Field<object>(form, "msgbox_buttons");
                        form.DialogResult = buttons == MessageBoxButtons.YesNo || buttons == MessageBoxButtons.YesNoCancel ? DialogResult.Yes : DialogResult.OK;
                        continue;
                    }
                    Action<Form> handler;
                    if (handlers.TryGetValue(form.GetType().Name, out handler))
                    {
                        // Queued, so that the timer keeps answering the message boxes the handler's
                        // clicks open.
                        form.BeginInvoke(handler, form);
                    }
                    else
                    {
                        handled.Remove(form);
                    }
                }
            };
            timer.Start();
        }

        /// <summary>What to do with a window of this type when it opens.</summary>
        public void On(string formType, Action<Form> handler)
        {
            handlers[formType] = handler;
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

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
        }
    }
}
