' Stand-in for the browser IExplore.exe that RadioPlayer starts on a station's URL: it says what it
' plays and stays until it is stopped, ten minutes at most.
Module IExplore

    Sub Main(ByVal Args() As String)
        Console.WriteLine("IExplore: playing " & String.Join(" ", Args))
        Threading.Thread.Sleep(TimeSpan.FromMinutes(10))
    End Sub

End Module
