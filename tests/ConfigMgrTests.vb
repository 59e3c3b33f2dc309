''' <summary>
''' Writes small configuration documents to disk, reads them back through clsConfigMgr or edits them
''' through clsConfigMgr_Manager, and deletes every file it wrote in a Finally block. A prefix
''' argument such as "Pfx" selects the file "PfxConfigMgr_Local.xml". The file at MasterFile is read
''' when the constructor gets a True flag, and it is also read when reconciling.
''' </summary>
Public Class ConfigMgrTests

    Private Const MasterFile As String = "C:\OBRANEXFramework\Master_User_clsConfigMgr_XML.xml"

    ''' <summary>
    ''' Builds one application whose Mode attribute names the current mode, with a fixed "Other"
    ''' mode holding Key=other listed first. A reader that took the first mode would therefore
    ''' return "other" instead of the expected value. Each props entry is split on "=" and pasted in
    ''' unescaped, so values must not contain "=" or XML special characters.
    ''' </summary>
    Private Shared Function ConfigXml(app As String, mode As String, ParamArray props As String()) As String
        Dim p As String = String.Join("", props.Select(Function(kv) "<Property Name=""" & kv.Split("="c)(0) & """ Value=""" & kv.Split("="c)(1) & """ />"))
        Return "<Root><Configuration><Applications><Application Name=""" & app & """ Mode=""" & mode & """><Modes>" &
               "<Mode Name=""Other""><Properties><Property Name=""Key"" Value=""other"" /></Properties></Mode>" &
               "<Mode Name=""" & mode & """><Properties>" & p & "</Properties></Mode>" &
               "</Modes></Application></Applications></Configuration></Root>"
    End Function

    <Fact>
    Public Sub ReadsTheShippedFileInTheCurrentMode()
        ' Reads the configuration file that ships beside the tests. A missing key or a missing
        ' section gives an empty string, not an exception.
        Dim cfg As New clsConfigMgr("smtpmail")
        Assert.Equal("127.0.0.1", cfg.GetProperty("Server"))
        Assert.Equal("", cfg.GetProperty("NoSuchKey"))
        Assert.Equal("", New clsConfigMgr("NoSuchSection").GetProperty("Server"))
        Dim list As Hashtable = cfg.GetPropertyList()
        Assert.Equal(5, list.Count)
        Assert.Equal("1", list("SendMailAttempts"))
    End Sub

    <Fact>
    Public Sub ReadsThePrefixedAndTheMasterFile()
        File.WriteAllText("PfxConfigMgr_Local.xml", ConfigXml("App", "Live", "Key=prefixed", "Url=  http://x/  "))
        File.WriteAllText(MasterFile, ConfigXml("App", "Live", "Key=master"))
        Try
            Dim prefixed As New clsConfigMgr("App", "Pfx")
            Assert.Equal("prefixed", prefixed.GetProperty("Key"))
            ' The Boolean chooses trimming: False keeps the stored spaces and True strips them. A
            ' missing key still gives an empty string when trimming.
            Assert.Equal("  http://x/  ", prefixed.GetProperty("Url", False))
            Assert.Equal("http://x/", prefixed.GetProperty("Url", True))
            Assert.Equal("", prefixed.GetProperty("Missing", True))
            Assert.Equal("master", New clsConfigMgr(True, "App").GetProperty("Key"))
        Finally
            File.Delete("PfxConfigMgr_Local.xml")
            File.Delete(MasterFile)
        End Try
    End Sub

    <Fact>
    Public Sub ManagerEditsAndSavesACopy()
        File.WriteAllText("EditConfigMgr_Local.xml", ConfigXml("App", "Live", "Key=live", "Gone=x"))
        Try
            ' Lookups ignore case in section, mode and property names, as "APP", "live" and "KEY"
            ' show. Lists come back in document order.
            Dim mgr As New clsConfigMgr_Manager("Edit")
            Assert.Equal({"App"}, mgr.GetConfigSectionList().ToArray())
            Assert.Equal({"Other", "Live"}, mgr.GetConfigSectionModes("APP").ToArray())
            Assert.Equal({"Key", "Gone"}, mgr.GetConfigSectionModeProperties("App", "live").ToArray())
            Assert.Equal("Live", mgr.GetConfigSectionCurrentMode("App"))
            Assert.Equal("live", mgr.GetConfigSectionModePropertyValue("App", "Live", "KEY"))

            ' A new section takes the given mode as its current one. An existing section only
            ' gains the mode at the end of its mode list.
            mgr.AddConfigSection("NewApp", "Dev")
            mgr.AddConfigSection("App", "Test")
            Assert.Equal("Dev", mgr.GetConfigSectionCurrentMode("NewApp"))
            Assert.Equal({"Other", "Live", "Test"}, mgr.GetConfigSectionModes("App").ToArray())

            mgr.SetConfigSectionMode("App", "Test")
            mgr.SetPropertyValue("App", "Test", "Added", "new")
            mgr.SetPropertyValue("NewApp", "Dev", "Host", "h1")
            ' Setting "key" overwrites the existing Key whatever the case, and the saved name
            ' stays "Key". Save writes all these edits to the same file, which the reload and the
            ' fresh readers confirm.
            mgr.SetPropertyValue("App", "Live", "key", "changed")
            mgr.DeleteProperty("App", "Live", "Gone")
            mgr.Save()

            Dim reloaded As New clsConfigMgr_Manager("Edit")
            Assert.Equal({"App", "NewApp"}, reloaded.GetConfigSectionList().ToArray())
            Assert.Equal("Test", reloaded.GetConfigSectionCurrentMode("App"))
            Assert.Equal({"Key"}, reloaded.GetConfigSectionModeProperties("App", "Live").ToArray())
            Assert.Equal("changed", reloaded.GetConfigSectionModePropertyValue("App", "Live", "Key"))
            Assert.Equal("new", New clsConfigMgr("App", "Edit").GetProperty("Added"))
            Assert.Equal("h1", New clsConfigMgr("NewApp", "Edit").GetProperty("Host"))
        Finally
            File.Delete("EditConfigMgr_Local.xml")
        End Try
    End Sub

    <Fact>
    Public Sub ReconcileAddsMissingMasterKeysAndKeepsUserValues()
        File.WriteAllText(MasterFile, ConfigXml("App", "Live", "Shared=master", "OnlyMaster=m"))
        File.WriteAllText("UserConfigMgr_Local.xml", ConfigXml("App", "Live", "Shared=user"))
        Try
            ' Keys found only in the master section are copied into the user file. Shared keys
            ' keep the user's value, and the Other mode is left alone.
            Call New clsConfigMgr_Manager("User").Reconcile_Master_And_User_Config_File("App")
            Dim user As New clsConfigMgr("App", "User")
            Assert.Equal("user", user.GetProperty("Shared"))
            Assert.Equal("m", user.GetProperty("OnlyMaster"))
            Assert.Equal(2, user.GetPropertyList().Count)
            Assert.Equal("other", New clsConfigMgr_Manager("User").GetConfigSectionModePropertyValue("App", "Other", "Key"))
        Finally
            File.Delete(MasterFile)
            File.Delete("UserConfigMgr_Local.xml")
        End Try
    End Sub

End Class
