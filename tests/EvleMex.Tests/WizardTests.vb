''' <summary>
''' The wizard page to page and the rest of the install on the site. The licence stays in force:
''' the pages after it are reached as an accepted key leaves the wizard (LoadOptions, options page).
''' </summary>
Public Class WizardTests

    Private ReadOnly moReports As ReportServerSite
    Private ReadOnly moSql As SqlServerSite

    ''' <summary>
    ''' xUnit builds a new instance for each fact, so this constructor runs before every test and
    ''' resets the shared module state the wizard reads and writes: company, key, report list and
    ''' error flag.
    ''' </summary>
    Public Sub New()
        TestSite.Prepare()
        moReports = New ReportServerSite()
        moSql = New SqlServerSite()
        gsCompanyName = ""
        gsLicenseKey = ""
        ' gsXMLFile must point into the install folder before ReadNewXMLFileFormat runs at the end
        ' of the constructor.
        gsXMLFile = Path.Combine(TestSite.InstallDir, "EvleMex.xml")
        GetDirectoryPath()
        ' gsReports is filled by the reports page during the install. Clearing it keeps one test's
        ' choices out of the arrays that the next test asserts.
        gsReports.Clear()
        gbError = False
        ' As in a fresh process: no statement has run yet.
        SetPrivate(GetType(ReportsModule), "mbCreated", False)
        ReadNewXMLFileFormat()
    End Sub

    ''' <summary>Opens the wizard (its load discovers the site) on the page an accepted key opens.</summary>
    Private Shared Function OpenBehindLicence() As frmMain
        Dim f As frmMain = MainForm()
        f.Show()
        ' LoadOptions is called directly in place of the licence page's accept path, so the tests
        ' need no valid key.
        CallOn(f, "LoadOptions")
        ' The panels are swapped by hand: the licence page is hidden and the options page is shown
        ' in a fixed rectangle, which is the area the layout test measures against.
        f.pnl0.Visible = False
        f.pnl1.SetBounds(3, 12, 600, 400)
        f.pnl1.Visible = True
        Return f
    End Function

    ''' <summary>
    ''' Returns every element of one class from the site data, so a test can count what the install
    ''' created, such as packages, programs or method calls.
    ''' </summary>
    Private Function SiteInstances(ByVal sClass As String) As List(Of XElement)
        Return TestSite.SiteData().Root.Elements(sClass).ToList()
    End Function

    <Fact>
    Public Sub LicencePage_NotALicFileOrARejectedKey_StaysOnTheLicencePage()
        Dim sLicence As String = Path.Combine(NewScratchDir(), "contoso.lic")
        ' The file has company and key lines but a key the wizard rejects, which produces the last
        ' two messages in the assertion below.
        File.WriteAllText(sLicence, "CompanyName: Contoso" & vbCrLf & "LicenseKey: " & New String("0"c, 30))
        Dim bStays As Boolean
        ' Every message box is answered Yes, so the import question and the re-enter question both
        ' go ahead, and the watcher records each text in order.
        Using oWatcher As New FormWatcher() With {.MessageAnswer = DialogResult.Yes}
            UiThread.Run(Sub()
                             Dim f As frmMain = MainForm()
                             f.Show()
                             ' What Browse leaves: the chosen file, and Next enabled.
                             f.txtKey.Text = Path.ChangeExtension(sLicence, ".txt")
                             f.cmdNext.Enabled = True
                             ' The first click, on the .txt path, gives only the invalid-file
                             ' message.
                             f.cmdNext.PerformClick()
                             f.txtKey.Text = sLicence
                             ' The second click, on the .lic path, gives the remaining three
                             ' messages in the order asserted.
                             f.cmdNext.PerformClick()
                             ' The page state is captured on the UI thread before Close and
                             ' asserted after the thread returns.
                             bStays = f.pnl0.Visible AndAlso Not f.pnl1.Visible
                             f.Close()
                         End Sub)
            Assert.Equal({"Invalid License File.", "Are you sure you would like to import this file?",
                          "The License Key entered does not match your inputted Company Name. Would you like to re-enter?",
                          "License Key in License file is invalid."}, oWatcher.Messages)
        End Using
        Assert.True(bStays)
    End Sub

    <Fact>
    Public Sub OptionsPage_MofOptionLocksReports_BackReturns_NoReportsInstallsFromThisPage()
        UiThread.Run(Sub()
                         Dim f As frmMain = OpenBehindLicence()
                         Assert.True(f.chkReports.Checked)
                         Assert.True(f.chkNoRBAC.Enabled)
                         ' Checking and then unchecking the MOF option leaves the reports box
                         ' unchecked and disabled, so Next cannot lead to the reporting-point
                         ' page.
                         f.chkEditMof.Checked = True
                         f.chkEditMof.Checked = False
                         Assert.False(f.chkReports.Checked)
                         Assert.False(f.chkReports.Enabled)
                         ' Back returns to the licence page. The options page is then shown again
                         ' by hand so its Next can be clicked.
                         f.cmdBack1.PerformClick()
                         Assert.True(f.pnl0.Visible)
                         Assert.False(f.pnl1.Visible)
                         f.pnl1.Visible = True
                         ' With reports off, this Next runs the install directly.
                         f.cmdNext1.PerformClick()
                         ' Without reports the install runs from here and ends on the completion page.
                         Assert.True(f.pnl5.Visible)
                         Assert.Equal("Your Log file is located at: " & gsLogFileName, f.lblLog.Text)
                         f.Close()
                     End Sub)

        ' The default site data is detected as CM12.
        Assert.Equal("CM12", gsSCCMVer)
        Assert.False(gbCreateReports)
        ' The MOF import shows up as an SMS_InventoryReport instance, and the Configuration.mof
        ' edit shows up in the hinv inbox.
        Assert.Contains("class PowerShell : SMS_Class_Template", SiteInstances("SMS_InventoryReport").Single().@MofBuffer)
        Assert.Contains("Ralrato PowerShell - Start", File.ReadAllText(Path.Combine(TestSite.Root, "site", "inboxes", "clifiles.src", "hinv", "Configuration.mof")))
        ' The package box was never checked, so no package is created.
        Assert.Empty(SiteInstances("SMS_Package"))
    End Sub

    <Fact>
    Public Sub Pages_BackNextCancelAndFinish_LieInsideTheForm()
        UiThread.Run(Sub()
                         Dim f As frmMain = OpenBehindLicence()
                         ' Maps the button's client rectangle to screen coordinates and then into
                         ' the form's client coordinates, and checks that the form contains it.
                         Dim Inside = Function(b As Button) f.ClientRectangle.Contains(f.RectangleToClient(b.RectangleToScreen(b.ClientRectangle)))
                         For Each b In {f.cmdBack1, f.cmdNext1, f.cmdCancel1}
                             Assert.True(Inside(b), b.Name)
                         Next
                         ' LoadComplete shows the completion page, where the Finish button lives.
                         f.LoadComplete()
                         Assert.True(Inside(f.cmdFinish), f.cmdFinish.Name)
                         f.Close()
                     End Sub)
    End Sub

    <Fact>
    Public Sub CompletionPage_OpenLogFile_HandsTheLogToTheDesktop_AndStaysOpen()
        ' The desktop's association: the log's types open in an entry that records what it was given.
        Dim sDesktop As String = NewScratchDir()
        Dim sOpened As String = Path.Combine(sDesktop, "opened.txt")
        ' The script writes its first argument to opened.txt, so the test can read which path the
        ' desktop was handed.
        File.WriteAllText(Path.Combine(sDesktop, "record.sh"), "echo ""$1"" > " & sOpened & vbLf)
        Directory.CreateDirectory(Path.Combine(sDesktop, "applications"))
        File.WriteAllText(Path.Combine(sDesktop, "applications", "record.desktop"), String.Join(vbLf, "[Desktop Entry]", "Type=Application", "Name=Record",
                          "Exec=sh " & Path.Combine(sDesktop, "record.sh") & " %f", "MimeType=text/plain;text/x-log;", ""))
        ' Both MIME types a log may be given point to the recording entry.
        File.WriteAllText(Path.Combine(sDesktop, "mimeapps.list"), String.Join(vbLf, "[Default Applications]", "text/plain=record.desktop", "text/x-log=record.desktop", ""))
        ' Both variables send the desktop's association lookup to the scratch folder. They stay
        ' set for the rest of the process.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", sDesktop)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sDesktop)
        ' The log where the program puts it: <Local SMS Path>logs\EvleMex.log.
        GetLogFilePath()
        ' Gives the log a line before it is opened.
        AddLine("Install completed.", 1)
        Dim bOpen As Boolean
        UiThread.Run(Sub()
                         Dim f As frmMain = OpenBehindLicence()
                         f.LoadComplete()
                         f.cmdOpen.PerformClick()
                         ' After Open the form must still be visible and still on the completion
                         ' page.
                         bOpen = f.Visible AndAlso f.pnl5.Visible
                         f.Close()
                     End Sub)

        Assert.True(bOpen)
        ' The opener runs outside this thread, so the test polls for up to 100 × 100 ms, which is
        ' ten seconds.
        For i = 1 To 100
            If File.Exists(sOpened) AndAlso File.ReadAllText(sOpened) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Trim removes the newline that echo appends.
        Assert.Equal(Path.Combine(TestSite.Root, "client", "logs", "EvleMex.log"), File.ReadAllText(sOpened).Trim())
    End Sub

    <Fact>
    Public Sub ReportingPointPage_OnCM07_ListsTheServerAndNeedsOneChecked()
        ' Swaps the version string in the site data, so the wizard detects CM07, as asserted at
        ' the end.
        TestSite.Prepare(sSiteData:=Function(s) s.Replace("5.00.8790.1000", "4.00.6487.2000"))
        Using oWatcher As New FormWatcher()
            UiThread.Run(Sub()
                             Dim f As frmMain = OpenBehindLicence()
                             f.chkReports.Checked = True
                             f.cmdNext1.PerformClick()
                             Assert.True(f.pnl2.Visible)
                             ' The only reporting point is listed as an https URL built from
                             ' gsServer.
                             Assert.Equal({"https://" & gsServer & "/reportserver"}, f.lstSRSConnect.Items.Cast(Of String)().ToArray())
                             Assert.Equal("ConfigMgr_PS1/Ralrato Custom Reports", f.txtSRSFolder.Text)
                             Assert.Equal("1433", f.txtPort.Text)
                             ' Unchecking the only server makes Next stay on the page and show the
                             ' message asserted below.
                             f.lstSRSConnect.SetItemChecked(0, False)
                             f.cmdNext2.PerformClick()
                             Assert.True(f.pnl2.Visible)
                             f.cmdBack2.PerformClick()
                             Assert.True(f.pnl1.Visible)
                             f.Close()
                         End Sub)
            Assert.Equal({"At least one reporting point must be selected to continue."}, oWatcher.Messages)
        End Using
        Assert.Equal("CM07", gsSCCMVer)
    End Sub

    <Fact>
    Public Sub Wizard_ChosenReportsInstallOnTheSite_AndFinishLeavesATrackerRecord()
        Dim chosen() As Object = Nothing
        Dim bCompletion As Boolean
        UiThread.Run(Sub()
                         Dim f As frmMain = OpenBehindLicence()
                         ' The state an accepted key leaves, and the package option (disabled on the page).
                         gsCompanyName = "Contoso"
                         gsLicenseKey = "KEY-FROM-THE-LICENCE"
                         ' The package box is disabled on the page, but setting Checked in code
                         ' still makes the install create the package.
                         f.chkCreatePackage.Checked = True
                         ' The first Next goes to the reporting-point page and the second goes to
                         ' the Power BI page (pnl7).
                         f.cmdNext1.PerformClick()
                         f.cmdNext2.PerformClick()
                         Assert.True(f.pnl7.Visible)
                         Assert.Equal("Hardware Overview", f.tvBI.Nodes(0).Nodes(0).Text)
                         Assert.True(f.tvBI.Nodes(0).Nodes(0).Checked)
                         f.cmdNext7.PerformClick()
                         Assert.True(f.pnl3.Visible)
                         ' The top-level nodes are categories, and uncategorized reports appear as
                         ' their own top-level node.
                         Assert.Equal({"Ralrato Custom Reports", "Hardware - General", "Collection Members"}, f.tvReports.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
                         ' The hidden linked report is not listed; unchecking a report unchecks its category.
                         Assert.Equal(1, f.tvReports.Nodes(0).Nodes.Count)
                         Dim oDisk As TreeNode = f.tvReports.Nodes(1).Nodes(0)
                         oDisk.Checked = False
                         ' The handler is called with ByMouse, as a user click would give. Setting
                         ' Checked in code alone is not enough for this test.
                         CallOn(f, "tvReports_AfterCheck", f.tvReports, New TreeViewEventArgs(oDisk, TreeViewAction.ByMouse))
                         Assert.False(f.tvReports.Nodes(1).Checked)
                         f.cmdNext3.PerformClick()
                         ' Snapshot taken after Next3 has run the install, before Finish.
                         chosen = gsReports.ToArray()
                         bCompletion = f.pnl5.Visible
                         f.cmdFinish.PerformClick()
                     End Sub)

        ' Each entry is "category=*name", and an uncategorized report takes N/A. Disk Space was
        ' unchecked, so it is absent.
        Assert.Equal({"Ralrato Custom Reports=*Computers by OS", "N/A=*Collection Members"}, chosen)
        Assert.True(bCompletion)
        ' Reports, linked report and Power BI report on the reporting point; SQL on the site database.
        Assert.Equal("Report", moReports.Catalog.Find("/ConfigMgr_PS1/Ralrato Custom Reports/Computers by OS").@Type)
        Assert.NotNull(moReports.Catalog.Find("/ConfigMgr_PS1/Ralrato Custom Reports/Computer Details"))
        ' The unchecked report is not deployed, and its SQL object (checked below) is not created.
        Assert.Null(moReports.Catalog.Find("/ConfigMgr_PS1/Hardware - General/Disk Space"))
        Assert.NotNull(moReports.Catalog.Find("/ConfigMgr_PS1/Ralrato Custom Reports/Hardware Overview"))
        ' Only the checked report's SQL object receives its grant.
        Assert.Equal({"SELECT smsschm_users"}, moSql.Grants("ES_CollectionMembers"))
        Assert.Null(moSql.SqlObject("ES_DiskSpace"))
        ' MOF import and Configuration.mof edit; package and program; client config; inventory trigger.
        Assert.Single(SiteInstances("SMS_InventoryReport"))
        Assert.Contains("Ralrato PowerShell - Start", File.ReadAllText(Path.Combine(TestSite.Root, "site", "inboxes", "clifiles.src", "hinv", "Configuration.mof")))
        Dim oPackage As XElement = SiteInstances("SMS_Package").Single()
        ' The package ID is written to the package, to its program and to the log.
        Assert.Equal("PS100001", oPackage.@PackageID)
        Assert.Equal(TestSite.InstallDir & "/bin", oPackage.@PkgSourcePath)
        Assert.Equal("PS100001", SiteInstances("SMS_Program").Single().@PackageID)
        Assert.Contains("Package ID: PS100001", LogText())
        Dim sClientConfig As String = File.ReadAllText(Path.Combine(TestSite.InstallDir, "bin", "EWR5-Computer.exe.Config"))
        Assert.Contains("value=""KEY-FROM-THE-LICENCE""", sClientConfig)
        Assert.Contains("value=""Contoso""", sClientConfig)
        ' The inventory trigger is recorded as a TriggerSchedule method call on the site.
        Assert.Equal("{00000000-0000-0000-0000-000000000001}", SiteInstances("MethodCall").Single(Function(c) c.@Method = "TriggerSchedule").@sScheduleID)
        Assert.Contains("v_GS_PowerShell0 exists.", LogText())
        ' Finish writes one tracker record to the reporting point's data folder, carrying the
        ' company name.
        Assert.Equal("Contoso", XDocument.Load(Path.Combine(moReports.DataFolder, "tracker.xml")).Root.Elements().Single().@sCompany)
        Assert.Contains("Install completed successfully.", LogText())
    End Sub

    <Fact>
    Public Sub Wizard_FolderWithoutSlashBackFromPowerBIAndUncheckedReport_InstallAsChosen()
        Dim chosen() As Object = Nothing
        UiThread.Run(Sub()
                         Dim f As frmMain = OpenBehindLicence()
                         f.cmdNext1.PerformClick()
                         ' A folder given without a slash is created under the site's root folder,
                         ' as asserted at the end.
                         f.txtSRSFolder.Text = "Custom Reports"
                         f.cmdNext2.PerformClick()
                         Assert.True(f.pnl7.Visible)
                         ' Back from the Power BI page returns to the reporting-point page, not to
                         ' the reports page.
                         f.cmdBack7.PerformClick()
                         Assert.True(f.pnl2.Visible)
                         Assert.False(f.pnl3.Visible)
                         f.cmdNext2.PerformClick()
                         f.cmdNext7.PerformClick()
                         ' The single Power BI report stays selected after going back and forward
                         ' again.
                         Assert.True(gLBIReports.Single().bSelected)
                         ' The uncategorized report, unchecked.
                         f.tvReports.Nodes(2).Checked = False
                         f.cmdNext3.PerformClick()
                         chosen = gsReports.ToArray()
                         f.Close()
                     End Sub)

        Assert.Equal({"Ralrato Custom Reports=*Computers by OS", "Hardware - General=*Disk Space"}, chosen)
        Assert.Equal("Folder", moReports.Catalog.Find("/ConfigMgr_PS1/Custom Reports").@Type)
        Assert.Null(moSql.SqlObject("ES_CollectionMembers"))
    End Sub

    <Fact>
    Public Sub WriteConfigMOFs_SecondRun_KeepsOneBlockAndTakesTheNextBackupName()
        Dim sHinv As String = Path.Combine(TestSite.Root, "site", "inboxes", "clifiles.src", "hinv")
        ' gsSMSDefMof names the file in lower case, while the assertions read Configuration.mof
        ' and its backups.
        gsSMSDefMof = Path.Combine(sHinv, "configuration.mof")
        CallPrivate(GetType(ReportsModule), "WriteConfigMOFs")
        ' The second run must not add a second block, and it must back up to the next free name.
        CallPrivate(GetType(ReportsModule), "WriteConfigMOFs")

        Dim sEdited As String = File.ReadAllText(Path.Combine(sHinv, "Configuration.mof"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(sEdited, "Ralrato PowerShell - Start").Count)
        Dim sOriginal As String = File.ReadAllText(Path.Combine(ContentDir, "Configuration.mof"))
        ' The first backup holds the untouched content copied from ContentDir. The second holds
        ' the file as the first run left it.
        Assert.Equal(sOriginal, File.ReadAllText(Path.Combine(sHinv, "ConfigurationBackup.mof")))
        Assert.Equal(sEdited, File.ReadAllText(Path.Combine(sHinv, "ConfigurationBackup1.mof")))
    End Sub
End Class
