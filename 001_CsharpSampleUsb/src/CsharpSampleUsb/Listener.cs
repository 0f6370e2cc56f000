/*
 * Logs the events of one Monitoring object into a ListBox that it places on a given TabPage. The
 * constructor keeps the page and monitor, creates the list, then subscribes a handler to each
 * monitor event. Each handler passes the event time and its own event name to Dump. OnUrb first
 * parses the fixed header of its raw buffer into a USBPACKET. Dump formats the line and hands it
 * to the list's owning thread through Invoke, and DumpInternal appends the line there. Form1 finds
 * which tab belongs to a listener by comparing the public list field with the tab's control.
 */
#region Usings
using System;
using System.IO;
using System.Windows.Forms;
#endregion

namespace CsharpSampleUsb
{
	public partial class Listener
	{
		#region Members
		private Interop.hhdusbmcLib.Monitoring monitor; 
		private TabPage page;
		/// <summary>
		/// Public so Form1 can match a tab's control to this listener by reference.
		/// </summary>
		public System.Windows.Forms.ListBox list;
		/// <summary>
		/// Guards CreateList so a listener never places a second ListBox on its page.
		/// </summary>
		private bool created_list;
		#endregion

		#region Constructors/Destructors
		/// <summary>
		/// The list is created before any subscription, so Dump always has a target when the first
		/// event arrives.
		/// </summary>
		public Listener(TabPage page, Interop.hhdusbmcLib.Monitoring monitor)
		{
			this.page = page;
			this.monitor = monitor;
			CreateList();
			// Each monitor event goes to the handler of the same name below.
			monitor.OnGetCurrentFrameNumber += monitor_OnGetCurrentFrameNumber;
			monitor.OnSetFrameLength += monitor_OnSetFrameLength;
			monitor.OnGetFrameLength += monitor_OnGetFrameLength;
			monitor.OnReleaseFrameLengthControl += monitor_OnReleaseFrameLengthControl;
			monitor.OnTakeFrameLengthControl += monitor_OnTakeFrameLengthControl;
			monitor.OnGetInterface += monitor_OnGetInterface;
			monitor.OnClassOther += monitor_OnClassOther;
			monitor.OnClassEndpoint += monitor_OnClassEndpoint;
			monitor.OnClassInterface += monitor_OnClassInterface;
			monitor.OnClassDevice += monitor_OnClassDevice;
			monitor.OnVendorOther += monitor_OnVendorOther;
			monitor.OnVendorEndpoint += monitor_OnVendorEndpoint;
			monitor.OnVendorInterface += monitor_OnVendorInterface;
			monitor.OnVendorDevice += monitor_OnVendorDevice;
			monitor.OnClearFeatureToOther += monitor_OnClearFeatureToOther;
			monitor.OnClearFeatureToEndpoint += monitor_OnClearFeatureToEndpoint;
			monitor.OnClearFeatureToInterface += monitor_OnClearFeatureToInterface;
			monitor.OnClearFeatureToDevice += monitor_OnClearFeatureToDevice;
			monitor.OnSetFeatureToOther += monitor_OnSetFeatureToOther;
			monitor.OnSetFeatureToEndpoint += monitor_OnSetFeatureToEndpoint;
			monitor.OnSetFeatureToInterface += monitor_OnSetFeatureToInterface;
			monitor.OnSetFeatureToDevice += monitor_OnSetFeatureToDevice;
			monitor.OnGetStatusFromOther += monitor_OnGetStatusFromOther;
			monitor.OnGetStatusFromInterface += monitor_OnGetStatusFromInterface;
			monitor.OnGetStatusFromEndpoint += monitor_OnGetStatusFromEndpoint;
			monitor.OnGetStatusFromDevice += monitor_OnGetStatusFromDevice;
			monitor.OnResetPipe += monitor_OnResetPipe;
			monitor.OnAbortPipe += monitor_OnAbortPipe;
			monitor.OnSelectInterface += monitor_OnSelectInterface;
			monitor.OnSelectConfiguration += monitor_OnSelectConfiguration;
			monitor.OnControlTransfer += monitor_OnControlTransfer;
			monitor.OnIsochTransfer += monitor_OnIsochTransfer;
			monitor.OnGetConfiguration += monitor_OnGetConfiguration;
			monitor.OnBulkOrInterruptTransfer += monitor_OnBulkOrInterruptTransfer;
			monitor.OnSetDescriptorToInterface += monitor_OnSetDescriptorToInterface;
			monitor.OnSetDescriptorToEndpoint += monitor_OnSetDescriptorToEndpoint;
			monitor.OnSetDescriptorToDevice += monitor_OnSetDescriptorToDevice;
			monitor.OnGetDescriptorFromInterface += monitor_OnGetDescriptorFromInterface;
			monitor.OnGetDescriptorFromEndpoint += monitor_OnGetDescriptorFromEndpoint;
			monitor.OnGetDescriptorFromDevice += monitor_OnGetDescriptorFromDevice;
			monitor.OnQueryInterface += monitor_OnQueryInterface;
			monitor.OnQueryText += monitor_OnQueryText;
			monitor.OnQueryID += monitor_OnQueryID;
			monitor.OnSurpriseRemoval += monitor_OnSurpriseRemoval;
			monitor.OnUrb += monitor_OnUrb;
			monitor.OnPacketDown += monitor_OnPacketDown;
			monitor.OnPacketUp += monitor_OnPacketUp;
			monitor.OnConnection += monitor_OnConnection;
		}

