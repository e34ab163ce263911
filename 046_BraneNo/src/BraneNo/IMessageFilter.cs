/*
 * Declares the standard COM IMessageFilter interface for managed code; PreserveSig keeps each
 * method's integer result as the raw return value instead of turning failures into exceptions.
 */
using System;
using System.Runtime.InteropServices;

namespace BraneNo
{
    [ComImport(), Guid("00000016-0000-0000-C000-000000000046"),
	InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IMessageFilter
	{
	  [PreserveSig]
	  int HandleInComingCall(int dwCallType,
		IntPtr hTaskCaller, int dwTickCount, IntPtr lpInterfaceInfo);

	  [PreserveSig]
	  int RetryRejectedCall(IntPtr hTaskCallee,
		int dwTickCount, int dwRejectType);

	  [PreserveSig]
	  int MessagePending(IntPtr hTaskCallee,
		int dwTickCount, int dwPendingType);
	}
}
