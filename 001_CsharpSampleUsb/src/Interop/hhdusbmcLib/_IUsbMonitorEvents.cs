/*
 * Declares a COM event interface whose single OnChange callback a COM source can raise through
 * dispatch ID 1.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.hhdusbmcLib
{
	[Guid("CED84887-35C2-484A-A53E-DB92AE77EB8F")]
	[TypeIdentifier]
	[ComImport]
	public interface _IUsbMonitorEvents
	{
		/// <summary>
		/// The COM source invokes this member by dispatch ID 1, so the ID must stay unchanged.
		/// </summary>
		[DispId(1)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void OnChange();
	}
}