		/// <summary>
		/// With IntegralHeight off, the height is used exactly as set instead of being rounded to
		/// whole rows. A page of 400 by 174 gives a list of 396 by 169. Form1's tab layout handler
		/// resizes the list again afterwards.
		/// </summary>
		private void CreateList()
		{
			if(! created_list)
			{
				list = new System.Windows.Forms.ListBox();
				list.IntegralHeight = false;
				list.SelectionMode = System.Windows.Forms.SelectionMode.One;
				page.Controls.Add(list);
				list.Location = new System.Drawing.Point(2, 4);
				list.Width = page.Width - 4;
				list.Height = page.Height - 5;
				created_list = true;
			}
		}
		#endregion
		#region Callback handlers
		/// <summary>
		/// Like the other typed handlers, this one writes only the time and the event name; the
		/// packet bytes and decoded values are not logged.
		/// </summary>
		private void monitor_OnGetCurrentFrameNumber(DateTime time, System.Byte[] packet, System.UInt32 FrameNumber)
		{
			Dump(time, "OnGetCurrentFrameNumber");
		}

		private void monitor_OnSetFrameLength(DateTime time, System.Byte[] packet, System.Int32 FrameLengthDelta)
		{
			Dump(time, "OnSetFrameLength");
		}

		private void monitor_OnGetFrameLength(DateTime time, System.Byte[] packet, System.UInt32 FrameLength, System.UInt32 FrameNumber)
		{
			Dump(time, "OnGetFrameLength");
		}

		private void monitor_OnReleaseFrameLengthControl(DateTime time, System.Byte[] packet, System.UInt16 Interface)
		{
			Dump(time, "OnReleaseFrameLengthControl");
		}

		private void monitor_OnTakeFrameLengthControl(DateTime time, System.Byte[] packet, System.UInt16 Interface)
		{
			Dump(time, "OnTakeFrameLengthControl");
		}

		private void monitor_OnGetInterface(DateTime time, System.Byte[] packet, System.UInt16 Interface)
		{
			Dump(time, "OnGetInterface");
		}

		/// <summary>
		/// The class and vendor request events each get the reserved bits of the request type, the
		/// request, the value and, for endpoint and interface targets, an index. Only the name is
		/// logged.
		/// </summary>
		private void monitor_OnClassOther(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value)
		{
			Dump(time, "OnClassOther");
		}

		private void monitor_OnClassEndpoint(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value, System.UInt16 Index)
		{
			Dump(time, "OnClassEndpoint");
		}

		private void monitor_OnClassInterface(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value, System.UInt16 Index)
		{
			Dump(time, "OnClassInterface");
		}

		private void monitor_OnClassDevice(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value)
		{
			Dump(time, "OnClassDevice");
		}

		private void monitor_OnVendorOther(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value)
		{
			Dump(time, "OnVendorOther");
		}

		private void monitor_OnVendorEndpoint(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value, System.UInt16 Index)
		{
			Dump(time, "OnVendorEndpoint");
		}

		private void monitor_OnVendorInterface(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value, System.UInt16 Index)
		{
			Dump(time, "OnVendorInterface");
		}

		private void monitor_OnVendorDevice(DateTime time, System.Byte[] packet, System.Byte RequestTypeReservedBits, System.Byte Request, System.UInt16 Value)
		{
			Dump(time, "OnVendorDevice");
		}

