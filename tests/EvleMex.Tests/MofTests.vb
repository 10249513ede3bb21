''' <summary>The MOF writers and edits of the install, on the site's hinv folder and the SMS Provider stand-in.</summary>
Public Class MofTests

    ''' <summary>
    ''' This is the site's hardware inventory folder that TestSite lays out, where Configuration.mof
    ''' and sms_def.mof are copied fresh for each test.
    ''' </summary>
    Private ReadOnly msHinv As String

    Public Sub New()
        ' A fresh site for each test keeps one test's MOF edits from carrying over into the next.
        TestSite.Prepare()
        msHinv = Path.Combine(TestSite.Root, "site", "inboxes", "clifiles.src", "hinv")
    End Sub

    <Fact>
    Public Sub WriteConfigMOFs_EditedNameTaken_LeavesConfigurationMofAsItWas()
        ' What a run that stopped before its last rename leaves behind.
        File.WriteAllText(Path.Combine(msHinv, "ConfigurationEdited.mof"), "// an earlier run's edit")
        gsSMSDefMof = Path.Combine(msHinv, "configuration.mof")
        ' The watcher answers and records the single message box that the write shows when
        ' ConfigurationEdited.mof is already there.
        Using oWatcher As New FormWatcher()
            ' WriteConfigMOFs is private and shows a message box, so it is called through
            ' reflection on a thread of its own.
            UiThread.Run(Sub() CallPrivate(GetType(ReportsModule), "WriteConfigMOFs"))
            Assert.Single(oWatcher.Messages)
        End Using

        ' Configuration.mof still matches the shipped copy exactly, so the write stopped before
        ' changing it.
        Assert.Equal(File.ReadAllText(Path.Combine(ContentDir, "Configuration.mof")), File.ReadAllText(Path.Combine(msHinv, "Configuration.mof")))
    End Sub

    <Fact>
    Public Sub Write2012WEIEdit_WritesIntoTheInstallFolderAndUploads()
        ' Write2012WEIEdit writes its file into gsDir, so gsDir is pointed at the laid-out install
        ' folder.
        gsDir = TestSite.InstallDir
        CallPrivate(GetType(ReportsModule), "Write2012WEIEdit")

        Assert.True(File.Exists(Path.Combine(TestSite.InstallDir, "WEI.mof")))
        ' The edit also reaches the site: the class text is stored as the MofBuffer of the single
        ' SMS_InventoryReport element in the site data.
        Assert.Contains("class ES_WEI: SMS_Class_Template", TestSite.SiteData().Root.Elements("SMS_InventoryReport").Single().@MofBuffer)
    End Sub

    <Fact>
    Public Sub EditShare_SecondRun_LeavesTheFileAsTheFirstDid()
        ' Each property line gets its own SMS_Report (FALSE) qualifier, so the block has FALSE
        ' both on the class header and on every property.
        Dim sPad As String = "    [SMS_Report (FALSE)     ]" & vbCrLf & "        "
        Dim sMof As String = String.Join(vbCrLf, "//----------------------------------------------------", "// Shares",
                                         "//----------------------------------------------------", "",
                                         "[ SMS_Report     (FALSE),", "  SMS_Group_Name (""Shares""),", "  SMS_Class_ID   (""MICROSOFT|SHARE|1.0"") ]", "",
                                         "class Win32_Share : SMS_Class_Template", "{",
                                         "    [SMS_Report (FALSE), SMS_Units(""Flags"")]", "        uint32     AccessMask;",
                                         sPad & "boolean    AllowMaximum;", sPad & "string     Caption;", sPad & "string     Description;",
                                         sPad & "datetime   InstallDate;", sPad & "uint32     MaximumAllowed;", sPad & "string     Name;",
                                         sPad & "string     Path;", sPad & "string     Status;",
                                         "    [SMS_Report (FALSE), SMS_Units(""Flags"")]", "        uint32     Type;", "};", "")
        Dim sFile As String = Path.Combine(msHinv, "sms_defBackup.mof")
        File.WriteAllText(sFile, sMof)
        ' EditShare takes its target file from the private msPathToEdit field, not from a
        ' parameter.
        SetPrivate(GetType(ReportsModule), "msPathToEdit", sFile)

        ' EditShare runs twice. The second run must find nothing left to switch and leave the text
        ' as the first run wrote it.
        CallPrivate(GetType(ReportsModule), "EditShare")
        Dim sFirst As String = File.ReadAllText(sFile)
        CallPrivate(GetType(ReportsModule), "EditShare")

        ' The rewritten file uses Environment.NewLine, so the expected text is built with it
        ' rather than with vbCrLf.
        Dim sBreak As String = Environment.NewLine
        ' The class header's qualifier becomes TRUE, and the next line checks that no FALSE is
        ' left anywhere in the block.
        Assert.Contains("Shares" & sBreak & "//----------------------------------------------------" & sBreak & sBreak & "[ SMS_Report     (TRUE),", sFirst)
        Assert.DoesNotContain("(FALSE)", sFirst)
        ' Mono writes its own line breaks, so each rewrite adds one at the end; the text is the same.
        Assert.Equal(sFirst.TrimEnd(), File.ReadAllText(sFile).TrimEnd())
    End Sub
End Class
