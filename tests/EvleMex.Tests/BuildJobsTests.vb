''' <summary>The parts the build issue filled in: the XML reader, the client config, the log.</summary>
Public Class BuildJobsTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty log and starts
    ''' with gsXMLFile on the sample file beside the test assembly. A test that needs another file
    ''' sets gsXMLFile again afterwards.
    ''' </summary>
    Public Sub New()
        UseScratchLog()
        gsXMLFile = Path.Combine(ContentDir, "EvleMex.xml")
    End Sub

    <Fact>
    Public Sub ReadNewXMLFileFormat_FillsReportsSqlPromptsAndPowerBI()
        ' The reader fills module-level globals rather than returning a result. The counts below
        ' come from the sample file: four reports, five SQL objects shared among them, one prompt.
        ReadNewXMLFileFormat()

        Assert.Equal(4, giReportCount)
        Assert.Equal(5, giTotalSQL)
        Assert.Equal(1, giTotalPrompts)
        ' Reports are read from index 1. The array holds one slot more than giReportCount, as the
        ' length check in the next test shows (4 reports, Length 5).
        Assert.Equal("Computers by OS", gsListofReports(1).sName)
        Assert.Equal("ComputersByOS", gsListofReports(1).sRDL)
        ' The linked pair shares Link 1; the second one is hidden.
        Assert.Equal(1, gsListofReports(1).iLink)
        ' Reports with the same nonzero iLink form a linked pair. The second report of this pair
        ' carries bHidden.
        Assert.Equal(1, gsListofReports(2).iLink)
        Assert.True(gsListofReports(2).bHidden)
        Assert.Equal("N/A", gsListofReports(4).sCategory)
        ' Each report points into goSQL and goPrompts.
        With gsListofReports(3)
            Assert.Equal(2, .iNumSQL)
            Assert.Equal("ES_FreePercent", goSQL(.iSQLEntryPoint).sName)
            Assert.Equal("FN", goSQL(.iSQLEntryPoint).sType)
            Assert.Equal("P", goSQL(.iSQLEntryPoint + 1).sType)
        End With
        Assert.Equal("TF", goSQL(gsListofReports(4).iSQLEntryPoint).sType)
        Assert.Equal(1, gsListofReports(1).iNumPrompts)
        ' iEntryPoint does for goPrompts what iSQLEntryPoint does for goSQL. A report with
        ' iNumPrompts = 0 has no prompt entries.
        Assert.Equal("ES_PromptOS", goPrompts(gsListofReports(1).iEntryPoint).sPromptName)
        Assert.Equal(0, gsListofReports(2).iNumPrompts)
        ' gLBIReports is indexed from 0, unlike gsListofReports.
        Assert.Single(gLBIReports)
        Assert.Equal("Hardware Overview", gLBIReports(0).sName)
        Assert.True(gbSMS)
        Assert.True(gbConfig)
        Assert.Equal("1.0", gsXMLVer)
    End Sub

    <Fact>
    Public Sub ReadNewXMLFileFormat_ReadAgain_DoesNotDouble()
        ' A second read must replace the first read's results rather than add to them. Every count
        ' and list therefore matches a single read, and the array stays at 4 reports plus its
        ' extra slot.
        ReadNewXMLFileFormat()
        ReadNewXMLFileFormat()

        Assert.Equal(4, giReportCount)
        Assert.Equal(5, giTotalSQL)
        Assert.Equal(1, giTotalPrompts)
        Assert.Single(gLBIReports)
        Assert.Equal(4, gsListofReports.Length - 1)
    End Sub

    <Fact>
    Public Sub ReadNewXMLFileFormat_MissingFile_LogsErrorAndLeavesEmptyLists()
        ' This points at a fresh, empty scratch folder, so the file certainly does not exist.
        gsXMLFile = Path.Combine(NewScratchDir(), "none.xml")
        ReadNewXMLFileFormat()

        ' The reader catches the failure itself and logs it under its own name instead of
        ' throwing. Nothing is counted and no Power BI report is listed.
        Assert.Equal(0, giReportCount)
        Assert.Empty(gLBIReports)
        Assert.Contains("Error in ReadNewXMLFileFormat", LogText())
    End Sub

    <Fact>
    Public Sub EditConfigFile_WritesKeyAndCompanyIntoClientConfig()
        ' The test edits a copy in a scratch folder, so the shipped config in ContentDir stays
        ' unchanged for other tests.
        Dim sConfig As String = Path.Combine(NewScratchDir(), "EWR5-Computer.exe.Config")
        File.Copy(Path.Combine(ContentDir, "bin", "EWR5-Computer.exe.Config"), sConfig)
        gsLicenseKey = "KEY-0123456789"
        gsCompanyName = "Contoso"

        EditConfigFile(sConfig)

        Dim oDoc = XDocument.Load(sConfig)
        ' ToDictionary throws on a repeated key, so this line also checks that EditConfigFile did
        ' not add a second LicenseKey or CompanyName entry.
        Dim oSettings = oDoc.Root.Element("appSettings").Elements("add").ToDictionary(Function(e) e.Attribute("key").Value, Function(e) e.Attribute("value").Value)
        Assert.Equal("KEY-0123456789", oSettings("LicenseKey"))
        Assert.Equal("Contoso", oSettings("CompanyName"))
    End Sub

    <Fact>
    Public Sub AddLine_WritesConfigurationManagerLogEntries()
        ' The second argument becomes the entry's type attribute, as the checks below show for 1
        ' and 3.
        AddLine("first entry", 1)
        AddLine("an error", 3)

        Dim lines() As String = File.ReadAllLines(gsLogFileName)
        Assert.Equal(2, lines.Length)
        ' Each call appends one line of the form <![LOG[text]LOG]!><time=... date=...
        ' component=... context="" type=... thread="0" file=...>. Milliseconds and the text after
        ' them are matched as fixed text, and the date as unpadded month-day-year.
        Assert.Matches("^<!\[LOG\[first entry\]LOG\]!><time=""\d\d:\d\d:\d\d\.000\+240"" date=""\d{1,2}-\d{1,2}-\d{4}"" component=""[^""]*"" context="""" type=""1"" thread=""0"" file=""[^""]*"">$", lines(0))
        Assert.Contains("type=""3""", lines(1))
    End Sub

    <Fact>
    Public Sub AddLine_PastTwoMegabytes_RollsTheLogOverToLo_()
        ' The log is made 2,000,000 characters long. Beside it sits an older rolled-over file,
        ' whose name is the log name with its last character replaced by an underscore
        ' (EvleMex.log becomes EvleMex.lo_).
        File.WriteAllText(gsLogFileName, New String("x"c, 2000000))
        File.WriteAllText(gsLogFileName.Remove(gsLogFileName.Length - 1) & "_", "older copy")

        ' The first entry is appended to the oversized log before it rolls over, so the entry ends
        ' up in the underscore copy. The second entry starts a new log.
        AddLine("over the limit", 1)
        AddLine("fresh log", 1)

        Dim sOld As String = File.ReadAllText(gsLogFileName.Remove(gsLogFileName.Length - 1) & "_")
        ' The old "older copy" text is gone, so rolling over replaces the underscore file instead
        ' of appending to it.
        Assert.StartsWith(New String("x"c, 100), sOld)
        Assert.Contains("over the limit", sOld)
        Assert.DoesNotContain("over the limit", LogText())
        Assert.Contains("fresh log", LogText())
    End Sub

    <Fact>
    Public Sub Checksum_InvertsLowByteOfTitleAndHashCodeSum()
        ' Checksum adds the character codes of gsTitle and then of gsHashCode, keeps the low byte
        ' of the sum and inverts it with Xor 255.
        gsTitle = "AB"
        gsHashCode = "C"
        ' 65 + 66 + 67 = 198; 198 Xor 255 = 57.
        Assert.Equal(57, CInt(Checksum()))
        gsTitle = ""
        ' The edge case here is an empty title together with a sum that overflows one byte.
        gsHashCode = Chr(255) & Chr(1)
        ' 256 keeps low byte 0, inverted to 255.
        Assert.Equal(255, CInt(Checksum()))
    End Sub

    <Fact>
    Public Sub LogDate_IsMonthDayYearWithoutPadding()
        ' The input is year-month-day text. The output reorders it to month-day-year and drops the
        ' zero padding of month and day.
        Assert.Equal("1-5-2026", LogDate("2026-01-05"))
        Assert.Equal("12-31-1999", LogDate("1999-12-31"))
    End Sub
End Class
