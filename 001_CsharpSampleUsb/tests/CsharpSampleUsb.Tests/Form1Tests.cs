/*
 * Writes a small device table and traffic file to temporary files and points USBMC_DEVICES and
 * USBMC_TRAFFIC at them before each test. It then opens Form1 and drives it only through its named
 * controls. UsbMonitor reads the table when it is built and checks it again every 250 ms, and each
 * Monitoring follows the traffic file, raising only lines whose first field is the connected
 * device's key. WaitFor pumps the message loop until a condition holds, while CloseMessageBox
 * dismisses modal boxes from a UI timer. Dispose removes the form and both files.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace CsharpSampleUsb.Tests
{
	/// <summary>
	/// Drives Form1 through its own controls, on a device table and traffic file written here.
	/// </summary>
	public class Form1Tests : IDisposable
	{
		/// <summary>
		/// Sent as OnUrb's array argument; Monitoring.Parse turns every two hex digits into one
		/// byte.
		/// </summary>
		private const string Header = "0100000000000000A086010000000000400000300000000000008100E1F50500000000";
		/// <summary>
		/// A log line should be a date, a time with six fraction digits, "| ", then the event name.
		/// </summary>
		private const string Line = @"^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d\.\d{6}\| On\w+$";
		private readonly string devices = Path.GetTempFileName();
		private readonly string traffic = Path.GetTempFileName();
		private Form1 form;

		public Form1Tests()
		{
			// Columns are name, present flag, location, manufacturer and key; KEY1 is present,
			// KEY3 is not.
			File.WriteAllText(devices, "Mass Storage\t1\tPort_1\tKingston\tKEY1\nSerial\t0\tPort_3\tFTDI\tKEY3\n");
			// Two KEY1 events and one KEY3 event, so monitoring row 0 should log only OnConnection
			// and OnUrb.
			File.WriteAllText(traffic, "KEY1\tOnConnection\tConnected\tMass Storage\nKEY3\tOnQueryID\nKEY1\tOnUrb\t" + Header + "\n");
			// Must precede new Form1(), because UsbMonitor's constructor reads the table path and
			// Monitoring.Connect reads the traffic path.
			Environment.SetEnvironmentVariable("USBMC_DEVICES", devices);
			Environment.SetEnvironmentVariable("USBMC_TRAFFIC", traffic);
		}

		public void Dispose()
		{
			if(form != null && !form.IsDisposed)
				form.Dispose();
			File.Delete(devices);
			File.Delete(traffic);
		}

		private void Open()
		{
			form = new Form1();
			form.Show();
			// Lets pending show and layout messages run before controls are inspected.
			Application.DoEvents();
		}

		private T Get<T>(string name) where T : Control
		{
			// Searches only the form's direct children, so nested controls must be reached through
			// their container.
			return (T)form.Controls[name];
		}

		private static string[] Row(ListViewItem item)
		{
			return item.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray();
		}

		private static void WaitFor(Func<bool> done)
		{
			// After ten seconds the Assert fails with "timed out".
			DateTime end = DateTime.Now.AddSeconds(10);
			while(!done())
			{
				Assert.True(DateTime.Now < end, "timed out");
				Application.DoEvents();
				Thread.Sleep(20);
			}
		}

		// Closes the message box that the action shows and returns its caption (null if none).
		private static string CloseMessageBox(Action action)
		{
			string caption = null;
			System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer();
			timer.Interval = 100;
			// Ticks run inside the message box's modal loop, because action does not return until
			// the box closes; the box is the first open form that is not a Form1.
			timer.Tick += delegate
			{
				Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => !(f is Form1));
				if(box != null)
				{
					caption = box.Text;
					timer.Stop();
					box.Close();
				}
			};
			timer.Start();
			action();
			timer.Dispose();
			return caption;
		}

		private ListBox Start(int row)
		{
			ListView list = Get<ListView>("listView1");
			list.Items[row].Selected = true;
			Get<Button>("StartMon").PerformClick();
			TabControl tabs = Get<TabControl>("tabControl1");
			// Takes the newest tab as the last one and its first control as the log.
			return (ListBox)tabs.TabPages[tabs.TabPages.Count - 1].Controls[0];
		}

		private static string[] Names(ListBox log)
		{
			// Keeps the text after "| ", so a line ending "| OnUrb" becomes "OnUrb".
			return log.Items.Cast<string>().Select(s => s.Substring(s.IndexOf("| ") + 2)).ToArray();
		}

		[Fact]
		public void DeviceListShowsEveryDeviceOfTheTable()
		{
			Open();
			ListView list = Get<ListView>("listView1");
			Assert.Equal(2, list.Items.Count);
			Assert.Equal(new[] { "Mass Storage", "1", "Port_1", "Kingston", "KEY1" }, Row(list.Items[0]));
			Assert.Equal(new[] { "Serial", "0", "Port_3", "FTDI", "KEY3" }, Row(list.Items[1]));
		}

		[Fact]
		public void DeviceChangeRebuildsTheList()
		{
			Open();
			File.WriteAllText(devices, "Audio\t1\tPort_4\tCMedia\tKEY4\n");
			ListView list = Get<ListView>("listView1");
			WaitFor(() => list.Items.Count == 1);
			Assert.Equal(new[] { "Audio", "1", "Port_4", "CMedia", "KEY4" }, Row(list.Items[0]));
		}

		[Fact]
		public void StartMonitoringLogsTheSelectedDevicesEvents()
		{
			Open();
			ListBox log = Start(0);
			Assert.Equal("Mass Storage", Get<TabControl>("tabControl1").TabPages.Cast<TabPage>().Single().Text);
			Assert.True(Get<ListView>("listView1").Items[0].Font.Bold);
			// KEY3's OnQueryID is filtered out by key, leaving two entries.
			WaitFor(() => log.Items.Count == 2);
			// The feed keeps reading past the end of the file, so appended lines arrive; "00"
			// becomes one byte and 5 a ulong for OnAbortPipe.
			File.AppendAllText(traffic, "KEY3\tOnSurpriseRemoval\nKEY1\tOnAbortPipe\t00\t5\n");
			WaitFor(() => log.Items.Count == 3);
			Assert.Equal(new[] { "OnConnection", "OnUrb", "OnAbortPipe" }, Names(log));
			Assert.All(log.Items.Cast<string>(), s => Assert.Matches(Line, s));
			// The newest entry is expected to be selected.
			Assert.Equal(2, log.SelectedIndex);
		}

		[Fact]
		public void StartMonitoringNeedsASelectedRowThatIsNotMonitoredYet()
		{
			Open();
			TabControl tabs = Get<TabControl>("tabControl1");
			Get<Button>("StartMon").PerformClick();
			Assert.Empty(tabs.TabPages);
			Start(0);
			// Starting an already monitored row shows a box with an empty caption and adds no tab.
			Assert.Equal("", CloseMessageBox(() => Get<Button>("StartMon").PerformClick()));
			Assert.Single(tabs.TabPages);
			// A device change rebuilds the list and keeps the monitored row marked.
			File.AppendAllText(devices, "Audio\t1\tPort_4\tCMedia\tKEY4\n");
			ListView list = Get<ListView>("listView1");
			// The watcher sees the changed text on its next 250 ms check.
			WaitFor(() => list.Items.Count == 3);
			list.Items[0].Selected = true;
			Assert.True(list.Items[0].Font.Bold);
			Assert.Equal("", CloseMessageBox(() => Get<Button>("StartMon").PerformClick()));
			Assert.Single(tabs.TabPages);
		}

		[Fact]
		public void ClearLogAndStopMonitoringActOnTheSelectedTab()
		{
			Open();
			ListBox first = Start(0);
			ListBox second = Start(1);
			// Row 1 (KEY3) gets only OnQueryID.
			WaitFor(() => first.Items.Count == 2 && second.Items.Count == 1);
			TabControl tabs = Get<TabControl>("tabControl1");
			tabs.SelectedIndex = 1;
			Get<Button>("ClearLog").PerformClick();
			Assert.Empty(second.Items);
			Assert.Equal(2, first.Items.Count);

			Get<Button>("StopMon").PerformClick();
			Assert.Equal(new[] { "Mass Storage" }, tabs.TabPages.Cast<TabPage>().Select(p => p.Text));
			ListView list = Get<ListView>("listView1");
			Assert.False(list.Items[1].Font.Bold);
			Assert.True(list.Items[0].Font.Bold);
		}

		[Fact]
		public void CloseButtonEndsTheForm()
		{
			Open();
			Get<Button>("CloseButton").PerformClick();
			Assert.True(form.IsDisposed);
		}

		[Fact]
		public void LayoutFollowsTheWindowSize()
		{
			Open();
			form.ClientSize = new System.Drawing.Size(600, 700);
			Application.DoEvents();
			TabControl tabs = Get<TabControl>("tabControl1");
			// 600 client width less 16 gives 584.
			Assert.Equal(584, Get<ListView>("listView1").Width);
			Assert.Equal(584, tabs.Width);
			Assert.Equal(form.Height - tabs.Top - 64, tabs.Height);
			Assert.Equal(new System.Drawing.Point(514, tabs.Bottom + 8), Get<Button>("CloseButton").Location);
		}

		[Fact]
		public void MissingDeviceTableSaysCanNotCreateUsbMonitor()
		{
			// File.ReadAllText in UsbMonitor's constructor throws on the missing file; the form
			// should still be built, with an "Error" box and an empty list.
			Environment.SetEnvironmentVariable("USBMC_DEVICES", devices + ".missing");
			Assert.Equal("Error", CloseMessageBox(() => form = new Form1()));
			Assert.Empty(Get<ListView>("listView1").Items);
		}
	}
}
