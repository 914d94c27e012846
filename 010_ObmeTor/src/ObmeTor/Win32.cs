using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace ObmeTor
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
    public struct SHFILEINFO
    {
        public IntPtr hIcon;
        public int iIcon;
        public uint dwAttributes;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
        public string szDisplayName;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
        public string szTypeName;
    }

    /// <summary>
    /// The shell's file information (Windows shell32). Where there is no shell32 (Mono on Linux) the
    /// call throws, and the callers fall back to icon 0.
    /// </summary>
    public class Win32
    {
        public const uint SHGFI_ICON = 0x100;
        public const uint SHGFI_SMALLICON = 0x1;
        public const uint SHGFI_LARGEICON = 0x0;
        public const uint SHGFI_USEFILEATTRIBUTES = 0x10;
        public const uint FILE_ATTRIBUTE_NORMAL = 0x80;

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbSizeFileInfo, uint uFlags);
    }
}

namespace IconHandler
{
    public enum IconSize
    {
        Small,
        Large
    }

    /// <summary>
    /// The shell's icon for a file extension (the file need not exist).
    /// </summary>
    public class IconHandler
    {
        public static Icon IconFromExtension(string extension, IconSize size)
        {
            ObmeTor.SHFILEINFO info = new ObmeTor.SHFILEINFO();
            uint flags = ObmeTor.Win32.SHGFI_ICON | ObmeTor.Win32.SHGFI_USEFILEATTRIBUTES
                | (size == IconSize.Small ? ObmeTor.Win32.SHGFI_SMALLICON : ObmeTor.Win32.SHGFI_LARGEICON);
            ObmeTor.Win32.SHGetFileInfo("x" + extension, ObmeTor.Win32.FILE_ATTRIBUTE_NORMAL, ref info, (uint)Marshal.SizeOf(info), flags);
            if (info.hIcon == IntPtr.Zero)
            {
                throw new ArgumentException("No icon for " + extension);
            }
            return Icon.FromHandle(info.hIcon);
        }
    }
}
