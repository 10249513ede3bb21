' Installs a set of Reporting Services reports, folders and inventory definitions for a site,
' driven by settings read from an XML file. Main resolves the log and XML locations, loads
' settings, and either shows the main form or finishes without it. Install then runs the setup
' steps in order: package creation, SQL view checks, synonym security, and report creation for
' each configured report server. The module shares one report service proxy and many module-level
' globals across these calls. SetSRSCredentials must run before any other call on the proxy,
' because it sets the proxy's address and credentials.
Imports System.Web.Services.Protocols
Imports EvleMex.ReportService2010
Imports System.Management
Imports System.IO
Imports System.Data.SqlClient
Imports EvleMex.com.ralratodownloads

Partial Module ReportsModule
    ''' <summary>
    ''' One proxy is shared by every Reporting Services call in this module. SetSRSCredentials sets
    ''' its Url and Credentials, so it must run before the folder, report and data source calls.
    ''' </summary>
    Private oRS2010 As New ReportService2010.ReportingService2010
    Private msDB As String
    Private msNameHolder As String
    Private msNameHolder1 As String
    Private msSiteCode As String
    Private mbDataToBeCaptured As Boolean
    Private msConnectionString As String
    Private mConn As SqlConnection = Nothing
    Private mcmd As SqlCommand = Nothing
    Private mbCreated As Boolean
    Private maReportsNeedingData As New ArrayList()
    Private Pkgid
    Private msPath As String
    Private msPathEdited As String
    Private msPathToEdit As String
    Private mbViewExists As Boolean
    Private msCurrServer As String
    Private msDestinationFolder As String
    Private msWMIScope As String
    Private msWMIMachine As String
    Private msTracking As TrackerData
    Private msTrackerWeb As Tracker_Service
    Public Const BOTHCLASSANDREPORT As Integer = 3
    'Hard coding the parentfolder here as it is only limited to ECM 2.0
    Private Const FOLDERNAME As String = "Ralrato Custom Reports"
    ''' <summary>
    ''' Windows Forms dialogs need a single-threaded apartment, so the entry point is marked for one
    ''' before frmMain is shown.
    ''' </summary>
    <STAThread()>
    Public Sub Main()
        'Get directory to writelogs
        GetLogFilePath()
        'Write intro into log file
        AddIntroToLogFile()
        'Get path of XML file, if that fails, then assume same as app
        GetDirectoryPath()
        'Read the Command line to identify if there is an XMLfile in command line (i.e. The commandline would have "/XML=EvleMex.xml")
        If ReadCommandLine("/XML") Then
            'Read the filename from command line
            gsXMLFile = ReadXMLFilename("XML")
        Else
            ' The XML file is looked up in three places: the /XML command-line value, then
            ' EvleMex.xml under gsDir, and finally EvleMex.xml beside the executable.
            gsXMLFile = gsDir & "\EvleMex.xml"
            'Does file exist at the default location, if not, use startup path.
            If (Not File.Exists(gsXMLFile) = True) Then
                'Get path of XMl file same as startup Applicaiton path
                gsXMLFile = Application.StartupPath & "\EvleMex.xml"
                AddLine("Using Application Startup Path for xml file location", enumLogType.Information)
            End If
        End If
        ReadNewXMLFileFormat()

        'Check if this is Site or primary server
        VerifySiteServer()

        ' gbSiteServer and gbCAS are read only after VerifySiteServer has run. Only site or
        ' central servers get the interactive dialog; any other server marks loading complete and
        ' logs completion with no user interface.
        If gbSiteServer Or gbCAS Then
            'User interface
            frmMain.ShowDialog()
        Else
            frmMain.LoadComplete()
            AddLine("Setup complete.", enumLogType.Information)
            AddLine("Time: " & Now.ToString, enumLogType.Information)
        End If
    End Sub

    Public Sub Install()

        Dim x As Integer

        Dim sNotCreated As String = ""
        'Grab SQL version
        GetSQLVersion()
        'Decide if the reports will be created for primary or sites
        CheckIndividualSetupNeeds()

        ' This flag is reset at the start of each run, so the warning shown at the end reflects
        ' only this run.
        mbDataToBeCaptured = False

        'Setup progress bar here for SRS install.  SRS reports count 2 for each report and 2 for base setups.
        frmMain.SetupProgress(gsReports.Count * 2 + 2)

        'Complete 1 in progress bar
        frmMain.IncrementProgress()
        'Complete 2 in progress bar
        frmMain.IncrementProgress()
        'Check and write lK to config.mof if the files have changed or there was no lk before
        'If settings are changed in SCCM, create the package and programs
        If gbCreatePackage Then
            ' The license key is written to the config files before the package is created, so the
            ' package and its programs pick up the current files.
            WriteLKToConfigFiles()
            CreatePackageandPrograms()
        End If
        'Check for SQL view and if not there, create it
        If gbCreateReports And (gbMOFEditRequired Or gbConfig Or gbSMS) Then
            'Force client action to record the change
            RunSCCMAction("Hardware Inventory Collection Cycle")
            'Wait 5 seconds for SCCM to push down the child site settings first
            System.Threading.Thread.Sleep(5000)
            ' The five-second pause after triggering hardware inventory gives child sites time to
            ' receive the settings before the view check runs.
            CheckForSQLView()
        End If

        If gbEditMOF Then
            SetSecurityonSynonyms()
        End If


        If gbCreateReports Then
            CreateBIReports()
            'Set everything up for SRS
            AddLine("gsSRSCount: " & gsSRSConnect.Count.ToString, enumLogType.Information)
            ' Every configured report server URL gets its own pass. SetupSRSReports repoints the
            ' shared proxy at that server, and gbConnectedToRP then holds only that server's
            ' connection result.
            For x = 0 To gsSRSConnect.Count - 1

                AddLine("Creating reports on: " & gsSRSConnect(x), enumLogType.Information)

                SetupSRSReports(x)
                'Loop through and create the individual reports
                If gbConnectedToRP = True Then
                    ' Each report gets one progress tick. This ticks only when the current server
                    ' connected, and CompleteProgress fills the bar at the end whatever count was
                    ' reached.
                    For Each sReport As Object In gsReports
                        CreateIndividualReports2(sReport.ToString)
                        frmMain.IncrementProgress()
                    Next
                End If
            Next

        End If

        frmMain.CompleteProgress()
        frmMain.LoadComplete()

        If mbDataToBeCaptured = True Then
            frmMain.WarningVisible()
        End If


        If sNotCreated <> "" Then
            'Display Which Reports Not Created
            MsgBox("Reports Not Created: " & sNotCreated, vbInformation, "Reports that need Data to be Captured")
            AddLine("Reports Not Created: " & sNotCreated, enumLogType.Information)
        End If

        AddLine("Setup complete.", enumLogType.Information)
        AddLine("Time: " & Now.ToString, enumLogType.Information)
    End Sub
    ''' <summary>
    ''' Sends one anonymous-schema setup record to the tracker web service. Any failure in the block
    ''' is logged as an error but does not set gbError.
    ''' </summary>
    Public Sub SendTrackerData()
        AddLine("Sending tracking", enumLogType.Information)
        Dim sSuccess As String
        msTracking = New TrackerData()
        'Tracker service data

        Try
            msTracking.sCompany = gsCompanyName
            msTracking.sLK = gsLicenseKey
            msTracking.sProduct = "Giveaway"
            msTracking.sSCCMVer = gsSCCMVer
            ' This keeps the text up to and including the first dash. For "SQL-2016", pos is 3 and
            ' "SQL-" is kept. With no dash, pos is -1 and an empty string is stored.
            Dim pos As Integer = gsSQLVer.IndexOf("-")
            msTracking.sSQLVer = gsSQLVer.Substring(0, pos + 1)
            msTracking.sOSVer = Environment.OSVersion.ToString
            ' Only the CM12 and CM07 version strings report RBA as "False"; every other value,
            ' including CM12R2 and CM16, reports "True".
            If (gsSCCMVer = "CM12" Or gsSCCMVer = "CM07") Then
                msTracking.sRBA = "False"
            Else
                msTracking.sRBA = "True"
            End If
            msTracking.sErrors = gbError.ToString()
            ' The remote flags compare the local DNS host name with the configured server names
            ' using ordinary case-sensitive string equality. A short name and a fully qualified
            ' name for the same host therefore count as remote.
            Dim hostname As String = System.Net.Dns.GetHostEntry("localhost").HostName
            If hostname <> gsSRSServer Then
                msTracking.sRemoteSSRS = "True"
            Else
                msTracking.sRemoteSSRS = "False"
            End If
            If hostname <> gsServer Then
                msTracking.sRemoteSQL = "True"
            Else
                msTracking.sRemoteSQL = "False"
            End If


            msTrackerWeb = New Tracker_Service()
            'Add this latest entry to the database 
            sSuccess = msTrackerWeb.AddSetupData(msTracking)
            AddLine("Tracking Success: " & sSuccess, enumLogType.Information)
        Catch ex As Exception
            AddLine("Tracker_Data not collected: " & ex.Message, enumLogType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Builds a one-element property array. The property is placed in the array before its fields
    ''' are set, which works because the proxy's Property type is a class, so the array holds the
    ''' same object.
    ''' </summary>
    Private Function CreateStandardProperties() As [Property]()
        Dim props(0) As [Property]
        Dim p As New [Property]()
        props(0) = p

        p.Name = "Demo"
        p.Value = "Sample"

        Return props
    End Function

    ''' <summary>
    ''' Connects the shared proxy to server j. Only if that connection succeeds does it create
    ''' folders and tick the two per-server progress steps.
    ''' </summary>
    Private Sub SetupSRSReports(ByVal j As Integer)
        SetSRSCredentials(j)
        If gbConnectedToRP = True Then
            frmMain.IncrementProgress()
            If gbCreateFolder Then
                OrganizeCreationofFolders()
            End If
            frmMain.IncrementProgress()
            AddLine("Finish Setting up for Reports.", enumLogType.Information)
        End If
    End Sub
    Private Sub OrganizeCreationofFolders()
        AddLine("Starting addition of SRS Folder for Ralrato Custom Reports", enumLogType.Information)
        Try


            Dim sWorkFolder As String = gsSRSFolder
            Dim sBaseFolder As String = gsSRSFolder
            Dim sParentFolder As String = gsParentFolder

            ' When the base folder contains "/", each nested level is created in turn. For base
            ' "A/B/C", the first pass creates B under /A and the second creates C under /A/B. When
            ' there is no "/", only the final call runs.
            If sWorkFolder.IndexOfAny("/") > -1 Then
                Dim pos As Integer
                Do While sWorkFolder.IndexOfAny("/") <> -1
                    pos = sWorkFolder.IndexOf("/")
                    ' The part of the base before the remainder's first "/", so that each pass
                    ' goes one segment deeper.
                    gsSRSFolder = sBaseFolder.Substring(0, sBaseFolder.Length - sWorkFolder.Length + pos)
                    sWorkFolder = sWorkFolder.Substring(pos + 1)
                    If sWorkFolder.IndexOfAny("/") > -1 Then
                        pos = sWorkFolder.IndexOf("/")
                        gsParentFolder = sWorkFolder.Substring(0, pos)
                    Else
                        gsParentFolder = sWorkFolder
                    End If


                    CreateSRSFolder()
                Loop
                ' For a base such as "A/B/C" the loop has created B under /A and C under /A/B; this
                ' step finds C there, and the next two lines restore the globals so later report
                ' paths use the full base and the original parent folder.
                pos = sBaseFolder.LastIndexOf("/")
                gsSRSFolder = sBaseFolder.Substring(0, pos)
                gsParentFolder = sBaseFolder.Substring(pos + 1)
                CreateSRSFolder()
                gsSRSFolder = sBaseFolder
                gsParentFolder = sParentFolder
            End If


            ' This call creates the configured parent folder inside the base, for example P under
            ' /A/B/C. Every report path built later assumes this folder exists.
            CreateSRSFolder()

        Catch ex As Exception
            AddLine("Error handler triggered in OrganizeCreationofFolders: " & ex.Message, enumLogType.Error)
            gbError = True
        End Try
    End Sub

    Private Sub CreateSRSReport(ByVal sRDLFile As String, ByVal sReportName As String)

        Dim stream As FileStream

        Dim bytes As Byte() = Nothing
        Dim warnings As ReportService2010.Warning() = Nothing

        Try

            'Get File with RDL file contents
            Dim rdlFilePath As String
            ' CM12R2 and CM16 read their RDL files from the RBAC subfolder; all other versions
            ' read from the RDL folder itself.
            If gsSCCMVer = "CM12R2" Or gsSCCMVer = "CM16" Then
                rdlFilePath = gsDir & "\RDL\RBAC\" & sRDLFile & ".rdl"
            Else
                rdlFilePath = gsDir & "\RDL\" & sRDLFile & ".rdl"
            End If
            stream = File.OpenRead(rdlFilePath)
            ' The buffer is sized to the whole file, and a single Read call fills it with the full
            ' report definition before upload.
            bytes = New [Byte](stream.Length - 1) {}
            stream.Read(bytes, 0, CInt(stream.Length))
            stream.Close()

            ' The overwrite argument is True, so running setup again replaces an existing report
            ' of the same name instead of failing.
            oRS2010.CreateCatalogItem("Report", sReportName, "/" & gsSRSFolder & "/" & gsParentFolder, True, bytes, Nothing, warnings)
            If Not warnings Is Nothing Then
                Dim errMessage As String = "A warning condition was encountered setting up the report '" & rdlFilePath & "'." & vbCrLf
                For Each warning As ReportService2010.Warning In warnings
                    errMessage += warning.Message & vbCrLf
                Next
                AddLine(errMessage, enumLogType.Warning)

            Else
                AddLine(sRDLFile & " SRS Report has been created.", enumLogType.Information)
            End If
            ' Warnings do not stop the process: the data source is bound either way, using the
            ' same folder path the report was uploaded to.
            Dim sReportPath As String = "/" & gsSRSFolder & "/" & gsParentFolder & "/" & sReportName
            SetReportDataSources(sReportPath)
        Catch ex As Exception
            AddLine("Error handle triggered in CreateSRSReport." & ex.Message, enumLogType.Error)
            gbError = True
        End Try
    End Sub

    ''' <summary>
    ''' Points the report's first data source at the shared data source with the fixed name under
    ''' the base folder. The outer catch covers only building the reference.
    ''' </summary>
    Private Sub SetReportDataSources(ByVal sReportName As String)
        Dim sPath As String
        Dim sDSReference As String = sReportName
        Dim dataSources As DataSource() = New DataSource(0) {}
        Try
            'create DS
            dataSources(0) = New DataSource()


            'Just convert the kit GUID to Reference.
            Dim dsRef As New DataSourceReference()


            sPath = "/" & gsSRSFolder & "/{5C6358F2-4BB6-4a1b-A16E-8D96795D8602}"

            dsRef.Reference = sPath
            dataSources(0).Item = dsRef

            'Here you set the DS on report
            Try
                Dim dscheck() As DataSource
                dscheck = oRS2010.GetItemDataSources(sReportName)
                ' SetItemDataSources matches data sources by name, so the name is copied from the
                ' report's existing first data source. A report with no data source makes
                ' dscheck(0) throw. That case is logged as information and not counted as an
                ' error.
                dataSources(0).Name = dscheck(0).Name
                oRS2010.SetItemDataSources(sDSReference, dataSources)
            Catch ex As Exception
                AddLine("There was no data source.", enumLogType.Information)

            End Try
        Catch ex As Exception
            AddLine("Error handle triggered in SetReportDataSource:" & ex.Message, enumLogType.Error)
            gbError = True
        End Try
    End Sub
    ''' <summary>
    ''' Marks the item at sPath as hidden in Reporting Services. Only SOAP faults are caught and
    ''' logged, with their detail XML; any other exception reaches the caller.
    ''' </summary>
    Public Sub HideReport(ByVal sPath As String)
        Dim items() As [Property] = New [Property](0) {}
        ' The credentials are reassigned here so the call runs as the current Windows user even if
        ' the proxy's credentials were changed earlier.
        oRS2010.Credentials = System.Net.CredentialCache.DefaultCredentials
        Dim item As New [Property]()
        item.Name = "Hidden"
        item.Value = "True"
        items(0) = item

        Try
            oRS2010.SetProperties(sPath, items)
            AddLine("Hide report: " & sPath, enumLogType.Information)
        Catch ex As SoapException
            AddLine(ex.Detail.OuterXml, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the second segment of a path into gsParentDS. "/A/B/C" becomes "A/B/C", then "B/C",
    ''' and finally "B". With only two segments, such as "/A/B", the second IndexOf returns -1.
    ''' Substring then throws, which is logged, and gsParentDS is left unchanged.
    ''' </summary>
    Private Sub SetParentFolder(ByVal sDS As String)
        Dim pos As Integer
        Dim sDSHolder As String
        Try
            sDS = sDS.Substring(1)
            pos = sDS.IndexOf("/")
            sDSHolder = sDS.Substring(pos + 1)
            pos = sDSHolder.IndexOf("/")
            MsgBox(pos.ToString)
            gsParentDS = sDSHolder.Substring(0, pos)
            MsgBox(gsParentDS)
        Catch ex As Exception
            AddLine("Error handle triggered in SetParentFolder." & ex.Message, enumLogType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Creates gsParentFolder under /gsSRSFolder unless it already exists, which makes repeated
    ''' runs harmless.
    ''' </summary>
    Private Sub CreateSRSFolder()
        Dim bExists As Boolean = False

        Try
            Try

                ' A successful listing is taken as proof that the folder exists. Any exception
                ' here, not just a missing folder, leads to a create attempt. That attempt then
                ' fails and is logged if the real cause was something else.
                oRS2010.ListChildren("/" & gsSRSFolder & "/" & gsParentFolder, True)
                bExists = True

            Catch r As Exception

                bExists = False
            End Try
            If bExists = False Then
                oRS2010.CreateFolder(gsParentFolder, "/" & gsSRSFolder, Nothing)
                AddLine("SRS " & gsParentFolder & "  created successfully.", enumLogType.Information)
            Else
                AddLine("SRS " & gsParentFolder & " folder already exists.", enumLogType.Information)
            End If

        Catch ex As Exception
            AddLine("Error handle triggered in CreateSRSFolder: " & ex.Message, enumLogType.Error)
            gbError = True
        End Try

    End Sub

    ''' <summary>
    ''' GetSystemPermissions is used only as a connection probe. It needs a reachable server and
    ''' accepted default credentials, and success sets the global gbConnectedToRP that callers check
    ''' before creating anything.
    ''' </summary>
    Private Sub SetSRSCredentials(ByVal j As Integer)
        Dim bConnected As Boolean = False
        Dim NewWebMethods As String

        AddLine("Setting up SRS Credentials", enumLogType.Information)
        Try
            ' The flag is set before the probe so that only an exception clears it.
            bConnected = True

            oRS2010.Url = gsSRSConnect(j)

            oRS2010.Credentials = System.Net.CredentialCache.DefaultCredentials
            oRS2010.GetSystemPermissions()
        Catch ex As Exception
            AddLine("Error when connecting to SRS URL: " & gsSRSConnect(j) & " " & ex.Message, enumLogType.Error)
            bConnected = False
        End Try
        If bConnected Then
            gbConnectedToRP = True
        Else
            ' A secure URL is never retried over plain http, which would send the credentials and
            ' the reports unprotected; a plain http URL is tried once more.
            If Not gsSRSConnect(j).StartsWith("https:", StringComparison.OrdinalIgnoreCase) Then
                Try
                    NewWebMethods = gsSRSConnect(j)
                    NewWebMethods = NewWebMethods.Replace("https:", "http:")
                    AddLine("Trying http: " & NewWebMethods, enumLogType.Information)
                    oRS2010.Url = NewWebMethods
                    oRS2010.Credentials = System.Net.CredentialCache.DefaultCredentials
                    oRS2010.GetSystemPermissions()
                    bConnected = True
                    gbConnectedToRP = True
                Catch ex As Exception
                    AddLine("Error when connecting to SRS URL: " & gsSRSConnect(j) & " " & ex.Message, enumLogType.Error)
                End Try
            End If
            ' When every attempt fails, the user is told and gbConnectedToRP is cleared. The
            ' caller then skips the reports for this server but still goes on to the next one.
            If Not bConnected Then
                AddLine("Unable to connect to SSRS on reporting point: " & gsSRSConnect(j) & ". REPORTS WILL NOT BE CREATED.", enumLogType.Warning)
                AddLine("If Unable to connect to SSRS Error message is displayed the error is likely to be related to Name resolution, Firewall issue or access rights. Please confirm that all items are working correctly from the site server. A quick test to confirm access is to use internet explorer and browse to http://<Your FQDN of you SSRS server>/ReportServer for example http://ssrs.ralrato.com/Reportserver", enumLogType.Warning)
                MsgBox("Unable to connect to SSRS on reporting point: " & gsSRSConnect(j) & ". REPORTS WILL NOT BE CREATED. Please see log file.")
                gbConnectedToRP = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads the reporting point's settings for msSiteCode from the site's WMI provider and fills
    ''' the base folder, the SSRS server name and the list of report server URIs.
    ''' </summary>
    Public Sub GetBaseFolder()

        Dim sWMIQuery As String
        Dim colWQLQuery As Object = Nothing

        Dim iURICount As Integer = 0
        Try
            ' The folder is cleared first, so if no matching property is found it stays empty
            ' rather than keeping an older value.
            gsSRSFolder = ""
            sWMIQuery = "Select Props from " & "SMS_SCI_SysResUse" & " where SiteCode='" & msSiteCode & "' and RoleName='" & "SMS SRS Reporting Point" & "'"
            colWQLQuery = goConnection.ExecQuery(sWMIQuery, , wbemFlagReturnImmediately)
            For Each inParam As Object In colWQLQuery
                For Each oProp1 As Object In inParam.props
                    ' Either property name supplies the folder. If both appear, the one enumerated
                    ' last wins.
                    If UCase(oProp1.propertyname) = "REPORT FOLDER" Or UCase(oProp1.propertyname) = "ROOTFOLDER" Then
                        gsSRSFolder = oProp1.value2.ToString
                    End If
                    If UCase(oProp1.propertyname) = "SERVER REMOTE NAME" Then
                        gsSRSServer = oProp1.value1.ToString
                    End If
                    If UCase(oProp1.propertyname) = "REPORTSERVERURI" Then
                        iURICount = iURICount + 1
                        ' Each match grows the array by one slot, and URIs are stored from index
                        ' 1. Index 0 is never filled, so with two URIs the array has slots 0 to 2.
                        ReDim Preserve gsReportServerURI(iURICount)
                        gsReportServerURI(iURICount) = oProp1.value2.ToString
                        AddLine("Report Server URI: " & gsReportServerURI(iURICount), enumLogType.Information)
                    End If
                Next
            Next


            AddLine("SSRS Server: " & gsSRSServer, enumLogType.Information)
            AddLine("Base folder: " & gsSRSFolder, enumLogType.Information)
        Catch
            ' The bare Catch discards the exception details, so only the failure itself is logged
            ' and flagged.
            AddLine("Error handler triggered in GetBaseFolder.", enumLogType.Error)
            gbError = True
        End Try

    End Sub
    ''' <summary>
    ''' Each MOF file is fully written and closed before it is uploaded, so the upload reads
    ''' complete content.
    ''' </summary>
    Private Sub WriteMOFToFiles()
        WriteAppEdit()
        UploadMOFEdit(gsDir & "\MOF\App.mof")
        WritePackageEdit()
        UploadMOFEdit(gsDir & "\MOF\Package.mof")

    End Sub
    ''' <summary>
    ''' Writes the MOF class definition that adds the application inventory class to hardware
    ''' inventory reporting. Id, IsMachineTarget and Revision together form the key.
    ''' </summary>
    Private Sub WriteAppEdit()
        Dim sPath As String
        sPath = gsDir & "\MOF\App.mof"
        ' StreamWriter opens the file for overwrite, so each run replaces App.mof instead of
        ' appending to it.
        Dim writer As StreamWriter = New StreamWriter(sPath)
        writer.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Application""), SMS_Class_ID(""Ralrato|ESP_CM12Application|1.0""),")
        ' Visual Basic treats backslashes in strings literally and turns doubled quotes into
        ' single quotes. The namespace line is therefore written exactly as shown, with its
        ' escaping left for the MOF compiler to read.
        writer.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        writer.WriteLine("")
        writer.WriteLine("class ESP_CM12Application : SMS_Class_Template")
        writer.WriteLine("{")
        writer.WriteLine("[SMS_Report (TRUE), key" & vbTab & "] string" & vbTab & "Id;")
        writer.WriteLine("[SMS_Report (TRUE), key" & vbTab & "] string" & vbTab & "IsMachineTarget;")
        writer.WriteLine("[SMS_Report (TRUE), key" & vbTab & "] string" & vbTab & "Revision;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "InstallState;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "IsPreflightOnly;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] DateTime" & vbTab & "LastEvalTime;")
        writer.WriteLine("[SMS_Report (True)" & vbTab & vbTab & "] DateTime" & vbTab & "LastInstallTime;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "Name;")
        writer.WriteLine("[SMS_Report (True)" & vbTab & vbTab & "] DateTime" & vbTab & "ReleaseDate;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "Publisher;")
        writer.WriteLine("[SMS_Report (True)" & vbTab & vbTab & "] DateTime" & vbTab & "StartTime;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "SoftwareVersion;")
        writer.WriteLine("[SMS_Report (TRUE)" & vbTab & vbTab & "] string" & vbTab & "UserUIExperience;")
        writer.WriteLine("};")
        writer.WriteLine("")
        ' Closing flushes the buffered text. The upload in WriteMOFToFiles depends on this
        ' happening first.
        writer.Close()
        AddLine("App Mof file written", enumLogType.Information)
    End Sub

End Module
