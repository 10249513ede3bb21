Option Strict Off
Option Explicit On
Imports System.Management
Imports System.IO
Imports System.Xml.XPath
Partial Module ReportsModule

    ''' <summary>
    ''' Grants smsschm_users SELECT on the v_GS_ and v_HS_ views for the component named by sName.
    ''' An sName that matches no Case only runs the two client actions and the waits. Any exception
    ''' ends the run at that point. Grants already made stay in place, and the message is logged at
    ''' level 3.
    ''' </summary>
    Private Sub SetSynonymPermissions(ByVal sName As String)
        ' The Try covers the client actions, both waits and every grant, so the caller gets no
        ' exception and cannot learn from the call whether any grant was made. Only the log lines
        ' written below show how far a run got.
        Try

            ' The machine-policy request is issued before the inventory cycle, and both come ahead
            ' of any view check. So every CheckForSQLView call below happens after these two
            ' actions and after the 5-second wait.
            RunSCCMAction("Request & Evaluate Machine Policy")

            RunSCCMAction("Hardware Inventory Collection Cycle")
            ' Blocks the calling thread for 5 seconds before the views are checked. If this runs
            ' on the Windows Forms UI thread, the window stops responding for that time.
            System.Threading.Thread.Sleep(5000)

            ' Each Case follows the same steps: set gsViewName, call CheckForSQLView, then read
            ' mbViewExists. The grant pair and its information line run only when that flag is
            ' True at that moment. There is no Case Else.
            Select Case sName
                ' "Pelvatra" covers every component in one pass, and each component is guarded by
                ' its own view check. The two grants at the end run with no check.
                Case "Pelvatra"
                    ' gsViewName is set before every check because CheckForSQLView takes no
                    ' argument.
                    gsViewName = "v_GS_Ralrato_Proxy0"
                    ' The name checked here, v_GS_Ralrato_Proxy0, differs from the names granted,
                    ' v_GS_Proxy0 and v_HS_Proxy0. The check decides whether the grants are
                    ' attempted but does not look up the granted objects themselves.
                    CheckForSQLView()
                    ' mbViewExists is module-level state read right after the check. When it is
                    ' False, the grants and the log line are skipped and the next component is
                    ' tried, so one missing view does not stop the rest of "Pelvatra".
                    If mbViewExists = True Then
                        ' Each component gets two grants, one on v_GS_ and one on v_HS_. Granting
                        ' a permission that already exists succeeds again, so repeating a run is
                        ' harmless.
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_Proxy0] TO [smsschm_users]", "Security on Proxy Synonym")
                        ' The v_HS_ grant runs only after the v_GS_ grant returns. If an exception
                        ' escapes the first ExecuteSQLStmt, the second is never attempted and
                        ' control goes straight to the Catch.
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_Proxy0] TO [smsschm_users]", "Security on Proxy Synonym")
                        ' The information line comes after both grants, so it is written only when
                        ' neither call let an exception escape.
                        AddLine("Security set on Proxy", enumLogType.Information)
                    End If


                    ' SQL 2005 step. The same three statements appear under "SQL" and "SQL2005",
                    ' so a change to this view name or grant has to be made in all three places to
                    ' keep the cases alike.
                    gsViewName = "v_GS_Ralrato_ES_SQL050"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        AddLine("Security set on SQL 05", enumLogType.Information)
                    End If

                    ' SQL 2008 step, repeated word for word under "SQL" and "SQL2008".
                    gsViewName = "v_GS_Ralrato_ES_SQL080"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        AddLine("Security set on SQL 08", enumLogType.Information)
                    End If

                    ' The checked name has no ES_ after Ralrato_, while the granted objects are
                    ' v_GS_ES_SQL_20120 and v_HS_ES_SQL_20120. The same pairing is used under
                    ' "SQL" and "SQL2012". "Pelvatra" has no 2014 step; that one exists only under
                    ' "SQL".
                    gsViewName = "v_GS_Ralrato_SQL_20120"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        AddLine("Security set on SQL 12", enumLogType.Information)
                    End If

                    ' Same statements as the "LocalAdmin" case. The granted views carry the
                    ' ES_LocalAdmins group name written by WriteLocalAdminMOFEdit.
                    gsViewName = "v_GS_Ralrato_ES_LocalAdmins0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_LocalAdmins0] TO [smsschm_users]", "Security on Local Admin Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_LocalAdmins0] TO [smsschm_users]", "Security on Local Admin Synonym")
                        AddLine("Security set on Local Admin", enumLogType.Information)
                    End If

                    ' Same statements as the "SharePerms" case. The granted views carry the
                    ' ES_SharePerms group name written by WriteSharePermMOFEdit.
                    gsViewName = "v_GS_Ralrato_ES_SharePerms0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SharePerms0] TO [smsschm_users]", "Security on SharePerms Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SharePerms0] TO [smsschm_users]", "Security on SharePerms Synonym")
                        AddLine("Security set on SharePerms", enumLogType.Information)
                    End If


                    ' The granted IIS names have no ES_ prefix, unlike most components here. The
                    ' "IIS7" case repeats this step.
                    gsViewName = "v_GS_Ralrato_IIS_70"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_IIS_70] TO [smsschm_users]", "Security on IIS_70 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_IIS_70] TO [smsschm_users]", "Security on IIS_70 Synonym")
                        AddLine("Security set on IIS_70", enumLogType.Information)
                    End If

                    ' The "IIS6" case repeats this step unchanged.
                    gsViewName = "v_GS_Ralrato_IIS_60"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_IIS_60] TO [smsschm_users]", "Security on IIS_60 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_IIS_60] TO [smsschm_users]", "Security on IIS_60 Synonym")
                        AddLine("Security set on IIS_60", enumLogType.Information)
                    End If

                    ' ES_Database0 is granted only under "Pelvatra"; no single-component Case
                    ' covers it.
                    gsViewName = "v_GS_Ralrato_ES_Database0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Database0] TO [smsschm_users]", "Security on ES_Database Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Database0] TO [smsschm_users]", "Security on ES_Database Synonym")
                        AddLine("Security set on ES_Database", enumLogType.Information)
                    End If

                    ' The "SQL2K" case repeats this step.
                    gsViewName = "v_GS_Ralrato_ES_SQL2K0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL2K0] TO [smsschm_users]", "Security on ES_SQL2K Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL2K0] TO [smsschm_users]", "Security on ES_SQL2K Synonym")
                        AddLine("Security set on ES_SQL2K", enumLogType.Information)
                    End If

                    ' The "Shares" case repeats this step. The granted views carry the ES_Shares
                    ' group name that WriteShareMOFEdit writes.
                    gsViewName = "v_GS_Ralrato_ES_Shares0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Shares0] TO [smsschm_users]", "Security on ES_Shares Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Shares0] TO [smsschm_users]", "Security on ES_Shares Synonym")
                        AddLine("Security set on ES_Shares", enumLogType.Information)
                    End If

                    ' This check name has no Ralrato_ prefix, and the grants spell the object as
                    ' MicrosoftBDDINFO. This component is handled only under "Pelvatra".
                    gsViewName = "v_GS_MicrosoftBDDInfo"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_MicrosoftBDDINFO] TO [smsschm_users]", "Security on Microsoft_BDDINFO Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_MicrosoftBDDINFO] TO [smsschm_users]", "Security on Microsoft_BDDINFO Synonym")
                        AddLine("Security set on Microsoft_BDDINFO0", enumLogType.Information)
                    End If

                    ' Here the checked name is one of the granted names, v_GS_PackageInv0, rather
                    ' than a separate Ralrato_ name. The step exists only under "Pelvatra".
                    gsViewName = "v_GS_PackageInv0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_PackageInv0] TO [smsschm_users]", "Security on PackageInv Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_PackageInv0] TO [smsschm_users]", "Security on PackageInv Synonym")
                        AddLine("Security set on PackageInv", enumLogType.Information)
                    End If


                    ' The 64 variant follows the same pattern as PackageInv0: it checks the v_GS_
                    ' name it then grants, and it appears only under "Pelvatra".
                    gsViewName = "v_GS_PackageInv640"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_PackageInv640] TO [smsschm_users]", "Security on PackageInv64 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_PackageInv640] TO [smsschm_users]", "Security on PackageInv64 Synonym")
                        AddLine("Security set on PackageInv64", enumLogType.Information)
                    End If

                    ' These two grants are not preceded by CheckForSQLView.
                    ExecuteSQLStmt("GRANT SELECT ON [dbo].[vSMS_UpdatesAssignment] TO [smsschm_users]", "Security on vSMS_UpdatesAssignment view")
                    ' This line is logged after the first unchecked grant and before the second.
                    ' If the second grant fails, the log holds this success line followed by the
                    ' error line.
                    AddLine("Security set on vSMS_UpdatesAssignment", enumLogType.Information)
                    ' An exception here goes to the Catch. The vSMS_UpdatesAssignment grant and
                    ' every component grant made earlier in this Case stay in place.
                    ExecuteSQLStmt("GRANT SELECT ON [dbo].[CI_AssignmentTargetedCIs] TO [smsschm_users]", "Security on CI_AssignmentTargetedCIs Table")
                    AddLine("Security set on CI_AssignmentTargetedCIs", enumLogType.Information)
                ' ES_Services0 has no step under "Pelvatra", so it is granted only when sName is
                ' "Services".
                Case "Services"
                    gsViewName = "v_GS_Ralrato_ES_Services0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Services0] TO [smsschm_users]", "Security on Services Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Services0] TO [smsschm_users]", "Security on Services Synonym")
                        AddLine("Security set on Services", enumLogType.Information)
                    End If

                ' "SQL" covers the 2005, 2008, 2012 and 2014 components together. The
                ' single-version cases below each repeat one of these steps.
                Case "SQL"
                    ' This is the first of four independent steps in "SQL". A missing 2005 view
                    ' does not prevent the 2008, 2012 and 2014 grants.
                    gsViewName = "v_GS_Ralrato_ES_SQL050"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        AddLine("Security set on SQL 05", enumLogType.Information)
                    End If

                    gsViewName = "v_GS_Ralrato_ES_SQL080"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        AddLine("Security set on SQL 08", enumLogType.Information)
                    End If

                    gsViewName = "v_GS_Ralrato_SQL_20120"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        AddLine("Security set on SQL 12", enumLogType.Information)
                    End If

                    ' The 2014 step exists only here. There is no "SQL2014" Case, and "Pelvatra"
                    ' does not include it.
                    gsViewName = "v_GS_Ralrato_SQL_20140"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL_20140] TO [smsschm_users]", "Security on SQL14 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL_20140] TO [smsschm_users]", "Security on SQL14 Synonym")
                        AddLine("Security set on SQL 14", enumLogType.Information)
                    End If

                ' Single-version case with the same statements as the 2005 step under "SQL" and
                ' "Pelvatra".
                Case "SQL2005"
                    gsViewName = "v_GS_Ralrato_ES_SQL050"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL050] TO [smsschm_users]", "Security on SQL05 Synonym")
                        AddLine("Security set on SQL 05", enumLogType.Information)
                    End If

                ' Single-version case with the same statements as the 2008 step under "SQL" and
                ' "Pelvatra".
                Case "SQL2008"
                    gsViewName = "v_GS_Ralrato_ES_SQL080"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL080] TO [smsschm_users]", "Security on SQL08 Synonym")
                        AddLine("Security set on SQL 08", enumLogType.Information)
                    End If


                ' Single-version case with the same statements as the 2012 step under "SQL" and
                ' "Pelvatra".
                Case "SQL2012"
                    gsViewName = "v_GS_Ralrato_SQL_20120"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL_20120] TO [smsschm_users]", "Security on SQL12 Synonym")
                        AddLine("Security set on SQL 12", enumLogType.Information)
                    End If


                ' The check uses v_GS_Ralrato_LocalGroupMembers0. The grants name
                ' v_GS_ES_LocalGroupMemebers0 and v_HS_ES_LocalGroupMemebers0 exactly as spelled
                ' there. This component has no step under "Pelvatra".
                Case "Baseline"
                    gsViewName = "v_GS_Ralrato_LocalGroupMembers0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_LocalGroupMemebers0] TO [smsschm_users]", "Security on Local Group Members Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_LocalGroupMemebers0] TO [smsschm_users]", "Security on Local Group Members Synonym")
                        AddLine("Security set on Local Group Members", enumLogType.Information)

                    End If

                ' Same statements as the LocalAdmins0 step under "Pelvatra".
                Case "LocalAdmin"

                    gsViewName = "v_GS_Ralrato_ES_LocalAdmins0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_LocalAdmins0] TO [smsschm_users]", "Security on Local Admin Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_LocalAdmins0] TO [smsschm_users]", "Security on Local Admin Synonym")
                        AddLine("Security set on Local Admin", enumLogType.Information)
                    End If


                ' Same statements as the SharePerms0 step under "Pelvatra".
                Case "SharePerms"
                    gsViewName = "v_GS_Ralrato_ES_SharePerms0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SharePerms0] TO [smsschm_users]", "Security on SharePerms Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SharePerms0] TO [smsschm_users]", "Security on SharePerms Synonym")
                        AddLine("Security set on SharePerms", enumLogType.Information)
                    End If


                ' Same statements as the IIS_70 step under "Pelvatra".
                Case "IIS7"
                    gsViewName = "v_GS_Ralrato_IIS_70"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_IIS_70] TO [smsschm_users]", "Security on IIS_70 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_IIS_70] TO [smsschm_users]", "Security on IIS_70 Synonym")
                        AddLine("Security set on IIS_70", enumLogType.Information)
                    End If

                ' Same statements as the IIS_60 step under "Pelvatra".
                Case "IIS6"
                    gsViewName = "v_GS_Ralrato_IIS_60"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_IIS_60] TO [smsschm_users]", "Security on IIS_60 Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_IIS_60] TO [smsschm_users]", "Security on IIS_60 Synonym")
                        AddLine("Security set on IIS_60", enumLogType.Information)
                    End If


                ' ES_SQLdbs0 is handled only by this Case.
                Case "SQLdbs"
                    gsViewName = "v_GS_Ralrato_ES_SQLdbs0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQLdbs0] TO [smsschm_users]", "Security on ES_SQLdbs Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQLdbs0] TO [smsschm_users]", "Security on ES_SQLdbs Synonym")
                        AddLine("Security set on ES_SQLdbs", enumLogType.Information)
                    End If

                ' Same statements as the ES_SQL2K0 step under "Pelvatra".
                Case "SQL2K"
                    gsViewName = "v_GS_Ralrato_ES_SQL2K0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_SQL2K0] TO [smsschm_users]", "Security on ES_SQL2K Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_SQL2K0] TO [smsschm_users]", "Security on ES_SQL2K Synonym")
                        AddLine("Security set on ES_SQL2K", enumLogType.Information)
                    End If


                ' Same statements as the ES_Shares0 step under "Pelvatra".
                Case "Shares"
                    gsViewName = "v_GS_Ralrato_ES_Shares0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Shares0] TO [smsschm_users]", "Security on ES_Shares Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Shares0] TO [smsschm_users]", "Security on ES_Shares Synonym")
                        AddLine("Security set on ES_Shares", enumLogType.Information)
                    End If


                ' Printers0 is handled only here. No information line follows these grants, so a
                ' successful run leaves nothing in the log for this component.
                Case "Printer"
                    gsViewName = "v_GS_Ralrato_ES_Printers0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Printers0] TO [smsschm_users]", "Security on Printers Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Printers0] TO [smsschm_users]", "Security on Printers Synonym")


                    End If


                ' As with "Printer", no information line follows the grants, so success shows in
                ' the log only as the absence of an error line.
                Case "OS"
                    gsViewName = "v_GS_Ralrato_ES_Operating_System0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Operating_System0] TO [smsschm_users]", "Security on Operating System Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Operating_System0] TO [smsschm_users]", "Security on Operating System Synonym")
                    End If


                ' Computer_System0 is handled only by this Case.
                Case "CS"

                    gsViewName = "v_GS_Ralrato_ES_Computer_System0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Computer_System0] TO [smsschm_users]", "Security on Computer System Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Computer_System0] TO [smsschm_users]", "Security on Computer System Synonym")
                        AddLine("Security set on Computer System", enumLogType.Information)
                    End If
                ' Unlike the other cases, the checked name has no Ralrato_ prefix and is the same
                ' as the granted v_GS_ view. The message text passed to ExecuteSQLStmt is the same
                ' as in "CS", so that label alone does not tell the two apart.
                Case "WEI"
                    gsViewName = "v_GS_ES_Windows_Experience0"
                    CheckForSQLView()
                    If mbViewExists = True Then
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_GS_ES_Windows_Experience0] TO [smsschm_users]", "Security on Computer System Synonym")
                        ExecuteSQLStmt("GRANT SELECT ON [dbo].[v_HS_ES_Windows_Experience0] TO [smsschm_users]", "Security on Computer System Synonym")
                        AddLine("Security set on WEI", enumLogType.Information)
                    End If

            End Select

            ' The one-second pause runs after every Case, including an sName with no match. It is
            ' skipped whenever an exception has jumped to the Catch.
            System.Threading.Thread.Sleep(1000)


        Catch ex As Exception
            ' Only ex.Message is logged, so the log does not show which grant or action failed
            ' unless the message text itself says so.
            AddLine("Error in SetSynonymPermissions: " & ex.Message, enumLogType.Error)

        End Try

    End Sub
    ''' <summary>
    ''' Writes the ES_Shares class definition to Shares.mof under gsDir and uploads it. Any
    ''' exception from writing or uploading is caught here and logged at level 3, so the caller
    ''' never sees it.
    ''' </summary>
    Private Sub WriteShareMOFEdit()

        ' If the StreamWriter cannot be created, for example because gsDir does not exist, no file
        ' is written and UploadMOFFile is not called. The error line is then the only trace.
        Try

            ' The file name is fixed, so every call targets the same Shares.mof in gsDir.
            Dim MOFFile As String = gsDir & "\Shares.mof"

            ' A StreamWriter given only a path replaces any existing file and writes UTF-8.
            Dim objOWriter As New StreamWriter(MOFFile)


            ' The group name sets the view names granted in SetSynonymPermissions: ES_Shares
            ' corresponds to v_GS_ES_Shares0 and v_HS_ES_Shares0. Renaming one means renaming the
            ' other.
            objOWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_Shares""), SMS_Class_ID(""Ralrato|ES_Shares|1.0""),")
            ' VB does not treat a backslash as an escape, so all eight backslashes before the dot
            ' reach the file as written. Only each doubled quote collapses to one quote.
            objOWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
            ' The blank line separates the qualifier block from the class statement; it has no
            ' meaning in MOF.
            objOWriter.WriteLine("")
            ' The qualifier block written just above must come directly before this class
            ' statement for its qualifiers to apply to ES_Shares.
            objOWriter.WriteLine("class ES_Shares : SMS_Class_Template")
            objOWriter.WriteLine("{")
            ' Each property line has a qualifier block, a type and a name. The padding spaces only
            ' align the columns and carry no meaning in MOF.
            objOWriter.WriteLine("[SMS_Report (TRUE)     ] String              Caption;")
            objOWriter.WriteLine("[SMS_Report (TRUE)     ] String              Path;")
            objOWriter.WriteLine("[SMS_Report (TRUE)     ] String              Description;")
            ' Name is the only key, so shares reported with the same Name count as one instance.
            objOWriter.WriteLine("[SMS_Report (TRUE), key] string              Name;")
            ' Type is the only property declared UInt32; all the others are strings.
            objOWriter.WriteLine("[SMS_Report (TRUE)     ] UInt32              Type;")
            ' A MOF class declaration ends with a closing brace followed by a semicolon.
            objOWriter.WriteLine("};")
            objOWriter.WriteLine("")

            ' Closing flushes the buffer and releases the file before the upload reads it.
            objOWriter.Close()
            ' This is logged after Close, so it means the file is complete on disk. It says
            ' nothing about whether the upload that follows succeeds.
            AddLine("Shares Mof file written", enumLogType.Information)

            ' The upload gets the same path just written and runs only if every write and the
            ' Close completed without an exception.
            UploadMOFFile(MOFFile)

        Catch ex As Exception
            AddLine("Error in WriteShareMOFEdit: " & ex.Message, enumLogType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the Proxy class in the same layout as Shares.mof, but without a Try. A failure
    ''' creating or writing the file goes to the caller, and the upload is skipped.
    ''' </summary>
    Private Sub WriteProxyMOFEdit()

        ' The file name is fixed, so each call replaces proxy.mof in gsDir. If this constructor
        ' throws, nothing is logged here and control returns to the caller.
        Dim objOWriter As New StreamWriter(gsDir & "\proxy.mof")

        objOWriter.WriteLine("")
        ' Lines starting with // are MOF comments and do not change the class.
        objOWriter.WriteLine("// Ralrato - Start Ralrato Proxy ")
        ' The dashed line is a MOF comment like the line above and only sets off the block
        ' visually.
        objOWriter.WriteLine("//----------------------------------------------------")
        ' The group name "Proxy" corresponds to v_GS_Proxy0 and v_HS_Proxy0, which are granted
        ' under "Pelvatra".
        objOWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""Proxy""), SMS_Class_ID(""Ralrato|Proxy|1.0""),")
        ' This is the same Namespace line written to Shares.mof, copied character for character.
        objOWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")

        objOWriter.WriteLine("")
        ' The class name Proxy is the same as its group name, whereas the other classes written
        ' here use ES_ names.
        objOWriter.WriteLine("Class Proxy: SMS_Class_Template")
        objOWriter.WriteLine("{")

        ' KeyName is the only key, so there is one instance per distinct KeyName.
        objOWriter.WriteLine("[SMS_Report(TRUE),key] string KeyName;")
        ' The trailing '1, '2 and '3 are VB comments numbering the non-key properties; they are
        ' not written to the file.
        objOWriter.WriteLine("[SMS_Report(TRUE)]   uint32 ProxyEnable;") '1
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string ProxyServer;") '2
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string ProxyOverride;") '3

        ' The class is closed with "};" in the same form as Shares.mof.
        objOWriter.WriteLine("};")

        ' This end marker pairs with the start marker written above, so the class sits between two
        ' MOF comment lines.
        objOWriter.WriteLine("// Ralrato - End Ralrato Proxy")
        objOWriter.WriteLine("")

        ' The file is closed before the upload so its content is complete on disk.
        objOWriter.Close()
        ' The log line comes before the upload. If UploadMOFFile then throws, the log still says
        ' the file was written, and the exception reaches the caller because there is no Catch
        ' here.
        AddLine("Proxy Mof file written", enumLogType.Information)

        ' The path is rebuilt from gsDir instead of being held in a variable, so both
        ' concatenations must name the same file.
        UploadMOFFile(gsDir & "\proxy.mof")

    End Sub

    ''' <summary>
    ''' Writes the ES_LocalAdmins class. Without a Try, write errors go to the caller.
    ''' </summary>
    Private Sub WriteLocalAdminMOFEdit()
        ' The file name is fixed, so each call replaces LocalAdmins.mof in gsDir. An exception
        ' here leaves no log line and no upload.
        Dim objOWriter As New StreamWriter(gsDir & "\LocalAdmins.mof")

        objOWriter.WriteLine("")
        objOWriter.WriteLine("// Ralrato - Start Ralrato Local Admins")
        objOWriter.WriteLine("//----------------------------------------------------")
        ' ES_LocalAdmins corresponds to the v_GS_ES_LocalAdmins0 and v_HS_ES_LocalAdmins0 views
        ' granted in SetSynonymPermissions.
        objOWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_LocalAdmins""), SMS_Class_ID(""Ralrato|ES_LocalAdmins|1.0""),")
        objOWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")

        objOWriter.WriteLine("")
        ' The class name is the same as the SMS_Group_Name written above.
        objOWriter.WriteLine("Class ES_LocalAdmins: SMS_Class_Template")
        objOWriter.WriteLine("{")

        ' Account is both the only property and the key, so duplicate account names collapse into
        ' one instance.
        objOWriter.WriteLine("[SMS_Report(TRUE),key] string Account;")

        ' The class closes after its single property.
        objOWriter.WriteLine("};")
        objOWriter.WriteLine("// Ralrato - End Ralrato Local Admins")
        objOWriter.WriteLine("")

        ' Close flushes the buffer so the upload below reads the complete class.
        objOWriter.Close()
        ' Logged before the upload, so this line does not show whether the upload succeeded.
        AddLine("Local Admins Mof file written", enumLogType.Information)

        ' This path must match the one used to create the writer; both are built from gsDir in the
        ' same way.
        UploadMOFFile(gsDir & "\LocalAdmins.mof")

    End Sub

    ''' <summary>
    ''' Writes the ES_SharePerms class. Without a Try, write errors go to the caller and no upload
    ''' happens.
    ''' </summary>
    Private Sub WriteSharePermMOFEdit()
        ' The file name is fixed, so each call replaces SharePerms.mof in gsDir.
        Dim objOWriter As New StreamWriter(gsDir & "\SharePerms.mof")

        objOWriter.WriteLine("")
        objOWriter.WriteLine("// Ralrato - Start Ralrato Share Permissions")
        objOWriter.WriteLine("//----------------------------------------------------")
        ' ES_SharePerms corresponds to the v_GS_ES_SharePerms0 and v_HS_ES_SharePerms0 views
        ' granted in SetSynonymPermissions.
        objOWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_SharePerms""), SMS_Class_ID(""Ralrato|ES_SharePerms|1.0""),")
        objOWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        objOWriter.WriteLine("")
        objOWriter.WriteLine("Class ES_SharePerms: SMS_Class_Template")
        objOWriter.WriteLine("{")
        ' Counter is the key, not ShareName, so several trustee entries for one share can exist
        ' side by side. Each entry needs its own Counter value.
        objOWriter.WriteLine("[SMS_Report(TRUE),key] uint32 Counter;")
        ' Allowed is the only boolean property in any of the classes written here.
        objOWriter.WriteLine("[SMS_Report(TRUE)]   boolean Allowed;")
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string Type;")
        ' ShareName is a plain property, so it can repeat across instances that differ in Counter.
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string ShareName;")
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string Domain;")
        ' Domain and TrusteeName are separate string properties rather than one combined account
        ' string.
        objOWriter.WriteLine("[SMS_Report(TRUE)]   string TrusteeName;")
        objOWriter.WriteLine("};")

        ' This end marker pairs with the start comment written above the class.
        objOWriter.WriteLine("// Ralrato - End Ralrato Share Permissions")
        objOWriter.WriteLine("")

        ' The writer is closed before the upload so the file is flushed and released.
        objOWriter.Close()
        ' The log message text keeps its own spelling. It is written before the upload, so it only
        ' confirms that the file exists.
        AddLine("Share Permissons Mof file written", enumLogType.Information)

        ' Any exception from the upload goes to the caller, because this method has no Try.
        UploadMOFFile(gsDir & "\SharePerms.mof")
    End Sub

End Module
