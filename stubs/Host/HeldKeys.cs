// Stand-in for the CAD host handing its keyboard state to the command it starts: a Ctrl key held on the display when
// the command starts is made known to the window toolkit, which under Mono only knows keys pressed in its own windows.
using System;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Host
{
    internal static class HeldKeys
    {
        [DllImport("libX11")] private static extern IntPtr XOpenDisplay(IntPtr name);
        [DllImport("libX11")] private static extern int XCloseDisplay(IntPtr display);
        [DllImport("libX11")] private static extern int XQueryKeymap(IntPtr display, byte[] keys);
        [DllImport("libX11")] private static extern byte XKeysymToKeycode(IntPtr display, IntPtr keysym);

        private const int XK_Control_L = 0xffe3, XK_Control_R = 0xffe4, VK_CONTROL = 0x11;

        public static void PassHeldCtrl()
        {
            try
            {
                IntPtr display = XOpenDisplay(IntPtr.Zero);
                if (display == IntPtr.Zero) return;
                var keys = new byte[32];
                XQueryKeymap(display, keys);
                bool held = false;
                foreach (int keysym in new[] { XK_Control_L, XK_Control_R })
                {
                    int code = XKeysymToKeycode(display, (IntPtr)keysym);
                    held |= code != 0 && (keys[code / 8] & (1 << (code % 8))) != 0;
                }
                XCloseDisplay(display);
                if (!held) return;
                Type x11 = typeof(System.Windows.Forms.Form).Assembly.GetType("System.Windows.Forms.XplatUIX11");
                x11.GetMethod("GetInstance", BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic).Invoke(null, null);
                object keyboard = x11.GetField("Keyboard", BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
                ((byte[])keyboard.GetType().GetField("key_state_table", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(keyboard))[VK_CONTROL] = 0x80;
            }
            catch (DllNotFoundException)
            {
            }
        }
    }
}
