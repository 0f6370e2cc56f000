/*
 * Shows the USB devices that a UsbMonitor COM object reports and opens a tab that logs the events
 * of each device the user chooses to monitor. The constructor creates the monitor, fills the
 * device list, then advises this form on the monitor's connection point. OnChange comes in through
 * _IUsbMonitorEvents and rebuilds the list on the UI thread. Starting a monitor stores a
 * Monitoring object and its Listener as one pair in CurrentMonitors. Stop and Clear find their
 * pair by matching the selected tab's only control against the listener's ListBox. Each row's Tag
 * holds a bool that marks the row as monitored.
 */
#region Usings

using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Collections;

#endregion

namespace CsharpSampleUsb
{
	public class Form1 : System.Windows.Forms.Form, Interop.hhdusbmcLib._IUsbMonitorEvents
	{
		#region Members
		/// <summary>
		/// Source of the device collection and of every Monitoring object created here.
		/// </summary>
		Interop.hhdusbmcLib.UsbMonitor mc;
		// The connection point and cookie of this form's advise, kept to unadvise it on Dispose.
		System.Runtime.InteropServices.ComTypes.IConnectionPoint cp;
		int nCookie;
		/// <summary>
		/// Holds one boxed Monitoring struct per open tab, so reading an entry yields a copy of the
		/// pair.
		/// </summary>
		private ArrayList CurrentMonitors;
		/// <summary>
		/// Pairs a running monitor with the Listener that owns its tab's log list.
		/// </summary>
		private struct Monitoring
		{
			public Interop.hhdusbmcLib.Monitoring monitor ;
			public Listener listener ;
		};
		// The container for the designer
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.Button StartMon;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ColumnHeader ColName;
		private System.Windows.Forms.ColumnHeader Present;
		private System.Windows.Forms.ColumnHeader ColLocation;
		private System.Windows.Forms.ColumnHeader Manufacturer;
		private System.Windows.Forms.ColumnHeader Key;
		private System.Windows.Forms.Button StopMon;
		private System.Windows.Forms.Button ClearLog;
		private System.Windows.Forms.Button CloseButton;
		#endregion
		#region Constructors / Destructors

		public Form1()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			
			// If creation fails, the constructor returns early and CurrentMonitors and cp stay
			// null, so Dispose skips the unadvise step.
			try
			{
				mc = new Interop.hhdusbmcLib.UsbMonitor();
			}
			catch(Exception)
			{
				MessageBox.Show(this, "Can not create UsbMonitor", "Error");
				return ;
			}
			
			// Must exist before RefreshDevices, which walks it to restore monitored rows.
			CurrentMonitors = new ArrayList();
			RefreshDevices();
			
			// The cast queries the COM object for its container interface. FindConnectionPoint
			// then looks up the event source by the interface GUID, and Advise registers this form
			// as the sink and returns the cookie that Unadvise needs later.
			System.Runtime.InteropServices.ComTypes.IConnectionPointContainer CPContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)mc;
  			Guid guidIid = typeof(Interop.hhdusbmcLib._IUsbMonitorEvents).GUID;
			
