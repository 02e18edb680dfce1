/*
 * Declares the shortcut interface of the Windows Script Host COM library, so that a shortcut's
 * properties can be set and saved through COM interop. Each member is bound by its DispId, and
 * strings cross the boundary as BSTR. The Guid and TypeIdentifier attributes let this local
 * declaration stand for the COM type with the same GUID.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace IWshRuntimeLibrary
{
    #region IWshShortcut
    /// <summary>
    /// FullName is read-only here, while Description, Hotkey and TargetPath also have setters.
    /// </summary>
    [ComImport, DefaultMember("FullName"), Guid("F935DC23-1CF0-11D0-ADB9-00C04FD58A0B"), TypeIdentifier]
    public interface IWshShortcut
    {
        [DispId(0)]
        string FullName
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(0x3e9)]
        string Description
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x3e9)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x3e9)]
            set;
        }

        [DispId(0x3ea)]
        string Hotkey
        {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x3ea)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [param: In, MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x3ea)]
            set;
        }

        [DispId(0x3ed)]
        string TargetPath
        {
            [DispId(0x3ed)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(0x3ed)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Save writes the shortcut to disk; setting the properties alone changes nothing there.
        /// </summary>
        [DispId(0x7d1)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Save();
    }
    #endregion
}
