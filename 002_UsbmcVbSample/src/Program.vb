''' <summary>
''' Opens a window with one tab per device, each logging that device's monitor events.
''' </summary>
Module Program
    Sub Main()
        Dim form As New Form()
        Dim tabs As New TabControl()
        tabs.Dock = DockStyle.Fill
        form.Controls.Add(tabs)
        ' The listeners Invoke on the window, so it needs its handle before the first event.
        form.Show()
        Dim mc As New UsbMonitor()
        For Each dev As Device In mc.Devices
            Dim page As New TabPage(dev.Name)
            tabs.TabPages.Add(page)
            Dim monitor As Monitoring = mc.CreateMonitor()
            Dim listener As New Listener(page, monitor)
            monitor.Connect(dev, True, False)
        Next
        Application.Run(form)
    End Sub
End Module
