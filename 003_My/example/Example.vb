' Shows that My.MySettings.Default hands out one synchronized settings instance.
Module Example
    Sub Main()
        Dim first = My.MySettings.Default
        Dim second = My.MySettings.Default
        Console.WriteLine("Same instance: " & (first Is second))
        Console.WriteLine("Synchronized: " & first.IsSynchronized)
    End Sub
End Module
