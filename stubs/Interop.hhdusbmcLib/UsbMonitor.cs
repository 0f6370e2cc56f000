// Stand-in for the USB monitoring COM library's UsbMonitor, Device and ConnectionState, which
// can't be had here (no COM, no USB capture driver). The devices are the lines of the
// tab-separated table named by the environment variable USBMC_DEVICES:
// Name, Present (1 or 0), Location, Manufacturer, Key and optionally the path of an .ico file.
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Threading;

namespace Interop.hhdusbmcLib
{
	public enum ConnectionState { Connected, Disconnected }

	public class Device
	{
		public string Name, Location, Manufacturer, Key;
		public bool Present;
		// Kept so that the handle stays valid while the device is in use.
		private System.Drawing.Icon icon;

		public IntPtr Icon
		{
			get { return icon == null ? IntPtr.Zero : icon.Handle; }
		}

		internal static Device Parse(string line, string folder)
		{
			string[] fields = line.Split('\t');
			Device dev = new Device();
			dev.Name = fields[0];
			dev.Present = fields[1] == "1";
			dev.Location = fields[2];
			dev.Manufacturer = fields[3];
			dev.Key = fields[4];
			if(fields.Length > 5 && fields[5] != "")
				dev.icon = new System.Drawing.Icon(Path.Combine(folder, fields[5]));
			return dev;
		}
	}

	/// <summary>
	/// Its own connection point for _IUsbMonitorEvents: when the device table changes, it calls
	/// the method with DispId 1 (OnChange) of that interface on every advised sink.
	/// </summary>
	[Guid("A47FBEF0-967F-4FD0-A7BD-921F86DE1368")]
	public class UsbMonitor : IConnectionPointContainer, IConnectionPoint
	{
		private static readonly Guid EventsIid = new Guid("CED84887-35C2-484A-A53E-DB92AE77EB8F");
		private readonly string path;
		private readonly Hashtable sinks = Hashtable.Synchronized(new Hashtable());
		private int nextCookie;

		public UsbMonitor()
		{
			path = Environment.GetEnvironmentVariable("USBMC_DEVICES");
			string table = File.ReadAllText(path);
			Thread watcher = new Thread(delegate() { Watch(table); });
			watcher.IsBackground = true;
			watcher.Start();
		}

		/// <summary>The device table as it stands now, in file order.</summary>
		public Device[] Devices
		{
			get
			{
				ArrayList devices = new ArrayList();
				string folder = Path.GetDirectoryName(Path.GetFullPath(path));
				foreach(string line in File.ReadAllLines(path))
				{
					if(line.Trim().Length > 0)
						devices.Add(Device.Parse(line, folder));
				}
				return (Device[])devices.ToArray(typeof(Device));
			}
		}

		public object CreateMonitor()
		{
			return new Monitoring();
		}

		private void Watch(string seen)
		{
			while(true)
			{
				Thread.Sleep(250);
				string table;
				try
				{
					table = File.ReadAllText(path);
				}
				catch(IOException)
				{
					continue;
				}
				if(table == seen)
					continue;
				seen = table;
				foreach(object sink in new ArrayList(sinks.Values))
				{
					try
					{
						OnChange(sink);
					}
					catch(Exception e)
					{
						Console.Error.WriteLine(e);
					}
				}
			}
		}

		// The sink's interface is its own type, so it is found by its GUID and the method by its
		// dispatch ID.
		private static void OnChange(object sink)
		{
			foreach(Type type in sink.GetType().GetInterfaces())
			{
				if(type.GUID != EventsIid)
					continue;
				foreach(MethodInfo method in type.GetMethods())
				{
					DispIdAttribute id = (DispIdAttribute)Attribute.GetCustomAttribute(method, typeof(DispIdAttribute));
					if(id != null && id.Value == 1)
						method.Invoke(sink, null);
				}
			}
		}

		public void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP)
		{
			if(riid != EventsIid)
				throw new ArgumentException("No connection point for " + riid);
			ppCP = this;
		}

		public void Advise(object pUnkSink, out int pdwCookie)
		{
			pdwCookie = Interlocked.Increment(ref nextCookie);
			sinks[pdwCookie] = pUnkSink;
		}

		public void Unadvise(int dwCookie)
		{
			sinks.Remove(dwCookie);
		}

		public void EnumConnectionPoints(out IEnumConnectionPoints ppEnum)
		{
			throw new NotSupportedException();
		}

		public void GetConnectionInterface(out Guid pIID)
		{
			throw new NotSupportedException();
		}

		public void GetConnectionPointContainer(out IConnectionPointContainer ppCPC)
		{
			throw new NotSupportedException();
		}

		public void EnumConnections(out IEnumConnections ppEnum)
		{
			throw new NotSupportedException();
		}
	}
}
