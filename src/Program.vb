Module Program
    <STAThread()>
    Sub Main()
        ' The DPI mode must be set before the first window is created.
        Application.SetHighDpiMode(HighDpiMode.PerMonitorV2)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
