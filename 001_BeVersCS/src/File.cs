using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;


namespace BeVersCS
{
    /// <summary>
    /// Wraps a raw window handle so it can be passed as the owner of Windows Forms dialogs, such as
    /// MessageBox.Show(owner, ...).
    /// </summary>
    public class WindowWrapper : System.Windows.Forms.IWin32Window
    {
        private IntPtr _hwnd;
        public WindowWrapper(IntPtr handle)
        {
            _hwnd = handle;
        }
        public IntPtr Handle
        {
            get { return _hwnd; }
        }
    }

    /// <summary>
    /// Constants for the GetWindow uCmd argument and for SendMessage message ids, matching the
    /// values in the Windows headers.
    /// </summary>
    public class WindowsCommand
    {
        //The following code defines a number of values for dwCmd
        public const int GW_HWNDFIRST = 0;
        public const int GW_HWNDLAST = 1;
        public const int GW_HWNDNEXT = 2;
        public const int GW_HWNDPREV = 3;
        public const int GW_OWNER = 4;
        public const int GW_CHILD = 5;

        //The following code defines a number of values for wMsg
        public const int WM_CLOSE = 0x0010;
        public const int WM_COMMAND = 0x0111;
    }

    /// <summary>
    /// Thin P/Invoke declarations for user32 window functions and kernel32 time conversions;
    /// failures are reported only through their return values.
    /// </summary>
    public class WindowsAPI
    {
        /// <summary>
        /// The summary comment below sits after the attribute, so documentation tools do not attach
        /// it to the method.
        /// </summary>
        [DllImport("User32.Dll")]
        /// <summary>
        /// Retrieves a handle to a window that has the specified relationship (Z-Order or owner) to the specified window
        /// </summary>
        /// <param name="hWnd">Specified window A handle to the window to be searched. </param>
        /// <param name="uCmd">Relationship between the specified window and the window whose handle is to be retrieved.</param>
        /// <returns>If the function succeeds, the return value is a handle to the window that has the specified relationship to the specified window. </returns>
        public static extern IntPtr GetWindow(IntPtr hWnd, uint uCmd);

        [DllImport("User32.Dll", EntryPoint = "GetActiveWindow")]
        public static extern IntPtr GetActiveWindow();

        /// <summary>
        /// The GetTopWindow function examines the Z order of the child windows associated with 
        /// the specified parent window and retrieves a handle to the child window at the top of the Z order.
        /// </summary>
        /// <param name="hWnd">Parent window handle</param>
        [DllImport("User32.Dll")]
        public static extern IntPtr GetTopWindow(IntPtr hWnd);

        [DllImport("User32.Dll", EntryPoint = "GetDesktopWindow")]
        public static extern IntPtr GetDesktopWindow();

        [DllImport("User32.Dll", EntryPoint = "GetParent")]
        /// <summary>
        ///   The function retrieves the handle of the specified window's parent window, if any.
        /// </summary>
        /// <param name="hWnd">Specifies the window whose parent handle is
        /// to be returned.  This parameter must not be NULL.
        /// </param>
        /// <returns>
        /// If the function succeeds, the return value is the parent window handle.  
        /// If the window has no parent window, the return value is NULL. 
        /// To get extended error information, call GetLastError. If hWnd is a window handle, 
        /// the return value is also a window handle.
        /// </returns>
        public static extern IntPtr GetParent(IntPtr hWnd);

        /// <summary>
        /// The return value is whatever the window procedure returns for the message; it is
        /// declared as int here.
        /// </summary>
        [DllImport("User32.Dll", EntryPoint = "SendMessage")]
        public static extern int SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lparam);


        /// <seealso cref="GetLocalTime"/>
        /// <seealso cref="FILETIME"/>
        [StructLayout(LayoutKind.Sequential)]
        public class SYSTEMTIME
        {
            /// <summary>
            /// The field order and 16-bit sizes must match the Win32 SYSTEMTIME layout, because the
            /// class is marshalled field by field in this order.
            /// </summary>
            public ushort wYear;
            public ushort wMonth;
            public ushort wDayOfWeek;
            public ushort wDay;
            public ushort wHour;
            public ushort wMinute;
            public ushort wSecond;
            public ushort wMilliseconds;
            /// <summary>
            /// All fields zero is not a valid date for SystemTimeToFileTime; it is meant to be
            /// filled in by GetLocalTime.
            /// </summary>
            public SYSTEMTIME()
            {
                this.wYear = this.wMonth = this.wDayOfWeek = this.wDay = this.wHour = this.wMinute = this.wSecond = this.wMilliseconds = 0;

            }
            public SYSTEMTIME(DateTime dt)
            {
                this.wYear = (ushort)dt.Year;
                this.wMonth = (ushort)dt.Month;
                // DayOfWeek counts from Sunday = 0, the same as wDayOfWeek, so the cast needs no
                // adjustment.
                this.wDayOfWeek = (ushort)dt.DayOfWeek;
                this.wDay = (ushort)dt.Day;
                this.wHour = (ushort)dt.Hour;
                this.wMinute = (ushort)dt.Minute;
                this.wSecond = (ushort)dt.Second;
                this.wMilliseconds = (ushort)dt.Millisecond;
            }


        }

        /// <seealso cref="SYSTEMTIME"/>
        [StructLayout(LayoutKind.Sequential)]
        public class FILETIME
        {
            /// <summary>
            /// The two halves together hold a 64-bit count of 100-nanosecond ticks since 1601 UTC:
            /// value = High * 2^32 + Low.
            /// </summary>
            public uint DateTimeLow;
            public uint DateTimeHigh;
            public FILETIME() { }
        }
        /// <summary>
        /// SYSTEMTIME is a class, so it is passed by reference, and [In, Out] copies the filled
        /// fields back to the managed object.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern void GetLocalTime([In, Out] SYSTEMTIME SystemTime);

        /// <summary>
        /// Returns zero when the conversion fails, for example when a field is out of range.
        /// </summary>
        [DllImport("kernel32.dll")]
        public static extern int SystemTimeToFileTime(
        [In, Out] SYSTEMTIME SystemTime,
        [In, Out] FILETIME outFiletime);

        [DllImport("kernel32.dll")]
        public static extern int FileTimeToSystemTime(
                [In, Out] FILETIME inFiletime,
                [In, Out] SYSTEMTIME SystemTime);

    }
}