			CPContainer.FindConnectionPoint(ref guidIid, out cp);
			cp.Advise(this, out nCookie);
		}

		protected override void Dispose(bool disposing)
		{
			if(disposing && components != null)
			{
				components.Dispose();
			}
			// Stops the device changes and monitor events that would call Invoke on disposed controls.
			if(disposing && cp != null)
			{
				cp.Unadvise(nCookie);
				// Disconnecting here stops each Listener from receiving further events before
				// base.Dispose destroys the controls.
				foreach(Monitoring mon in CurrentMonitors)
					mon.monitor.Disconnect();
			}
			base.Dispose(disposing);
		}

      #endregion
      #region Windows Form Designer generated code

		private void InitializeComponent()
		{
			this.tabControl1 = new System.Windows.Forms.TabControl();
			this.StartMon = new System.Windows.Forms.Button();
			this.listView1 = new System.Windows.Forms.ListView();
			this.ColName = new System.Windows.Forms.ColumnHeader();
			this.Present = new System.Windows.Forms.ColumnHeader();
			this.ColLocation = new System.Windows.Forms.ColumnHeader();
			this.Manufacturer = new System.Windows.Forms.ColumnHeader();
			this.Key = new System.Windows.Forms.ColumnHeader();
			this.StopMon = new System.Windows.Forms.Button();
			this.ClearLog = new System.Windows.Forms.Button();
			this.CloseButton = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// tabControl1
			// 
			this.tabControl1.Location = new System.Drawing.Point(3, 285);
			this.tabControl1.Name = "tabControl1";
			this.tabControl1.SelectedIndex = 0;
			this.tabControl1.Size = new System.Drawing.Size(408, 200);
			this.tabControl1.TabIndex = 8;
			this.tabControl1.Layout += new System.Windows.Forms.LayoutEventHandler(this.tabControl1_Layout);
			// 
			// StartMon
			// 
			this.StartMon.Location = new System.Drawing.Point(3, 253);
			this.StartMon.Name = "StartMon";
			this.StartMon.Size = new System.Drawing.Size(96, 23);
			this.StartMon.TabIndex = 7;
			this.StartMon.Text = "Start Monitoring";
			this.StartMon.Click += new System.EventHandler(this.StartMon_Click);
			// 
			// listView1
			// 
			this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
				this.ColName,
				this.Present,
				this.ColLocation,
				this.Manufacturer,
				this.Key});
			this.listView1.FullRowSelect = true;
			this.listView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
			this.listView1.HideSelection = false;
			this.listView1.Location = new System.Drawing.Point(3, 5);
			this.listView1.MultiSelect = false;
			this.listView1.Name = "listView1";
			this.listView1.Size = new System.Drawing.Size(408, 240);
			this.listView1.TabIndex = 4;
			this.listView1.UseCompatibleStateImageBehavior = false;
			this.listView1.View = System.Windows.Forms.View.Details;
			// 
			// ColName
			// 
			this.ColName.Text = "Name";
			// 
			// Present
			// 
			this.Present.Text = "Connected";
			// 
			// ColLocation
			// 
			this.ColLocation.Text = "Port";
			// 
			// Manufacturer
			// 
			this.Manufacturer.Text = "Manufacturer";
			// 
			// Key
			// 
			this.Key.Text = "Device Key";
			// 
			// StopMon
			// 
			this.StopMon.Location = new System.Drawing.Point(115, 253);
			this.StopMon.Name = "StopMon";
			this.StopMon.Size = new System.Drawing.Size(96, 23);
			this.StopMon.TabIndex = 5;
			this.StopMon.Text = "Stop Monitoring";
			this.StopMon.Click += new System.EventHandler(this.StopMon_Click);
			// 
			// ClearLog
			// 
			this.ClearLog.Location = new System.Drawing.Point(227, 253);
			this.ClearLog.Name = "ClearLog";
			this.ClearLog.Size = new System.Drawing.Size(96, 23);
			this.ClearLog.TabIndex = 6;
			this.ClearLog.Text = "Clear Log";
			this.ClearLog.Click += new System.EventHandler(this.ClearLog_Click);
			// 
			// CloseButton
			// 
			this.CloseButton.Location = new System.Drawing.Point(331, 493);
			this.CloseButton.Name = "CloseButton";
			this.CloseButton.Size = new System.Drawing.Size(80, 23);
			this.CloseButton.TabIndex = 9;
			this.CloseButton.Text = "Close";
			this.CloseButton.Click += new System.EventHandler(this.CloseButton_Click);
			// 
			// Form1
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(417, 521);
			this.Controls.Add(this.tabControl1);
			this.Controls.Add(this.StartMon);
			this.Controls.Add(this.listView1);
			this.Controls.Add(this.StopMon);
			this.Controls.Add(this.ClearLog);
			this.Controls.Add(this.CloseButton);
			this.Name = "Form1";
			this.Text = "Form1";
			this.Layout += new System.Windows.Forms.LayoutEventHandler(this.MainForm_Layout);
			this.ResumeLayout(false);
		}

      #endregion
      #region Event for UsbMonitor
		private delegate void RefreshDevicesInMainThreadDelegate();


		/// <summary>
		/// Invoke runs RefreshDevices on the thread that owns the form and waits for it to finish,
		/// because controls may be touched only from that thread.
		/// </summary>
		public void OnChange()
		{
			this.Invoke(new RefreshDevicesInMainThreadDelegate(this.RefreshDevices));
		}
      #endregion

      #region Handlers for Buttons & Events
		
		/// <summary>
		/// With the designer's client width of 417, the list and tabs get width 401 and the Close
		/// button gets x 331, its designed position. The tabs take the outer height minus their top
		/// minus 64.
		/// </summary>
		private void MainForm_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
		{
			listView1.Width = this.ClientSize.Width - 16;
			tabControl1.Width = this.ClientSize.Width - 16;
			tabControl1.Height = this.Height - tabControl1.Top - 64;
			CloseButton.Location = new System.Drawing.Point(this.ClientSize.Width - 86, tabControl1.Bottom + 8);
			OnRefresh();
		}

		private void StartMon_Click(object sender, System.EventArgs e)
		{
			// MultiSelect is off, so this is the only case in which a row is chosen.
			if(listView1.SelectedItems.Count == 1)
			{
				// Tag is the "monitored" flag; every item built by RefreshDevices starts with a
				// bool, so the cast holds.
				if ((bool)listView1.SelectedItems[0].Tag) // already exists such monitor
				{
					MessageBox.Show(this, "This device is already monitored");
					return;
				};
				
				ListViewItem select;
				TabPage page = null;
				
				try
				{
					Interop.hhdusbmcLib.Monitoring monitor = (Interop.hhdusbmcLib.Monitoring)mc.CreateMonitor();
					// The selected row index is used as an index into mc.Devices. This relies on
					// RefreshDevices adding exactly one row per device in enumeration order.
					Interop.hhdusbmcLib.Device dev = (Interop.hhdusbmcLib.Device)mc.Devices[listView1.SelectedIndices[0]];
					page = new TabPage(dev.Name);
					tabControl1.Controls.Add(page);
					// The Listener creates the log list in the page and subscribes to the
					// monitor's events before Connect is called.
					Listener listener = new Listener(page, monitor);
					object headersOnly = false;
					monitor.Connect(dev, true, headersOnly);
					// append a new Monitor & register it for current connection			
					Monitoring mon;
					mon.listener = listener;
					mon.monitor = monitor;
					CurrentMonitors.Add(mon);
				}
				catch(Exception)
				{
					// On any failure the row is not marked and its tab is removed, so it can be started again.
					if(page != null)
						tabControl1.Controls.Remove(page);
					MessageBox.Show(this, "Can not start monitoring", "Error");
					return ;
				};
				
				// show the selected item in bold
				
				select = listView1.SelectedItems[0];
				select.Tag = true;
				select.Font = new System.Drawing.Font(select.Font, select.Font.Style | System.Drawing.FontStyle.Bold);
			};
		}

		private void StopMon_Click(object sender, System.EventArgs e)
		{
			TabPage page = tabControl1.SelectedTab;
			// A monitor tab holds exactly one control, the Listener's ListBox.
			if(page != null && page.Controls.Count == 1)
			{
				// search for selected monitor
				int nI;
				for(nI = 0; nI < CurrentMonitors.Count; nI ++)
				{
					Monitoring mon = (Monitoring)CurrentMonitors[nI];
					if(mon.listener.list == page.Controls[0])
						break;
				};
				
				// Reached when no stored pair owns the selected tab's list, for example when the
				// tab holds no monitor.
				if(nI == CurrentMonitors.Count)
					return ;
				
				Monitoring mons = (Monitoring)CurrentMonitors[nI];
				
				// remove the selected item from monitored list
				Interop.hhdusbmcLib.Device dev = mons.monitor.ConnectedDevice;
				
				string name = null;
				// Only the first row whose Name column equals the device name is unmarked and set
				// back to the default font.
				if(dev != null)
				{
					name = dev.Name;
					foreach(ListViewItem item in listView1.Items)
					{
						if(item.SubItems[0].Text == name)
						{
							item.Tag = false;
							item.Font = Control.DefaultFont;
							break;
						}
					}
				};
				
				// kill the current monitor
				mons.monitor.Disconnect();
				// The pair is removed only after Disconnect, so the monitor is stopped before its
				// last reference is dropped.
				CurrentMonitors.RemoveAt(nI);
				
				// remove the selected page
				tabControl1.Controls.Remove(page);
			};
		}

		/// <summary>
		/// Empties only the selected tab's list; its monitor keeps logging.
		/// </summary>
		private void ClearLog_Click(object sender, System.EventArgs e)
		{
			TabPage page = tabControl1.SelectedTab;
			if(page != null && page.Controls.Count == 1)
			{
				int nI;
				ListBox list = null;
				for(nI = 0; nI < CurrentMonitors.Count; nI ++)
				{
					Monitoring mon = (Monitoring)CurrentMonitors[nI];
					if(mon.listener.list == page.Controls[0])
					{
						list = mon.listener.list ;
						break;
					}
				};
				if(list != null)
					list.Items.Clear();
			}
		}

		private void CloseButton_Click(object sender, System.EventArgs e)
		{
			// Runs the same cleanup as closing: unadvise and disconnect every monitor.
			Dispose();
		}

      #endregion
      #region Additional functions

		/// <summary>
		/// Rebuilds every row and a new image list from the current mc.Devices.
		/// </summary>
		private void RefreshDevices()
		{
			listView1.Items.Clear();
			ImageList imageList = new ImageList();
			
			foreach(Interop.hhdusbmcLib.Device dev in mc.Devices)
			{
				if(dev.Icon.ToInt32() != 0)
					imageList.Images.Add(System.Drawing.Icon.FromHandle(dev.Icon));
				// A row's image index is Count - 1, so a device without an icon reuses the last
				// icon added, or gets -1 (no image) if no icon has been added yet.
				ListViewItem item = new ListViewItem(new string[] {dev.Name, dev.Present? "1" : "0",
						dev.Location, dev.Manufacturer, dev.Key}, imageList.Images.Count - 1);
				// Rebuilt rows start unmonitored, except the device a monitor is connected to: it
				// gets back the true Tag and bold font set when monitoring started.
				item.Tag = false;
				foreach(Monitoring mon in CurrentMonitors)
				{
					Interop.hhdusbmcLib.Device connected = mon.monitor.ConnectedDevice;
					if(connected != null && connected.Key == dev.Key)
					{
						item.Tag = true;
						item.Font = new System.Drawing.Font(item.Font, item.Font.Style | System.Drawing.FontStyle.Bold);
					}
				}
				
				listView1.Items.Add(item);
			};
			
			// The old image list is disposed only after the ListView has been switched to the new
			// one.
			ImageList old = listView1.SmallImageList;
			listView1.SmallImageList = imageList;
			if(old != null)
				old.Dispose();
			OnRefresh();
		}
		
		/// <summary>
		/// Width -1 fits each column to its longest entry. Setting -2 on the last column afterwards
		/// makes it fill the remaining width.
		/// </summary>
		private void OnRefresh()
		{
			foreach(ColumnHeader c in listView1.Columns)
			{
				c.Width = -1;
			};
			
			// last column should occupy all free place
			listView1.Columns[listView1.Columns.Count - 1].Width = -2;
		}
      #endregion

		/// <summary>
		/// Keeps each page's first control, the log list, 4 pixels smaller than the page's client
		/// area in both directions.
		/// </summary>
		private void tabControl1_Layout(object sender, System.Windows.Forms.LayoutEventArgs e)
		{
			for(int nI = 0; nI < tabControl1.Controls.Count; nI ++)
			{
				TabPage t = (TabPage)tabControl1.Controls[nI];
				if(t.Controls.Count > 0)
				{
					Control c = t.Controls[0];
					c.Width = t.ClientSize.Width - 4;
					c.Height = t.ClientSize.Height - 4;
				}
			}
		}


	}
}
