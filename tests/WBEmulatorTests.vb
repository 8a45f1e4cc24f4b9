''' <summary>
''' Removes this process's value from the current user's FEATURE_BROWSER_EMULATION key, then checks
''' that WBEmulator reports it missing, sets it and then reports it set.
''' </summary>
Public Class WBEmulatorTests

    <Fact>
    Public Sub SetsTheEmulationValueThatIsMissing()

        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION")
            ' False skips the error when no value exists, so a first run also starts from the
            ' missing state.
            key.DeleteValue(AppDomain.CurrentDomain.FriendlyName, False)
        End Using

        Assert.False(WBEmulator.IsBrowserEmulationSet())
        Assert.True(WBEmulator.SetBrowserEmulationVersion())
        Assert.True(WBEmulator.IsBrowserEmulationSet())

    End Sub

End Class
