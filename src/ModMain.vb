' Loads a weather map for a location read from the registry into a WebBrowser control that is
' never placed on a form, strips page clutter, and saves a cropped screenshot as map.jpg in a
' folder named on the command line. Run calls the steps in a fixed order: browser setup, argument
' parsing, navigation, waiting, per-source cleanup, zoom or layer clicks, a tile wait, then
' capture. Module fields carry state between steps: gblMapSource picks the branch in each
' page-specific step, and wbIsBusy links GenerateRadarMap, the DocumentCompleted handler and the
' wait loop. Offsets measured during post-load processing feed the final crop.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Threading

Module ModMain
    ''' <summary>
    ''' Set only from an argument containing both "\Skins\Interface\" and "\Cache\"; while it stays
    ''' empty, Run ends the process before any page loads.
    ''' </summary>
    Private gblOutputPath As String = ""
    ''' <summary>
    ''' These three are measured only for MapSource5 and stay 0 otherwise; only the MapSource5 crop
    ''' reads them.
    ''' </summary>
    Private gblMapTopPadding As Integer
    Private gblMapHeight As Integer
    Private gblMapWidth As Integer
    ''' <summary>
    ''' Kept as the raw registry strings and pasted verbatim into the URL and the setView script.
    ''' </summary>
    Private gblMapLatitude As String
    Private gblMapLongitude As String
    ''' <summary>
    ''' A string because it is only ever concatenated; "8" stands unless a numeric argument replaces
    ''' it.
    ''' </summary>
    Private gblMapZoomLevel As String = "8"
    Private gblMapType As String = ""
    Private gblMapSource As String = ""
    Private wb As WebBrowser
    ''' <summary>
    ''' True from just before Navigate until the handler sees the document complete;
    ''' WaitForWebBrowserToLoad polls it.
    ''' </summary>
    Private wbIsBusy As Boolean

    Sub Main()
        Try
            Run()
        Catch ex As Exception
            Try
                ' The log goes to wwradar.log in the current directory, and a failure to write it
                ' is swallowed so Main itself never throws.
                File.AppendAllText("wwradar.log", Now & vbTab & ex.ToString & vbCrLf)
            Catch
            End Try
        End Try
    End Sub

    Private Sub Run()

        'Initialize the web browser
        ConfigureWebBrowser()

        'Load variables based on the app's command line arguments
        ConfigureAppSettings()
        ' With no output folder there is nowhere to save, so the process ends here.
        If gblOutputPath.Length = 0 Then TerminateApp()

        'Create output folder if it doesn't exist
        If Directory.Exists(gblOutputPath) = False Then Directory.CreateDirectory(gblOutputPath)

        'Generates a radar map in the web browser control
        GenerateRadarMap()

        'Wait for the web browser to load
        WaitForWebBrowserToLoad(20, False)

        'Run post-load processing on this web browser page
        RunWebBrowserPostLoadProcessing()

        'Zoom to user's selected zoom level (if applicable)
        Select Case gblMapSource
            Case "MapSource5"

                'Set the map's zoom level and wait for the page to load
                wb.Document.InvokeScript("execScript", New Object() {"map.invalidateSize();"})
                ' Leaflet's invalidateSize makes the map re-read its container size before setView
                ' centres it. For example, latitude "40.7", longitude "-74" and zoom "8" give
                ' "map.setView(new L.LatLng(40.7, -74), 8);".
                wb.Document.InvokeScript("execScript", New Object() {"map.setView(new L.LatLng(" & gblMapLatitude & ", " & gblMapLongitude & "), " & gblMapZoomLevel & ");"})
                ' wbIsBusy is only set True by GenerateRadarMap, so this returns at once if the
                ' flag is already False.
                WaitForWebBrowserToLoad(20, False)

        End Select

        If gblMapSource = "MapSource3" Then

            'Enable radar overlay
            For Each ele In wb.Document.GetElementsByTagName("span")
                ' The first span whose class is exactly layerName and whose inner HTML matches the
                ' label is clicked twice, then the loop stops; with no match the page is left as
                ' it is.
                If ele.getattribute("className") = "layerName" AndAlso ele.innerHTML = "Windstream" Then
                    ele.InvokeMember("click")
                    ele.InvokeMember("click")
                    Exit For
                End If
            Next

            ' MapType2 selects the Satellite layer; every other type, including the default
            ' MapType1, selects Radar.
            Select Case gblMapType
                Case "MapType2"
                    For Each ele In wb.Document.GetElementsByTagName("span")
                        If ele.getattribute("className") = "layerName" AndAlso ele.innerHTML = "Satellite" Then
                            ele.InvokeMember("click")
                            ele.InvokeMember("click")
                            Exit For
                        End If
                    Next
                Case Else
                    For Each ele In wb.Document.GetElementsByTagName("span")
                        If ele.getattribute("className") = "layerName" AndAlso ele.innerHTML = "Radar" Then
                            ele.InvokeMember("click")
                            ele.InvokeMember("click")
                            Exit For
                        End If
                    Next
            End Select

        End If

        'Wait 2 seconds for map imagery to load
        WaitForWebBrowserToLoad(0, True)

        'Set up page for screen captures
        Select Case gblMapSource
            ' MapSource2 has no post-load step, so this hides every img and iframe plus the footer
            ' and control elements just before capture.
            Case "MapSource2"
                For Each ele In wb.Document.GetElementsByTagName("img")
                    ele.style = "display:none"
                Next
                For Each ele In wb.Document.GetElementsByTagName("iframe")
                    ele.style = "display:none"
                Next
                For Each ele In wb.Document.GetElementsByTagName("notification-footer")
                    ele.style = "display:none"
                Next
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("mapControlContainer")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"

            ' This repeats the MapSource3 removals as style changes, catching any of these
            ' elements still present after post-load processing and the layer clicks.
            Case "MapSource3"
                For Each ele In wb.Document.GetElementsByTagName("wm-sidebar")
                    ele.style = "display:none"
                Next
                For Each ele In wb.Document.GetElementsByTagName("ad-wx-top-300-small")
                    ele.style = "display:none"
                Next
                For Each ele In wb.Document.GetElementsByTagName("iframe")
                    ele.style = "display:none"
                Next
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("time-wrapper")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"
                Ele1 = wb.Document.GetElementById("animatorButtons")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"
                Ele1 = wb.Document.GetElementById("zoomControl")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"
                Ele1 = wb.Document.GetElementById("global-header")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"

            Case "MapSource4"
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("mobile-ovr-select")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"
                Ele1 = wb.Document.GetElementById("embed-zoom")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"
                Ele1 = wb.Document.GetElementById("plugins")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"

            Case "MapSource5"
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("menu-bar")
                If Ele1 IsNot Nothing Then Ele1.Style = "display:none"

        End Select

        'Save the map's image
        Using capture As Bitmap = GetWbImage(True), bmp As Bitmap = New Bitmap(capture)
            ' The file is written as JPEG, replacing any earlier map.jpg; both bitmaps are
            ' disposed at End Using.
            bmp.Save(gblOutputPath & "\map.jpg", ImageFormat.Jpeg)
        End Using

    End Sub

    Private Sub ConfigureAppSettings()

        'Must set the following based on cmd line args:
        'gblOutputPath
        'gblMapZoomLevel
        'gblMapType
        'gblMapSource

        For Each s As String In Environment.GetCommandLineArgs()
            ' The branches are tested in order and the first match wins; a later argument of the
            ' same kind overwrites an earlier one. The executable path is tested too. For example,
            ' "MapSource3 MapType2 10" picks source 3, satellite and zoom "10".
            If s.Contains("\Skins\Interface\") AndAlso s.Contains("\Cache\") Then
                gblOutputPath = s
            ElseIf s.Contains("MapType") Then
                gblMapType = s
            ElseIf s.Contains("MapSource") Then
                gblMapSource = s
            ElseIf IsNumeric(s) Then
                gblMapZoomLevel = s
            End If
        Next

        ' The defaults apply only when no argument named a source or type.
        If gblMapSource.Length = 0 Then gblMapSource = "MapSource5"
        If gblMapType.Length = 0 Then gblMapType = "MapType1"

    End Sub

    Private Sub ConfigureWebBrowser()
        wb = New WebBrowser
        wb.ScriptErrorsSuppressed = True
        ' The handler is attached before any navigation, so the first completion cannot be missed.
        AddHandler wb.DocumentCompleted, AddressOf wb_DocumentCompleted
        ' IsBrowserEmulationSet returns False when this process's value is missing, not 8000 or
        ' unreadable, deleting a mismatched value first; the value is then written again.
        If IsBrowserEmulationSet() = False Then SetBrowserEmulationVersion()
        SetBrowserFeatureControl()
    End Sub

    ''' <summary>
    ''' The counter starts at 0 and steps by 10 while it is &lt;= the target, so Wait(10) sleeps
    ''' twice (about 20 ms). DoEvents pumps messages so the browser can load and raise
    ''' DocumentCompleted.
    ''' </summary>
    Private Sub Wait(ByVal MillisecondsToWait As Integer)
        Dim i As Integer
        Do While i <= MillisecondsToWait
            Thread.Sleep(10) ' Sleep 10 ms.
            Application.DoEvents()
            i = i + 10
        Loop
    End Sub

    ''' <summary>
    ''' Phase one waits for wbIsBusy to clear. Phase two, when asked, waits for loaded map tiles.
    ''' Either phase ends the process on timeout.
    ''' </summary>
    Private Sub WaitForWebBrowserToLoad(ByVal intSecondsToWait As Integer, bolCheckTiles As Boolean)

        Dim SingleWaitTime As Date = Now

        Do While wbIsBusy
            Wait(10)  'Wait 10 milliseconds before checking again, to avoid an infinite loop.
            ' A limit of 0 turns off the timeout, so phase one then waits as long as the flag
            ' stays True.
            If intSecondsToWait > 0 Then
                If Now.Subtract(SingleWaitTime).TotalSeconds > intSecondsToWait Then
                    TerminateApp()
                End If
            End If
        Loop

        If bolCheckTiles = True Then

            ' MultipleWaitTime is the fixed start for the 20-second cap; Start1 restarts the
            ' 2-second quiet window each time tiles are missing or still loading.
            Dim MultipleWaitTime As Date = Now
            Dim Start1 As Date = Now

            'Wait an additional 2 seconds for map imagery to load
            Do While Now.Subtract(Start1).TotalSeconds < 2

                Dim HasTiles As Boolean = False
                ' The scan stops at the first leaflet-tile image that lacks leaflet-tile-loaded.
                ' The loop ends only after 2 seconds in which every pass found tiles and all of
                ' them loaded.
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("img")
                    Dim s1 As String = ele.GetAttribute("className")
                    If s1.Contains("leaflet-tile") Then
                        HasTiles = True
                        If s1.Contains("leaflet-tile-loaded") = False Then
                            'Not finished loading
                            Start1 = Now
                            Exit For
                        End If
                    End If
                Next
                ' A page with no leaflet-tile images keeps resetting the window until the
                ' 20-second cap ends the process.
                If HasTiles = False Then Start1 = Now     'Tiles haven't started loading yet

                Wait(10)
                If Now.Subtract(MultipleWaitTime).TotalSeconds > 20 Then TerminateApp()

            Loop

        End If

    End Sub

    ''' <summary>
    ''' Runs once after the first page load, before zoom and layer changes; only MapSource3 and
    ''' MapSource5 have steps.
    ''' </summary>
    Private Sub RunWebBrowserPostLoadProcessing()
        Select Case gblMapSource

            Case "MapSource3"

                'Remove iframe objects from the page
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("iframe")
                    ' An empty OuterHtml deletes the element from the document rather than hiding
                    ' it.
                    ele.OuterHtml = String.Empty
                Next

                'Remove WG sidebar
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("wm-sidebar")
                    ele.OuterHtml = String.Empty
                Next

                'Remove ad sidebar
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("ad-wx-top-300-small")
                    ele.OuterHtml = String.Empty
                Next

                'Remove popup box
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("privacy-policy-toast")
                    ele.OuterHtml = String.Empty
                Next

                'Remove lower right map text
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("div")
                    If ele.GetAttribute("id") = "__wxmap_MapboxAttribution" Then ele.OuterHtml = String.Empty
                Next

                'Prevent app from pulling data from 3rd parties
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("link")
                    Dim s As String = ele.GetAttribute("rel")
                    If s = "dns-prefetch" Then
                        ele.OuterHtml = String.Empty
                    End If
                Next
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("script")
                    Dim s As String = ele.GetAttribute("src")
                    If s.Length > 0 AndAlso Left(s, 1) <> "/" Then
                        ele.OuterHtml = String.Empty
                    End If
                Next

                'Set up page for screen captures
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("time-wrapper")
                If Ele1 IsNot Nothing Then Ele1.OuterHtml = String.Empty
                Ele1 = wb.Document.GetElementById("animatorButtons")
                If Ele1 IsNot Nothing Then Ele1.OuterHtml = String.Empty
                Ele1 = wb.Document.GetElementById("zoomControl")
                If Ele1 IsNot Nothing Then Ele1.OuterHtml = String.Empty
                Ele1 = wb.Document.GetElementById("global-header")
                If Ele1 IsNot Nothing Then Ele1.OuterHtml = String.Empty

            Case "MapSource5"

                'Remove controls from lower left corner
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("div")
                    ' An error deleting one control is ignored so the loop still handles the rest.
                    If ele.GetAttribute("className").Contains("leaflet-control") Then
                        Try
                            ele.OuterHtml = String.Empty
                        Catch ex As Exception
                            'Do nothing
                        End Try
                    End If
                Next

                'Ensure that app displays in full screen
                For Each ele As HtmlElement In wb.Document.GetElementsByTagName("body")
                    ele.SetAttribute("className", "full-screen")
                Next

                'Determine the height of the radar map (and place of header text), for the screen captures
                Dim Ele1 As HtmlElement = wb.Document.GetElementById("radar-app-wrapper")
                If Ele1 IsNot Nothing Then
                    ' Measured after the full-screen class is applied, so these offsets match the
                    ' layout that GetWbImage later crops to.
                    gblMapTopPadding = Ele1.OffsetRectangle.Top
                    gblMapHeight = Ele1.OffsetRectangle.Height
                    gblMapWidth = Ele1.OffsetRectangle.Width
                End If

        End Select

    End Sub

    Private Sub wb_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs)
        ' Each frame fires this event; only the main document's completion makes the page ready.
        If wb.ReadyState = WebBrowserReadyState.Complete Then wbIsBusy = False
    End Sub

    ''' <summary>
    ''' Reads the saved location, picks a URL template and control size for the source and type,
    ''' fills in the placeholders, marks the browser busy and starts navigation. It returns before
    ''' the page loads; the caller waits on wbIsBusy.
    ''' </summary>
    Private Sub GenerateRadarMap()

        Dim strUrl As String = ""

        gblMapLatitude = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Weather Watcher Live\CityCode", "Latitude", "")
        gblMapLongitude = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\Weather Watcher Live\CityCode", "Longitude", "")
        ' Without both coordinates there is no map to build, so End stops the process.
        If Len(gblMapLatitude) = 0 OrElse Len(gblMapLongitude) = 0 Then End

        Dim radarLayer As String
        Dim satelliteLayer As String

        Select Case gblMapSource

            Case "MapSource2"
                Select Case gblMapType
                    Case "MapType2"
                        radarLayer = "GlobalSatellite"
                    Case Else 'MapType1
                        radarLayer = "Radar.Global"
                End Select
                strUrl = "https://www.weatherbug.com/maps/?layerId=" & radarLayer & "&center=[LATITUDE],[LONGITUDE],[ZOOMLEVEL]"
                ' The control size sets the capture size, because GetWbImage draws the control's
                ' client area.
                wb.Height = 640
                wb.Width = 1000

            Case "MapSource3"
                Select Case gblMapType
                    Case "MapType2"
                        radarLayer = "0"
                        satelliteLayer = "1"
                    Case Else 'MapType1
                        radarLayer = "1"
                        satelliteLayer = "0"
                End Select
                strUrl = "https://www.wunderground.com/wundermap?isPresentationActive=0&renderer=2&Units=english&zoom=[ZOOMLEVEL]&lat=[LATITUDE]&lon=[LONGITUDE]&wxstn=0&wxstnmode=tw&aq=0&aqvalue=0&radar=" & radarLayer & "&radarType=NaN&radaropa=0.7&satellite=" & satelliteLayer & "&satelliteopa=0.8&insertHurricaneNameHere=false&goes16opa=&severe=0&severeopa=0.9&sst=0&sstopa=0.8&sstanom=0&sstanomopa=0.8&cam=0&fronts=0&hur=0&models=0&modelsmodel=ecmwf&modelsopa=0.8&modelstype=SURPRE&lightning=0&fire=0&fireopa=0.9&rep=0&surge=0&tor=0&windstr=0&windstrDensity=undefined&windstreamSpeed=undefined&windstreamSpeedFilter=undefined&windstreamPalette=undefined"
                wb.Height = 695
                wb.Width = 1050

            Case "MapSource4"
                ' This URL has zoom=12 and no [ZOOMLEVEL], so the zoom argument has no effect
                ' here; GetWbImage has no crop case for this source.
                strUrl = "https://embed.windy.com/embed2.html?lat=[LATITUDE]&lon=[LONGITUDE]&zoom=12&level=surface&overlay=radar&menu=&message=&marker=&calendar=&pressure=&type=map&location=coordinates&detail=&detailLat=40.685&detailLon=-75.913&metricWind=default&metricTemp=default&radarRange=-1"
                wb.Height = 500
                wb.Width = 1000

            Case "MapSource5"
                strUrl = "https://www.rainviewer.com/map.html?loc=[LATITUDE],[LONGITUDE],[ZOOMLEVEL]&oFa=0&oC=0&oU=0&oCS=0&oF=0&oAP=0&rmt=0&c=3&o=72&lm=0&th=0&sm=1&sn=1"
                wb.Height = 600
                wb.Width = 1000

        End Select

        ' Any source without a case above, such as MapSource1, leaves the URL empty and ends the
        ' process.
        If strUrl.Length = 0 Then End

        strUrl = Replace(strUrl, "[LATITUDE]", gblMapLatitude)
        strUrl = Replace(strUrl, "[LONGITUDE]", gblMapLongitude)
        strUrl = Replace(strUrl, "[ZOOMLEVEL]", gblMapZoomLevel)

        ' Set before Navigate so the wait loop cannot see a False left from earlier.
        wbIsBusy = True

        wb.Navigate(strUrl)

    End Sub

    Private Function GetWbImage(bolCrop As Boolean) As Bitmap

        ' If a crop fails, execution goes on and the full capture is returned.
        On Error Resume Next

        Dim bmp As Bitmap = New Bitmap(wb.ClientSize.Width, wb.ClientSize.Height)
        wb.DrawToBitmap(bmp, New Rectangle(0, 0, wb.ClientSize.Width, wb.ClientSize.Height))

        'Crop bmp to usable map
        If bolCrop Then
            Select Case gblMapSource
                Case "MapSource1" 'removed
                    bmp = CropBitmap(bmp, 13, 36, bmp.Width - 26, bmp.Height - 87)
                Case "MapSource2"
                    bmp = CropBitmap(bmp, 0, 100, bmp.Width, bmp.Height - 140)
                Case "MapSource3"
                    ' For a 1050x695 capture this keeps x 25 to 1025 and y 170 to 695, a 1000x525
                    ' image.
                    bmp = CropBitmap(bmp, 25, 170, bmp.Width - 50, bmp.Height - 195)
                Case "MapSource5"
                    ' Crops to the wrapper rectangle measured in RunWebBrowserPostLoadProcessing,
                    ' starting at x 0.
                    bmp = CropBitmap(bmp, 0, gblMapTopPadding, gblMapWidth, gblMapHeight)
            End Select
        End If

        'Return the image
        Return bmp
    End Function

    ''' <summary>
    ''' The rectangle must lie inside bmp, or Clone throws and the one passed in is left as it was.
    ''' Otherwise the result is a new bitmap, and the one passed in is disposed.
    ''' </summary>
    Private Function CropBitmap(ByRef bmp As Bitmap, cropX As Integer, cropY As Integer, cropWidth As Integer, cropHeight As Integer) As Bitmap
        Dim rect As New Rectangle(cropX, cropY, cropWidth, cropHeight)
        ' The rectangle is in bmp's pixel coordinates, and the clone keeps bmp's pixel format.
        CropBitmap = bmp.Clone(rect, bmp.PixelFormat)
        bmp.Dispose()
    End Function

    ''' <summary>
    ''' End stops the process at once, without running further Visual Basic code such as Main's
    ''' logging.
    ''' </summary>
    Private Sub TerminateApp()
        End
    End Sub

End Module