		private void monitor_OnClearFeatureToOther(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector)
		{
			Dump(time, "OnClearFeatureToOther");
		}

		private void monitor_OnClearFeatureToEndpoint(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector, System.UInt16 Index)
		{
			Dump(time, "OnClearFeatureToEndpoint");
		}

		private void monitor_OnClearFeatureToInterface(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector, System.UInt16 Index)
		{
			Dump(time, "OnClearFeatureToInterface");
		}

		private void monitor_OnClearFeatureToDevice(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector)
		{
			Dump(time, "OnClearFeatureToDevice");
		}

		private void monitor_OnSetFeatureToOther(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector)
		{
			Dump(time, "OnSetFeatureToOther");
		}

		private void monitor_OnSetFeatureToEndpoint(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector, System.UInt16 Index)
		{
			Dump(time, "OnSetFeatureToEndpoint");
		}

		private void monitor_OnSetFeatureToInterface(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector, System.UInt16 Index)
		{
			Dump(time, "OnSetFeatureToInterface");
		}

		private void monitor_OnSetFeatureToDevice(DateTime time, System.Byte[] packet, System.UInt16 FeatureSelector)
		{
			Dump(time, "OnSetFeatureToDevice");
		}

		/// <summary>
		/// The status, configuration and select-configuration events carry only the raw packet
		/// besides the time.
		/// </summary>
		private void monitor_OnGetStatusFromOther(DateTime time, System.Byte[] packet)
		{
			Dump(time, "OnGetStatusFromOther");
		}

		private void monitor_OnGetStatusFromInterface(DateTime time, System.Byte[] packet, System.UInt16 Index)
		{
			Dump(time, "OnGetStatusFromInterface");
		}

		private void monitor_OnGetStatusFromEndpoint(DateTime time, System.Byte[] packet, System.UInt16 Index)
		{
			Dump(time, "OnGetStatusFromEndpoint");
		}

		private void monitor_OnGetStatusFromDevice(DateTime time, System.Byte[] packet)
		{
			Dump(time, "OnGetStatusFromDevice");
		}

		private void monitor_OnResetPipe(DateTime time, System.Byte[] packet, System.UInt64 PipeHandle)
		{
			Dump(time, "OnResetPipe");
		}

		private void monitor_OnAbortPipe(DateTime time, System.Byte[] packet, System.UInt64 PipeHandle)
		{
			Dump(time, "OnAbortPipe");
		}

		private void monitor_OnSelectInterface(DateTime time, System.Byte[] packet, System.UInt32 InterfaceNumber, System.Byte AlternateSetting)
		{
			Dump(time, "OnSelectInterface");
		}

		private void monitor_OnSelectConfiguration(DateTime time, System.Byte[] packet)
		{
			Dump(time, "OnSelectConfiguration");
		}

		/// <summary>
		/// The payload offset and size are received but not used for the log line.
		/// </summary>
		private void monitor_OnControlTransfer(DateTime time, System.Byte[] packet, System.UInt32 nPayloadOffset, System.UInt32 nPayloadSize)
		{
			Dump(time, "OnControlTransfer");
		}

		private void monitor_OnIsochTransfer(DateTime time, System.Byte[] packet, System.UInt32 nTransferFlags, System.UInt32 StartFrame, System.UInt32 NumberOfPackets, System.UInt32 ErrorCount)
		{
			Dump(time, "OnIsochTransfer");
		}

		private void monitor_OnGetConfiguration(DateTime time, System.Byte[] packet)
		{
			Dump(time, "OnGetConfiguration");
		}

		private void monitor_OnBulkOrInterruptTransfer(DateTime time, System.Byte[] packet, System.UInt32 nPayloadOffset, System.UInt32 nPayloadSize)
		{
			Dump(time, "OnBulkOrInterruptTransfer");
		}

		private void monitor_OnSetDescriptorToInterface(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnSetDescriptorToInterface");
		}

		private void monitor_OnSetDescriptorToEndpoint(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnSetDescriptorToEndpoint");
		}

		private void monitor_OnSetDescriptorToDevice(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnSetDescriptorToDevice");
		}

		private void monitor_OnGetDescriptorFromInterface(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnGetDescriptorFromInterface");
		}

		private void monitor_OnGetDescriptorFromEndpoint(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnGetDescriptorFromEndpoint");
		}

