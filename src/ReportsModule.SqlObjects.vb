' Builds the SQL Server objects behind the reports, grants access to them, and keeps backups of
' MOF files being edited. Report creation runs CreateIndividualReports2, then CreateSQL, then
' GrantExecute2; CreateSProcedure and CreateFunction follow the same drop, create, grant sequence
' for per-report procedures, prompts and functions. Every statement goes through ExecuteSQLStmt,
' which reopens the shared mConn with msConnectionString and reports success through the shared
' flag mbCreated. Callers must assign mConn a new SqlConnection first and read mbCreated straight
' after the call. GetDatabaseName has to run before any of this, because it builds
' msConnectionString from site data read over WMI. The MOF helpers share msPath, the live file,
' and msPathToEdit, which BackupMOF may point at a numbered copy.
Imports System.Data.SqlClient
Imports System.IO
Partial Module ReportsModule

    ''' <summary>
    ''' Replaces the contents of msPathToEdit with sLine, writing one line per CRLF-separated
    ''' segment. For example, "a" &amp; vbCrLf &amp; "b" writes "a" and then "b". A trailing CRLF
    ''' empties sLine and ends the loop, so no extra blank line is written. The file is opened
    ''' outside the Try, so a failure to create it reaches the caller.
    ''' </summary>
    Private Sub RecreateMOFFile(ByVal sLine As String)

        Dim LineEnd As Integer

        Dim fsNew As New FileStream(msPathToEdit, FileMode.Create)
        Dim swNew As New StreamWriter(fsNew)
        Dim s As String

        LineEnd = sLine.IndexOfAny(vbCrLf)

        Try

            Do While sLine <> ""

                LineEnd = sLine.IndexOf(vbCrLf)

                If LineEnd <> -1 Then
                    s = sLine.Substring(0, LineEnd)
                    swNew.WriteLine(s)
                    ' The offset of 2 skips both characters of vbCrLf, so the next segment starts
                    ' just after the line break.
                    sLine = sLine.Substring(LineEnd + 2)
                Else
                    swNew.WriteLine(sLine)
                    Exit Do
                End If

            Loop

        Catch ex As Exception

            AddLine("Error handler triggered in RecreateMOFFile", enumLogType.Error)

        End Try

        ' The writer and stream are closed after the Try, so they are released even when writing
        ' failed and only the log entry was made.
        swNew.Close()
        fsNew.Close()


    End Sub

    ''' <summary>
    ''' Reads the whole file at msPathToEdit and returns True when sstring occurs anywhere in it.
    ''' InStr returns a 1-based position, or 0 when there is no match. If the file cannot be opened
    ''' or read, the error is logged and the default False is returned.
    ''' </summary>
    Private Function CheckMOFforEdit(ByVal sstring As String) As Boolean

        Dim inFile As StreamReader
        Dim iCheck As Integer

        CheckMOFforEdit = False ' Set false by default

        Try

            inFile = File.OpenText(msPathToEdit)
            iCheck = InStr(inFile.ReadToEnd, sstring)

            If iCheck <> 0 Then
                CheckMOFforEdit = True
                AddLine("MOF edit exists for: " & sstring, enumLogType.Information)

            Else
                CheckMOFforEdit = False
            End If

            inFile.Close()

        Catch ex As Exception

            AddLine("Error handler triggered in CheckMOFforEdit: " & ex.Message, enumLogType.Error)

        End Try

    End Function

    ''' <summary>
    ''' Renames the edited file to &lt;sType&gt;Edited.mof, then moves the live file at msPath aside
    ''' as a backup, then renames msPathEdited to &lt;sType&gt;.mof. RenameFile takes only a new
    ''' file name, so every rename stays in the file's current folder.
    ''' </summary>
    Private Sub RenameMOF(ByVal sType As String)

        Dim sDeleteFile As String
        Dim i As Integer
        Dim bRenamed As Boolean

        ' Captures the edited file's path before the first rename, for use if every backup name
        ' turns out to be taken.
        sDeleteFile = msPathToEdit


        '' Rename current mof file to the edited name
        Try
            My.Computer.FileSystem.RenameFile(msPathToEdit, sType & "Edited.mof")
        Catch ex As Exception
            MsgBox(ex.Message)
            ' The original stays in place: without the edited file there is nothing to put there.
            Exit Sub
        End Try

        Try

            bRenamed = False
            ' Makes up to 11 attempts: first <sType>Backup.mof, then <sType>Backup1.mof through
            ' <sType>Backup10.mof. A failed rename, for example because the target name already
            ' exists, just moves on to the next name.
            For i = 0 To 10

                ' The success flag is tested at the top of the loop, so the loop stops on the pass
                ' after the first rename that succeeded.
                If bRenamed Then Exit For
                Try
                    If i = 0 Then
                        My.Computer.FileSystem.RenameFile(msPath, sType & "Backup.mof")
                    Else
                        My.Computer.FileSystem.RenameFile(msPath, sType & "Backup" & i.ToString & ".mof")
                    End If

                    bRenamed = True
                Catch ex As Exception
                    bRenamed = False
                End Try
            Next

            '' Current file still exists as renamed to backup above failed - so delete the edited one.
            If bRenamed = False Then
                ' Neither of these calls is individually guarded. If either throws, the final
                ' rename is skipped and the outer handler logs the error.
                My.Computer.FileSystem.DeleteFile(sDeleteFile)
                My.Computer.FileSystem.RenameFile(msPath, sType & "Backup.mof")
            End If
            My.Computer.FileSystem.RenameFile(msPathEdited, sType & ".mof")

        Catch ex As Exception
            AddLine("Error in RenameMOF: " & ex.Message, enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Makes a fresh copy of the live file at msPath for editing. If msPathToEdit already exists,
    ''' the first free name among &lt;sType&gt;1.mof to &lt;sType&gt;10.mof in the same folder is
    ''' used instead. For example, when Foo1.mof and Foo2.mof exist, the copy goes to Foo3.mof.
    ''' msPathToEdit keeps the new path afterwards, so RecreateMOFFile and CheckMOFforEdit then work
    ''' on that copy.
    ''' </summary>
    Private Sub BackupMOF(ByVal sType As String)
        Dim i As Integer
        Dim bDoit As Boolean

        Try

            If My.Computer.FileSystem.FileExists(msPathToEdit) Then

                bDoit = False
                For i = 1 To 10
                    Dim dir As String = My.Computer.FileSystem.GetParentPath(msPathToEdit)
                    Dim fName As String = sType & i.ToString & ".mof"

                    If Not My.Computer.FileSystem.FileExists(dir & "\" & fName) Then
                        msPathToEdit = dir & "\" & fName
                        bDoit = True
                        Exit For
                    End If
                Next

                ' All ten numbered names are taken, so the existing file at the unchanged
                ' msPathToEdit is deleted. CopyFile without overwrite would otherwise fail on the
                ' existing target.
                If bDoit = False Then
                    My.Computer.FileSystem.DeleteFile(msPathToEdit)

                End If

            End If

            My.Computer.FileSystem.CopyFile(msPath, msPathToEdit)

            AddLine("Backup Complete", enumLogType.Information)

        Catch ex As Exception
            AddLine("Error handler triggered in BackupMOF: " & ex.Message, enumLogType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Creates the SQL objects, and optionally the SRS report, for the report named after "=*" in
    ''' sReport. For example, "x=*Sales" becomes "Sales". If "=*" is absent, IndexOf gives -1 and
    ''' only the first character is dropped. Every matching entry in the 1-based list
    ''' gsListofReports(1..giReportCount) is processed, so duplicate names are each built.
    ''' </summary>
    Private Sub CreateIndividualReports2(ByVal sReport As String)
        Dim i As Integer
        Dim j As Integer
        Dim h As Integer
        Try

            Dim pos As Integer
            pos = sReport.IndexOf("=*")
            sReport = sReport.Substring(pos + 2)
            AddLine("Report Count: " & giReportCount.ToString, enumLogType.Information)

            For i = 1 To giReportCount

                If sReport = gsListofReports(i).sName Then
                    AddLine("Creating SP's for: " & sReport, enumLogType.Information)
                    With gsListofReports(i)
                        ' Walks the goSQL block owned by this report. An entry point of 5 with
                        ' iNumSQL of 3 creates entries 5, 6 and 7; a count of 0 creates nothing.
                        For j = .iSQLEntryPoint To .iSQLEntryPoint + .iNumSQL - 1
                            CreateSQL(j, goSQL(j).sType)
                        Next
                    End With
                    If gbCreateReports Then
                        AddLine("Creating Report: " & sReport, enumLogType.Information)
                        ' gsParentFolder is set from the main report's category, and the
                        ' linked-report hide path below reuses it.
                        gsParentFolder = gsListofReports(i).sCategory
                        CreateSRSReport(gsListofReports(i).sRDL, gsListofReports(i).sName)
                    End If

                    ' Linked reports are later entries that share a non-zero iLink. Only entries
                    ' after i are scanned, so a linked entry listed before the main report is not
                    ' built here.
                    If gsListofReports(i).iLink > 0 Then
                        AddLine("Creating Linked Report", enumLogType.Information)
                        For j = (i + 1) To giReportCount
                            If gsListofReports(i).iLink = gsListofReports(j).iLink Then
                                With gsListofReports(j)

                                    For h = .iSQLEntryPoint To .iSQLEntryPoint + .iNumSQL - 1
                                        AddLine("Creating SP's for: " & gsListofReports(j).sName, enumLogType.Information)
                                        CreateSQL(h, goSQL(h).sType)
                                    Next
                                End With
                                If gbCreateReports Then
                                    AddLine("Creating: " & gsListofReports(j).sName, enumLogType.Information)
                                    AddLine("Link: " & gsListofReports(i).iLink.ToString + " " + gsListofReports(j).iLink.ToString, enumLogType.Information)
                                    CreateSRSReport(gsListofReports(j).sRDL, gsListofReports(j).sName)
                                    ' Linked reports are deployed and then hidden under
                                    ' /gsSRSFolder/<main report category>/<name>.
                                    HideReport("/" & gsSRSFolder & "/" & gsParentFolder & "/" & gsListofReports(j).sName)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            AddLine("Error handler triggered in CreateIndividualReports2: " & ex.Message, enumLogType.Error)
            ' gbError lets callers detect that some report in the run failed, even though the
            ' exception itself was handled here.
            gbError = True
        End Try

    End Sub

    ''' <summary>
    ''' Drops and recreates the goSQL(iPos) object as an encrypted procedure ("P"), scalar function
    ''' ("FN") or table-valued function ("TF"), then grants access to it. sType selects both the
    ''' sysobjects type in the drop check and the CREATE keyword.
    ''' </summary>
    Private Sub CreateSQL(ByVal iPos As Integer, ByVal sType As String)
        Dim sSql As String
        Dim sReturn As String
        sReturn = ""

        Try

            AddLine("Starting to create sql: " & goSQL(iPos).sName, enumLogType.Information)
            ' #12:00:00 AM# is the default Date value, so an expiry check is added only when
            ' gdExpiryDate has been set.
            If gdExpiryDate <> #12:00:00 AM# Then
                sReturn = "if getdate() > '" & gsExpiryDate & "' select 'Ralrato Reporting has expired, Please contact Ralrato.' Else "
            End If

            mConn = New SqlConnection(msConnectionString)
            Dim sName As String
            sName = goSQL(iPos).sName

            Select Case sType

                Case "P"
                    sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sName & "' AND type = 'P') DROP PROCEDURE " & sName

                Case "FN"
                    sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sName & "' AND type = 'FN') DROP FUNCTION " & sName

                Case "TF"
                    sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sName & "' AND type = 'TF') DROP FUNCTION " & sName

            End Select

            ExecuteSQLStmt(sSql, sName)

            Select Case sType

                Case "P"
                    ' With name X, declare "@a int" and no expiry, this gives "Create Procedure X
                    ' @a int with ENCRYPTION as  Begin <sql> End".
                    sSql = "Create Procedure " & sName & " " & goSQL(iPos).sDeclare & " with ENCRYPTION as " & sReturn & " Begin " & goSQL(iPos).sSQL & " End"

                Case "FN", "TF"
                    sSql = "Create Function " & sName & " " & goSQL(iPos).sDeclare & " with ENCRYPTION as " & sReturn & " Begin " & goSQL(iPos).sSQL & " End"

            End Select

            ' ExecuteSQLStmt sets mbCreated to True and clears it only on a SqlException, so it
            ' must be read before any other statement runs.
            mbCreated = False
            ExecuteSQLStmt(sSql, sName)

            If mbCreated Then
                AddLine("SQL for: " & sName & " Created.", enumLogType.Information)
            Else
                ' A failed CREATE is logged as data still needing capture, and the object name is
                ' queued in maReportsNeedingData. The grant below is still attempted.
                mbDataToBeCaptured = True
                AddLine("SQL For: " & sName & " needs to have data captured BEFORE this report can be created.", enumLogType.Information)
                maReportsNeedingData.Add(sName)
            End If

            GrantExecute2(sName, sType)

        Catch ex As Exception
            AddLine("Error in CreateSQL: " & ex.Message, enumLogType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Procedures and scalar functions (P, FN) get EXECUTE; table-valued functions (TF) get SELECT,
    ''' because they are queried like tables. When gsSCCMVer is "CM07", webreport_approle is granted
    ''' access alongside smsschm_users.
    ''' </summary>
    Private Sub GrantExecute2(ByVal sName As String, ByVal sType As String)
        Dim sSql As String

        Try

            If sType = "P" Or sType = "FN" Then

                If gsSCCMVer = "CM07" Then
                    sSql = "GRANT EXECUTE ON " & sName & " TO [webreport_approle], [smsschm_users]"

                Else
                    sSql = "GRANT EXECUTE ON " & sName & " TO  [smsschm_users]"
                End If

            ElseIf sType = "TF" Then

                If gsSCCMVer = "CM07" Then
                    sSql = "GRANT SELECT ON " & sName & " TO [smsschm_users], [webreport_approle]"

                Else
                    sSql = "GRANT SELECT ON " & sName & " TO [smsschm_users]"

                End If
            End If

            ' The grant outcome is read from mbCreated, which ExecuteSQLStmt sets for this
            ' statement.
            ExecuteSQLStmt(sSql, sName)
            If mbCreated Then
                AddLine("SQL for: " & sName & " granted permission.", enumLogType.Information)

            Else
                AddLine("SQL for: " & sName & " NOT granted permission.", enumLogType.Information)
            End If

        Catch ex As Exception
            AddLine("Error in GrantExecute2: " & ex.Message, enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' sp_MSforeachTable runs the command once for each user table, putting each table's name in
    ''' place of "?". There is no Try here, so a connection failure while opening reaches the
    ''' caller.
    ''' </summary>
    Private Sub SetSecurityonSynonyms()
        Dim sSql As String

        AddLine("Setting Security on synonyms", enumLogType.Information)

        If gsSCCMVer = "CM07" Then
            sSql = "exec sp_MSforeachTable @command1='grant select on ? to [webreport_approle],[smsschm_users]'"

        Else

            sSql = "exec sp_MSforeachTable @command1='grant select on ? to [smsschm_users]'"

        End If

        mConn = New SqlConnection(msConnectionString)
        ExecuteSQLStmt(sSql, "Security on synonyms")
    End Sub

    ''' <summary>
    ''' Finds the site database and its server from SMS_SiteSystemSummarizer, optionally reads the
    ''' SQL port, and builds msConnectionString from the results. Backslashes and quotes in the site
    ''' code are backslash-escaped for the WQL string literal.
    ''' </summary>
    Public Sub GetDatabaseName()
        Dim server As String = Nothing
        Dim sSiteObject As String
        Dim iLength As Integer
        Dim i As Integer
        Dim sChar As String
        Dim sState As String

        Dim sQuery As Object
        Dim oItems As Object
        Dim oItem As Object

        sQuery = "Select SiteSystem, SiteObject from SMS_SiteSystemSummarizer where role = 'SMS SQL Server' and objecttype = '1' and sitecode = '" & If(msSiteCode, "").Replace("\", "\\").Replace("'", "\'") & "'"
        oItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)

        For Each oItem In oItems

            sSiteObject = oItem.siteobject
            iLength = sSiteObject.Length
            sState = "End"

            ' Scans SiteObject from the right as a state machine. End and DB collect the database
            ' name up to the first backslash; Middle skips separators; Bracket collects the server
            ' name back to a "]". For example, X]\\SRV\CM_ABC gives msDB = CM_ABC and, after the
            ' leading backslashes are stripped, gsServer = SRV.
            For i = iLength - 1 To 0 Step -1
                sChar = sSiteObject.Substring(i, 1)
                ' A backslash is kept only inside the Bracket state. In DB state it ends the
                ' database name; in End or Middle state it is skipped.
                If sChar <> "\" Or sState = "Bracket" Then
                    Select Case sState
                        Case "End"
                            sState = "DB"
                            server = sChar
                        Case "DB"
                            server = sChar & server
                        Case "Middle"
                            sState = "Bracket"
                            server = sChar
                        Case "Bracket"

                            If sChar = "]" Then
                                iLength = 0
                                For j As Integer = 0 To server.Length - 1
                                    sChar = server.Substring(j, 1)
                                    If sChar <> "\" Then Exit For
                                    iLength = iLength + 1
                                Next j
                                gsServer = server.Substring(iLength)
                                AddLine("Report Server: " & gsServer, enumLogType.Information)
                                ' This leaves only the character loop, so each further row
                                ' returned by the query is parsed too and can overwrite the
                                ' values.
                                Exit For
                            Else
                                server = sChar + server

                            End If
                    End Select
                ElseIf sState = "DB" Then
                    msDB = server
                    AddLine("Report DB: " & msDB, enumLogType.Information)
                    server = ""
                    sState = "Middle"
                End If

            Next
        Next
        ' gsPort is read from the site configuration only when gsSCCMVer is not "CM07", and the
        ' last row returned wins. For CM07 it keeps whatever value it already had.
        If gsSCCMVer <> "CM07" Then
            sQuery = "Select * from SMS_CMSiteConfiguration where RoleID = '3'  and sitecode = '" & If(msSiteCode, "").Replace("\", "\\").Replace("'", "\'") & "'"
            oItems = goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)

            For Each oItem In oItems
                gsPort = oItem.configuration
                AddLine("Port: " & gsPort, enumLogType.Information)
            Next

        End If

        ' 1433 is SQL Server's default port, so it is omitted. Any other port uses the
        ' "Server=host,port" form, for example Server=SRV,2433;Database=CM_ABC. The connection
        ' uses Windows integrated security.
        If gsPort <> "1433" Then
            msConnectionString = "Server=" & gsServer & "," & gsPort & ";Database=" & msDB & "; Trusted_Connection=True;"
        Else
            msConnectionString = "Server=" & gsServer & ";Database=" & msDB & "; Trusted_Connection=True;"
        End If

    End Sub

    ''' <summary>
    ''' Drops and recreates the encrypted stored procedures for report i: first one procedure per
    ''' prompt, then the report's own procedure .sSP, each followed by its grant.
    ''' </summary>
    Private Sub CreateSProcedure(ByVal i As Integer)

        Dim sSql As String = Nothing
        Dim sReturn As String = ""
        Dim sPromptSQL As String = ""
        Dim sPromptDeclare As String = ""
        Dim iPromptPos As Integer
        Dim y As Integer

        Try

            If gdExpiryDate <> #12:00:00 AM# Then
                sReturn = "if getdate() > '" & gsExpiryDate & "' select 'Ralrato Reporting has expired, Please contact Ralrato.' Else "
            End If
            mConn = New SqlConnection(msConnectionString)

            With gsListofReports(i)

                ' Create prompt dataset SP's if required
                If .iNumPrompts > 0 Then

                    ' The prompts for this report occupy goPrompts(iEntryPoint) through
                    ' goPrompts(iEntryPoint + iNumPrompts - 1).
                    iPromptPos = .iEntryPoint

                    For y = 1 To .iNumPrompts

                        ' gsPromptText must be set before CheckForSPExistance(True, i) and
                        ' GrantExecute(True, i) run, because both read the prompt name from it and
                        ' not from a parameter.
                        gsPromptText = goPrompts(iPromptPos).sPromptName
                        sPromptSQL = goPrompts(iPromptPos).sPromptSQL
                        sPromptDeclare = goPrompts(iPromptPos).sPromptDeclare
                        CheckForSPExistance(True, i)
                        sSql = "Create Procedure " & gsPromptText & " " & sPromptDeclare & " with ENCRYPTION as " & sReturn & " Begin " & sPromptSQL & " End"
                        mbCreated = False
                        ExecuteSQLStmt(sSql, gsPromptText)

                        If mbCreated Then
                            AddLine("Stored Procedure: " & gsPromptText & " Created.", enumLogType.Information)
                        Else
                            mbDataToBeCaptured = True
                            AddLine("Stored Procedure: " & gsPromptText & " needs to have data captured BEFORE this report can be created.", enumLogType.Information)

                            ' A failed prompt procedure records the report's name, not the prompt
                            ' procedure's name, in maReportsNeedingData.
                            maReportsNeedingData.Add(.sName)
                        End If


                        GrantExecute(True, i)
                        iPromptPos = iPromptPos + 1
                    Next
                End If

                CheckForSPExistance(False, i)
                ' An empty sSPDeclare produces a procedure with no parameter list.
                If .sSPDeclare <> "" Then
                    sSql = "Create Procedure " & .sSP & " " & .sSPDeclare & " with ENCRYPTION as " & sReturn & " Begin " & .sSPSQL & " End"
                Else
                    sSql = "Create Procedure " & .sSP & " with ENCRYPTION as " & sReturn & " Begin " & .sSPSQL & " End"
                End If

                mbCreated = False
                ExecuteSQLStmt(sSql, .sSP)

                If mbCreated Then
                    AddLine("Stored Procedure: " & .sSP & " Created.", enumLogType.Information)
                Else
                    mbDataToBeCaptured = True
                    AddLine("Stored Procedure: " & .sSP & " needs to have data captured BEFORE this report can be created.", enumLogType.Information)
                    maReportsNeedingData.Add(.sName)
                End If

                GrantExecute(False, i)

            End With
        Catch ex As SqlException

            ' SQL errors are logged with the full exception text; other errors are logged with the
            ' message only.
            AddLine("Sql ERROR: " & ex.ToString, enumLogType.Error)

        Catch ex As Exception
            AddLine("Error in CreateSProcedure: " & ex.Message, enumLogType.Error)

        End Try

    End Sub
    ''' <summary>
    ''' Grants EXECUTE on the report's procedure .sSP when bPrompt is False, or on the current
    ''' prompt procedure named in gsPromptText when it is True. webreport_approle is added for
    ''' "CM07".
    ''' </summary>
    Private Sub GrantExecute(ByVal bPrompt As Boolean, ByVal i As Integer)
        Dim sSql As String = Nothing

        With gsListofReports(i)

            If bPrompt = False Then
                If gsSCCMVer = "CM07" Then
                    sSql = "GRANT EXECUTE ON " & .sSP & " TO [webreport_approle], [smsschm_users]"

                Else
                    sSql = "GRANT EXECUTE ON " & .sSP & " TO  [smsschm_users]"
                End If
                ExecuteSQLStmt(sSql, .sSP)
                If mbCreated Then
                    AddLine("Stored Procedure: " & .sSP & " granted permission.", enumLogType.Information)

                Else
                    AddLine("Stored Procedure: " & .sSP & " NOT granted permission.", enumLogType.Information)
                End If
                ' Returns here so that the prompt grant below is never also issued for a
                ' non-prompt call.
                Exit Sub
            End If

            If gsSCCMVer = "CM07" Then
                sSql = "GRANT EXECUTE ON " & gsPromptText & " TO [webreport_approle], [smsschm_users]"

            Else
                sSql = "GRANT EXECUTE ON " & gsPromptText & " TO  [smsschm_users]"
            End If
            ExecuteSQLStmt(sSql, gsPromptText)
            If mbCreated Then
                AddLine("Stored Procedure: " & gsPromptText & " granted permission.", enumLogType.Information)

            Else
                AddLine("Stored Procedure: " & gsPromptText & " NOT granted permission.", enumLogType.Information)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Runs one non-query statement on mConn. Afterwards mbCreated is True unless execution raised
    ''' a SqlException, which is logged with sName appended. Opening the connection happens outside
    ''' the Try, so a connection failure reaches the caller and mbCreated stays True.
    ''' </summary>
    Public Sub ExecuteSQLStmt(ByVal sql As String, ByVal sName As String)
        mbCreated = True

        If mConn.State = ConnectionState.Open Then
            mConn.Close()
        End If
        ' The connection string is reassigned before every open, so a msConnectionString changed
        ' by GetDatabaseName takes effect on the next statement.
        mConn.ConnectionString = msConnectionString
        mConn.Open()
        mcmd = New SqlCommand(sql, mConn)

        Try
            mcmd.ExecuteNonQuery()
        Catch ex As SqlException
            AddLine(ex.Message & sName, enumLogType.Error)
            mbCreated = False
        End Try

        mcmd.Dispose()
        ' Closed after each statement, as callers replace mConn with a new connection.
        mConn.Close()

    End Sub

    ''' <summary>
    ''' Returns True when the query yields at least one row. Every row is read only to set the flag.
    ''' On any error, the value found before the failure is returned, which is False if it failed
    ''' before the first row.
    ''' </summary>
    Private Function ExecuteReader(ByVal sSql As String) As Boolean

        Dim dr As SqlDataReader
        Dim bDataFound As Boolean = False

        Try
            If mConn.State = ConnectionState.Open Then
                mConn.Close()
            End If
            mConn.ConnectionString = msConnectionString
            mConn.Open()

            mcmd = New SqlCommand(sSql, mConn)
            dr = mcmd.ExecuteReader
            While dr.Read()
                bDataFound = True
            End While
            dr.Close()
            mConn.Close()

            ExecuteReader = bDataFound

        Catch ex As Exception
            AddLine("Error in ExecuteReader: " & ex.Message, enumLogType.Error)
            ExecuteReader = bDataFound
        End Try

    End Function

    ''' <summary>
    ''' Drops procedure gsPromptText (prompt) or .sSP (report) when sysobjects lists it with type
    ''' 'P'. The name passed for logging is .sSP in both cases.
    ''' </summary>
    Private Sub CheckForSPExistance(ByVal bPrompt As Boolean, ByVal i As Integer)
        Dim sSql As String = Nothing
        With gsListofReports(i)

            If bPrompt Then
                sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & gsPromptText & "' AND type = 'P') DROP PROCEDURE " & gsPromptText
            Else

                sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & .sSP & "' AND type = 'P') DROP PROCEDURE " & .sSP
            End If

            ExecuteSQLStmt(sSql, .sSP)

        End With

    End Sub

    Private Sub GetSQLVersion()
        Dim sSql As String
        Dim dr As SqlDataReader

        Try

            AddLine("Starting GetSQLVersion", enumLogType.Information)
            mConn = New SqlConnection(msConnectionString)
            sSql = "Select @@Version"
            If mConn.State = ConnectionState.Open Then
                mConn.Close()
            End If

            mConn.ConnectionString = msConnectionString
            mConn.Open()

            mcmd = New SqlCommand(sSql, mConn)
            dr = mcmd.ExecuteReader

            While dr.Read()
                AddLine("SQL Version: " & dr.Item(0).ToString, enumLogType.Information)
                gsSQLVer = dr.Item(0).ToString
            End While
            dr.Close()
            mConn.Close()

        Catch ex As Exception
            AddLine("Error in GetSQLVersion: " & ex.Message, enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Drops and recreates the encrypted function sReportName. sReturn supplies the opening Begin,
    ''' and sSql is appended directly, so the body text must supply its own RETURN and closing End.
    ''' </summary>
    Private Sub CreateFunction(ByVal sReportName As String, ByVal sDeclare As String, ByVal sSql As String)

        Dim sCommand As String = Nothing
        Dim sReturn As String = Nothing

        If gdExpiryDate <> #12:00:00 AM# Then
            ' Functions cannot return a result set, so the expiry check uses return where the
            ' procedures use select.
            sReturn = "Begin if getdate() > '" & gsExpiryDate & "' return 'Ralrato Reporting has expired, Please contact Ralrato.' Else "
        Else
            sReturn = "Begin "
        End If

        mConn = New SqlConnection(msConnectionString)

        CheckForFNExistance(sReportName)

        If sDeclare <> "" Then
            sCommand = "Create Function " & sReportName & " " & sDeclare & " with ENCRYPTION as " & sReturn & sSql
        Else
            sCommand = "Create Function " & sReportName & " with ENCRYPTION as " & sReturn & sSql
        End If

        mbCreated = False
        ExecuteSQLStmt(sCommand, sReportName)

        If mbCreated Then

            AddLine("Report " & sReportName & " Created.", enumLogType.Information)
        Else
            mbDataToBeCaptured = True
            AddLine("Report " & sReportName & " needs to have data captured BEFORE this report can be created.", enumLogType.Information)

            maReportsNeedingData.Add(sReportName)
        End If

        sDeclare = ""

        ' ES_SplitList is granted SELECT, as a table-valued function; every other function is
        ' granted EXECUTE. Only smsschm_users is granted, whatever gsSCCMVer holds.
        If sReportName = "ES_SplitList" Then
            sCommand = "GRANT SELECT ON " & sReportName & " TO [smsschm_users]"

        Else
            sCommand = "GRANT EXECUTE ON " & sReportName & " TO [smsschm_users]"

        End If

        ' The grant's outcome is not logged here; only an SQL error message from ExecuteSQLStmt
        ' reaches the log.
        ExecuteSQLStmt(sCommand, sReportName)
    End Sub


End Module
