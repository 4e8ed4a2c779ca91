' Entry point of the stand-ins (see stubs/README.md). The first argument names the one to run:
'   website --port N [--releases FILE] [--name NAME]   the vendor's website on 127.0.0.1
'   browser URL                                         a browser that follows redirects
'   powershell <PowerShell arguments>                   Windows PowerShell running ReadLabels.ps1
Module Program
    Function Main(args As String()) As Integer
        Select Case If(args.Length > 0, args(0), "")
            Case "website"
                Dim website = StandInWebsite.Start(CInt(OptionValue(args, "--port", "0")), OptionValue(args, "--releases", Nothing), OptionValue(args, "--name", "Stand-in Supporter"))
                Console.WriteLine("Stand-in website listening on " & website.Address)
                Threading.Thread.Sleep(Threading.Timeout.Infinite)
                Return 0
            Case "browser"
                Return StandInBrowser.Open(args(1)).GetAwaiter().GetResult()
            Case "powershell"
                Return StandInPowerShell.Run(args.Skip(1).ToArray())
            Case Else
                Console.Error.WriteLine("Usage: StandIns.exe website|browser|powershell ...")
                Return 2
        End Select
    End Function

    Private Function OptionValue(args As String(), name As String, fallback As String) As String
        Dim index = Array.IndexOf(args, name)
        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), fallback)
    End Function
End Module
