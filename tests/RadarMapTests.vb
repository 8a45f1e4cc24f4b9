''' <summary>
''' Each test saves the coordinates as the host does, then runs the built WWRadar.exe under mono with
''' the host's arguments, one run at a time.
''' </summary>
Public Class RadarMapTests
    Implements IDisposable

    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ' Backslashes are no separators here, so the host's cache folder is one folder inside work, and
    ' the map is the file beside it whose name ends in \map.jpg.
    Private ReadOnly cache As String = work & "/radar\Skins\Interface\Radar\Cache\"

    Private Sub Run(latitude As String, ParamArray arguments As String())

        SaveSetting("Weather Watcher Live", "CityCode", "Latitude", latitude)
        SaveSetting("Weather Watcher Live", "CityCode", "Longitude", "-74.01")
        ' mono splits its command line as a shell does, where "\\" in quotes stands for one backslash.
        Dim commandLine As String = String.Join(" ", arguments.Select(Function(argument) """" & argument.Replace("\", "\\") & """"))
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WWRadar.exe") & """ " & commandLine) With {.UseShellExecute = False, .WorkingDirectory = work}

        Using wwradar As Process = Process.Start(start)
            Assert.True(wwradar.WaitForExit(60000))
        End Using

    End Sub

    Private Function Capture(ParamArray arguments As String()) As Byte()
        Run("40.71", {cache}.Concat(arguments).ToArray())
        Return File.ReadAllBytes(cache & "\map.jpg")
    End Function

    <Fact>
    Public Sub WritesTheMapOfTheSavedCoordinates()

        Using map As New Bitmap(New MemoryStream(Capture()))
            Assert.Equal(New Size(988, 588), map.Size)
            Dim corner As Color = map.GetPixel(0, 0)
            Assert.Contains(Enumerable.Range(0, map.Width * map.Height), Function(i) map.GetPixel(i Mod map.Width, i \ map.Width) <> corner)
        End Using

    End Sub

    <Fact>
    Public Sub DrawsTheZoomAndMapTypeAsked()

        Dim atSeven As Byte() = Capture("7")
        Assert.Equal(atSeven, Capture("12"))
        Assert.NotEqual(atSeven, Capture("6"))
        Assert.NotEqual(atSeven, Capture("MapTypesatellite", "7"))

    End Sub

    <Fact>
    Public Sub EndsWithoutAMap()

        Run("40.71", "MapTyperadar", "5")
        Assert.Empty(Directory.GetFileSystemEntries(work))

        Run("", cache)
        Assert.True(Directory.Exists(cache))
        Assert.False(File.Exists(cache & "\map.jpg"))

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub

End Class
