using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using Infragistics.Win.UltraWinGrid;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;
using Xunit;

namespace UFIDA.Retail.InputData.Tests
{
    /// <summary>
    /// A template screen as the program opens it (frmMain), its controls and grid, and the answers to the message
    /// boxes it shows while a test runs: a timer closes each one (Mono's MessageBoxForm) and keeps
    /// its text (a question is answered Yes).
    /// </summary>
    internal sealed class Screen : IDisposable
    {
        private readonly Timer timer = new Timer();
        public readonly List<string> Messages = new List<string>();
        public readonly frmMain Form;

        public Screen(string template)
        {
            Form = new frmMain(null, template);
            Form.Show();
            Application.DoEvents();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                foreach (Form form in new List<Form>(OpenForms()))
                {
                    if (form.GetType().Name != "MessageBoxForm" || !form.Visible)
                    {
                        continue;
                    }
                    FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                    Messages.Add(text == null ? form.Text : Convert.ToString(text.GetValue(form)));
                    form.DialogResult = DialogResult.Yes;
                    form.Close();
                }
            };
            timer.Start();
        }

        private static IEnumerable<Form> OpenForms()
        {
            foreach (Form form in Application.OpenForms)
            {
                yield return form;
            }
        }

        public ExUltraGrid Grid
        {
            get { return Form.init.DGrid; }
        }

        public DataTable Detail
        {
            get { return ((DataSet)Grid.DataSource).Tables[ApplicationConstraints.DetailTableName]; }
        }

        public T Find<T>(string name) where T : Control
        {
            Control[] found = Form.Controls.Find(name, true);
            Assert.Single(found);
            return (T)found[0];
        }

        /// <summary>Clicks a toolbar button of the template, which runs its rule through HandleEvent.</summary>
        public void Click(string button)
        {
            Find<ExButton>(button).PerformClick();
            Application.DoEvents();
        }

        /// <summary>Sets the cells of a grid line and commits it as the screen does (the grid's DataGridModified rule).</summary>
        public void SetLine(int line, params object[] columnsAndValues)
        {
            Grid.CurrentRowIndex = line;
            UltraGridRow row = Grid.ActiveRow;
            for (int i = 0; i < columnsAndValues.Length; i += 2)
            {
                row.Cells[(string)columnsAndValues[i]].Value = columnsAndValues[i + 1];
            }
            Grid.OnDataGridModified(Grid, new RowEventArgs(row));
            Application.DoEvents();
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Dispose();
            Form.Dispose();
        }
    }
}
