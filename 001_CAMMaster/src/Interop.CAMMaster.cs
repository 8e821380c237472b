/*
 * Declares managed versions of COM types: a GUID struct laid out for native marshalling, and a
 * dispatch-only event interface whose OnDone member takes a process ID.
 */
using System;
using System.Runtime.InteropServices;

namespace CAMMaster
{
	[StructLayout(LayoutKind.Sequential, Pack=4)]
	public struct GUID
	{
		public uint Data1;
		public ushort Data2;
		public ushort Data3;
		/// <summary>
		/// Data4 is marshalled inline as exactly 8 bytes, so the struct spans 4 + 2 + 2 + 8 = 16
		/// bytes.
		/// </summary>
		[MarshalAs(UnmanagedType.ByValArray, SizeConst=8, ArraySubType=(UnmanagedType)80)]
		public byte[] Data4;
	}
	[ComImport, TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("265440DC-D089-4345-B982-0CAA65D64A9F")]
	public interface IEvents
	{
		/// <summary>
		/// Calls arrive through IDispatch with dispatch ID 1.
		/// </summary>
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall), DispId(1)]
		void OnDone(int ProcessID);
	}
}
