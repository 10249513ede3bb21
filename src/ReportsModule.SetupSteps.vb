' Runs the setup steps for installing custom reports on a configuration management site. It reads
' and writes the registry, queries and creates objects over the site's WMI connection
' (goConnection), and creates SQL functions and report definitions. Most steps share module-level
' state. gsDir supplies the base path for every file read here, gsSCCMVer picks version-specific
' files and grants, and goConnection carries the WMI calls. GetDirectoryPath and
' CollectAllInfoRequired therefore have to run before the steps that use those values. Failures
' are logged through AddLine rather than raised, so a failed step does not stop the steps after
' it.
Imports System.Data.SqlClient
Imports System.Management
Imports Microsoft.Win32
Imports System.IO

Partial Module ReportsModule

    ''' <summary>
    ''' Checks the handshake between CM and the SSRS server
    ''' </summary>
    Private Sub CheckOnBIReports()
        Dim oKey As RegistryKey
        Dim sVal As String

        Try
            ' Both names are trimmed and upper-cased before comparing, so " siteserver " matches a
            ' machine named "SITESERVER". A match reads the local registry; anything else goes
            ' over remote registry access.
            If msCurrServer.Trim.ToUpper = My.Computer.Name.Trim.ToUpper Then
                'Local server, check locally
                oKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                ' The subkey is opened writable even though it is only read. If write access is
                ' denied, an exception is raised and ends in the Catch. A missing subkey returns
                ' Nothing, which sends the code to the 64-bit view.
                oKey = oKey.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)

                If Not oKey Is Nothing Then
                    sVal = oKey.GetValue("SRSInitializeState")
                Else
                    'see if it's a 64 bit 
                    oKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    ' If the subkey is absent from the 64-bit view as well, oKey is Nothing and
                    ' GetValue throws, so the Catch logs the error and the label is left
                    ' unchanged.
                    oKey = oKey.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                    sVal = oKey.GetValue("SRSInitializeState")
                End If
            Else
                'check the remote server
                oKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry32)
                ' OpenRemoteBaseKey needs the remote registry to be reachable on msCurrServer. If
                ' it is not, an exception goes straight to the Catch without trying either view.
                oKey = oKey.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)

                If Not oKey Is Nothing Then
                    sVal = oKey.GetValue("SRSInitializeState")
                Else
                    'see if it's a 64 bit 
                    oKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry64)
                    oKey = oKey.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                    sVal = oKey.GetValue("SRSInitializeState")
                End If
            End If

            ' sVal is a string compared to numbers, so a non-numeric value throws and is caught. 0
            ' means uploaded but not yet active, 1 means active, and any other value is an upload
            ' error, logged and shown on the label.
            If sVal = 0 Then
                AddLine("Power BI Reports have been uploaded. Please wait 15-20 minutes for them to be active.", enumLogType.Information)

                frmMain.lblBI.Text = "Power BI Reports have been uploaded. Please wait 15-20 minutes for them to be active."
            ElseIf sVal = 1 Then
                AddLine("Power BI Reports have been uploaded and are now active.", enumLogType.Information)
                ' An active state hides the label entirely, where the other two outcomes overwrite
                ' its text.
                frmMain.lblBI.Visible = False
            Else
                AddLine("There were errors in the upload of the Power BI reports: " & sVal, enumLogType.Information)
                frmMain.lblBI.Text = "There were errors in the upload of the Power BI reports: " & sVal
            End If
        Catch ex As Exception
            AddLine("Error in CheckOnBIReports: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the view name used by later steps and then runs only the MOF steps whose global flags
    ''' are set. Each flag is checked on its own, so both uploads can run in one call.
    ''' </summary>
    Private Sub CheckIndividualSetupNeeds()
        gsViewName = "v_GS_PowerShell0"

        If gbSMS Then
            UploadMOFEdit(gsDir & "\MOF\sms.mof")
        End If

        If gbConfig Then
            WriteConfigMOFs()
        End If

        If gbEditMOF Then
        End If
    End Sub

    ''' <summary>
    ''' Builds one requested report, plus every later report linked to it, from the 1-based
    ''' gsListofReports table filled elsewhere. Any exception sets gbError, which the caller can
    ''' check after the loop.
    ''' </summary>
    Private Sub CreateIndividualReports(sReport As String)
        Dim iCount As Integer, iInnerCount As Integer
        Dim iPos As Integer

        Try
            iPos = sReport.IndexOf("=*")

            ' The name follows the "=*" marker, so "Report=*Inventory" gives iPos 6 and
            ' Substring(8) yields "Inventory". Without the marker IndexOf returns -1 and
            ' Substring(1) just drops the first character.
            sReport = sReport.Substring(iPos + 2)
            AddLine("Creating: " & sReport, enumLogType.Information)
            ' The scan does not stop at the first match, so two entries with the same name would
            ' each be built.
            For iCount = 1 To giReportCount
                If sReport = gsListofReports(iCount).sName Then
                    'Step 1: Get the correct SQL and Stored procedures created.
                    If gsListofReports(iCount).sSPSQL <> "" Then
                        ' The stored procedure is created before the report because the report's
                        ' SQL is taken from the same entry.
                        CreateSProcedure(iCount)
                    End If
                    If gsListofReports(iCount).bSRS Then
                        ' gsParentFolder is a shared global that is set here. It is reused below
                        ' in the hidden report paths for the linked entries.
                        gsParentFolder = gsListofReports(iCount).sCategory
                        CreateSRSReport(gsListofReports(iCount).sRDL, gsListofReports(iCount).sName)

                        If gsListofReports(iCount).iLink > 0 Then
                            ' Only entries after the current one are checked for the same iLink. A
                            ' linked group is therefore built in full only when the first member
                            ' of the group is the one requested.
                            For iInnerCount = iCount + 1 To giReportCount
                                If gsListofReports(iCount).iLink = gsListofReports(iInnerCount).iLink Then
                                    AddLine("Creating: " & gsListofReports(iInnerCount).sName, enumLogType.Information)
                                    AddLine("Link: " & gsListofReports(iCount).iLink.ToString & " " & gsListofReports(iInnerCount).iLink.ToString, enumLogType.Information)

                                    If gsListofReports(iInnerCount).sSPSQL <> "" Then
                                        CreateSProcedure(iInnerCount)
                                    End If

                                    CreateSRSReport(gsListofReports(iInnerCount).sRDL, gsListofReports(iInnerCount).sName)
                                    ' Linked reports are created and then hidden under
                                    ' /gsSRSFolder/gsParentFolder/name, so only the requested
                                    ' report stays visible in the folder.
                                    HideReport("/" & gsSRSFolder & "/" & gsParentFolder & "/" & gsListofReports(iInnerCount).sName)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            AddLine("Error handler triggered in CreateIndividualReports: " & ex.Message, enumLogType.Error)
            gbError = True
        End Try
    End Sub

    ''' <summary>
    ''' Creates the table-valued SQL function ES_SplitList, which turns a comma-separated list into
    ''' one trimmed row per item. Tracing 'a, b': a comma is appended to give 'a, b,'. The row 'a'
    ''' is taken and the text becomes ' b,'. The row 'b' is taken, and since no text follows that
    ''' comma the text is set to ',' and the loop ends. An empty input becomes ',' at once and
    ''' returns no rows.
    ''' </summary>
    Private Sub CreateSplitFuntion()
        Dim sName As String
        Dim sParms As String
        Dim sSql As String

        sName = "ES_SplitList"
        sParms = "(@InputString VARCHAR(max), @SplitChar CHAR(5)) RETURNS @ValuesList TABLE (param varchar (255))"
        sSql = "DECLARE @ListValue VARCHAR(max) " &
        "DECLARE @t VARCHAR(max) " &
        "SET @InputString = @InputString + ',' " &
        "WHILE @InputString != ',' " &
        "BEGIN " &
        "SELECT @ListValue = rtrim(ltrim(SUBSTRING(@InputString , 1, CHARINDEX(',', @InputString)-1))) " &
        "INSERT INTO @ValuesList SELECT @ListValue " &
        "IF LEN(SUBSTRING(@InputString, CHARINDEX(',', @InputString), LEN(@InputString) - CHARINDEX(',', @InputString))) > 1 " &
        "BEGIN " &
        "SELECT @InputString  = SUBSTRING(@InputString, " &
        "CHARINDEX(',', @InputString)+ 1 , " &
        "LEN(@InputString) - CHARINDEX(',', @InputString)) " &
        "End " &
        "ELSE BEGIN SELECT @InputString = ',' End " &
        "End " &
        "Return end"

        ' CreateFunction receives the name, the parameter and return clause, and the body as
        ' separate strings and assembles the statement itself.
        CreateFunction(sName, sParms, sSql)

        AddLine("Split Function created.", enumLogType.Information)
    End Sub

    ''' <summary>
    ''' The configuration item and baseline are created only when CheckForCI does not report both as
    ''' present. The baseline MOF edit is added on every call either way.
    ''' </summary>
    Private Sub AddCI_Baseline()
        If Not CheckForCI() Then
            CreateCI_Baseline()
        End If
        AddBaselineMOFEdit()
    End Sub

    ''' <summary>
    ''' Returns True only when both the configuration item and the baseline are found by display
    ''' name. The baseline is searched for only after the item is found. On any exception the result
    ''' stays False, so AddCI_Baseline goes on to create them.
    ''' </summary>
    Private Function CheckForCI() As Boolean
        Dim bCI = False
        Dim sWMI As String
        Dim oTmpObj As Object
        Dim bFound As Boolean = False

        Try
            bCI = False

            sWMI = "Select * from SMS_ConfigurationItem"

            ' Uses goConnection, so CollectAllInfoRequired has to have connected to WMI before
            ' this runs.
            oTmpObj = goConnection.ExecQuery(sWMI, , wbemFlagReturnImmediately)

            For Each i In oTmpObj
                If i.LocalizedDisplayName.ToString = "Ralrato Local Account CI" Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then
                For Each i In oTmpObj
                    If i.LocalizedDisplayName.ToString = "Ralrato Local Account Baseline" Then
                        bCI = True
                        Exit For
                    End If
                Next
            End If

            If bCI Then
                AddLine("CI and Baseline already exist", enumLogType.Information)
            Else
                AddLine("CI and Baseline do not exist", enumLogType.Information)
            End If

        Catch ex As Exception
            AddLine("Error in CheckForCI: " & ex.Message, enumLogType.Error)

        End Try

        Return bCI
    End Function

    ''' <summary>
    ''' Creates the configuration item and then the baseline. Each is made by reading an XML
    ''' definition from gsDir and saving it as a new SMS_ConfigurationItem instance. If the first
    ''' save succeeds and a later step throws, the item exists without the baseline.
    ''' </summary>
    Private Sub CreateCI_Baseline()
        Dim sXMLFile As String = ""
        Dim sXML As String
        Dim oElement As Object

        Try
            AddLine("Starting Creation", enumLogType.Information)
            ' Only "CM07" and "CM12" choose a file. Any other value leaves the path empty,
            ' ReadAllText throws, and nothing is created.
            Select Case gsSCCMVer
                Case "CM07"
                    sXMLFile = gsDir & "\CM07-CI.xml"
                Case "CM12"
                    sXMLFile = gsDir & "\CM12SP1-CI.xml"
            End Select

            sXML = File.ReadAllText(sXMLFile)
            ' SpawnInstance_ makes an unsaved instance of the class. Setting SDMPackageXML
            ' supplies its whole definition, and Put_ writes it to the site.
            oElement = goConnection.Get("SMS_ConfigurationItem").SpawnInstance_
            oElement.SDMPackageXML = sXML
            oElement.Put_()
            oElement = Nothing

            Select Case gsSCCMVer
                Case "CM07"
                    sXMLFile = gsDir & "\CM07-Baseline.xml"
                Case "CM12"
                    sXMLFile = gsDir & "\CM12SP1-Baseline.xml"
            End Select

            sXML = File.ReadAllText(sXMLFile)
            ' The baseline is also saved through the SMS_ConfigurationItem class, with only the
            ' XML content differing from the item above.
            oElement = goConnection.Get("SMS_ConfigurationItem").SpawnInstance_
            oElement.SDMPackageXML = sXML
            oElement.Put_()

            AddLine("Finished Creation", enumLogType.Information)

        Catch ex As Exception
            AddLine("Error in CreateCI_Baseline: " & ex.Message, enumLogType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Creates the scalar SQL function ES_Lang_HEX, which maps a language ID string to a display
    ''' name, for example '0409' to 'English (United States)'. The match is on the exact string, so
    ''' '409' finds no case and returns 'Unknown', as does any code not listed.
    ''' </summary>
    Private Sub CreateLangFunction()
        Dim sName As String
        Dim sParms As String
        Dim sSql As String

        sName = "ES_Lang_HEX"
        sParms = "(@langID varchar(250)) RETURNS Varchar(250)"
        sSql = "Begin select @langID=Case @langID " &
                "when '0'    then 'Neutral' " &
                "when '0000' then 'Neutral' " &
                "when '0401' then 'Arabic (Saudi Arabia)' " &
                "when '0402' then 'Bulgarian' " &
                "when '0403' then 'Catalan' " &
                "when '0404' then 'Chinese (Taiwan)' " &
                "when '0405' then 'Czech' " &
                "when '0406' then 'Danish' " &
                "when '0407' then 'German (Germany)' " &
                "when '0408' then 'Greek' " &
                "when '0409' then 'English (United States)' " &
                "when '040A' then 'Spanish (Traditional Sort)' " &
                "when '040B' then 'Finnish' " &
                "when '040C' then 'French (France)' " &
                "when '040D' then 'Hebrew' " &
                "when '040E' then 'Hungarian' " &
                "when '040F' then 'Icelandic' " &
                "when '0410' then 'Italian (Italy)' " &
                "when '0411' then 'Japanese' " &
                "when '0412' then 'Korean' " &
                "when '0413' then 'Dutch (Netherlands)' " &
                "when '0414' then 'Norwegian (Bokmal)' " &
                "when '0415' then 'Polish' " &
                "when '0416' then 'Portuguese (Brazil)' " &
                "when '0417' then 'Rhaeto-Romanic' " &
                "when '0418' then 'Romanian' " &
                "when '0419' then 'Russian' " &
                "when '041A' then 'Croatian' " &
                "when '041B' then 'Slovak' " &
                "when '041C' then 'Albanian' " &
                "when '041D' then 'Swedish' " &
                "when '041E' then 'Thai' " &
                "when '041F' then 'Turkish' " &
                "when '0420' then 'Urdu' " &
                "when '0421' then 'Indonesian' " &
                "when '0422' then 'Ukrainian' " &
                "when '0423' then 'Belarusian' " &
                "when '0424' then 'Slovenian' " &
                "when '0425' then 'Estonian' " &
                "when '0426' then 'Latvian' " &
                "when '0427' then 'Lithuanian' " &
                "when '0428' then 'Tajik' " &
                "when '0429' then 'Farsi' " &
                "when '042A' then 'Vietnamese' " &
                "when '042B' then 'Armenian' " &
                "when '042C' then 'Azeri (Latin)' " &
                "when '042D' then 'Basque' " &
                "when '042E' then 'Sorbian' " &
                "when '042F' then 'FYRO Macedonian' " &
                "when '0430' then 'Sesotho' " &
                "when '0431' then 'Tsonga' " &
                "when '0432' then 'Tswana' " &
                "when '0433' then 'Venda' " &
                "when '0434' then 'Xhosa' " &
                "when '0435' then 'Zulu' " &
                "when '0436' then 'Afrikaans' " &
                "when '0437' then 'Georgian' " &
                "when '0438' then 'Faroese' " &
                "when '0439' then 'Hindi' " &
                "when '043A' then 'Maltese' " &
                "when '043B' then 'Sami Lappish' " &
                "when '043C' then 'Gaelic Scotland' " &
                "when '043D' then 'Yiddish' " &
                "when '043E' then 'Malay (Malaysia)' " &
                "when '043F' then 'Kazakh' " &
                "when '0440' then 'Kyrgyz (Cyrillic)' " &
                "when '0441' then 'Swahili' " &
                "when '0442' then 'Turkmen' " &
                "when '0443' then 'Uzbek (Latin)' " &
                "when '0444' then 'Tatar' " &
                "when '0445' then 'Bengali' " &
                "when '0446' then 'Punjabi' " &
                "when '0447' then 'Gujarati' " &
                "when '0448' then 'Oriya' " &
                "when '0449' then 'Tamil' " &
                "when '044A' then 'Telugu' " &
                "when '044B' then 'Kannada' " &
                "when '044C' then 'Malayalam' " &
                "when '044D' then 'Assamese' " &
                "when '044E' then 'Marathi' " &
                "when '044F' then 'Sanskrit' " &
                "when '0450' then 'Mongolian (Cyrillic)' " &
                "when '0451' then 'Tibetan' " &
                "when '0452' then 'Welsh' " &
                "when '0453' then 'Khmer' " &
                "when '0454' then 'Lao' " &
                "when '0455' then 'Burmese' " &
                "when '0456' then 'Galician' " &
                "when '0457' then 'Konkani' " &
                "when '0458' then 'Manipuri' " &
                "when '0459' then 'Sindhi' " &
                "when '045A' then 'Syriac' " &
                "when '045B' then 'Sinhalese (Sri Lanka)' " &
                "when '045E' then 'Amharic (Ethiopia)' " &
                "when '0460' then 'Kashmiri' " &
                "when '0461' then 'Nepali' " &
                "when '0462' then 'Frisian (Netherlands)' " &
                "when '0464' then 'Filipino' " &
                "when '0465' then 'Divehi' " &
                "when '0466' then 'Edo' " &
                "when '0470' then 'Igbo (Nigeria)' " &
                "when '0474' then 'Guarani (Paraguay)' " &
                "when '0476' then 'Latin' " &
                "when '0477' then 'Somali' " &
                "when '0481' then 'Maori (New Zealand)' " &
                "when '04FF' then 'HID (Human Interface Device)' " &
                "when '0801' then 'Arabic (Iraq)' " &
                "when '0804' then 'Chinese (PRC)' " &
                "when '0807' then 'German (Switzerland)' " &
                "when '0809' then 'English (United Kingdom)' " &
                "when '080A' then 'Spanish (Mexico)' " &
                "when '080C' then 'French (Belgium)' " &
                "when '0810' then 'Italian (Switzerland)' " &
                "when '0813' then 'Dutch (Belgium)' " &
                "when '0814' then 'Norwegian (Nynorsk)' " &
                "when '0816' then 'Portuguese (Portugal)' " &
                "when '0818' then 'Romanian (Moldova)' " &
                "when '0819' then 'Russian Moldova' " &
                "when '081A' then 'Serbian (Latin)' " &
                "when '081D' then 'Swedish (Finland)' " &
                "when '082C' then 'Azeri (Cyrillic)' " &
                "when '083C' then 'Gaelic Ireland' " &
                "when '083E' then 'Malay (Brunei Darussalam)' " &
                "when '0843' then 'Uzbek (Cyrillic)' " &
                "when '0845' then 'Bengali (Bangladesh)' " &
                "when '0C01' then 'Arabic (Egypt)' " &
                "when '0C04' then 'Chinese (Hong Kong S.A.R.)' " &
                "when '0C07' then 'German (Austria)' " &
                "when '0C09' then 'English (Australia)' " &
                "when '0C0A' then 'Spanish (International Sort)' " &
                "when '0C0C' then 'French (Canada)' " &
                "when '0C1A' then 'Serbian (Cyrillic)' " &
                "when '1001' then 'Arabic (Libya)' " &
                "when '1004' then 'Chinese (Singapore)' " &
                "when '1007' then 'German (Luxembourg)' " &
                "when '1009' then 'English (Canada)' " &
                "when '100A' then 'Spanish (Guatemala)' " &
                "when '100C' then 'French (Switzerland)' " &
                "when '101A' then 'Croatian (Bosnia/Herzegovina' " &
                "when '1401' then 'Arabic (Algeria)' " &
                "when '1404' then 'Chinese (Macau S.A.R.)' " &
                "when '1407' then 'German (Liechtenstein)' " &
                "when '1409' then 'English (New Zealand)' " &
                "when '140A' then 'Spanish (Costa Rica)' " &
                "when '140C' then 'French (Luxembourg)' " &
                "when '141A' then 'Bosnian (Bosnia/Herzegovina)' " &
                "when '1801' then 'Arabic (Morocco)' " &
                "when '1809' then 'English (Ireland)' " &
                "when '180A' then 'Spanish (Panama)' " &
                "when '180C' then 'French (Monaco)' " &
                "when '1C01' then 'Arabic (Tunisia)' " &
                "when '1C09' then 'English (South Africa)' " &
                "when '1C0A' then 'Spanish (Dominican Republic)' " &
                "when '1C0C' then 'French (West Indies)' " &
                "when '2001' then 'Arabic (Oman)' " &
                "when '2009' then 'English (Jamaica)' " &
                "when '200A' then 'Spanish (Venezuela)' " &
                "when '2401' then 'Arabic (Yemen)' " &
                "when '2409' then 'English (Caribbean)' " &
                "when '240A' then 'Spanish (Colombia)' " &
                "when '240C' then 'French (Congo, DRC)' " &
                "when '2801' then 'Arabic (Syria)' " &
                "when '2809' then 'English (Belize)' " &
                "when '280A' then 'Spanish (Peru)' " &
                "when '280C' then 'French (Senegal)' " &
                "when '2C01' then 'Arabic (Jordan)' " &
                "when '2C09' then 'English (Trinidad)' " &
                "when '2C0A' then 'Spanish (Argentina)' " &
                "when '2C0C' then 'French (Cameroon)' " &
                "when '3001' then 'Arabic (Lebanon)' " &
                "when '3009' then 'English (Zimbabwe)' " &
                "when '300A' then 'Spanish (Ecuador)' " &
                "when '300C' then 'French (Cote dIvoire)' " &
                "when '3401' then 'Arabic (Kuwait)' " &
                "when '3409' then 'English (Philippines)' " &
                "when '340A' then 'Spanish (Chile)' " &
                "when '340C' then 'French (Mali)' " &
                "when '3801' then 'Arabic (U.A.E.)' " &
                "when '380A' then 'Spanish (Uruguay)' " &
                "when '380C' then 'French (Morocco)' " &
                "when '3C01' then 'Arabic (Bahrain)' " &
                "when '3C0A' then 'Spanish (Paraguay)' " &
                "when '4001' then 'Arabic (Qatar)' " &
                "when '4009' then 'English (India)' " &
                "when '400A' then 'Spanish (Bolivia)' " &
                "when '440A' then 'Spanish (El Salvador)' " &
                "when '480A' then 'Spanish (Honduras)' " &
                "when '4C0A' then 'Spanish (Nicaragua)' " &
                "when '500A' then 'Spanish (Puerto Rico)' " &
                "when 'FFFF' then 'Any' " &
                "else 'Unknown' " &
                "end End Return @langID end"

        CreateFunction(sName, sParms, sSql)
    End Sub

    ''' <summary>
    ''' Creates the scalar SQL function ES_ValidSerialNumber, which returns an empty string for
    ''' serial numbers that are placeholders rather than real values, and otherwise returns the
    ''' input, sometimes with characters removed. It runs the statements itself instead of calling
    ''' CreateFunction, so that it can add an expiry check and record whether the create succeeded.
    ''' </summary>
    Private Sub CreateValidSerialNumberFunction()
        Dim sParms As String
        Dim sCount As String = Nothing
        Dim sSql As String = Nothing
        Dim sName As String
        Dim sBody As String

        sName = "ES_ValidSerialNumber"
        ' Order matters after the CASE list. Hyphens are removed before the length test, so '-AB'
        ' becomes 'AB' and then '' because it is under 4 characters. Dots are removed after that
        ' test, so '.ABC' passes with length 4 and returns 'ABC'.
        sBody = "Begin Select @NValidSerialNumber = Case @NValidSerialNumber when 'Chassis Serial Number' then ''" &
                " when 'SYS-1234567890' then ''" &
                " when 'xxxxxxxxxxx' then ''" &
                " when 'xxxxxxxxxx' then ''" &
                " when 'EVAL' then ''" &
                " when ' ' then ''" &
                " when 'N/A' then ''" &
                " when '00000000' then ''" &
                " when 'S0000000' then ''" &
                " when '1234567890' then ''" &
                " when 'Not Available' Then ''" &
                " when '1111111111' Then ''" &
                " when 'Dell' Then ''" &
                " when 'None' Then ''" &
                " when 'SN-12345' Then ''" &
                " when 'MB-1234567890' Then ''" &
                " when 'SYS-123456789' Then ''" &
                " when '0000000000' Then ''" &
                " When '0000000' Then ''" &
                " when '123456890' Then ''" &
                " when '0000000' Then ''" &
                " when 'SA00000001' Then ''" &
                " when 'CSN12345678901234567' Then ''" &
                " when 'SSN12345678901234567' Then ''" &
                " " & vbTab & "when 'BSN12345678901234567' Then ''" &
                " when 'To Be Filled By O.E.M.' Then ''" &
                " when 'To be Filled' Then ''" &
                " " & vbTab & "when 'ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ' Then ''" &
                " when '0123456789ABCDE' Then ''" &
                " when '0000A00000' Then ''" &
                " " & vbTab & "when '12345678' Then ''" &
                " when '123456789ABC' Then ''" &
                " when '12345689000' Then ''" &
                " " & vbTab & "when 'System Serial Number' Then ''" &
                " when 'FIELD' Then ''" &
                " when '1111111111' Then ''" &
                " " & vbTab & "when 'FFFFFFFF' Then ''" &
                vbTab & "else @NValidSerialNumber" &
                " End" &
                " If (@NValidSerialNumber like 'ÿ%') set @NValidSerialNumber = Replace(@NValidSerialNumber,'ÿ','')" &
                " If (@NValidSerialNumber like '%12345678%') set @NValidSerialNumber = ''" &
                " If (@NValidSerialNumber like '-%') set @NValidSerialNumber = Replace(@NValidSerialNumber,'-','')" &
                " if (len(@NValidSerialNumber) <4)" & vbTab & "set @NValidSerialNumber = ''" &
                " If (@NValidSerialNumber like '.%') set @NValidSerialNumber = Replace(@NValidSerialNumber,'.','')" &
                vbTab & "Return @NValidSerialNumber" &
                " End"

        sParms = "(@NValidSerialNumber varchar(100)) returns varchar(100)"

        ' When an expiry date is set, the body is prefixed with a date test. Past that date the
        ' function selects a message and skips its body. Without a date, sCount stays Nothing and
        ' adds nothing to the concatenation.
        If gdExpiryDate <> Nothing Then
            sCount = "if getdate() > '" & gsExpiryDate & "' select 'Ralrato Reporting has expired, Please contact Ralrato.' Else "
        End If

        ' A new connection from msConnectionString replaces whatever mConn held before the
        ' statements below run.
        mConn = New SqlConnection(msConnectionString)

        ' Any existing scalar function (type 'FN') of this name is dropped first, so that the
        ' CREATE below does not fail on a name conflict when setup is rerun.
        sSql = "IF EXISTS (SELECT name FROM sysobjects WHERE name = '" & sName & "' AND type = 'FN') DROP FUNCTION " & sName
        ExecuteSQLStmt(sSql, sName)

        If sParms <> "" Then
            ' sParms is always set above, so this branch is the one that runs. WITH ENCRYPTION
            ' stores the function so that its definition text is not readable from the database
            ' catalog.
            sSql = "Create Function " & sName & " " & sParms & " with ENCRYPTION as " & sCount & sBody
        Else
            sSql = "Create Function " & sName & " with ENCRYPTION as " & sCount & sBody
        End If

        AddLine("Sql: " & sSql, enumLogType.Information)

        ' The flag is reset so that the check below reflects only the CREATE statement. It is set
        ' outside this method, during ExecuteSQLStmt's run.
        mbCreated = False

        ExecuteSQLStmt(sSql, sName)

        If mbCreated Then
            AddLine("Report " & sName & " Created.", enumLogType.Information)
        Else
            ' A failed create is not treated as fatal. The name is queued in maReportsNeedingData
            ' and the global flag is raised, so the function can be handled once data has been
            ' captured.
            mbDataToBeCaptured = True
            AddLine("Report " & sName & " needs to have data captured BEFORE this report can be created.", enumLogType.Information)
            maReportsNeedingData.Add(sName)
        End If

        sParms = ""

        ' CM07 also grants execute to the web report role. Every other version grants only to
        ' smsschm_users.
        If gsSCCMVer = "CM07" Then
            sSql = "GRANT EXECUTE ON " & sName & " TO [webreport_approle], [smsschm_users]"
        Else
            sSql = "GRANT EXECUTE ON " & sName & " TO  [smsschm_users]"
        End If

        ExecuteSQLStmt(sSql, sName)
    End Sub

    ''' <summary>
    ''' Asks the local client to run one of two named actions by calling SMS_Client.TriggerSchedule
    ''' in root/ccm with that action's schedule ID. An unrecognised action name leaves the ID empty
    ''' and still makes the call. The progress bar advances only when the call returns without an
    ''' exception.
    ''' </summary>
    Private Sub RunSCCMAction(sAction As String)
        Dim oLocator
        Dim sSchedule As String = ""
        Dim oClass

        AddLine("Starting the process of: " & sAction, enumLogType.Information)

        Try
            Select Case sAction
                Case "Hardware Inventory Collection Cycle"
                    sSchedule = "{00000000-0000-0000-0000-000000000001}"

                Case "Request & Evaluate Machine Policy"
                    sSchedule = "{00000000-0000-0000-0000-000000000022}"
            End Select

            'Trigger the schedule on the local client
            oLocator = GetObject("winmgmts://" & My.Computer.Name & "/root/ccm")
            ' The method's input parameters are spawned from the class definition so that
            ' sScheduleID can be set on them before execMethod is called.
            oClass = oLocator.Get("SMS_Client").Methods_("TriggerSchedule").InParameters.SpawnInstance_

            oClass.sScheduleID = sSchedule

            oLocator.execMethod("SMS_Client", "TriggerSchedule", oClass)

            AddLine("Completed the process of: " & sAction, enumLogType.Information)
            frmMain.IncrementProgress()

        Catch ex As ManagementException
            ' Management errors are logged with their code and class path, so a failure from the
            ' client namespace can be told apart from other exceptions.
            AddLine(ex.Message & " : " & ex.ErrorCode & " : " & ex.ErrorInformation.ClassPath.NamespacePath.ToString, enumLogType.Error)

        Catch ex As Exception
            AddLine("Error occurred in RunSCCMAction: " & ex.Message, enumLogType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Reads the install folder from the setup registry key into gsDir, checking the 32-bit view
    ''' first and then the 64-bit view. If the key or value is missing, the exception is logged and
    ''' gsDir keeps its earlier value, and every later file path built from gsDir is affected.
    ''' </summary>
    Public Sub GetDirectoryPath()
        Dim oKey As RegistryKey

        Try
            oKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            oKey = oKey.OpenSubKey("SOFTWARE\Ralrato\Custom_Setup")

            If oKey Is Nothing Then
                oKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                oKey = oKey.OpenSubKey("SOFTWARE\Ralrato\Custom_Setup")
            End If

            gsDir = oKey.GetValue("File_Location")

            AddLine("gsDir: " & gsDir, enumLogType.Information)
        Catch ex As Exception
            AddLine("Error in GetDirectoryPath: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the shared values the later setup steps depend on. The WMI connection is made first
    ''' and kept in goConnection, which CheckForCI and CreateCI_Baseline query. Empty arguments are
    ''' passed to ConnectToWMI.
    ''' </summary>
    Public Sub CollectAllInfoRequired()
        'connect to WMI on the site server
        goConnection = ConnectToWMI("", "", "")
        DetermineSCCMVersion()
        GetDatabaseName()
        GetBaseFolder()
    End Sub

    ''' <summary>
    ''' Edits the executable's config file in the bin folder under gsDir, so GetDirectoryPath must
    ''' have set gsDir first.
    ''' </summary>
    Private Sub WriteLKToConfigFiles()
        EditConfigFile(gsDir & "\bin\EWR5-Computer.exe.Config")
    End Sub

End Module
