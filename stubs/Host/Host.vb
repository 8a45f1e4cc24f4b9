' Stand-in for the desktop weather program that starts WWRadar.exe: it saves the city's latitude and
' longitude (its two arguments) where the form reads them, as that program does first, and no more.
Module Host

    Sub Main(args As String())
        SaveSetting("Weather Watcher Live", "CityCode", "Latitude", args(0))
        SaveSetting("Weather Watcher Live", "CityCode", "Longitude", args(1))
    End Sub

End Module
