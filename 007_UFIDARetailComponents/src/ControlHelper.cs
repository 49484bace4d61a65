/*
 * Helpers for configuration-driven controls. GetValueFromConfigNode resolves a value from an XML
 * element according to its Type attribute: a system parameter, a single SQL value via
 * GetSingleValueBySQL, or the DateTime returned by a named DateTimeHelper method.
 * SetEditFormChanged flags the containing edit form as modified. The two
 * SetKeyboardlDisplayLocation overloads use the same rules to place a touch keyboard beside a
 * control within the primary screen's working area.
 */
using System;
using System.Data;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using UFIDA.Retail.Common;
using UFIDA.Retail.Interfaces;
using UFIDA.Retail.Utility;

namespace UFIDA.Retail.Components
{
    /// <summary>
    /// 控件帮助类
    /// </summary>
    public class ControlHelper
    {
        /// <summary>
        /// 从XmlElement获取 值
        /// </summary>
        public static object GetValueFromConfigNode(XmlElement node)
        {
            // Type selects how Value is interpreted. Value is also the fallback result, returned
            // unchanged for any Type not matched below.
            string type = Tools.GetStringAttribute(node, "Type");
            string commandText = Tools.GetStringAttribute(node, "Value");
            // Upper-casing makes the Type match case-insensitive, so "sql" and "Sql" both take the
            // SQL branch.
            switch (type.ToUpper())
            {
                case "SYSPARA":
                    return Tools.GetStringSysPara(commandText);
                case "SQL":
                    // Returns null unless the query yields exactly one row; see
                    // GetSingleValueBySQL.
                    return GetSingleValueBySQL(commandText);
                case "FUNCTION":
                    DateTimeHelper dt = new DateTimeHelper();
                    object result;
                    try
                    {
                        // Calls a parameterless public method named by Value on a new
                        // DateTimeHelper. A missing method, or a result that is not a DateTime
                        // (the cast fails), is caught below.
                        result = (DateTime)dt.GetType().InvokeMember(commandText, BindingFlags.InvokeMethod, null, dt, null);
                    }
                    catch (Exception ex)
                    {
                        // On failure the user sees the exception message and the caller receives
                        // null rather than the raw text.
                        RetailMessageBox.ShowExclamation(ex.Message);
                        result = null;
                    }

                    return result;

            }
            return commandText;
        }

        /// <summary>
        /// 通过SQL访问数据库获取单个值
        /// </summary>
        /// <param name="commandText">Sql语句</param>
        public static object GetSingleValueBySQL(string commandText)
        {
            // The connection string comes from the "SysConn" system parameter on every call.
            string connectionString = Tools.GetStringSysPara("SysConn");
            try
            {
                DataTable dt = SqlAccess.ExecuteDataTable(connectionString, commandText);
                // Zero rows, several rows and a null table all return null, so only an unambiguous
                // single row yields a value. The value is taken from the first column of that row.
                if (dt == null || dt.Rows.Count != 1)
                {
                    return null;
                }
                return dt.Rows[0][0];
            }
            catch (Exception ex)
            {
                // Any database error is logged and turned into null, so callers cannot tell a
                // failed query from an empty result.
                Logger.WriteLine(ex.Message);
                return null;
            }
        }



        /// <summary>
        /// 设置关联编辑窗体界面的变化状态
        /// </summary>
        public static void SetEditFormChanged(Control valueControl)
        {
            if (valueControl == null)
                return;
            Form formParent = valueControl.FindForm();
            if (formParent == null)
                return;
            // Only forms that implement IEditForm get flagged. A null control, a control not on a
            // form, or any other form type makes the call a silent no-op.
            IEditForm editForm = formParent as IEditForm;
            if (editForm == null)
                return;
            editForm.HasChanged = true;
        }

        /// <summary>
        /// 设置触摸键盘的显示位置
        /// </summary>
        /// <param name="keyboard">触摸键盘对象</param>
        /// <param name="control">触摸键盘关联控件</param>
        public static void SetKeyboardlDisplayLocation(System.Windows.Forms.Control keyboard, System.Windows.Forms.Control control)
        {
            // Location is relative to the parent, so the bottom-right corner is converted through
            // Parent, and the control must have one. Example: a control at (100,50) sized 120x24,
            // in a parent whose client origin is at screen (10,20), gives (230,94).
            Point controlPoint = control.Parent.PointToScreen(
                new Point(control.Location.X + control.Width,
                control.Location.Y + control.Height));

            // If the keyboard would pass the right edge, its X is clamped so that its right side
            // meets the working-area width.
            if (controlPoint.X + keyboard.Width > Screen.PrimaryScreen.WorkingArea.Width)
            {
                if (controlPoint.Y + keyboard.Height > Screen.PrimaryScreen.WorkingArea.Height)
                {
                    // Right and bottom overflow together: the keyboard's bottom is set to the
                    // control's top (corner Y minus control height), so the keyboard sits above
                    // the control.
                    keyboard.Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - keyboard.Width,
                        controlPoint.Y - control.Height - keyboard.Height);
                    return;
                }
                keyboard.Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - keyboard.Width,
                    controlPoint.Y);
                return;
            }
            // Bottom overflow alone: the keyboard moves above the control but keeps the corner's
            // X.
            if (controlPoint.Y + keyboard.Height > Screen.PrimaryScreen.WorkingArea.Height)
            {
                keyboard.Location = new Point(controlPoint.X,
                    controlPoint.Y - control.Height - keyboard.Height);
                return;
            }
            // Example: corner (230,94), a 400x300 keyboard and a 1024x768 work area. 630 ≤ 1024
            // and 394 ≤ 768, so the keyboard goes at (230,94), just below and right of the
            // control.
            keyboard.Location = new Point(controlPoint.X, controlPoint.Y);
        }

        /// <summary>
        /// 设置触摸键盘的显示位置
        /// </summary>
        /// <param name="keyboard">触摸键盘对象</param>
        /// <param name="controlParent">关联控件的父容器</param>
        /// <param name="controlLocation">关联控件位置</param>
        /// <param name="controlWidth">关联控件的宽度</param>
        /// <param name="controlHeight">关联控件的高度</param>
        public static void SetKeyboardlDisplayLocation(System.Windows.Forms.Control keyboard, 
                                                            System.Windows.Forms.Control controlParent, 
                                                            Point controlLocation, 
                                                            int controlWidth, 
                                                            int controlHeight)
        {
            // Same placement rules as the other overload, but the parent, location and size are
            // passed in explicitly instead of read from a control.
            Point controlPoint = controlParent.PointToScreen(
                new Point(controlLocation.X + controlWidth,
                controlLocation.Y + controlHeight));

            if (controlPoint.X + keyboard.Width > Screen.PrimaryScreen.WorkingArea.Width)
            {
                if (controlPoint.Y + keyboard.Height > Screen.PrimaryScreen.WorkingArea.Height)
                {
                    keyboard.Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - keyboard.Width,
                        controlPoint.Y - controlHeight - keyboard.Height);
                    return;
                }
                keyboard.Location = new Point(Screen.PrimaryScreen.WorkingArea.Width - keyboard.Width,
                    controlPoint.Y);
                return;
            }
            if (controlPoint.Y + keyboard.Height > Screen.PrimaryScreen.WorkingArea.Height)
            {
                keyboard.Location = new Point(controlPoint.X,
                    controlPoint.Y - controlHeight - keyboard.Height);
                return;
            }
            keyboard.Location = new Point(controlPoint.X, controlPoint.Y);
        }
    }
}
