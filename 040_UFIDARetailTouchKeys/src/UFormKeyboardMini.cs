/*
 * Holds the controls and state of a small touch-keyboard form: two key panels, many UButton keys,
 * a title panel with a close button, a WinForms timer, a user-activity hook and input settings.
 * Two static maps keyed by short group lists of buttons that belong to one key value. Dispose
 * releases the designer's component container and then the Form itself.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using UFIDA.Retail.Component.HookEx;

namespace UFIDA.Retail.TouchKeys
{
    public partial class UFormKeyboardMini : Form
    {
        /// <summary>
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Panel palKey;
        private System.Windows.Forms.Panel palNum;
        private UButton btnNum7;
        private UButton btnNumMode;
        private UButton btnNum100;
        private UButton btnNum9;
        private UButton btnNum8;
        private UButton btnNum50;
        private UButton btnNum6;
        private UButton btnNum5;
        private UButton btnNum4;
        private UButton btnNum0;
        private UButton btnNum1;
        private UButton btnNum2;
        private UButton btnNum3;
        private UButton btnNum20;
        private UButton btnNumDot;
        private UButton btnNum10;
        private UButton btnNumMinus;
        private UButton btnNumBack;
        private UButton btnNumEnt;
        private UButton btn1;
        private UButton btnMode;
        private UButton btn0;
        private UButton btn9;
        private UButton btn8;
        private UButton btn7;
        private UButton btn6;
        private UButton btn5;
        private UButton btn4;
        private UButton btn3;
        private UButton btn2;
        private UButton btnO;
        private UButton btnI;
        private UButton btnU;
        private UButton btnY;
        private UButton btnT;
        private UButton btnR;
        private UButton btnE;
        private UButton btnW;
        private UButton btnQ;
        private UButton btnCap;
        private UButton btnP;
        private UButton btnK;
        private UButton btnL;
        private UButton btnJ;
        private UButton btnH;
        private UButton btnG;
        private UButton btnF;
        private UButton btnD;
        private UButton btnS;
        private UButton btnA;
        private UButton btnDot;
        private UButton btnBack;
        private UButton btnM;
        private UButton btnN;
        private UButton btnB;
        private UButton btnV;
        private UButton btnC;
        private UButton btnX;
        private UButton btnZ;
        private UButton btnEnt;
        /// <summary>
        /// A System.Windows.Forms.Timer raises Tick on the UI thread, so its handler can touch
        /// these buttons without marshalling.
        /// </summary>
        private System.Windows.Forms.Timer ActiveTimer;
        private System.Windows.Forms.Panel palTitle;
        private UButton btnClose;
        private UButton btnTitle;

        #region 字段
        private UFIDA.Retail.HookEx.UserActivityHook hook;

        int lParam = 0;

        private int _LastMinStyle = 0;

        /// <summary>
        /// The position starts as KeyBoardPosition.靠左 until code changes it.
        /// </summary>
        KeyBoardPosition formPosition = KeyBoardPosition.靠左;

        private InputMode inputMode;

        // 按钮状态
        private static IDictionary<short, IList<UButton>> specialVKButtonsMap = new Dictionary<short, IList<UButton>>();
        private static IDictionary<short, IList<UButton>> combinationVKButtonsMap = new Dictionary<short, IList<UButton>>();

        #endregion

        /// <summary>
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            // Managed components are disposed only on the explicit Dispose path and only if the
            // designer created the container; a finalizer call (disposing false) skips them.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // Called on both paths so the Form still frees its window handle and its own
            // resources.
            base.Dispose(disposing);
        }
    }
}
