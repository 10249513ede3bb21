' Runs a setup wizard inside one form. Each page is a panel placed at (3, 12), sized 600 by 400,
' and shown while the others are hidden, in this order: license file (pnl0), options (pnl1),
' report servers (pnl2), an optional BI report picker (pnl7), report picker (pnl3), progress
' (pnl4) and finish (pnl5). Load runs CollectAllInfoRequired and goes straight to the options page
' when the embedded key parses; otherwise the user browses to a .lic file first. Each Next handler
' copies its page into shared globals such as gsSCCMVer, gsSRSConnect, gsSRSFolder, gLBIReports
' and gsReports before building the next page, and the last one calls Install. SetupProgress,
' IncrementProgress, CompleteProgress and LoadComplete are public, so the progress and finish
' pages can be driven from outside the form.
Imports System.IO
Imports Microsoft.Win32

Public Class frmMain
    Private mbMOFExists As Boolean = True
    ''' <summary>
    ''' Next value IncrementProgress gives the bar. It starts at 0 and only grows, so after n calls
    ''' the bar shows n - 1.
    ''' </summary>
    Dim miProgressValue As Integer

    ''' <summary>
    ''' Shows the splash panel while CollectAllInfoRequired fills the globals, then picks the first
    ''' page. With a company name and a key that ParseInfoFromLicenseKey accepts, it shows the
    ''' options page; with no company name, it shows the license file page. With a company name but
    ''' a rejected key, neither branch switches panels, so the splash stays shown.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Height = 400
        Me.Width = 620
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        pnlSplash.Left = 3
        pnlSplash.Top = 12
        pnlSplash.Height = 400
        pnlSplash.Width = 600
        pnlSplash.Visible = True

        pnl1.Visible = False
        pnl2.Visible = False
        pnl3.Visible = False
        pnl4.Visible = False
        pnl5.Visible = False
        pnl7.Visible = False

        CollectAllInfoRequired()

        If gsCompanyName <> "" Then
            If ParseInfoFromLicenseKey() = True Then
                AddLine("LK was embeded in the Setup", enumLogType.Information)
                LoadOptions()
                pnlSplash.Visible = False
                pnl0.Visible = False
                pnl2.Visible = False
                pnl3.Visible = False
                pnl4.Visible = False
                pnl5.Visible = False
                pnl7.Visible = False
                pnl1.Left = 3
                pnl1.Top = 12
                pnl1.Height = 400
                pnl1.Width = 600
                pnl1.Visible = True
            End If
        Else
            pnl0.Left = 3
            pnl0.Top = 12
            pnl0.Height = 400
            pnl0.Width = 600
            pnlSplash.Visible = False
            pnl0.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Only checks that the path text contains ".LIC" somewhere, in any case, so InStr returning
    ''' any position above 0 passes. The file content is judged by ReadLicenseFile, which gets the
    ''' path through gsLicenseFile, set just before the call.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click

        Dim iMsgResult As Integer
        Dim bReadFileResult As Boolean

        'verify lic file was selected
        If InStr(txtKey.Text.ToUpper, ".LIC") Then 'lic file found
            ' Answering No leaves the page unchanged, because the Select only handles Yes.
            iMsgResult = MsgBox("Are you sure you would like to import this file?", MsgBoxStyle.YesNo, "Ralrato Custom Setup")

            Select Case iMsgResult
                Case MsgBoxResult.Yes 'process request
                    gsLicenseFile = txtKey.Text
                    bReadFileResult = ReadLicenseFile()
                    If bReadFileResult Then
                        LoadOptions()
                        pnl0.Visible = False
                        pnl2.Visible = False
                        pnl3.Visible = False
                        pnl4.Visible = False
                        pnl5.Visible = False
                        pnl7.Visible = False
                        pnl1.Left = 3
                        pnl1.Top = 12
                        pnl1.Height = 400
                        pnl1.Width = 600
                        pnl1.Visible = True
                    Else
                        MsgBox("License Key in License file is invalid.", MsgBoxStyle.Information, "Ralrato Custom Setup")
                    End If
            End Select
        Else
            MsgBox("Invalid License File.", MsgBoxStyle.Information, "Ralrato Custom Setup")
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Puts the path in txtKey and enables Next only when the chosen file exists; cancelling keeps
    ''' the earlier path and button state.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Dim dialg As New OpenFileDialog
        Dim sFile As String

        dialg.Title = "Select the *.lic file the contains the License Key."
        dialg.FileName = "*.lic"
        dialg.Filter = "(*.lic)|*.lic"
        If dialg.ShowDialog = DialogResult.OK Then
            sFile = dialg.FileName
            If My.Computer.FileSystem.FileExists(sFile) Then
                txtKey.Text = sFile
                cmdNext.Enabled = True
            End If
        End If
    End Sub

    Private Sub LoadOptions()
        Dim reg As Microsoft.Win32.RegistryKey
        Dim sPath As String = ""

        Try 'Locate SMS installation directory
            ' The 32-bit registry view is tried first, and the 64-bit view only when the key is
            ' missing there. If the key is missing in both views, OpenSubKey returns Nothing, the
            ' GetValue call fails, the error is logged and sPath stays empty.
            reg = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            reg = reg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
            If Not (reg Is Nothing) Then
                sPath = reg.GetValue("Installation Directory")
            Else
                reg = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                reg = reg.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
                sPath = reg.GetValue("Installation Directory")
            End If
        Catch ex As Exception
            AddLine("Error: Finding Installation Directory: " & ex.Message, enumLogType.Error)
            'Continue
        End Try

        ' gsSCCMVer picks the layout. "CM07" clears chkNoRBAC. "CM12", "CM12R2" and "CM16" relabel
        ' the MOF option, hide Label3, tick reports and point gsSMSDefMof at configuration.mof
        ' under the install directory. Any other value leaves the controls as they were.
        Try
            'load option on screen
            Select Case gsSCCMVer
                Case "CM07"
                    chkNoRBAC.Checked = False
                Case "CM12", "CM12R2", "CM16"
                    Try
                        chkEditMof.Text = "Configure Hardware Inventory to Import MOF Settings"
                        Label3.Visible = False
                        ' gsSMSDefMof keeps its earlier value when no directory was found, so an
                        ' empty sPath never yields a path beginning with "\inboxes".
                        If sPath <> "" Then
                            gsSMSDefMof = sPath + "\inboxes\clifiles.src\hinv\configuration.mof"
                        End If
                    Catch ex As Exception
                        AddLine("Error In frmoptions: " & ex.Message, enumLogType.Error)
                        'continue processing
                    End Try

                    chkReports.Checked = True

                    ' chkNoRBAC is only ever enabled here, for "CM12R2" and "CM16"; no branch
                    ' disables it.
                    If gsSCCMVer = "CM12R2" Or gsSCCMVer = "CM16" Then
                        chkNoRBAC.Enabled = True
                    End If
            End Select

        Catch ex As Exception
            AddLine("Error in frmOptions_Load: " & ex.Message, enumLogType.Error)
            'continue processing
        End Try

    End Sub

    ''' <summary>
    ''' Copies the option boxes into globals before ReadNewXMLFileFormat runs. Without reports,
    ''' Install starts at once from this page, skipping the server, report and progress pages; with
    ''' reports, LoadSRS fills the server page before it is shown.
    ''' </summary>
    Private Sub cmdNext1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext1.Click

        gbEditMOF = chkEditMof.Checked
        AddLine("MOF chosen to be edited: " & chkEditMof.Checked.ToString, enumLogType.Information)
        gbCreateReports = chkReports.Checked
        AddLine("Reports chosen to be created: " & chkReports.Checked.ToString, enumLogType.Information)
        ' Ticking chkNoRBAC overwrites gsSCCMVer with "CM12", so every later version check,
        ' including the one in LoadSRS, sees "CM12".
        If chkNoRBAC.Checked = True Then
            gsSCCMVer = "CM12"
            AddLine("Non-RBAC reports have been chosen to be installed.", enumLogType.Information)
        End If
        gbCreatePackage = chkCreatePackage.Checked
        AddLine("Package chosen to be created: " & chkCreatePackage.Checked.ToString, enumLogType.Information)

        '**** Load file
        ReadNewXMLFileFormat()

        If gbCreateReports = False Then
            Install()
        Else
            LoadSRS()

            pnl1.Visible = False
            pnl0.Visible = False
            pnl3.Visible = False
            pnl4.Visible = False
            pnl5.Visible = False
            pnl7.Visible = False
            pnl2.Left = 3
            pnl2.Top = 12
            pnl2.Height = 400
            pnl2.Width = 600
            pnl2.Visible = True
        End If
    End Sub

    Private Sub cmdCancel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel1.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Returns to the license file page; pressing Next there runs ReadLicenseFile and LoadOptions
    ''' again.
    ''' </summary>
    Private Sub cmdBack1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack1.Click

        Me.Height = 400
        Me.Width = 620
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        pnl1.Visible = False
        pnl2.Visible = False
        pnl3.Visible = False
        pnl4.Visible = False
        pnl5.Visible = False
        pnl7.Visible = False
        pnl0.Left = 3
        pnl0.Top = 12
        pnl0.Height = 400
        pnl0.Width = 600
        pnl0.Visible = True
    End Sub

    ''' <summary>
    ''' Clearing chkEditMof also clears and locks chkReports, so reports can only be ticked while
    ''' the MOF option is ticked.
    ''' </summary>
    Private Sub chkEditMof_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEditMof.CheckedChanged
        If chkEditMof.Checked = False Then
            chkReports.Checked = False
            chkReports.Enabled = False
        Else
            chkReports.Enabled = True
        End If
    End Sub

    Private Sub cmdBrowse1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dialg As New OpenFileDialog
        Dim sFile As String
        dialg.Title = "Select the sms_def.mof file you wish to modify."

        If dialg.ShowDialog = DialogResult.OK Then
            sFile = dialg.FileName
            If My.Computer.FileSystem.FileExists(sFile) Then
            End If
        End If
        dialg.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the server list. For "CM07" it adds one https URL built from gsServer; otherwise it
    ''' adds gsReportServerURI entries from index 1 up, so the entry at index 0 is not listed. Every
    ''' entry starts checked.
    ''' </summary>
    Private Sub LoadSRS()
        Dim i As Integer

        lstSRSConnect.Items.Clear()

        If gsSCCMVer = "CM07" Then
            lstSRSConnect.Items.Add("https://" & gsServer & "/reportserver")
        Else
            For i = 1 To gsReportServerURI.Count - 1
                lstSRSConnect.Items.Add(gsReportServerURI(i))
            Next
        End If

        Try
            For i = 0 To lstSRSConnect.Items.Count - 1
                lstSRSConnect.SetItemChecked(i, True)
            Next
        Catch ex As Exception
            'continue
        End Try

        ' gbCreateFolder is read right after CheckFolderRequirements. When it is False, the folder
        ' box is hidden but keeps its default text, which cmdNext2 still reads into gsSRSFolder.
        CheckFolderRequirements()

        ' With gsSRSFolder "/Base" and gsFolderName "Custom", the box shows "/Base/Custom";
        ' RemoveFolder later splits that into "/Base" and "Custom".
        txtSRSFolder.Text = gsSRSFolder & "/" & gsFolderName  'default
        If gbCreateFolder = False Then
            txtSRSFolder.Visible = False
        End If

        txtPort.Text = gsPort

    End Sub

    Private Sub cmdNext2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext2.Click

        Dim i As Integer
        Dim bOneChecked As Boolean = False

        For i = 0 To lstSRSConnect.CheckedItems.Count - 1
            ReDim Preserve gsSRSConnect(i)
            gsSRSConnect(i) = lstSRSConnect.CheckedItems.Item(i) + "/ReportService2010.asmx"
            AddLine("SRS Connect: " & gsSRSConnect(i), enumLogType.Information)
            bOneChecked = True
        Next

        ' With nothing checked the loop did not run, so gsSRSConnect keeps its earlier contents
        ' and the page stays.
        If bOneChecked = False Then
            MsgBox("At least one reporting point must be selected to continue.")
            Exit Sub
        End If

        ' Reloaded from the text box before RemoveFolder splits it. Because of that, going Back
        ' and pressing Next again splits the full path, not an already-trimmed one. A name
        ' without "/" is a folder in the base folder.
        gsSRSFolder = If(txtSRSFolder.Text.Contains("/"), txtSRSFolder.Text, gsSRSFolder & "/" & txtSRSFolder.Text)
        gsPort = txtPort.Text

        'continue
        RemoveFolder()
        'Power BI Check
        If gLBIReports.Count > 0 Then
            ' When gLBIReports has entries, the BI page comes first and its Next builds the report
            ' page; with none, the report page is built here directly.
            AddLine("glBIReportCount: " & gLBIReports.Count.ToString, enumLogType.Information)
            LoadBI()
            pnl7.Left = 3
            pnl7.Top = 12
            pnl7.Height = 400
            pnl7.Width = 600
            pnl7.Visible = True
        Else
            LoadReports()

            pnl3.Left = 3
            pnl3.Top = 12
            pnl3.Height = 400
            pnl3.Width = 600
            pnl3.Visible = True

        End If

        pnl4.Visible = False
        pnl5.Visible = False
        pnl2.Visible = False
        pnl1.Visible = False
        pnl0.Visible = False

    End Sub

    ''' <summary>
    ''' Splits gsSRSFolder at its last "/": the part after it goes to gsParentFolder and the part
    ''' before stays in gsSRSFolder. For example, "/Base/Custom" gives "Custom" and "/Base", and
    ''' "/Custom" gives "Custom" and an empty string. cmdNext2 always supplies a value that contains
    ''' "/".
    ''' </summary>
    Private Sub RemoveFolder()
        Dim i As Integer
        'Remove the folder from the SRSFolder value
        i = gsSRSFolder.LastIndexOf("/")
        gsParentFolder = gsSRSFolder.Substring(i + 1)
        gsSRSFolder = gsSRSFolder.Substring(0, i)
    End Sub

    Private Sub cmdCancel2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel2.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Returns to the options page; going forward again reruns LoadSRS, which rebuilds the server
    ''' list with every item checked.
    ''' </summary>
    Private Sub cmdBack2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack2.Click

        pnl0.Visible = False
        pnl2.Visible = False
        pnl4.Visible = False
        pnl5.Visible = False
        pnl1.Left = 3
        pnl1.Top = 12
        pnl1.Height = 400
        pnl1.Width = 600
        pnl1.Visible = True
    End Sub
    Private Sub LoadBI()
        WriteBIReports()
        ' Cleared first, so a page loaded again checks its new tree too.
        chkSelectAllBI.Checked = False
        chkSelectAllBI.Checked = True
    End Sub

    ''' <summary>
    ''' Builds a two-level tree from gLBIReports, with one top node per distinct category and the
    ''' report names beneath it. arrCategory is filled from index 1, so index 0 stays empty. While
    ''' iCatCount is 0 the search loop does not run, so the first report always starts a new
    ''' category.
    ''' </summary>
    Private Sub WriteBIReports()

        Dim sReportCategory As String
        Dim bNewRecord As Boolean
        Dim iCatCount As Integer = 0, i As Integer, j As Integer
        Dim arrCategory() As String = Nothing

        lstSortBI.Items.Clear()
        tvBI.Nodes.Clear()

        Try
            For Each report As BIReports In gLBIReports 'load treeview
                sReportCategory = report.sCategory

                bNewRecord = True
                For i = 1 To iCatCount
                    If sReportCategory = arrCategory(i) Then
                        bNewRecord = False
                        Exit For
                    End If
                Next

                If bNewRecord = True Then
                    iCatCount += 1
                    ReDim Preserve arrCategory(iCatCount)
                    arrCategory(iCatCount) = sReportCategory
                    lstSortBI.Items.Add(sReportCategory)
                End If
            Next

            'Sort BI Reports
            For i = 0 To lstSortBI.Items.Count - 1
                ' Top nodes are added in lstSortBI's item order, so any ordering of the categories
                ' comes from that list box.
                sReportCategory = lstSortBI.Items.Item(i)
                tvBI.Nodes.Add(sReportCategory)
            Next

            'Add Reports to categories in alphabetical order
            For Each report As BIReports In gLBIReports
                ' This match trims both sides, but the distinct-category check above does not.
                ' Categories that differ only by surrounding spaces therefore each get a node, and
                ' each node receives the reports of both.
                For j = 0 To tvBI.Nodes.Count - 1
                    If tvBI.Nodes(j).Text.Trim = report.sCategory.Trim Then
                        tvBI.SelectedNode = tvBI.Nodes(j)
                        tvBI.SelectedNode.Nodes.Add(report.sName)
                    End If
                Next
            Next

        Catch ex As Exception
            AddLine("Error in WriteBIReports: " & ex.Message, enumLogType.Error)

            'continue processing
        End Try

    End Sub

    ''' <summary>
    ''' Returns to the server page; its Next rebuilds the BI tree and checks everything again.
    ''' </summary>
    Private Sub cmdBack7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack7.Click

        pnl5.Visible = False
        pnl0.Visible = False
        pnl1.Visible = False
        pnl3.Visible = False
        pnl4.Visible = False
        pnl7.Visible = False

        pnl2.Left = 3
        pnl2.Top = 12
        pnl2.Height = 400
        pnl2.Width = 600
        pnl2.Visible = True
    End Sub

    ''' <summary>
    ''' Marks a report as selected when a checked child node matches its name and category; only the
    ''' first match in gLBIReports is marked. This handler only ever sets bSelected to True and
    ''' never clears it.
    ''' </summary>
    Private Sub cmdNext7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext7.Click

        For Each Node As TreeNode In tvBI.Nodes
            If Node.Level = 0 Then
                Node.Expand()
                Dim sCategory As String = Node.Text
                Dim childNode As TreeNode = Node.FirstNode
                Dim i As Integer
                ' Children are walked with FirstNode and NextNode, for as many steps as there are
                ' direct children.
                For x As Integer = 0 To Node.GetNodeCount(False) - 1
                    If childNode.Checked Then
                        i = 0
                        ' i counts positions from 1, so i - 1 is the zero-based index of the
                        ' match. The item is stored back there so the change reaches the list even
                        ' when BIReports is a value type and the loop variable is a copy. Exit For
                        ' then ends the enumeration of the collection that was just written to.
                        For Each report As BIReports In gLBIReports
                            i += 1
                            If report.sName = childNode.Text And report.sCategory = sCategory Then
                                report.bSelected = True
                                gLBIReports(i - 1) = report
                                Exit For
                            End If
                        Next
                    End If
                    childNode = childNode.NextNode
                Next
            End If
        Next

        pnl5.Visible = False
        pnl7.Visible = False
        pnl4.Visible = False
        pnl2.Visible = False
        pnl1.Visible = False
        pnl0.Visible = False

        pnl3.Left = 3
        pnl3.Top = 12
        pnl3.Height = 400
        pnl3.Width = 600
        pnl3.Visible = True
        LoadReports()

    End Sub

    Private Sub cmdCancel7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel7.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Checked assignments made from code raise AfterCheck with Action Unknown, which
    ''' tvBI_AfterCheck ignores. The children are therefore set here one by one instead of through
    ''' CheckAllChildNodes, and category nodes are expanded only when checking.
    ''' </summary>
    Private Sub chkSelectAllBI_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectAllBI.CheckedChanged

        If chkSelectAllBI.Checked = True Then
            Dim node As TreeNode
            Dim childNode As TreeNode
            For Each node In tvBI.Nodes
                node.Checked = True
                If node.Level = 0 Then
                    node.Expand()
                    childNode = node.FirstNode
                    For x As Integer = 0 To node.GetNodeCount(False) - 1
                        childNode.Checked = True
                        childNode = childNode.NextNode
                    Next
                End If
                childNode = Nothing
            Next
        Else
            Dim node As TreeNode
            Dim childNode As TreeNode
            For Each node In tvBI.Nodes
                node.Checked = False
                If node.Level = 0 Then
                    childNode = node.FirstNode
                    For x As Integer = 0 To node.GetNodeCount(False) - 1
                        childNode.Checked = False
                        childNode = childNode.NextNode
                    Next
                End If
                childNode = Nothing
            Next
        End If
    End Sub

    Private Sub tvBI_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles tvBI.AfterCheck
        ' Ignoring Action Unknown stops recursion, because CheckAllChildNodes sets Checked from
        ' code and that raises AfterCheck again with this action. Only changes made by the user
        ' spread to children and the parent.
        If e.Action = TreeViewAction.Unknown Then Exit Sub
        CheckAllChildNodes(e.Node, e.Node.Checked)
    End Sub

    Private Sub LoadReports()
        WriteCategories()
        ' Setting False first makes the True assignment raise CheckedChanged even when the box was
        ' already ticked, so the rebuilt tree comes up fully checked.
        chkSelectAll.Checked = False
        chkSelectAll.Checked = True
    End Sub

    ''' <summary>
    ''' Builds tvReports from gsListofReports, which is indexed 1 to giReportCount, skipping hidden
    ''' reports. A report with category "N/A" becomes a childless top node named after itself. The
    ''' first report of any other category creates the category node, and a forward scan adds every
    ''' later visible report of that category, so those are skipped when the outer loop reaches
    ''' them. Example: A/x, B/y, A/z give node A with x and z, then node B with y.
    ''' </summary>
    Private Sub WriteCategories()

        Dim i As Integer, j As Integer
        Dim arrCategory() As String = Nothing
        Dim iCatCount As Integer
        Dim sReportCategory As String
        Dim bNewRecord As Boolean = True
        Dim oFirstChildNode As TreeNode = Nothing

        tvReports.Nodes.Clear()

        For i = 1 To giReportCount
            If gsListofReports(i).bHidden = False Then 'Is report hidden?
                If gsListofReports(i).sCategory <> "N/A" Then 'Is the report assigned a category?

                    sReportCategory = gsListofReports(i).sCategory
                    bNewRecord = True

                    For j = 1 To iCatCount
                        If sReportCategory = arrCategory(j) Then
                            bNewRecord = False
                            Exit For
                        End If
                    Next

                    If bNewRecord = True Then
                        iCatCount = iCatCount + 1
                        ReDim Preserve arrCategory(iCatCount)
                        arrCategory(iCatCount) = sReportCategory
                        oFirstChildNode = tvReports.Nodes.Add(sReportCategory)
                        Dim sReport As String = gsListofReports(i).sName
                        oFirstChildNode.Nodes.Add(sReport)

                        For j = i + 1 To giReportCount
                            ' The scan needs no "N/A" test: a category node is only started from a
                            ' report whose category is not "N/A", so sReportCategory never equals
                            ' "N/A".
                            If gsListofReports(j).bHidden = False And gsListofReports(j).sCategory = sReportCategory Then 'add all reports with the same category
                                sReport = gsListofReports(j).sName
                                oFirstChildNode.Nodes.Add(sReport)
                            End If
                        Next
                    End If
                Else
                    Dim sReport As String = gsListofReports(i).sName
                    oFirstChildNode = tvReports.Nodes.Add(sReport)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Goes back to the server page, not the BI page, even when the BI page came in between.
    ''' </summary>
    Private Sub cmdBack3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack3.Click

        Me.Height = 400
        Me.Width = 620
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        pnl1.Visible = False
        pnl0.Visible = False
        pnl3.Visible = False
        pnl4.Visible = False
        pnl5.Visible = False
        pnl2.Left = 3
        pnl2.Top = 12
        pnl2.Height = 400
        pnl2.Width = 600
        pnl2.Visible = True
    End Sub

    Private Sub cmdCancel3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel3.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Appends one "Category=*Report" entry to gsReports for each chosen report. A checked category
    ''' node contributes all of its children; an unchecked one contributes only its checked
    ''' children. For a childless top node the loop does not run, so its empty FirstNode is never
    ''' read.
    ''' </summary>
    Private Sub cmdNext3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext3.Click

        'Load the list of checked nodes
        Dim sReportCategory As String
        Dim sReport As String

        For Each Node As TreeNode In tvReports.Nodes
            If Node.Level = 0 Then
                Node.Expand()
                sReportCategory = Node.Text
                Dim childNode As TreeNode = Node.FirstNode
                For x As Integer = 0 To Node.GetNodeCount(False) - 1
                    If Node.Checked = True Then
                        sReport = sReportCategory & "=*" & childNode.Text
                        gsReports.Add(sReport)
                    Else
                        If childNode.Checked = True Then
                            sReport = sReportCategory & "=*" & childNode.Text
                            gsReports.Add(sReport)
                        End If
                    End If
                    childNode = childNode.NextNode
                Next
                ' Uncategorized reports are childless top-level nodes named by the report, added
                ' as "N/A=*Report" when checked.
                If Node.GetNodeCount(False) = 0 And Node.Checked Then
                    'Add Category to list
                    gsReports.Add("N/A=*" & sReportCategory)
                End If
            End If
        Next

        ' ShowProgress comes before Install so the progress page is visible while Install runs.
        ' Install is called directly, so this handler returns only when Install does.
        ShowProgress()
        Install()

    End Sub

    Private Sub tvReports_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvReports.AfterCheck
        If e.Action = TreeViewAction.Unknown Then Exit Sub
        CheckAllChildNodes(e.Node, e.Node.Checked)

    End Sub

    ''' <summary>
    ''' Pushes a node's state to its direct children, then sets the parent to checked only when
    ''' every sibling, the node included, is checked. Unchecking one report therefore clears its
    ''' category without touching the other reports, because the parent change is made from code and
    ''' its AfterCheck is ignored. Only one level is handled in each direction, which matches the
    ''' two-level trees built here.
    ''' </summary>
    Private Sub CheckAllChildNodes(ByVal oNode As TreeNode, ByVal nodeChecked As Boolean)
        Dim bFindUncheckedItem As Boolean = False

        For Each oTN As TreeNode In oNode.Nodes
            oTN.Checked = nodeChecked
        Next

        If Not nodeChecked AndAlso Not oNode.Parent Is Nothing Then
            oNode.Parent.Checked = False
        End If

        If Not oNode.Parent Is Nothing Then

            For Each oTN As TreeNode In oNode.Parent.Nodes
                If oTN.Checked = False Then bFindUncheckedItem = True
            Next

            If bFindUncheckedItem = False Then
                oNode.Parent.Checked = True
            Else
                oNode.Parent.Checked = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the parent of a clicked node that is unchecked. For a top-level node Parent is
    ''' Nothing, and the exception that follows is caught and ignored.
    ''' </summary>
    Private Sub tvReports_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvReports.NodeMouseClick

        Dim myNode As TreeNode

        Try
            Dim p As New Point(e.X, e.Y)
            myNode = tvReports.GetNodeAt(p)
            If Not myNode.Checked Then
                myNode.Parent.Checked = False
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as chkSelectAllBI_CheckedChanged, but for the report tree. Uncategorized
    ''' top nodes have no children, so the inner loop does not run for them.
    ''' </summary>
    Private Sub chkSelectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectAll.CheckedChanged

        If chkSelectAll.Checked = True Then
            Dim node As TreeNode
            Dim childNode As TreeNode
            For Each node In tvReports.Nodes
                node.Checked = True
                If node.Level = 0 Then
                    node.Expand()
                    childNode = node.FirstNode
                    For x As Integer = 0 To node.GetNodeCount(False) - 1
                        childNode.Checked = True
                        childNode = childNode.NextNode
                    Next
                End If
                childNode = Nothing
            Next
        Else
            Dim node As TreeNode
            Dim childNode As TreeNode
            For Each node In tvReports.Nodes
                node.Checked = False
                If node.Level = 0 Then
                    childNode = node.FirstNode
                    For x As Integer = 0 To node.GetNodeCount(False) - 1
                        childNode.Checked = False
                        childNode = childNode.NextNode
                    Next
                End If
                childNode = Nothing
            Next
        End If
    End Sub

    Private Sub ShowProgress()
        pnl5.Visible = False
        pnl3.Visible = False
        pnl2.Visible = False
        pnl1.Visible = False
        pnl0.Visible = False
        pnl4.Left = 3
        pnl4.Top = 12
        pnl4.Height = 400
        pnl4.Width = 600
        pnl4.Visible = True
    End Sub

    ''' <summary>
    ''' Sets the bar's Maximum. A Value above Maximum throws, and IncrementProgress swallows that
    ''' error, so the count needs to be set before the steps pass the old Maximum.
    ''' </summary>
    Public Sub SetupProgress(ByVal iCount As Integer)
        prgBar.Maximum = iCount
    End Sub

    ''' <summary>
    ''' Fills the bar by calling IncrementProgress Maximum minus Value times. Example: Maximum 10
    ''' after eight increments leaves Value 7 and miProgressValue 8, so three calls set Value to 8,
    ''' 9 and 10.
    ''' </summary>
    Public Sub CompleteProgress()
        Dim iProgress As Integer
        Try
            iProgress = prgBar.Maximum - prgBar.Value
            If iProgress > 0 Then
                For j As Integer = 1 To iProgress
                    IncrementProgress()
                Next
            End If
        Catch ex As Exception
            'Continue
        End Try
    End Sub

    Public Sub IncrementProgress()
        Try
            ' Value is set before the counter grows, so the first call shows 0. A Value above
            ' Maximum throws before the increment, so miProgressValue stays the same and the Catch
            ' ignores the error.
            prgBar.Value = miProgressValue
            miProgressValue = miProgressValue + 1
            lblDescription.Text = "Please wait. This may take a few minutes."
            ' Refresh repaints at once instead of waiting for the message loop, which does not run
            ' while a click handler such as cmdNext3's is still inside Install.
            Me.Refresh()
            lblDescription.Refresh()
        Catch ex As Exception
            'continue on
        End Try
    End Sub

    Private Sub cmdCancel4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel4.Click
        Application.Exit()
    End Sub


    ''' <summary>
    ''' Shows the finish page and tells the user where the log file at gsLogFileName is.
    ''' </summary>
    Public Sub LoadComplete()
        pnl4.Visible = False
        pnl3.Visible = False
        pnl2.Visible = False
        pnl1.Visible = False
        pnl0.Visible = False
        pnl5.Left = 3
        pnl5.Top = 12
        pnl5.Height = 400
        pnl5.Width = 600
        pnl5.Visible = True
        lblLog.Text = "Your Log file is located at: " & gsLogFileName
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpen.Click
        ' Process.Start with a file path opens that file in the program associated with its
        ' extension.
        Process.Start(gsLogFileName)
    End Sub

    Private Sub cmdFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFinish.Click
        ' SendTrackerData runs before the final log line is written and before Application.Exit
        ' closes the form.
        SendTrackerData()
        AddLine("Install completed successfully.", enumLogType.Information)
        Application.Exit()
    End Sub

    Public Sub WarningVisible()
        lblWarning.Visible = True

    End Sub
End Class
