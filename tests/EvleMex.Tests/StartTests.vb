''' <summary>The start (Main) and the wizard's site discovery, against the SMS Provider stand-in.</summary>
Public Class StartTests

    <Fact>
    Public Sub Main_OnSiteServer_LogsIntroReadsXmlDiscoversSiteAndOpensLicencePage()
        ' The default site type 1 is logged as a site server.
        TestSite.Prepare()
        gsCompanyName = ""
        ' gsXMLFile is cleared so that Main has to find the XML file in the install folder on its
        ' own.
        gsXMLFile = Nothing
        Dim bLicencePage As Boolean
        ' The callback waits until frmMain shows its licence panel pnl0, records that and closes
        ' the form so Main can return. Returning False leaves a form to be looked at again on the
        ' next pass.
        Using New FormWatcher(Function(f)
                                  If TypeOf f IsNot frmMain OrElse Not CType(f, frmMain).pnl0.Visible Then Return False
                                  bLicencePage = True
                                  f.Close()
                                  Return True
                              End Function)
            UiThread.Run(AddressOf ReportsModule.Main)
        End Using

        Assert.True(bLicencePage)
        Dim sLog As String = LogText()
        Assert.Contains("Custom Report Setup", sLog)
        Assert.Contains("Current User: " & Environment.UserName, sLog)
        Assert.Contains("OS (WMI)): ", sLog)
        ' Without /XML the file is the one in the install folder.
        Assert.Contains("XML file " & TestSite.InstallDir & "/\EvleMex.xml (version 1.0): 4 reports, 5 SQL objects, 1 Power BI reports", sLog)
        ' The site type and site code come from the registry and site data that TestSite laid out.
        Assert.Contains("This is a SMS Server", sLog)
        Assert.Contains("Site Code: PS1", sLog)
        Assert.True(gbSiteServer)
    End Sub

    <Fact>
    Public Sub Main_NotASiteServer_SaysSoAndDoesNotOpenTheWizard()
        ' Type 0 is treated as neither a site server nor a CAS.
        TestSite.Prepare(iType:=0)
        gsXMLFile = Path.Combine(ContentDir, "EvleMex.xml")
        Dim bWizardShown As Boolean
        ' Any form other than a message box counts as the wizard opening. The callback closes it
        ' and marks it handled.
        Using oWatcher As New FormWatcher(Function(f)
                                              bWizardShown = True
                                              f.Close()
                                              Return True
                                          End Function)
            UiThread.Run(AddressOf ReportsModule.Main)
            Assert.Equal({"The setup must be run on a Configuration Management Site Server"}, oWatcher.Messages)
        End Using

        Assert.False(bWizardShown)
        ' Or evaluates both flags, so this asserts that both are False.
        Assert.False(gbSiteServer Or gbCAS)
        Assert.Contains("Not a SMS site Server", LogText())
    End Sub

    <Fact>
    Public Sub Main_SwitchWithoutValueBeforeXml_ReadsTheXmlFileNamed()
        TestSite.Prepare(iType:=0)
        ' The copy carries a different name in a scratch folder, so the log shows that the named
        ' file was read.
        Dim sXml As String = Path.Combine(NewScratchDir(), "Reports.xml")
        File.Copy(Path.Combine(ContentDir, "EvleMex.xml"), sXml)
        ' Written as on Windows (the reader ends a value at "/"), its quotes kept for the program.
        sXml = sXml.Replace("/", "\")
        ' The program runs as a separate mono process from ContentDir. The value-less /Q comes
        ' before /XML, whose path follows with no space, in double quotes.
        Using oProgram As Diagnostics.Process = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", "EvleMex.exe /Q '/XML""" & sXml & """'") With {.WorkingDirectory = ContentDir, .UseShellExecute = False})
            ' The log is polled up to 300 times at 100 ms, about 30 seconds, until the site check
            ' has run, which comes after the XML is read. Then the process is killed.
            For i = 1 To 300
                If LogText().Contains("Not a SMS site Server") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            oProgram.Kill()
        End Using

        ' The log names the file exactly as it was passed, backslashes included.
        Assert.Contains("XML file " & sXml & " (version 1.0): 4 reports", LogText())
    End Sub

    <Fact>
    Public Sub VerifySiteServer_Type8_IsACas()
        ' Site type 8 is logged as a CAS: gbCAS is set and gbSiteServer is not.
        TestSite.Prepare(iType:=8)
        VerifySiteServer()

        Assert.True(gbCAS)
        Assert.False(gbSiteServer)
        Assert.Contains("This is a CAS", LogText())
    End Sub

    <Fact>
    Public Sub CollectAllInfoRequired_FindsSiteDatabaseAndReportingPoint()
        TestSite.Prepare()
        ' CollectAllInfoRequired reads the site code, version, database, port and reporting point
        ' from the registry and site data that Prepare laid out.
        CollectAllInfoRequired()
        Dim sHost As String = Environment.MachineName
        Assert.Equal("PS1", GetPrivate(GetType(ReportsModule), "msSiteCode"))
        Assert.Equal("CM16", gsSCCMVer)
        Assert.Equal(sHost, gsServer)
        Assert.Equal("CM_PS1", GetPrivate(GetType(ReportsModule), "msDB"))
        ' The default port 1433 is left out of the connection string. The port test below shows
        ' that another port is appended after a comma.
        Assert.Equal("1433", gsPort)
        Assert.Equal("Server=" & sHost & ";Database=CM_PS1; Trusted_Connection=True;", GetPrivate(GetType(ReportsModule), "msConnectionString"))
        Assert.Equal("ConfigMgr_PS1", gsSRSFolder)
        Assert.Equal(sHost, gsSRSServer)
        ' gsReportServerURI is read here at index 1.
        Assert.Equal("http://" & sHost & "/ReportServer", gsReportServerURI(1))
    End Sub

    ''' <summary>
    ''' The version comes from the site version, the build number and whether an
    ''' SMS_FeatureExtension element exists. For example, build 8239 with the feature gives CM12R2,
    ''' while 8790 with it gives CM16.
    ''' </summary>
    <Theory>
    <InlineData("4.00.6487.2000", "6487", False, "CM07")>
    <InlineData("5.00.7711.0000", "7711", False, "CM12")>
    <InlineData("5.00.7958.1000", "7958", False, "CM12R2")>
    <InlineData("5.00.8239.1000", "8239", True, "CM12R2")>
    <InlineData("5.00.8790.1000", "8790", True, "CM16")>
    Public Sub DetermineSCCMVersion_FromSiteVersionBuildAndFeature(ByVal sVersion As String, ByVal sBuild As String, ByVal bFeature As Boolean, ByVal sExpected As String)
        ' The site data is rewritten with this row's version and build. When bFeature is False,
        ' every SMS_FeatureExtension element is removed.
        TestSite.Prepare(sSiteData:=Function(s)
                                        s = s.Replace("5.00.8790.1000", sVersion).Replace("BuildNumber=""8790""", "BuildNumber=""" & sBuild & """")
                                        Return If(bFeature, s, Text.RegularExpressions.Regex.Replace(s, "<SMS_FeatureExtension [^>]*/>", ""))
                                    End Function)
        ' gsSCCMVer is cleared so the result must come from this row's data.
        gsSCCMVer = ""
        CollectAllInfoRequired()

        Assert.Equal(sExpected, gsSCCMVer)
    End Sub

    <Fact>
    Public Sub GetDatabaseName_OtherPort_GoesIntoTheConnectionString()
        ' The sample's port 1433 is changed to 14330 in the site data.
        TestSite.Prepare(sSiteData:=Function(s) s.Replace("Configuration=""1433""", "Configuration=""14330"""))
        CollectAllInfoRequired()

        Assert.Equal("14330", gsPort)
        ' The non-default port follows the server name after a comma: Server=host,14330.
        Assert.Equal("Server=" & Environment.MachineName & ",14330;Database=CM_PS1; Trusted_Connection=True;", GetPrivate(GetType(ReportsModule), "msConnectionString"))
    End Sub
End Class
