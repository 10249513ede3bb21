''' <summary>
''' Publishing to the reporting point (reports, folders, data sources, linked reports, Power BI)
''' and the tracker record on Finish, against the Reporting Services stand-in.
''' </summary>
Public Class PublishTests

    Private ReadOnly moSite As ReportServerSite
    Private ReadOnly moSql As SqlServerSite

    ''' <summary>
    ''' Both servers are set up before InstallState.Prepare discovers the site and reads the XML.
    ''' Each test therefore starts with a fresh catalog, a fresh database copy and fresh install
    ''' globals.
    ''' </summary>
    Public Sub New()
        moSql = New SqlServerSite() ' the site database too: Install reaches it first
        moSite = New ReportServerSite()
        InstallState.Prepare()
    End Sub

    ''' <summary>
    ''' Item looks up a catalog entry by its full path. It returns Nothing for a missing path, which
    ''' the Null checks rely on.
    ''' </summary>
    Private Function Item(ByVal sPath As String) As XElement
        Return moSite.Catalog.Find(sPath)
    End Function

    <Fact>
    Public Sub Install_PublishesChosenReportsLinkedReportsAndPowerBIReports()
        ' CM16 selects the report definitions that carry UserTokenSIDs, as the loop checks below.
        gsSCCMVer = "CM16"
        ' Each gsReports entry has the form folder=*report name, as the wizard's pages would leave
        ' it.
        gsReports.Add("Ralrato Custom Reports=*Computers by OS")
        gsReports.Add("Hardware - General=*Disk Space")
        ' The element is copied out, changed and stored back, the way an element of a list of
        ' structures has to be updated.
        Dim oBI = gLBIReports(0)
        oBI.bSelected = True
        gLBIReports(0) = oBI

        ' Install shows dialogs, so it runs on its own STA thread through UiThread.Run.
        UiThread.Run(AddressOf Install)

        Const sBase As String = "/ConfigMgr_PS1/"
        Assert.Equal("Folder", Item(sBase & "Ralrato Custom Reports").@Type)
        ' Computer Details is published although it was not chosen, because it shares its link
        ' with Computers by OS.
        For Each sReport In {"Ralrato Custom Reports/Computers by OS", "Ralrato Custom Reports/Computer Details", "Hardware - General/Disk Space"}
            Dim oReport As XElement = Item(sBase & sReport)
            Assert.Equal("Report", oReport.@Type)
            ' Every published report is bound to the same shared data source, which sits directly
            ' under the base folder.
            Assert.Equal(sBase & "{5C6358F2-4BB6-4a1b-A16E-8D96795D8602}", oReport.Element("DataSource").@Reference)
            ' CM16 takes the role-based definitions.
            Assert.Contains("UserTokenSIDs", File.ReadAllText(Path.Combine(moSite.DataFolder, oReport.@Definition)))
        Next
        ' The linked report is hidden, the chosen one is not.
        Assert.Equal("True", Item(sBase & "Ralrato Custom Reports/Computer Details").Elements("Property").Single(Function(p) p.@Name = "Hidden").@Value)
        ' The chosen report has no properties at all, and in particular no Hidden property.
        Assert.Empty(Item(sBase & "Ralrato Custom Reports/Computers by OS").Elements("Property"))
        ' Collection Members was neither chosen nor linked, so nothing is published under N/A.
        Assert.Null(Item(sBase & "N/A/Collection Members"))
        ' The selected Power BI report goes into the same parent folder as the other reports, with
        ' its own item type.
        Assert.Equal("PowerBIReport", Item(sBase & "Ralrato Custom Reports/Hardware Overview").@Type)
        Assert.Contains("Power BI exists on: " & Environment.MachineName, LogText())
        Assert.False(gbError)
    End Sub

    <Fact>
    Public Sub UploadReport_ReplacesAnEarlierUpload()
        gsSCCMVer = "CM16"
        Dim oBI = gLBIReports(0)
        oBI.bSelected = True
        gLBIReports(0) = oBI
        ' CreateBIReports runs twice. The second upload must replace the first, which shows as a
        ' new catalog ID and no logged upload error.
        UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "CreateBIReports"))
        Dim sFirst As String = Item("/ConfigMgr_PS1/Ralrato Custom Reports/Hardware Overview").@ID

        UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "CreateBIReports"))

        Assert.NotEqual(sFirst, Item("/ConfigMgr_PS1/Ralrato Custom Reports/Hardware Overview").@ID)
        Assert.DoesNotContain("Error in UploadReport", LogText())
    End Sub

    <Fact>
    Public Sub SendTrackerData_LeavesATrackerRecord()
        gsCompanyName = "Contoso"
        gsLicenseKey = "KEY"
        gsSCCMVer = "CM16"
        gsSQLVer = "Microsoft SQL Server 2019 - 15.0"

        ' The tracker record goes to the same port-80 server, which stores it in tracker.xml in
        ' its data folder.
        SendTrackerData()

        Dim oRecord As XElement = XDocument.Load(Path.Combine(moSite.DataFolder, "tracker.xml")).Root.Elements("AddSetupData").Single()
        Assert.Equal("Contoso", oRecord.@sCompany)
        Assert.Equal("CM16", oRecord.@sSCCMVer)
        ' The recorded SQL version is shortened: the trailing 15.0 is dropped.
        Assert.Equal("Microsoft SQL Server 2019 -", oRecord.@sSQLVer)
        Assert.Equal("True", oRecord.@sRBA)
        Assert.Contains("Tracking Success: Recorded 1", LogText())
    End Sub

    <Fact>
    Public Sub SetupSRSReports_HttpsReportingPointThatFails_IsNotRetriedOverHttp()
        ' This is an https address on this machine, while the report server here listens only on
        ' http port 80, so the connection fails.
        gsSRSConnect = {"https://" & Environment.MachineName & "/reportserver/ReportService2010.asmx"}
        gbConnectedToRP = False
        Using oWatcher As New FormWatcher()
            UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "SetupSRSReports", 0))
            ' The single message box reports the failure. No other dialog appears.
            Assert.Single(oWatcher.Messages)
        End Using

        Assert.False(gbConnectedToRP)
        ' No fallback to plain http is tried, and no folder is created.
        Assert.DoesNotContain("Trying http:", LogText())
        Assert.Null(Item("/ConfigMgr_PS1/Ralrato Custom Reports"))
    End Sub

    <Fact>
    Public Sub Install_UnreachableReportingPoint_CreatesNoReports()
        gsSCCMVer = "CM12"
        ' Nothing in these tests listens on port 81, so the reporting point cannot be reached.
        gsSRSConnect = {"http://" & Environment.MachineName & ":81/ReportServer/ReportService2010.asmx"}
        gsReports.Add("Ralrato Custom Reports=*Computers by OS")
        Using oWatcher As New FormWatcher()
            UiThread.Run(AddressOf Install)
            Assert.Single(oWatcher.Messages)
            ' The one message tells the user that no reports will be made, and the same text goes
            ' to the log.
            Assert.Contains("REPORTS WILL NOT BE CREATED", oWatcher.Messages(0))
        End Using

        Assert.Contains("REPORTS WILL NOT BE CREATED", LogText())
        Assert.Null(Item("/ConfigMgr_PS1/Ralrato Custom Reports"))
    End Sub

    <Fact>
    Public Sub CreateSRSReport_RdlWithoutDataSource_IsPublishedUnbound()
        gsSCCMVer = "CM12"
        ' A scratch gsDir gets an RDL folder holding one report definition that has no data source
        ' element.
        gsDir = NewScratchDir()
        Directory.CreateDirectory(Path.Combine(gsDir, "RDL"))
        File.WriteAllText(Path.Combine(gsDir, "RDL", "Plain.rdl"), "<Report xmlns=""http://schemas.microsoft.com/sqlserver/reporting/2010/01/reportdefinition""><ReportSections /></Report>")
        ' SetupSRSReports connects to the reporting point and creates the folders that
        ' CreateSRSReport then publishes into.
        UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "SetupSRSReports", 0))

        ' The arguments are the RDL file's base name and the name the report gets in the catalog.
        CallPrivate(GetType(ReportsModule), "CreateSRSReport", "Plain", "Plain Report")

        Assert.Equal("Report", Item("/ConfigMgr_PS1/Ralrato Custom Reports/Plain Report").@Type)
        ' A missing data source is only logged: the report is still published and gbError stays
        ' False.
        Assert.Contains("There was no data source.", LogText())
        Assert.False(gbError)
    End Sub

    <Fact>
    Public Sub CreateSRSFolder_FolderThatExists_IsLeftAsItIs()
        gsParentFolder = "Hardware - General"
        ' The folder already exists in the sample catalog. Its ID is kept to show later that the
        ' folder was not recreated.
        Dim sId As String = Item("/ConfigMgr_PS1/Hardware - General").@ID
        UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "SetupSRSReports", 0))

        Assert.Contains("SRS Hardware - General folder already exists.", LogText())
        Assert.Equal(sId, Item("/ConfigMgr_PS1/Hardware - General").@ID)
        Assert.False(gbError)
    End Sub

    <Fact>
    Public Sub OrganizeCreationofFolders_NestedBaseFolder_CreatesEachLevel()
        ' The base folder is several levels deep, and only its first level exists.
        gsSRSFolder = "ConfigMgr_PS1/Custom/Extra/More"
        UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "SetupSRSReports", 0))

        Assert.Equal("Folder", Item("/ConfigMgr_PS1/Custom").@Type)
        Assert.Equal("Folder", Item("/ConfigMgr_PS1/Custom/Extra").@Type)
        Assert.Equal("Folder", Item("/ConfigMgr_PS1/Custom/Extra/More").@Type)
        Assert.Equal("Folder", Item("/ConfigMgr_PS1/Custom/Extra/More/Ralrato Custom Reports").@Type)
        ' Every level is created along the full path, no top-level folder is made from the last
        ' segment, and gsSRSFolder keeps its value.
        Assert.Null(Item("/ConfigMgr_PS1/More"))
        Assert.Equal("ConfigMgr_PS1/Custom/Extra/More", gsSRSFolder)
    End Sub
End Class
