/*
 * Declares the Windows shell link COM interface, so managed code can read and set a shortcut's
 * target path, arguments, working directory, icon, hotkey and show command through a shell link
 * object.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Security;

namespace BeldeTra 
{
    /// <summary>
    /// Because the interface is IUnknown-based, calls bind by vtable position, so these methods
    /// must keep this exact order; inserting or reordering members would send every later call to
    /// the wrong native method.
    /// </summary>
    [ComImport]
    [Guid("000214F9-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IShellLink
    {
        /// <summary>
        /// The StringBuilder passed in should have room for at least cchMaxPath characters, since
        /// the native side writes up to that many into it.
        /// </summary>
        void GetPath([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszFile, int cchMaxPath, IntPtr pfd, int fFlags);
        void GetIDList (out IntPtr ppidl);
        void SetIDList (IntPtr pidl);
        void GetDescription([Out, MarshalAs (UnmanagedType.LPWStr)] StringBuilder pszName, int cchMaxName);
        void SetDescription([MarshalAs (UnmanagedType.LPWStr)] string pszName);
        void GetWorkingDirectory([Out, MarshalAs (UnmanagedType.LPWStr)] StringBuilder pszDir, int cchMaxPath);
        void SetWorkingDirectory([MarshalAs (UnmanagedType.LPWStr)] string pszDir);
        void GetArguments([Out, MarshalAs (UnmanagedType.LPWStr)] StringBuilder pszArgs, int cchMaxPath);
        void SetArguments ([MarshalAs (UnmanagedType.LPWStr)] string pszArgs);
        void GetHotkey (out short pwHotkey);                                            
        void SetHotkey (short wHotkey);
        void GetShowCmd(out int piShowCmd);
        void SetShowCmd(int iShowCmd);

        void GetIconLocation([Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pszIconPath, int cchIconPath, out int piIcon);

        void SetIconLocation([MarshalAs(UnmanagedType.LPWStr)] string pszIconPath, int iIcon);

        void SetRelativePath([MarshalAs(UnmanagedType.LPWStr)] string pszPathRel, int dwReserved);

        void Resolve(IntPtr hwnd, int fFlags);

        void SetPath([MarshalAs(UnmanagedType.LPWStr)] string pszFile);
    }

}
