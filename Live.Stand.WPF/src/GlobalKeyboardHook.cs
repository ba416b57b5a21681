using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace Live.Stand.WPF
{
    /// <summary>
    /// Installs a system-wide low-level keyboard hook and raises KeyUp on each key release, without
    /// passing on which key.
    /// </summary>
    internal class GlobalKeyboardHook
    {
        /// <summary>
        /// 13 is WH_KEYBOARD_LL; 257 and 261 are WM_KEYUP and WM_SYSKEYUP.
        /// </summary>
        private const int WhKeyboardLl = 13;
        private const int WmKeyup = 257;
        private const int WmSyskeyup = 261;

        /// <summary>
        /// Static so the delegate stays reachable while native code calls it. Non-null means a hook
        /// is installed, so a second instance's constructor throws.
        /// </summary>
        private static KeyboardHookProc _callbackDelegate;

        private IntPtr hhook = IntPtr.Zero;

        public GlobalKeyboardHook()
        {
            Hook();
        }

        /// <summary>
        ///     Hook callback
        /// </summary>
        public event KeyUpHandler KeyUp;

        ~GlobalKeyboardHook()
        {
            Unhook();
        }

        [DllImport("user32.dll", EntryPoint = "SetWindowsHookEx")]
        private static extern IntPtr SetWindowsHookEx(int idHook, KeyboardHookProc callback, IntPtr hInstance, uint threadId);

        [DllImport("user32.dll", EntryPoint = "UnhookWindowsHookEx")]
        private static extern bool UnhookWindowsHookEx(IntPtr hInstance);

        [DllImport("user32.dll", EntryPoint = "CallNextHookEx")]
        private static extern int CallNextHookEx(IntPtr idHook, int nCode, int wParam, ref KeyboardHookStruct lParam);

        [DllImport("kernel32.dll", EntryPoint = "LoadLibrary")]
        private static extern IntPtr LoadLibrary(string lpFileName);

        public void Hook()
        {
            if (_callbackDelegate != null)
            {
                throw new InvalidOperationException("Can't hook more than once");
            }

            // Gives SetWindowsHookEx a module handle; thread id 0 makes the hook cover all desktop
            // threads.
            var hInstance = LoadLibrary("User32");
            _callbackDelegate = HookProc;
            hhook = SetWindowsHookEx(WhKeyboardLl, _callbackDelegate, hInstance, 0);
            if (hhook == IntPtr.Zero)
            {
                throw new Win32Exception();
            }
        }

        /// <summary>
        ///     Unhook the keyboard
        /// </summary>
        public void Unhook()
        {
            if (_callbackDelegate == null)
            {
                return;
            }
            UnhookWindowsHookEx(hhook);
            _callbackDelegate = null;
        }

        /// <summary>
        ///     The listener that is fired when a keyboard event is detected
        /// </summary>
        public int HookProc(int code, int wParam, ref KeyboardHookStruct lParam)
        {
            // A negative code must be passed on without processing.
            if (code >= 0)
            {
                if (wParam == WmKeyup || wParam == WmSyskeyup)
                {
                    if (KeyUp != null)
                    {
                        // Handlers run on a pool task so the callback returns quickly. They run
                        // off the UI thread and may overlap.
                        Task.Factory.StartNew(() => KeyUp?.Invoke());
                    }
                }
            }
            // Always forwarded, so later hooks and applications still receive the key.
            return CallNextHookEx(hhook, code, wParam, ref lParam);
        }

        /// <summary>
        ///     Defines a delegate for the hook method to use
        ///     for managing the hook proceedure
        ///     http://msdn.microsoft.com/en-us/library/ms644984(VS.85).aspx
        /// </summary>
        public delegate int KeyboardHookProc(int code, int wParam, ref KeyboardHookStruct lParam);

        /// <summary>
        ///     contains information about a low-level keyboard input event
        ///     http://msdn.microsoft.com/en-us/library/ms644967(VS.85).aspx
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct KeyboardHookStruct
        {
            /// <summary>
            ///     A virtual-key code. The code must be a value in the range 1 to 254.
            /// </summary>
            public int vkCode;

            /// <summary>
            ///     A hardware scan code for the key.
            /// </summary>
            public int scanCode;

            /// <summary>
            ///     The extended-key flag, event-injected Flags, context code, and transition-state Flag.
            /// </summary>
            public int flags;

            /// <summary>
            ///     The time stamp for this message
            /// </summary>
            public int time;

            /// <summary>
            ///     Extra info
            /// </summary>
            public int dwExtraInfo;
        }
    }
}
