/*
 * Embedded COM interop definitions for Windows Task Scheduler interfaces. A task folder looks up a
 * registered task by path, a task definition exposes registration info and triggers, registration
 * info carries description and author text, and a repetition pattern holds an interval string.
 * Types are matched to the native ones by GUID and TypeIdentifier, and members by DispId.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Reflection;

namespace TaskScheduler
{
    /// <summary>
    /// Both properties are read-write and marshalled as COM interfaces, so setting one replaces the
    /// whole registration-info or trigger-collection object.
    /// </summary>
    [GuidAttribute("F5BC8FC5-536D-4F77-B852-FBC1356FDEB6")]
    [ComImport()]
    [TypeIdentifier()]
    public interface ITaskDefinition
    {
        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/windows/desktop/aa383202(v=vs.85).aspx
        /// </summary>
        [DispId(1)]
        IRegistrationInfo RegistrationInfo {
            // The getter and setter carry the same DispId 1 as the property, which ties both
            // accessors to one native property; the values must stay equal.
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Interface)]
            set;
        }

        [DispId(2)]
        ITriggerCollection Triggers {
            [DispId(2)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
            [DispId(2)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.Interface)]
            set;
        }

    }

    /// <summary>
    /// DefaultMember names Path, the DispId 0 member, which COM treats as the object's default
    /// value.
    /// </summary>
    [GuidAttribute("8CFAC062-A080-4C15-9A88-AA7C2AF80DFC")]
    [ComImport()]
    [DefaultMemberAttribute("Path")]
    [TypeIdentifier()]
    public interface ITaskFolder {
        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/windows/desktop/aa381887(v=vs.85).aspx
        /// </summary>
        [DispId(0)]
        string Path {
            [DispId(0)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// Looks up a task by its path string, passed as a BSTR, and returns the registered task
        /// interface.
        /// </summary>
        [DispId(7)]
        [MethodImplAttribute(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        IRegisteredTask GetTask([In()] [MarshalAs(UnmanagedType.BStr)] string Path);
    }

    /// <summary>
    /// Exposes only a read-only Path; as in ITaskFolder, Path is the DispId 0 default member.
    /// </summary>
    [DefaultMemberAttribute("Path")]
    [GuidAttribute("9C86F320-DEE3-4DD1-B972-A303F26B061E")]
    [ComImport()]
    [TypeIdentifier()]
    public interface IRegisteredTask
    {
        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/windows/desktop/aa381887(v=vs.85).aspx
        /// </summary>
        [DispId(0)]
        string Path {
            [DispId(0)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }

    [GuidAttribute("416D8B73-CB41-4EA1-805C-9BE9A5AC4A74")]
    [ComImport()]
    [TypeIdentifier()]
    public interface IRegistrationInfo {
        /// <summary>
        /// Description and Author are read-write strings, marshalled as BSTR through DispIds 1 and
        /// 2.
        /// </summary>
        [DispId(1)]
        string Description {
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(2)]
        string Author {
            [DispId(2)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(2)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }

    [GuidAttribute("7FB9ACF1-26BE-400E-85B5-294B9C75DFD6")]
    [ComImport()]
    [TypeIdentifier()]
    public interface IRepetitionPattern
    {
        /// <summary>
        /// https://msdn.microsoft.com/en-us/library/windows/desktop/aa383479(v=vs.85).aspx
        /// </summary>
        [DispId(1)]
        string Interval {
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(1)]
            [MethodImplAttribute(MethodImplOptions.InternalCall)]
            [param: In()]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
