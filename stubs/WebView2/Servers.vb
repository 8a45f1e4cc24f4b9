' Stands in for the servers that the map page asks, which chromium here cannot reach: the CDN serves
' the npm packages copied beside this assembly, RainViewer's weather-maps.json is computed from the
' clock, and the tiles, which no package can draw, are plain PNGs with their z/x/y written on them
' (the radar and satellite ones see-through). Anything else fails as offline.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Friend Module Servers

    Private ReadOnly tileFont As New Font(FontFamily.GenericSansSerif, 16)

    ''' <summary>
    ''' Gives the content type and body that answer url, or Nothing where it is offline.
    ''' </summary>
    Function Answer(url As String) As Tuple(Of String, Byte())

        Dim found As Match = Regex.Match(url, "^https://unpkg\.com/([^@/]+)@([^/]+)/(.+)$")
        If found.Success Then Return FromPackage(found.Groups(1).Value, found.Groups(2).Value, found.Groups(3).Value)

        If url = "https://api.rainviewer.com/public/weather-maps.json" Then Return Tuple.Create("application/json", Encoding.UTF8.GetBytes(WeatherMaps().ToString()))

        found = Regex.Match(url, "^https://tile\.openstreetmap\.org/(\d+/\d+/\d+)\.png$")
        If found.Success Then Return Tuple.Create("image/png", Tile(found.Groups(1).Value, Color.Beige, 8))

        found = Regex.Match(url, "^https://tilecache\.rainviewer\.com/v2/(radar|satellite)/\d+/256/(\d+/\d+/\d+)/")
        If found.Success Then Return Tuple.Create("image/png", Tile(found.Groups(1).Value & " " & found.Groups(2).Value, Color.Transparent, 120))

        Return Nothing

    End Function

    ''' <summary>
    ''' Only the version that npm installed is served.
    ''' </summary>
    Private Function FromPackage(name As String, version As String, filePath As String) As Tuple(Of String, Byte())

        Dim packageFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "node_modules", name)
        Dim wanted As String = Path.Combine(packageFolder, filePath)
        If Not File.Exists(wanted) OrElse CStr(JObject.Parse(File.ReadAllText(Path.Combine(packageFolder, "package.json")))("version")) <> version Then Return Nothing

        Dim contentType As String = If(wanted.EndsWith(".js"), "application/javascript", If(wanted.EndsWith(".css"), "text/css", "image/png"))
        Return Tuple.Create(contentType, File.ReadAllBytes(wanted))

    End Function

    ''' <summary>
    ''' Frames every 10 minutes over the last two hours, oldest first, as RainViewer lists them.
    ''' </summary>
    Private Function WeatherMaps() As JObject

        Dim newest As Long = (DateTimeOffset.UtcNow.ToUnixTimeSeconds() \ 600) * 600
        Dim times As IEnumerable(Of Long) = Enumerable.Range(0, 13).Select(Function(i) newest - (12 - i) * 600)

        Return JObject.FromObject(New With {
            .host = "https://tilecache.rainviewer.com",
            .radar = New With {.past = times.Select(Function(time) New With {time, .path = "/v2/radar/" & time})},
            .satellite = New With {.infrared = times.Select(Function(time) New With {time, .path = "/v2/satellite/" & time})}})

    End Function

    Private Function Tile(text As String, background As Color, top As Integer) As Byte()

        Using image As New Bitmap(256, 256), drawing As Graphics = Graphics.FromImage(image), png As New MemoryStream()
            drawing.Clear(background)
            If background.A > 0 Then drawing.DrawRectangle(Pens.Gray, 0, 0, 255, 255)
            drawing.DrawString(text, tileFont, Brushes.DarkBlue, 8, top)
            image.Save(png, ImageFormat.Png)
            Return png.ToArray()
        End Using

    End Function

End Module