		private void monitor_OnGetDescriptorFromDevice(DateTime time, System.Byte[] packet, System.Byte Index, System.Byte DescriptorType, System.UInt16 LanguageId)
		{
			Dump(time, "OnGetDescriptorFromDevice");
		}

		/// <summary>
		/// The query and surprise-removal events carry only a time.
		/// </summary>
		private void monitor_OnQueryInterface(DateTime time)
		{
			Dump(time, "OnQueryInterface");
		}

		private void monitor_OnQueryText(DateTime time)
		{
			Dump(time, "OnQueryText");
		}

		private void monitor_OnQueryID(DateTime time)
		{
			Dump(time, "OnQueryID");
		}

		private void monitor_OnSurpriseRemoval(DateTime time)
		{
			Dump(time, "OnSurpriseRemoval");
		}

		/// <summary>
		/// The cast requires a byte array. BinaryReader reads the fields little-endian and back to
		/// back with no padding, so the header needs at least 35 bytes: 8, 8, 4, 4, 2, 1 and 8. A
		/// shorter buffer throws EndOfStreamException.
		/// </summary>
		private void monitor_OnUrb(DateTime time, System.Array array)
		{
			BinaryReader reader = new BinaryReader(new System.IO.MemoryStream(
					(byte[])array, 0, array.Length));

			USBPACKET packet = new USBPACKET();
			packet.Ordinal = reader.ReadUInt64();
			packet.EntryTime = reader.ReadUInt64();
			UInt32 nPacketSizeAndSource = reader.ReadUInt32();
			// The low 28 bits hold the size and the top 4 bits hold the source. For example,
			// 0x30000040 gives Size 64 and Source 3.
			packet.Size = nPacketSizeAndSource & 0x0FFFFFFF;
			packet.Source = (nPacketSizeAndSource >> 28);
			// The enum cast does not check the value, so a number outside 0 to 7 is kept as an
			// unnamed value.
			packet.EventType = (UsbEventType)reader.ReadUInt32();
			packet.Flags = reader.ReadUInt16();
			packet.EndpointAddress = reader.ReadByte();
			packet.LastTimeMark = reader.ReadUInt64();
			
			Dump(time, "OnUrb");
		}
		
		/// <summary>
		/// The up and down packet arrays are logged by name only.
		/// </summary>
		private void monitor_OnPacketDown(DateTime time, System.Array array)
		{
			Dump(time, "OnPacketDown");
		}

		private void monitor_OnPacketUp(DateTime time, System.Array array)
		{
			Dump(time, "OnPacketUp");
		}

		/// <summary>
		/// The connection state and name are received but only the event name is logged.
		/// </summary>
		private void monitor_OnConnection(DateTime time, Interop.hhdusbmcLib.ConnectionState cs, System.String Name)
		{
			Dump(time, "OnConnection");
		}

		private delegate void DumpDelegate(string str);
		
		#endregion


		private void DumpInternal(string str)
		{
			// Add returns the new index, and selecting it scrolls the list to the newest line.
			list.SelectedIndex = list.Items.Add(str);
		}
		
		/// <summary>
		/// The time is converted to local time and written with six fractional-second digits, then
		/// followed by "| " and the text. Invoke blocks the calling thread until DumpInternal has
		/// run on the list's thread.
		/// </summary>
		private void Dump(System.DateTime time, string text)
		{
			string dc = time.ToLocalTime().ToString("MM/dd/yyyy HH:mm:ss.ffffff") + "| " + text;
			list.Invoke(new DumpDelegate(DumpInternal), new object[]{dc});
		}

		/// <summary>
		/// Bytes 32 to 127 map to the same character, and any other byte maps to '.'. For example,
		/// 0x41 gives 'A' and 0x0A gives '.'.
		/// </summary>
		private char Char(byte val)
		{
			if(val >= 32 && val <= 127)
				return (char)val;
			return '.';
		}
		
		/// <summary>
		/// Joins the ToString of at most the first 32 elements with no separator, so the bytes {1,
		/// 23} render as "123". An empty array gives "".
		/// </summary>
		private string SmartRenderData(System.Array array)
		{
			const int nLimit = 32;
			
			int nL = Math.Min(array.Length, nLimit);
			
			string sRet = "";
			
			for(int nI = 0; nI < nL; nI ++)
			{
				sRet += array.GetValue(nI).ToString();				
			}
			return sRet;
		}
	}
}
