// Stand-in for the USB monitoring COM library's Monitoring class, which can't be had here (no COM,
// no USB capture driver). While connected it follows the tab-separated traffic file named by the
// environment variable USBMC_TRAFFIC, one event a line: the device's Key, the event's name, then
// its arguments after time: byte arrays in hex, numbers in decimal, a ConnectionState by name.
using System;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Threading;

namespace Interop.hhdusbmcLib
{
	public class Monitoring
	{
		#region Events
		public event Action<DateTime, byte[]> OnGetStatusFromOther, OnGetStatusFromDevice, OnSelectConfiguration, OnGetConfiguration;
		public event Action<DateTime, byte[], uint> OnGetCurrentFrameNumber;
		public event Action<DateTime, byte[], int> OnSetFrameLength;
		public event Action<DateTime, byte[], uint, uint> OnGetFrameLength, OnControlTransfer, OnBulkOrInterruptTransfer;
		public event Action<DateTime, byte[], uint, uint, uint, uint> OnIsochTransfer;
		public event Action<DateTime, byte[], uint, byte> OnSelectInterface;
		public event Action<DateTime, byte[], ushort> OnReleaseFrameLengthControl, OnTakeFrameLengthControl, OnGetInterface,
			OnClearFeatureToOther, OnClearFeatureToDevice, OnSetFeatureToOther, OnSetFeatureToDevice,
			OnGetStatusFromInterface, OnGetStatusFromEndpoint;
		public event Action<DateTime, byte[], ushort, ushort> OnClearFeatureToEndpoint, OnClearFeatureToInterface,
			OnSetFeatureToEndpoint, OnSetFeatureToInterface;
		public event Action<DateTime, byte[], ulong> OnResetPipe, OnAbortPipe;
		public event Action<DateTime, byte[], byte, byte, ushort> OnClassOther, OnClassDevice, OnVendorOther, OnVendorDevice,
			OnSetDescriptorToInterface, OnSetDescriptorToEndpoint, OnSetDescriptorToDevice,
			OnGetDescriptorFromInterface, OnGetDescriptorFromEndpoint, OnGetDescriptorFromDevice;
		public event Action<DateTime, byte[], byte, byte, ushort, ushort> OnClassEndpoint, OnClassInterface, OnVendorEndpoint, OnVendorInterface;
		public event Action<DateTime> OnQueryInterface, OnQueryText, OnQueryID, OnSurpriseRemoval;
		public event Action<DateTime, Array> OnUrb, OnPacketDown, OnPacketUp;
		public event Action<DateTime, ConnectionState, string> OnConnection;
		#endregion

		private Device device;
		// The running feed's token; Disconnect clears it, and the feed stops when it sees that.
		private volatile object feed;

		public Device ConnectedDevice
		{
			get { return device; }
		}

		// The stand-in has no driver: the flag and headersOnly change nothing.
		public void Connect(Device dev, bool flag, object headersOnly)
		{
			object token = new object();
			string path = Environment.GetEnvironmentVariable("USBMC_TRAFFIC");
			device = dev;
			feed = token;
			Thread thread = new Thread(delegate() { Feed(token, path, dev.Key); });
			thread.IsBackground = true;
			thread.Start();
		}

		// Returns at once: the feed may be waiting for a handler that waits for this thread.
		public void Disconnect()
		{
			feed = null;
			device = null;
		}

		private void Feed(object token, string path, string key)
		{
			StreamReader reader = null;
			string pending = "";
			char[] buffer = new char[4096];
			while(feed == token)
			{
				int count = 0;
				try
				{
					if(reader == null && File.Exists(path))
						reader = new StreamReader(new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete));
					if(reader != null)
						count = reader.Read(buffer, 0, buffer.Length);
				}
				catch(IOException e)
				{
					Console.Error.WriteLine(e);
				}
				if(count == 0)
				{
					Thread.Sleep(100);
					continue;
				}
				pending += new string(buffer, 0, count);
				int end;
				while((end = pending.IndexOf('\n')) >= 0 && feed == token)
				{
					Raise(key, pending.Substring(0, end).TrimEnd('\r'));
					pending = pending.Substring(end + 1);
				}
			}
			if(reader != null)
				reader.Close();
		}

		private void Raise(string key, string line)
		{
			string[] fields = line.Split('\t');
			if(fields.Length < 2 || fields[0] != key)
				return;
			try
			{
				FieldInfo field = typeof(Monitoring).GetField(fields[1], BindingFlags.NonPublic | BindingFlags.Instance);
				if(field == null || !typeof(Delegate).IsAssignableFrom(field.FieldType))
					throw new ArgumentException("No event " + fields[1]);
				Delegate handler = (Delegate)field.GetValue(this);
				if(handler == null)
					return;
				ParameterInfo[] parameters = field.FieldType.GetMethod("Invoke").GetParameters();
				object[] args = new object[parameters.Length];
				args[0] = DateTime.UtcNow;
				for(int nI = 1; nI < args.Length; nI ++)
					args[nI] = Parse(fields[nI + 1], parameters[nI].ParameterType);
				handler.DynamicInvoke(args);
			}
			catch(Exception e)
			{
				Console.Error.WriteLine(e);
			}
		}

		private static object Parse(string text, Type type)
		{
			if(type == typeof(byte[]) || type == typeof(Array))
			{
				byte[] bytes = new byte[text.Length / 2];
				for(int nI = 0; nI < bytes.Length; nI ++)
					bytes[nI] = Convert.ToByte(text.Substring(2 * nI, 2), 16);
				return bytes;
			}
			if(type.IsEnum)
				return Enum.Parse(type, text);
			return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
		}
	}
}
