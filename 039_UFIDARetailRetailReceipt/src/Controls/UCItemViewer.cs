/*
 * A transparent user control with no content of its own. The constructor runs the designer setup,
 * which sets font-based auto-scaling and a transparent background, and disposal releases the
 * designer component container before the base control.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using UFIDA.Retail.DBResource;
using UFIDA.Retail.Common;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.RetailReceipt.Controls
{
    public class UCItemViewer : UserControl
    {
        private System.ComponentModel.IContainer components = null;

        #region 构造函数
        public UCItemViewer()
        {
            InitializeComponent();
        }
        #endregion 构造函数

        #region 资源释放
        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose( bool disposing )
        {
            // The designer setup never assigns components, so it stays null and this branch is
            // skipped.
            if( disposing && ( components != null ) )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }
        #endregion 资源释放

        #region 组件设计器生成的代码

        /// <summary> 
        /// 设计器支持所需的方法 - 不要使用代码编辑器修改
        /// 此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // UCItemViewer
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Transparent;
            this.Name = "UCItemViewer";
            this.ResumeLayout(false);
        }
        #endregion 组件设计器生成的代码
    }
}
