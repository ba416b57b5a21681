/*
 * Measures system-wide idle time by asking Windows for the tick count of the last input event; one
 * static buffer, sized in the static constructor, serves every call.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace Live.Stand.WPF
{
    public class LastUserInput
    {
        [StructLayout(LayoutKind.Sequential)]
        private struct LastInputInfo
        {
            public uint cbSize;
            public uint dwTime;
        }

        [DllImport("User32.dll")]
        private static extern bool GetLastInputInfo(ref LastInputInfo plii);

        private static LastInputInfo _lastInputInfo;

        static LastUserInput()
        {
            _lastInputInfo = new LastInputInfo();
            // GetLastInputInfo expects cbSize to be set before the call.
            _lastInputInfo.cbSize = (uint)Marshal.SizeOf(_lastInputInfo);
        }

        public static uint GetIdleTickCount()
        {
            // Unsigned subtraction wraps with the tick counter: now 5 and last input 4294967291
            // give 10 milliseconds.
            return ((uint)Environment.TickCount) - GetLastInputTime();
        }

        public static uint GetLastInputTime()
        {
            if (!GetLastInputInfo(ref _lastInputInfo))
            {
                throw new Win32Exception(Marshal.GetLastWin32Error());
            }
            return _lastInputInfo.dwTime;
        }
    }
}
