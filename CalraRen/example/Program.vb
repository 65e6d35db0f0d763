' Plays the web host's part for the "GET PdvData" handler: one call, its answer printed.
Module Program
    Sub Main(ByVal args As String())
        Console.WriteLine(New CalraRen.Pdv_Data().GetData(If(args.Length > 0, args(0), "01")).GetAwaiter().GetResult())
    End Sub
End Module
