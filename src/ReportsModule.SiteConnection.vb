' Checks the site's SQL database and WMI provider before reports are built, and registers a
' program through WMI. ConnectToWMI finds the provider that serves the local site and stores its
' machine, site code and scope in module fields. WMIClassExists builds its moniker from those
' fields, so ConnectToWMI must run first. DetermineSCCMVersion queries goConnection and sets
' gsSCCMVer. CheckForSQLView and CheckForFNExistance send SQL through ExecuteSQLStmt, which
' reports success through mbCreated. CheckThatSPsExist ends the program if a listed stored
' procedure is missing.
Imports System.Data.SqlClient
Imports System.IO
Partial Module ReportsModule

    ''' <summary>
    ''' Probes the view by selecting from it and reads the outcome from mbCreated, leaving the
    ''' answer in mbViewExists for later steps. Exceptions are logged and not rethrown.
    ''' </summary>
    Private Sub CheckForSQLView()
        Dim iCount As Integer
        Dim Result As MsgBoxResult = MsgBoxResult.Yes

        Try
            ' A newly built SqlConnection starts closed, so this opens a connection on every call.
            mConn = New SqlConnection(msConnectionString)
            If mConn.State <> ConnectionState.Open Then
                mConn.Open()
            End If
            ' The loop ends once mbCreated is True, after five attempts, or when the user answers
            ' No, so the user waits at most five times. Cleared first, as the last statement run
            ' before this call leaves it set.
            mbCreated = False
            While Not mbCreated And iCount <> 5 And Result <> MsgBoxResult.No
                ' The rows are never read; the select only tests whether the view can be queried.
                ExecuteSQLStmt("Select * from " & gsViewName, "Test")
                iCount += 1
                If mbCreated = True Then
                    AddLine(gsViewName & " exists.", enumLogType.Information)
                    mbViewExists = True
                Else
                    AddLine(gsViewName & " does not exist.", enumLogType.Information)
                    ' Without the MOF update option, setup logs a warning, tells the user, and
                    ' stops the whole application with End.
                    If Not gbEditMOF = True Then
                        AddLine("A MOF edit is required to create the reports/SP's. The view does not exist and the Update sms_def.mof checkbox is not checked. Exiting setup.", enumLogType.Warning)
                        MsgBox("A MOF edit is required to create the reports/SP's. The view does not exist and the Update sms_def.mof checkbox is not checked. Please re-run setup and Update sms_def.mof")
                        End
                    Else
                        ' No ends the loop at its next test. Yes retries after a wait. With five
                        ' Yes answers and the view still missing, the loop makes five probes and
                        ' five 30-second waits, then exits with mbViewExists False.
                        Result = MsgBox(gsViewName & " view does not exist yet. Would you like wait for the view to be created?", MsgBoxStyle.YesNo)
                        If Result = MsgBoxResult.Yes Then
                            ' Blocks the calling thread for 30,000 ms before the next probe.
                            System.Threading.Thread.Sleep(30000)
                        End If
                    End If
                    mbViewExists = False
                End If
            End While
            ' The progress step counts whether or not the view was found, but is skipped if an
            ' exception is caught.
            frmMain.IncrementProgress()
        Catch ex As Exception
            AddLine("Error occurred in CheckForSQLView: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Drops the named function if it exists. The name is escaped twice: quotes are doubled for the
    ''' string literal, and ] is doubled inside brackets for the identifier. For example, a]b
    ''' becomes [a]]b].
    ''' </summary>
    Private Sub CheckForFNExistance(ByVal sSPName As String)
        Dim sSQL As String = Nothing
        Dim sSafeName As String = Replace(sSPName, "'", "''")
        Dim sQuotedName As String = "[" & Replace(sSPName, "]", "]]") & "]"
        ' Only ES_SplitList is looked up as a table-valued function ('TF'). Every other name is
        ' matched only as a scalar function ('FN'), so a table-valued function under another name
        ' is not dropped.
        If sSPName = "ES_SplitList" Then
            sSQL = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sSafeName & "' AND type = 'TF') DROP FUNCTION " & sQuotedName
        Else
            sSQL = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sSafeName & "' AND type = 'FN') DROP FUNCTION " & sQuotedName
        End If
        ExecuteSQLStmt(sSQL, sSPName)
    End Sub
    ''' <summary>
    ''' Checks the SQL entries of report entry 1 only, iNumSQL of them starting at iEntryPoint. For
    ''' example, iEntryPoint 10 and iNumSQL 3 check goSQL(10) to goSQL(12). Filter entries and empty
    ''' names are skipped. "SP's exist." is logged once for each procedure found, and the first
    ''' missing one ends the program.
    ''' </summary>
    Private Sub CheckThatSPsExist()
        Dim i As Integer
        With gsListofReports(1)
            For i = .iEntryPoint To .iEntryPoint + .iNumSQL - 1
                If InStr(goSQL(i).sName, "ES_PCNameFilter") < 1 And InStr(goSQL(i).sName, "ES_CollectionNameFilter") < 1 And goSQL(i).sName <> "" Then
                    ' Looks for an object of type 'P' (stored procedure) with exactly this name.
                    ' Single quotes are doubled so the name stays inside the literal.
                    If ExecuteReader("SELECT name FROM sysobjects WHERE type = 'P' and (name = '" & Replace(goSQL(i).sName, "'", "''") & "')") Then
                        AddLine("SP's exist.", enumLogType.Information)
                    Else
                        AddLine("Before the reports are created, you must install the SQL Stored Procedures. Please re-run setup.", enumLogType.Warning)
                        MsgBox("Before the reports are created, you must install the SQL Stored Procedures. Please re-run the setup.")
                        End
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Reads Version from sms_site and falls back to sms_siteandsubsites when that yields nothing.
    ''' In each loop the last row wins.
    ''' </summary>
    Public Sub DetermineSCCMVersion()
        Dim sSQL As String = ""
        Dim oResults = Nothing
        Dim oResult As Object = Nothing
        Dim strVersion As String = ""
        Dim lVersion As Integer
        Dim oItem As Object
        Dim sMajor As String
        Try
            sSQL = "Select Version from sms_site"
            oResults = goConnection.ExecQuery(sSQL, , wbemFlagReturnImmediately)
            For Each oResult In oResults
                strVersion = oResult.version
            Next
            If strVersion = "" Then
                sSQL = "Select version from sms_siteandsubsites"
                oResults = goConnection.ExecQuery(sSQL, , wbemFlagReturnImmediately)
                For Each oResult In oResults
                    strVersion = oResult.version
                Next
            End If
            AddLine("Version of CM: " & strVersion, enumLogType.Information)
            oResults = Nothing
            ' The first character picks the branch, so "5.00.8325.1000" gives "5". An empty
            ' version makes Substring throw, which is logged, and gsSCCMVer keeps its earlier
            ' value. A version such as "10.0" gives "1", which matches no case.
            sMajor = strVersion.Substring(0, 1)

            Select Case sMajor
                Case "4" 'CM07
                    gsSCCMVer = "CM07"
                Case "5" ' CM12 vNext R2 or vNext R3 - Adding all versions to simplify process for customer with 100+ versions of SCCM
                    gsSCCMVer = "CM12"
                    sSQL = "Select BuildNumber from sms_site"
                    oResults = goConnection.ExecQuery(sSQL, , wbemFlagReturnImmediately)
                    For Each oResult In oResults
                        strVersion = oResult.buildnumber
                    Next
                    ' A non-numeric build number leaves lVersion at 0.
                    If IsNumeric(strVersion) Then
                        lVersion = CInt(strVersion)
                    End If
                    oResults = Nothing
                    ' The loop body runs only when the feature query returns a row. Without one,
                    ' gsSCCMVer stays "CM12". With a row, build 8325 gives "CM16" and build 8324
                    ' gives "CM12R2".
                    If WMIClassExists("SMS_FeatureExtension") Then
                        sSQL = "SELECT * FROM SMS_FeatureExtension WHERE FeatureId='1D4E9459-1A0C-4A8F-8F47-4010AAA8F9FC' AND IsExposed='1'"
                        oResults = goConnection.ExecQuery(sSQL, , wbemFlagReturnImmediately)

                        For Each oItem In oResults
                            If lVersion > 8324 Then
                                gsSCCMVer = "CM16"
                            Else
                                gsSCCMVer = "CM12R2"
                            End If
                        Next
                    Else
                        ' Reads the build number again. Build 7805 gives "CM12R2" and 7804 gives
                        ' "CM12", while a non-numeric value keeps "CM12".
                        sSQL = "Select BuildNumber from sms_site"
                        oResults = goConnection.ExecQuery(sSQL, , wbemFlagReturnImmediately)
                        For Each oResult In oResults
                            strVersion = oResult.buildnumber
                        Next
                        If IsNumeric(strVersion) Then
                            lVersion = CInt(strVersion)
                            If lVersion > 7804 Then
                                gsSCCMVer = "CM12R2"
                            Else
                                gsSCCMVer = "CM12"
                            End If
                        End If
                    End If
                    oResults = Nothing
            End Select
            AddLine("This is:" & gsSCCMVer, enumLogType.Information)

        Catch ex As Exception
            AddLine("Error in DetermineSCCMVersion: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Any class whose path contains sName counts as a match, including longer names. There is no
    ''' Try, so a failure in GetObject reaches the caller.
    ''' </summary>
    Private Function WMIClassExists(ByVal sName As String) As Boolean
        Dim oItem
        Dim oSubclasses
        WMIClassExists = False
        oSubclasses = GetObject("winmgmts:\\" & msWMIMachine & "\root\sms\site_" & msSiteCode).subclassesof
        For Each oItem In oSubclasses
            If InStr(oItem.path_.Path, sName) <> 0 Then
                WMIClassExists = True
                Exit For
            End If
        Next
        oSubclasses = Nothing
    End Function
    ''' <summary>
    ''' Returns the site-scoped services object, or "" when the connection fails or no provider
    ''' location serves the local site, so callers must test the result. On success it also sets
    ''' msSiteCode, msWMIScope and msWMIMachine.
    ''' </summary>
    Public Function ConnectToWMI(ByVal server, ByVal userName, ByVal userPassword)
        Dim theLocator, theNetwork, locator, locations, location
        Dim iLocalFlag
        Dim oScope

        ' The default security level to use
        Try
            theLocator = CreateObject("WbemScripting.SWbemLocator")
            theLocator.Security_.AuthenticationLevel = 6

            theNetwork = CreateObject("WScript.NetWork")
            ' The names are compared without regard to case. An empty server name makes
            ' ConnectServer use the local machine.
            If UCase(theNetwork.ComputerName) = UCase(server) Then
                iLocalFlag = True
                ' The local provider takes the signed-in user: no account or password of its own.
                userName = ""
                userPassword = ""
                server = ""
            End If
            oScope = theLocator.ConnectServer(server, "root\sms", userName, userPassword)
            If Err.Number <> Nothing Then
                AddLine("Couldn't connect: " & Err.Description, enumLogType.Information)
                Return ""
            End If
            'if provider on local machine, connect to it.
        Catch e As Exception
            If Err.Number <> Nothing Then
                AddLine("Couldn't connect: " & Err.Description, enumLogType.Information)
                Return ""
            End If
        End Try

        Try
            ' The first location flagged ProviderForLocalSite wins. Its machine is reconnected at
            ' the site namespace with the same credentials.
            locations = oScope.InstancesOf("SMS_ProviderLocation")
            For Each location In locations
                If location.ProviderForLocalSite = True Then
                    oScope = theLocator.ConnectServer(location.Machine, "root\sms\site_" + location.SiteCode, userName, userPassword)
                    msSiteCode = location.sitecode
                    msWMIScope = "\\" + location.Machine + "\root\sms\site_" + location.SiteCode '     "\\smsserver\root\sms\site_s01"
                    msWMIMachine = location.Machine
                    AddLine("Site Code: " & msSiteCode, enumLogType.Information)
                    AddLine("Provider name: " + location.Machine, enumLogType.Information)
                    If Err.Number <> Nothing Then
                        AddLine("Couldn't connect:" & Err.Description, enumLogType.Information)
                        Return ""
                    End If
                    Return oScope
                End If
            Next
            Return ""
        Catch ex As Exception
            AddLine("Error in getting the Site code in ConnectToWMI: " & ex.Message, enumLogType.Error)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Works on the connection passed in, which shadows the module's goConnection. It spawns a new
    ''' SMS_Program instance, fills it, and saves it with Put_. A failure is logged without the
    ''' exception's message.
    ''' </summary>
    Private Sub CreateProgram(ByVal goConnection, ByVal existingPackageID, ByVal newProgramName, ByVal newProgramComment, ByVal newProgramCommandLine, ByVal newMaxRunTime, ByVal newprgramflags)
        Try
            Dim new_program : new_program = goConnection.Get("SMS_Program").SpawnInstance_()
            new_program.PackageID = existingPackageID
            new_program.ProgramName = newProgramName
            new_program.Comment = newProgramComment
            new_program.CommandLine = newProgramCommandLine
            new_program.Duration = newMaxRunTime 'number of minutes
            ' The disk space requirement and the description are fixed, whatever arguments are
            ' passed.
            new_program.DiskSpaceReq = "300 KB" 'minimum space on C:\
            new_program.ProgramFlags = newprgramflags '0x80088300
            new_program.Description = "Ralrato Tools"
            new_program.Put_()
            AddLine("Created Program " + newProgramName, enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in CreateProgram.", enumLogType.Error)
        End Try
    End Sub


End Module
