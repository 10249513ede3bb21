''' <summary>The install's work on the site database, against the SQL Server stand-in.</summary>
Public Class SqlTests

    Private moSql As SqlServerSite
    Private moReports As ReportServerSite

    ''' <summary>
    ''' Tests call Prepare themselves rather than using a constructor, so a test can first pass an
    ''' edit of the database text, as the missing-view tests do.
    ''' </summary>
    Private Sub Prepare(Optional ByVal sDatabase As Func(Of String, String) = Nothing)
        moSql = New SqlServerSite(sDatabase)
        moReports = New ReportServerSite()
        InstallState.Prepare()
        ' maReportsNeedingData is a module-level list that outlives each test. Clearing it keeps
        ' an earlier test's queued reports out of the checks.
        CType(GetPrivate(GetType(ReportsModule), "maReportsNeedingData"), ArrayList).Clear()
    End Sub

    ''' <summary>The goSQL index of a SQL object named in the sample.</summary>
    Private Shared Function SqlIndex(ByVal sName As String) As Integer
        ' FindIndex returns -1 for a name that is not in goSQL.
        Return Array.FindIndex(goSQL, Function(s) s.sName = sName)
    End Function

    <Fact>
    Public Sub GetSQLVersion_ReadsTheServerVersion()
        Prepare()
        ' The value is cleared so the check shows it was read from the server and not left over.
        gsSQLVer = ""
        CallPrivate(GetType(ReportsModule), "GetSQLVersion")

        Assert.Equal(SqlServerStandIn.Database.Version, gsSQLVer)
        Assert.Contains("SQL Version: " & SqlServerStandIn.Database.Version, LogText())
    End Sub

    <Fact>
    Public Sub Install_CreatesEachChosenReportsProceduresAndFunctionsWithGrants()
        Prepare()
        gsSCCMVer = "CM16"
        gsReports.Add("Ralrato Custom Reports=*Computers by OS")
        gsReports.Add("Hardware - General=*Disk Space")

        UiThread.Run(AddressOf Install)

        ' The chosen reports, the linked report, and the function Disk Space's procedure calls.
        For Each sName In {"ES_ComputersByOS", "ES_ComputerDetails", "ES_DiskSpace", "ES_FreePercent"}
            ' On CM16 each created object gets exactly one grant, EXECUTE to smsschm_users. Grants
            ' sorts its entries, so their order does not matter.
            Assert.Equal({"EXECUTE smsschm_users"}, moSql.Grants(sName))
            Assert.Contains("SQL for: " & sName & " Created.", LogText())
        Next
        ' ES_FreePercent is stored just before ES_DiskSpace in goSQL and is created as a scalar
        ' function.
        Assert.Equal("FN", moSql.SqlObject("ES_FreePercent").@Type)
        ' Collection Members was not chosen, so its function is never created.
        Assert.Null(moSql.SqlObject("ES_CollectionMembers"))
        ' No create failed, so no report is flagged as waiting for captured data.
        Assert.False(GetPrivate(GetType(ReportsModule), "mbDataToBeCaptured"))
    End Sub

    <Fact>
    Public Sub CreateSQL_ObjectThatExists_IsDroppedAndCreatedAgain()
        Prepare()
        gsSCCMVer = "CM16"
        ' The procedure is created once, its stored SQL text is changed, and it is created again
        ' over the existing object.
        Dim i As Integer = SqlIndex("ES_ComputersByOS")
        CallPrivate(GetType(ReportsModule), "CreateSQL", i, "P")
        goSQL(i).sSQL = "select Name0 from v_GS_OPERATING_SYSTEM"

        CallPrivate(GetType(ReportsModule), "CreateSQL", i, "P")

        ' The definition now holds the new text followed by End, and no "already an object" error
        ' is logged, so the second create replaced the object.
        Assert.Contains("select Name0 from v_GS_OPERATING_SYSTEM End", moSql.SqlObject("ES_ComputersByOS").Element("Definition").Value)
        Assert.DoesNotContain("There is already an object", LogText())
        ' A failed create would queue the report for data capture, and the queue stays empty.
        Assert.Empty(CType(GetPrivate(GetType(ReportsModule), "maReportsNeedingData"), ArrayList))
    End Sub

    <Fact>
    Public Sub CreateSQL_OnCM07_AlsoGrantsTheWebReportRole()
        Prepare()
        gsSCCMVer = "CM07"
        ' SqlIndex("ES_DiskSpace") - 1 is ES_FreePercent. The grants below show that type FN gets
        ' EXECUTE and type TF gets SELECT.
        CallPrivate(GetType(ReportsModule), "CreateSQL", SqlIndex("ES_DiskSpace") - 1, "FN")
        CallPrivate(GetType(ReportsModule), "CreateSQL", SqlIndex("ES_CollectionMembers"), "TF")

        ' On CM07 every object is granted to webreport_approle as well as to smsschm_users.
        Assert.Equal({"EXECUTE smsschm_users", "EXECUTE webreport_approle"}, moSql.Grants("ES_FreePercent"))
        Assert.Equal({"SELECT smsschm_users", "SELECT webreport_approle"}, moSql.Grants("ES_CollectionMembers"))
        Assert.Equal("TF", moSql.SqlObject("ES_CollectionMembers").@Type)
    End Sub

    <Fact>
    Public Sub Install_CreateThatFails_IsQueuedForDataCaptureAndWarned()
        ' Removing the v_GS_LOGICAL_DISK view from the database copy makes the create of
        ' ES_DiskSpace fail, as the checks below show.
        Prepare(Function(s) s.Replace("<View Name=""v_GS_LOGICAL_DISK"" />", ""))
        gsSCCMVer = "CM16"
        gsReports.Add("Hardware - General=*Disk Space")
        Dim bWarning As Boolean
        UiThread.Run(Sub()
                         Using New FormWatcher()
                             ' The warning label lives on the program's default main form, so the
                             ' form is shown first and read before it closes, all on the same
                             ' thread.
                             MainForm().Show()
                             Install()
                             bWarning = MainForm().lblWarning.Visible
                             MainForm().Close()
                         End Using
                     End Sub)

        Assert.Null(moSql.SqlObject("ES_DiskSpace"))
        ' ES_FreePercent is still created. Only the failed procedure goes into the queue, and the
        ' main form's warning label is made visible.
        Assert.NotNull(moSql.SqlObject("ES_FreePercent"))
        Assert.Contains("SQL For: ES_DiskSpace needs to have data captured BEFORE this report can be created.", LogText())
        Assert.Equal({"ES_DiskSpace"}, CType(GetPrivate(GetType(ReportsModule), "maReportsNeedingData"), ArrayList).ToArray())
        Assert.True(bWarning)
    End Sub

    <Fact>
    Public Sub CheckForSQLView_ViewMissing_AsksWhetherToWait()
        ' The PowerShell view is removed from the database copy, so the check cannot find it.
        Prepare(Function(s) s.Replace("<View Name=""v_GS_PowerShell0"" />", ""))
        gsViewName = "v_GS_PowerShell0"
        gbEditMOF = True
        SetPrivate(GetType(ReportsModule), "mbCreated", False)
        ' Answering No to the wait prompt makes the check give up at once, leaving mbViewExists
        ' False and logging the missing view.
        Using oWatcher As New FormWatcher() With {.MessageAnswer = DialogResult.No}
            UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "CheckForSQLView"))
            Assert.Equal({"v_GS_PowerShell0 view does not exist yet. Would you like wait for the view to be created?"}, oWatcher.Messages)
        End Using

        Assert.False(GetPrivate(GetType(ReportsModule), "mbViewExists"))
        Assert.Contains("v_GS_PowerShell0 does not exist.", LogText())
    End Sub

    <Fact>
    Public Sub SetSynonymPermissions_PrinterAndOS_CheckTheirOwnViews()
        Prepare()
        gbEditMOF = True
        ' What Install leaves: the PowerShell view found.
        gsViewName = "v_GS_PowerShell0"
        ' Running the check first leaves the private state Install would leave after finding the
        ' PowerShell view.
        CallPrivate(GetType(ReportsModule), "CheckForSQLView")
        Using oWatcher As New FormWatcher() With {.MessageAnswer = DialogResult.No}
            UiThread.Run(Sub()
                             ' Printer and OS each check their own view rather than the PowerShell
                             ' one found above. Neither view is in the sample database, so each
                             ' asks once.
                             CallPrivate(GetType(ReportsModule), "SetSynonymPermissions", "Printer")
                             CallPrivate(GetType(ReportsModule), "SetSynonymPermissions", "OS")
                         End Sub)
            Assert.Equal({"v_GS_Ralrato_ES_Printers0 view does not exist yet. Would you like wait for the view to be created?",
                          "v_GS_Ralrato_ES_Operating_System0 view does not exist yet. Would you like wait for the view to be created?"}, oWatcher.Messages)
        End Using

        ' With both prompts answered No, no synonym work is done or logged.
        Assert.DoesNotContain("Synonym", LogText())
    End Sub

    <Fact>
    Public Sub SetSecurityonSynonyms_GrantsSelectOnEveryViewToTheRoles()
        Prepare()
        ' CM07 adds webreport_approle to the SELECT grants.
        gsSCCMVer = "CM07"
        CallPrivate(GetType(ReportsModule), "SetSecurityonSynonyms")

        Assert.Equal({"SELECT smsschm_users", "SELECT webreport_approle"}, moSql.Grants("v_GS_OPERATING_SYSTEM"))
    End Sub
End Class
