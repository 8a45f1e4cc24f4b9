'' BrowserEmulator
'' Tests and sets the browser emulation mode for the application

Imports Microsoft.Win32

''' <summary>
''' Works with the per-user FEATURE_BROWSER_EMULATION key. Values are named after the running exe's
''' file name.
''' </summary>
Module WBEmulator

    '' test whether we are running in browser emulation mode or not by calling some parts of the
    '' version emulation method and seeing if they equal a value
    Public Function IsBrowserEmulationSet() As Boolean

        ' FriendlyName is the exe file name, which is the name the emulation value has to use.
        Dim processName As String = System.AppDomain.CurrentDomain.FriendlyName
        Dim regkey As RegistryKey = Nothing
        Dim bFound As Boolean = False

        Try

            '' determine the key for testing
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", False)

            '' if the key is null then nothing is set
            If regkey Is Nothing Then
                Return False
            End If

            '' test the existing key
            bFound = IsEmulationValueSet(processName, regkey)

            ' If the stored value is something other than 8000, that value is deleted and False is
            ' returned.
            If bFound = True Then
                Return True
            Else
                'Not found, so remove the existing key
                regkey.Close()
                regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", True)
                ' DeleteValue throws when the value is missing. The Catch then returns Nothing,
                ' which is False for a Boolean.
                regkey.DeleteValue(processName)
                Return False
            End If

        Catch
            Return Nothing
        Finally

            '' cleanup
            If regkey IsNot Nothing Then
                regkey.Close()
            End If

        End Try

    End Function

    Public Function SetBrowserEmulationVersion() As Boolean

        Dim processName As String = System.AppDomain.CurrentDomain.FriendlyName
        Dim regkey As RegistryKey = Nothing
        Dim bFound As Boolean = False

        Try

            '' determine the key for testing
            regkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", True)

            '' if the key is null then we need to create it
            If regkey Is Nothing Then
                ' CreateSubKey opens the key for writing, so the same handle serves whether the
                ' key existed or not.
                regkey = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
            End If

            'Set the value for the current process, then make sure it reads back
            regkey.SetValue(processName, 8000, RegistryValueKind.DWord)
            bFound = IsEmulationValueSet(processName, regkey, False)

            If bFound = True Then
                Return True
            Else
                Return False
            End If

        Catch
            Return Nothing
        Finally

            '' cleanup
            If regkey IsNot Nothing Then
                regkey.Close()
            End If

        End Try

    End Function

    '' get a key from the Main IE section in IE Version
    Private Function GetIEVersion() As Long

        Dim regkey As RegistryKey = Nothing
        Dim ieVersion As String = ""

        Try

            '' determine the key for testing
            regkey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Internet Explorer", False)

            '' if the key is null then we're out of here
            If regkey Is Nothing Then
                Return Nothing
            End If

            '' get the setting which is a string
            ieVersion = regkey.GetValue("svcVersion")

            '' if it is null try svcUpdateVersion
            If ieVersion Is Nothing Then

                '' get the setting which is a string
                ieVersion = regkey.GetValue("svcUpdateVersion")

                '' if still null we need to return
                If ieVersion Is Nothing Then
                    Return Nothing
                End If

            End If

            ' Only the part before the first dot is parsed, so "12.3" gives 12.
            Dim versionList As String() = ieVersion.Split(".")

            '' make sure we have something unusual
            If versionList Is Nothing Then
                Return Nothing
            End If

            '' get major as an integer so we can return something better than
            '' a string
            Return Int64.Parse(versionList(0))

        Catch
            ' Nothing converts to 0 for a Long, so any failure returns 0.
            Return Nothing
        Finally

            '' cleanup
            If regkey IsNot Nothing Then
                regkey.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the value reads as 8000. A missing value reads as 0 and counts as
    ''' False.
    ''' </summary>
    Private Function IsEmulationValueSet(keyName As String, regKey As RegistryKey, Optional scanAndRemove As Boolean = True) As Boolean

        Try

            '' default this to zero and people will get the latest WebBrowser control features
            '' force this to a known browser so I test for something in particular
            Dim storedValue As Int64 = regKey.GetValue(keyName, 0)

            Return storedValue = 8000
        Catch
            ' A value that can't convert to Int64 lands here. Nothing converts to False.
            Return Nothing
        End Try

    End Function
End Module
