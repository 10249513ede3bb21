Imports System.Xml

Partial Module ReportsModule

    ''' <summary>
    ''' Reads the report definitions from gsXMLFile (format in README.md) into gsListofReports,
    ''' goSQL and goPrompts, all from index 1, and the Power BI reports into gLBIReports. It is read
    ''' again after the options page, so each call starts from empty lists.
    ''' </summary>
    Public Sub ReadNewXMLFileFormat()
        Dim oDoc As New XmlDocument()

        ' Each counter always equals the upper bound of its array, since the array is resized to
        ' the counter right after it grows; resetting both together keeps that pairing.
        giReportCount = 0
        giTotalSQL = 0
        giTotalPrompts = 0
        ReDim gsListofReports(0)
        ReDim goSQL(0)
        ReDim goPrompts(0)
        gLBIReports.Clear()

        Try
            ' Load throws on a missing file or malformed XML; the Catch below logs it, and the
            ' lists stay empty.
            oDoc.Load(gsXMLFile)
            With oDoc.DocumentElement
                ' GetAttribute returns an empty string for an absent attribute, so a file without
                ' Version, Title or Checksum leaves these globals empty rather than Nothing.
                gsXMLVer = .GetAttribute("Version")
                gsTitle = .GetAttribute("Title")
                gsHashCode = .GetAttribute("Checksum")
                gbSMS = XMLFlag(oDoc.DocumentElement, "SMS", False)
                gbConfig = XMLFlag(oDoc.DocumentElement, "Config", False)
                gbMOFEditRequired = XMLFlag(oDoc.DocumentElement, "MOFEditRequired", False)
                ' A setup built for one customer carries its key; frmMain_Load then skips the
                ' licence page.
                If .GetAttribute("LicenseKey") <> "" Then
                    gsLicenseKey = .GetAttribute("LicenseKey")
                    gsCompanyName = .GetAttribute("CompanyName")
                End If
            End With

            ' SelectNodes with a bare name matches only direct children of the root, in document
            ' order, so report N is the Nth Report element.
            For Each oNode As XmlElement In oDoc.DocumentElement.SelectNodes("Report")
                Dim oReport As New Reports
                oReport.sName = oNode.GetAttribute("Name")
                oReport.sCategory = oNode.GetAttribute("Category")
                oReport.sRDL = oNode.GetAttribute("RDL")
                oReport.bSRS = XMLFlag(oNode, "SRS", True)
                oReport.bHidden = XMLFlag(oNode, "Hidden", False)
                ' Val reads the leading number and gives 0 for a missing or non-numeric Link; for
                ' example, "3x" gives 3.
                oReport.iLink = Val(oNode.GetAttribute("Link"))

                ' Each report owns a contiguous run of goSQL. With 3 SQL objects already read and
                ' two SQL children here, the entry point is 4, giTotalSQL ends at 5 and iNumSQL is
                ' 5 + 1 - 4 = 2. A report with no SQL gets iNumSQL 0.
                oReport.iSQLEntryPoint = giTotalSQL + 1
                For Each oSQLNode As XmlElement In oNode.SelectNodes("SQL")
                    giTotalSQL += 1
                    ReDim Preserve goSQL(giTotalSQL)
                    goSQL(giTotalSQL).sName = oSQLNode.GetAttribute("Name")
                    goSQL(giTotalSQL).sType = oSQLNode.GetAttribute("Type")
                    ' The null-conditional leaves sDeclare as Nothing instead of throwing when
                    ' there is no Declare child.
                    goSQL(giTotalSQL).sDeclare = oSQLNode.SelectSingleNode("Declare")?.InnerText
                    goSQL(giTotalSQL).sSQL = oSQLNode.SelectSingleNode("Body")?.InnerText
                Next
                oReport.iNumSQL = giTotalSQL + 1 - oReport.iSQLEntryPoint

                ' Prompts use the same run scheme as SQL, with iEntryPoint and iNumPrompts
                ' indexing into goPrompts.
                oReport.iEntryPoint = giTotalPrompts + 1
                For Each oPromptNode As XmlElement In oNode.SelectNodes("Prompt")
                    giTotalPrompts += 1
                    ReDim Preserve goPrompts(giTotalPrompts)
                    goPrompts(giTotalPrompts).sPromptName = oPromptNode.GetAttribute("Name")
                    goPrompts(giTotalPrompts).sPromptDeclare = oPromptNode.SelectSingleNode("Declare")?.InnerText
                    goPrompts(giTotalPrompts).sPromptSQL = oPromptNode.SelectSingleNode("Body")?.InnerText
                Next
                oReport.iNumPrompts = giTotalPrompts + 1 - oReport.iEntryPoint

                giReportCount += 1
                ReDim Preserve gsListofReports(giReportCount)
                gsListofReports(giReportCount) = oReport
            Next

            ' Power BI reports go into a list, so unlike the arrays above they are indexed from 0.
            For Each oNode As XmlElement In oDoc.DocumentElement.SelectNodes("PowerBIReport")
                Dim oBIReport As New BIReports
                oBIReport.sName = oNode.GetAttribute("Name")
                oBIReport.sCategory = oNode.GetAttribute("Category")
                oBIReport.sFolder = oNode.GetAttribute("Folder")
                oBIReport.iVersion = Val(oNode.GetAttribute("Version"))
                gLBIReports.Add(oBIReport)
            Next

            AddLine("XML file " & gsXMLFile & " (version " & gsXMLVer & "): " & giReportCount & " reports, " & giTotalSQL & " SQL objects, " & gLBIReports.Count & " Power BI reports.", enumLogType.Information)
        Catch ex As Exception
            ' The error is logged and not rethrown, so callers carry on with whatever reports, SQL
            ' and prompts were read before the failure.
            AddLine("Error in ReadNewXMLFileFormat: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A missing or empty attribute gives bDefault. Otherwise CBool accepts True or False in any
    ''' case and numeric text, "0" giving False and "1" True. Any other text throws
    ''' InvalidCastException into the caller's Catch.
    ''' </summary>
    Private Function XMLFlag(ByVal oElement As XmlElement, ByVal sName As String, ByVal bDefault As Boolean) As Boolean
        If oElement.GetAttribute(sName) = "" Then Return bDefault
        Return CBool(oElement.GetAttribute(sName))
    End Function

End Module
