/*
 * Embedded COM interop definitions for the Windows Firewall API. A policy object hands out the
 * rule collection, rules are enumerated, added or removed by name, and each rule's properties set
 * its name, ports, protocol, direction, interface types, grouping, enabled state and
 * allow-or-block action. Each type is matched to its native counterpart by GUID and
 * TypeIdentifier, and each member by its DispId.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NetFwTypeLib
{
	/// <summary>
	/// Policy entry point: CurrentProfileTypes comes back as a plain int, and Rules yields the
	/// collection that rules are added to or removed from.
	/// </summary>
	[ComImport]
	[Guid("98325047-C671-4174-8D81-DEFCD3F03186")]
	[TypeIdentifier]
	public interface INetFwPolicy2
	{
		[DispId(1)]
		int CurrentProfileTypes { [DispId(1)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

		[DispId(7)]
		INetFwRules Rules { [DispId(7)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
	}

	[ComImport]
	[Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2")]
	[TypeIdentifier]
	public interface INetFwRule
	{
		[DispId(1)]
		string Name
		{
			[DispId(1)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(1)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		[DispId(2)]
		string Description
		{
			[DispId(2)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(2)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		[DispId(3)]
		string ApplicationName
		{
			[DispId(3)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(3)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		/// <summary>
		/// Protocol is an int rather than an enum, so callers pass the numeric protocol value
		/// directly.
		/// </summary>
		[DispId(5)]
		int Protocol
		{
			[DispId(5)] [MethodImpl(MethodImplOptions.InternalCall)] get;
			[DispId(5)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] set;
		}

		[DispId(6)]
		string LocalPorts
		{
			[DispId(6)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(6)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		/// <summary>
		/// Typed with NET_FW_RULE_DIRECTION_, whose values start at 1 below, so an unset 0 matches
		/// no named member.
		/// </summary>
		[DispId(11)]
		NET_FW_RULE_DIRECTION_ Direction
		{
			[DispId(11)] [MethodImpl(MethodImplOptions.InternalCall)] get;
			[DispId(11)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] set;
		}

		[DispId(13)]
		string InterfaceTypes
		{
			[DispId(13)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(13)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		[DispId(14)]
		bool Enabled
		{
			[DispId(14)] [MethodImpl(MethodImplOptions.InternalCall)] get;
			[DispId(14)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] set;
		}

		[DispId(15)]
		string Grouping
		{
			[DispId(15)] [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get;
			[DispId(15)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] [param: MarshalAs(UnmanagedType.BStr)] set;
		}

		[DispId(18)]
		NET_FW_ACTION_ Action
		{
			[DispId(18)] [MethodImpl(MethodImplOptions.InternalCall)] get;
			[DispId(18)]
			[MethodImpl(MethodImplOptions.InternalCall)]
			[param: In] set;
		}
	}

	/// <summary>
	/// Inherits IEnumerable, so the collection can be walked with foreach, which yields untyped
	/// items.
	/// </summary>
	[ComImport]
	[Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
	[TypeIdentifier]
	public interface INetFwRules : IEnumerable
	{
		[DispId(2)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Add([In] [MarshalAs(UnmanagedType.Interface)] INetFwRule rule);

		/// <summary>
		/// Removal is keyed by the rule's Name string, not by a rule object.
		/// </summary>
		[DispId(3)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Remove([In] [MarshalAs(UnmanagedType.BStr)] string Name);
	}


	/// <summary>
	/// TypeIdentifier with the type-library GUID and full name lets this enum count as the same
	/// type as the library's own.
	/// </summary>
	[TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_ACTION_")]
	public enum NET_FW_ACTION_
	{
		/// <summary>
		/// No explicit values, so BLOCK is 0, ALLOW 1 and MAX 2.
		/// </summary>
		NET_FW_ACTION_BLOCK,
		NET_FW_ACTION_ALLOW,
		NET_FW_ACTION_MAX
	}

	[TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_RULE_DIRECTION_")]
	public enum NET_FW_RULE_DIRECTION_
	{
		/// <summary>
		/// Starts at 1, so IN is 1, OUT 2 and MAX 3.
		/// </summary>
		NET_FW_RULE_DIR_IN = 1,
		NET_FW_RULE_DIR_OUT,
		NET_FW_RULE_DIR_MAX
	}
}
