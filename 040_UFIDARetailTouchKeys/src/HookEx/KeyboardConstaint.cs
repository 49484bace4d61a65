namespace UFIDA.Retail.HookEx
{
    /// <summary>
    /// 键盘、窗口相关的 Windows 常量：虚拟键码、SendInput 标志、窗口样式与消息。
    /// </summary>
    public static class KeyboardConstaint
    {
        public const uint KEYEVENTF_KEYUP = 0x0002;

        public const int GWL_EXSTYLE = -20;
        /// <summary>
        /// 用于扩展样式时即 WS_EX_NOACTIVATE：点击键盘时不抢走前台窗口的焦点
        /// </summary>
        public const int WS_DISABLED = 0x08000000;
        public const int WM_SETFOCUS = 0x0007;

        public const short VK_BACK = 0x08;
        public const short VK_TAB = 0x09;
        public const short VK_RETURN = 0x0D;
        public const short VK_SHIFT = 0x10;
        public const short VK_CONTROL = 0x11;
        public const short VK_MENU = 0x12;
        public const short VK_PAUSE = 0x13;
        public const short VK_CAPITAL = 0x14;
        public const short VK_ESCAPE = 0x1B;
        public const short VK_SPACE = 0x20;
        public const short VK_PRIOR = 0x21;
        public const short VK_NEXT = 0x22;
        public const short VK_END = 0x23;
        public const short VK_HOME = 0x24;
        public const short VK_LEFT = 0x25;
        public const short VK_UP = 0x26;
        public const short VK_RIGHT = 0x27;
        public const short VK_DOWN = 0x28;
        public const short VK_SNAPSHOT = 0x2C;
        public const short VK_INSERT = 0x2D;
        public const short VK_DELETE = 0x2E;
        public const short VK_LWIN = 0x5B;
        public const short VK_RWIN = 0x5C;
        public const short VK_APPS = 0x5D;
        public const short VK_NUMPAD0 = 0x60;
        public const short VK_NUMPAD1 = 0x61;
        public const short VK_NUMPAD2 = 0x62;
        public const short VK_NUMPAD3 = 0x63;
        public const short VK_NUMPAD4 = 0x64;
        public const short VK_NUMPAD5 = 0x65;
        public const short VK_NUMPAD6 = 0x66;
        public const short VK_NUMPAD7 = 0x67;
        public const short VK_NUMPAD8 = 0x68;
        public const short VK_NUMPAD9 = 0x69;
        public const short VK_MULTIPLY = 0x6A;
        public const short VK_ADD = 0x6B;
        public const short VK_SUBTRACT = 0x6D;
        public const short VK_DECIMAL = 0x6E;
        public const short VK_DIVIDE = 0x6F;
        public const short VK_F1 = 0x70;
        public const short VK_F2 = 0x71;
        public const short VK_F3 = 0x72;
        public const short VK_F4 = 0x73;
        public const short VK_F5 = 0x74;
        public const short VK_F6 = 0x75;
        public const short VK_F7 = 0x76;
        public const short VK_F8 = 0x77;
        public const short VK_F9 = 0x78;
        public const short VK_F10 = 0x79;
        public const short VK_F11 = 0x7A;
        public const short VK_F12 = 0x7B;
        public const short VK_NUMLOCK = 0x90;
        public const short VK_SCROLL = 0x91;
        public const short VK_LSHIFT = 0xA0;
        public const short VK_RSHIFT = 0xA1;
        public const short VK_LCONTROL = 0xA2;
        public const short VK_RCONTROL = 0xA3;
        public const short VK_LMENU = 0xA4;
        public const short VK_RMENU = 0xA5;
        public const short VK_OEM_1 = 0xBA;
        public const short VK_OEM_PLUS = 0xBB;
        public const short VK_OEM_COMMA = 0xBC;
        public const short VK_OEM_MINUS = 0xBD;
        public const short VK_OEM_PERIOD = 0xBE;
        public const short VK_OEM_2 = 0xBF;
        public const short VK_OEM_3 = 0xC0;
        public const short VK_OEM_4 = 0xDB;
        public const short VK_OEM_5 = 0xDC;
        public const short VK_OEM_6 = 0xDD;
        public const short VK_OEM_7 = 0xDE;
    }
}
