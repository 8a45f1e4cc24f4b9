' Produces one radar-map snapshot and then ends the process. On load, the form reads an output
' folder, a map type and a zoom level from the command line and reads coordinates from the
' registry. It fills placeholders in an embedded HTML map page and shows it in a 1000 by 600
' WebView2 control. It then waits for the tiles, hides the map's overlay controls, captures the
' page through the DevTools screenshot method, trims the edges and writes map.jpg. Each
' asynchronous step raises a Boolean field that Load polls while pumping messages, and a step that
' times out ends the process.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq

Partial Public Class WebBrowser

    Private gblOutputPath As String = ""
    ''' <summary>
    ''' Kept as a string because it is substituted into the page text. ConfigureAppSettings cuts the
    ''' default "8" to "7", so 7 is the zoom used when no numeric argument is given.
    ''' </summary>
    Private gblMapZoomLevel As String = "8"
    Private gblMapType As String = ""
    Private gblLatitude As String = ""
    Private gblLongitude As String = ""

    ''' <summary>
    ''' These flags are set by event handlers and by Async Subs that resume on the UI thread. Load
    ''' passes them ByRef to WaitForSuccess, which sees each change because Wait runs DoEvents.
    ''' </summary>
    Private wbIsInitialized As Boolean
    Private wbIsImageGenerated As Boolean
    Private wbIsNavigationCompleted As Boolean
    Private wbIsUnwantedElementsHidden As Boolean
    Private wbIsLeafletTilesLoaded As Boolean

    ''' <summary>
    ''' Each step starts work that finishes later and is followed by a poll of its flag with a 10
    ''' second limit, so the steps run strictly in this order.
    ''' </summary>
    Private Sub WebBrowser_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ConfigureAppSettings()
        If gblOutputPath.Length = 0 Then TerminateApp()

        If Not Directory.Exists(gblOutputPath) Then Directory.CreateDirectory(gblOutputPath)

        InitializeRadarMap()
        If Not WaitForSuccess(wbIsNavigationCompleted, 10) Then TerminateApp()

        GenerateRadarMap()
        If Not WaitForSuccess(wbIsNavigationCompleted, 10) Then TerminateApp()

        WaitForLeafletTilesToLoadAsync()
        If Not WaitForSuccess(wbIsLeafletTilesLoaded, 10) Then TerminateApp()

        HideUnwantedWebpageElementsAsync()
        If Not WaitForSuccess(wbIsUnwantedElementsHidden, 10) Then TerminateApp()

        GenerateWbImageAsync()
        ' The result of this wait is not checked, so the process ends whether or not map.jpg was
        ' written.
        WaitForSuccess(wbIsImageGenerated, 10)

        TerminateApp()

    End Sub

    Private Sub InitializeWebBrowser()

        If Not wbIsInitialized Then

            Dim tempPath As String = Path.Combine(Path.GetTempPath(), "WeatherWatcher")
            ' The environment is created through this thread's message loop, so Wait pumps it
            ' instead of blocking on the task.
            Dim r As Task(Of CoreWebView2Environment) = CoreWebView2Environment.CreateAsync(Nothing, tempPath)
            Do Until r.IsCompleted
                Wait(10)
            Loop
            ' This call is not awaited. Readiness is learned later from the first
            ' NavigationCompleted, which Load polls for.
            wb.EnsureCoreWebView2Async(r.Result)
            wbIsInitialized = True

        End If

    End Sub

    Private Sub ConfigureAppSettings()

        For Each argument As String In Environment.GetCommandLineArgs()

            ' The output folder is recognised only by containing both path fragments. A later
            ' argument of the same kind replaces an earlier one, so the last numeric argument sets
            ' the zoom.
            If argument.Contains("\Skins\Interface\") AndAlso argument.Contains("\Cache\") Then
                gblOutputPath = argument
            ElseIf argument.Contains("MapType") Then
                ' For example, "MapTypeX" yields "X". With no such argument the type falls back to
                ' "radar".
                gblMapType = argument.Replace("MapType", "")
            ElseIf IsNumeric(argument) Then
                gblMapZoomLevel = argument
            End If

        Next argument

        ' Caps the zoom at 7: "12" becomes "7", while "5" stays "5".
        If CType(gblMapZoomLevel, Integer) > 7 Then gblMapZoomLevel = "7"
        If gblMapType.Length = 0 Then gblMapType = "radar"

        ' An empty latitude or longitude makes GenerateRadarMap end the process before anything is
        ' shown.
        gblLatitude = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Weather Watcher Live\CityCode", "Latitude", "")
        gblLongitude = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Weather Watcher Live\CityCode", "Longitude", "")

    End Sub

    Private Sub GenerateRadarMap()

        Dim radarMapHeight As Integer = 600
        Dim radarMapWidth As Integer = 1000

        ' Without both coordinates the page cannot be centred, so End stops the process at once.
        If Len(gblLatitude) = 0 OrElse Len(gblLongitude) = 0 Then
            End
        End If

        Me.Height = radarMapHeight
        Me.Width = radarMapWidth

        wb.Left = 0
        wb.Top = 0
        wb.Height = Me.Height
        wb.Width = Me.Width

        Call InitializeWebBrowser()
        ' The flag is cleared just before NavigateToString so that Load's wait detects this
        ' navigation rather than the earlier about:blank one.
        wbIsNavigationCompleted = False

        ' If the resource stream is not found, nothing is navigated and Load's wait for navigation
        ' times out and ends the process.
        Using stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("WWRadar.RainViewerMap.html")

            If stream IsNot Nothing Then

                Using reader As New StreamReader(stream)

                    Dim result As String = reader.ReadToEnd()
                    ' Binary comparison makes each placeholder match case-sensitive.
                    result = Replace(result, "{{LATITUDE}}", gblLatitude, , , CompareMethod.Binary)
                    result = Replace(result, "{{LONGITUDE}}", gblLongitude, , , CompareMethod.Binary)
                    result = Replace(result, "{{ZOOMLEVEL}}", gblMapZoomLevel, , , CompareMethod.Binary)
                    result = Replace(result, "{{MAPTYPE}}", gblMapType, , , CompareMethod.Binary)

                    wb.NavigateToString(result)

                End Using

            End If

        End Using

    End Sub

    Private Sub InitializeRadarMap()

        Call InitializeWebBrowser()
        wbIsNavigationCompleted = False
        ' Navigating to about:blank gives the new control a first NavigationCompleted, which Load
        ' uses as the sign that WebView2 is ready for the real page.
        wb.Source = New Uri("about:blank")

    End Sub

    ''' <summary>
    ''' Returns True once the flag is set, or False after secondsToWait seconds. Because the field
    ''' is passed ByRef, updates made during DoEvents are seen by the loop.
    ''' </summary>
    Private Shared Function WaitForSuccess(ByRef valueToWatch As Boolean, Optional secondsToWait As Integer = 10) As Boolean

        Dim startTime As Date = Now

        While Not valueToWatch

            Wait(10)

            If Now.Subtract(startTime).TotalSeconds > secondsToWait Then
                Return False
            End If

        End While

        Return True

    End Function

    Private Shared Sub Wait(MillisecondsToWait As Integer)

        ' This function can be used like Sleep, but it process windows messages.

        Dim i As Integer
        ' The loop runs for i = 0, 10, … up to MillisecondsToWait. Wait(10) therefore sleeps
        ' twice, about 20 ms, and processes messages after each sleep.
        For i = 0 To MillisecondsToWait Step 10

            Thread.Sleep(10)
            System.Windows.Forms.Application.DoEvents()

        Next

    End Sub

    Private Shared Function Base64ToImage(ByVal base64string As String) As Image

        ' Spaces are turned back into '+' before decoding, since '+' belongs to the Base64
        ' alphabet.
        Dim content As Byte() = Convert.FromBase64String(base64string.Replace(" ", "+"))
        Return Image.FromStream(New MemoryStream(content))

    End Function

    ''' <summary>
    ''' Any completed navigation sets the flag, whether it succeeded or failed.
    ''' </summary>
    Private Sub wb_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles wb.NavigationCompleted
        wbIsNavigationCompleted = True
    End Sub

    Private Sub wb_CoreWebView2InitializationCompleted(sender As Object, e As CoreWebView2InitializationCompletedEventArgs) Handles wb.CoreWebView2InitializationCompleted

        wb.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
        wb.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = False
        wb.CoreWebView2.Settings.AreDevToolsEnabled = False
        wb.CoreWebView2.Settings.UserAgent = "Weather Watcher Radar Map"

    End Sub

    Private Shared Sub TerminateApp()
        End

    End Sub

    Private Async Sub HideUnwantedWebpageElementsAsync()
        ' Hides the first element of Leaflet's control container, which holds the zoom buttons and
        ' attribution, so they do not appear in the screenshot.
        Await wb.ExecuteScriptAsync("document.getElementsByClassName('leaflet-control-container')[0].style.display = 'none'")
        wbIsUnwantedElementsHidden = True
    End Sub

    Private Async Function IsRadarReady() As Task(Of Boolean)

        ' ExecuteScriptAsync returns the result as JSON text: "true", "false", or "null" when the
        ' script throws, as it does while the page has no RadarReady.
        Dim scriptResult As String = Await wb.ExecuteScriptAsync("(function() { 
            
            if (RadarReady.isReady()) {
                return true;
            }
                        
            return false;
            })();")

        Return scriptResult = "true"

    End Function

    Private Async Sub WaitForLeafletTilesToLoadAsync()

        ' Makes Leaflet recompute the map size after GenerateRadarMap resized the form and the
        ' control.
        Await wb.ExecuteScriptAsync("map.invalidateSize();")

        Dim startTime As Date = Now

        ' Each pass runs the page check and then waits about 20 ms. After 10 seconds it leaves
        ' without setting the flag, so Load's own wait fails and ends the process.
        While Not Await Me.IsRadarReady()

            Wait(10)

            If Now.Subtract(startTime).TotalSeconds > 10 Then
                Exit Sub
            End If

        End While

        wbIsLeafletTilesLoaded = True

    End Sub

    Private Async Function GetWbImageDataAsync() As Task(Of Bitmap)

        ' Page.captureScreenshot returns JSON whose "data" property holds the image as Base64.
        Dim json As String = Await wb.CoreWebView2.CallDevToolsProtocolMethodAsync("Page.captureScreenshot", "{}")
        Dim rasterImageData As JToken = JObject.Parse(json)("data")
        Using decoded As Image = Base64ToImage(rasterImageData.ToString())
            ' Copying into a new Bitmap lets the decoded image, which depends on its MemoryStream,
            ' be disposed while the returned bitmap stays usable.
            Return New Bitmap(decoded)
        End Using

    End Function

    Private Async Sub GenerateWbImageAsync()

        Dim output As Bitmap = Await GetWbImageDataAsync()

        Dim x As Integer = 6
        Dim y As Integer = 6
        ' Removes 6 pixels from every side, so a 1000 by 600 capture becomes 988 by 588.
        Dim width As Integer = output.Width - 12
        Dim height As Integer = output.Height - 12
        Dim section As New Rectangle(x, y, width, height)

        Dim trimmedImage As Bitmap = New Bitmap(section.Width, section.Height)

        Using g As Graphics = Graphics.FromImage(trimmedImage)

            ' The source section and the destination have the same size, so pixels are copied one
            ' to one without scaling.
            g.DrawImage(output, New Rectangle(0, 0, trimmedImage.Width, trimmedImage.Height), section, GraphicsUnit.Pixel)
            output.Dispose()
            trimmedImage.Save(gblOutputPath & "\map.jpg", ImageFormat.Jpeg)

        End Using
        trimmedImage.Dispose()

        ' This is the flag Load waits on before ending the process.
        wbIsImageGenerated = True

    End Sub

End Class
