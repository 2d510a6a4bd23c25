/*
 * Mirrors the start of the Win32 DEVMODEW layout for marshaling: a 32-character UTF-16 device name
 * (64 bytes), then four 16-bit fields ending at dmDriverExtra.
 */
using System.Runtime.InteropServices;

namespace JalvoRia.Xls
{
    /// <summary>
    /// プリンターの初期化情報 (Win32 DEVMODEW の先頭から、読む dmDriverExtra まで)
    /// </summary>
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct DEVMODE
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string dmDeviceName;
        public short dmSpecVersion;
        public short dmDriverVersion;
        public short dmSize;
        public short dmDriverExtra;
    }
}
