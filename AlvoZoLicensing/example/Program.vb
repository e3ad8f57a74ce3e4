Imports AlvoZo.Licensing

''' <summary>
''' The licensing module's example: what an AlvoZo product does at start-up.
''' Usage: LicensingExample.exe [server base URL]
''' </summary>
Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        Dim config As New LicenseConfig("example", "AlvoZo Example", "1.0.0")
        If args.Length > 0 Then config.ServerBaseUrl = args(0)
        Dim manager As New LicenseManager(config)

        Dim message As String = Nothing
        Dim licensed = manager.EnsureLicensed(Nothing, message)
        Console.WriteLine("Licensed: " & licensed.ToString())
        Console.WriteLine("Message: " & message)
        Console.WriteLine("Status: " & manager.DisplayStatus().ToString())
        Return If(licensed, 0, 1)
    End Function

End Module
