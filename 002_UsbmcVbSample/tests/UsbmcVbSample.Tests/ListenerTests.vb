''' <summary>
''' Joins a Listener to a connected Monitoring as the program's start does, on a device table and
''' traffic file written here.
''' </summary>
Public Class ListenerTests
    ''' <summary>
    ''' Polls done until it returns true, pumping window messages between checks so the listener's
    ''' Invoke calls can run on this thread, and fails the test after ten seconds.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim ends As Date = Date.Now.AddSeconds(10)
        While Not done()
            Assert.True(Date.Now < ends, "timed out")
            Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub LogsEachEventOfItsDeviceNewestSelected()
        Dim devices As String = Path.GetTempFileName()
        Dim traffic As String = Path.GetTempFileName()
        File.WriteAllText(devices, "Mass Storage" & vbTab & "1" & vbTab & "Port_1" & vbTab & "Kingston" & vbTab & "KEY1" & vbLf &
                                   "Serial" & vbTab & "0" & vbTab & "Port_3" & vbTab & "FTDI" & vbTab & "KEY3" & vbLf)
        ' Of the three traffic rows, the KEY3 one belongs to the other device, so only the two
        ' KEY1 rows are expected, giving the count of 2 awaited below.
        File.WriteAllText(traffic, "KEY1" & vbTab & "OnConnection" & vbTab & "Connected" & vbTab & "Mass Storage" & vbLf &
                                   "KEY3" & vbTab & "OnQueryID" & vbLf &
                                   "KEY1" & vbTab & "OnGetDescriptorFromDevice" & vbTab & "8006000100001200" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbLf)
        ' Set before the UsbMonitor below is created, so it can pick up these temporary files.
        Environment.SetEnvironmentVariable("USBMC_DEVICES", devices)
        Environment.SetEnvironmentVariable("USBMC_TRAFFIC", traffic)
        Dim form As New Form()
        Dim tabs As New TabControl()
        form.Controls.Add(tabs)
        ' Shown early so the window has its handle before the first event arrives, as in Main.
        form.Show()
        Dim mc As New UsbMonitor()
        Dim page As New TabPage("Mass Storage")
        tabs.TabPages.Add(page)
        Dim monitor As Monitoring = mc.CreateMonitor()
        Dim listener As New Listener(page, monitor)
        monitor.Connect(mc.Devices(0), True, False)
        WaitFor(Function() listener.list.Items.Count = 2)
        ' Appended after connecting, so the test also checks that traffic written later is picked
        ' up.
        File.AppendAllText(traffic, "KEY1" & vbTab & "OnPacketUp" & vbTab & "0102" & vbLf)
        WaitFor(Function() listener.list.Items.Count = 3)

        Dim names As New List(Of String)
        For Each line As String In listener.list.Items
            ' The regex ends right after the event name, so fields such as the descriptor hex must
            ' not appear in the log line.
            Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d\.\d{6}\| On\w+$", line)
            names.Add(line.Substring(line.IndexOf("| ") + 2))
        Next
        Assert.Equal(New String() {"OnConnection", "OnGetDescriptorFromDevice", "OnPacketUp"}, names)
        ' Index 2 is the newest of three items.
        Assert.Equal(2, listener.list.SelectedIndex)
        monitor.Disconnect()
        form.Dispose()
        File.Delete(devices)
        File.Delete(traffic)
    End Sub
End Class
