' Shared helpers for a setup run: command-line parsing, a license checksum, logging, environment
' checks and date-format handling. Logging goes through AddLine, which appends one entry to the
' file in gsLogFileName and then calls CheckLogfile for rollover. GetLogFilePath must therefore
' choose that path before the first entry, falling back to the temp folder through
' CheckForDirectoryAccess and FindTempDirectory. The checks read and write module-level globals,
' such as giLKCheckSum and the report list, rather than returning values.
Imports System.IO
Imports System.Management
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Module GeneralModule

    ''' <summary>
    ''' VBByRefStr lets GetUserNameA fill lpBuffer in place, and nSize passes the buffer size in and
    ''' the written length out.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="GetUserNameA", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Public Function GetUserName(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpBuffer As String, ByRef nSize As Integer) As Integer
    End Function

    ''' <summary>
    ''' The search runs against the upper-cased command line, so sStringToBeSearched must already be
    ''' upper case, and any substring counts, even one inside a path.
    ''' </summary>
    Public Function ReadCommandLine(ByVal sStringToBeSearched As String)
        Dim sCommandLine As String
        sCommandLine = Command()
        If sCommandLine.ToUpper.Contains(sStringToBeSearched) Then
            ReadCommandLine = True
        Else
            ReadCommandLine = False
        End If
    End Function

    ''' <summary>
    ''' Returns the quoted value after /sSwitch, or "" if there is none, and the text between '/'
    ''' and the next quote must equal sSwitch exactly. For /XML"C:\a.xml" the first quote matches
    ''' XML and sets bQuoteStop, C:\a.xml is collected, and the closing quote returns it. Values
    ''' after names that do not match are skipped.
    ''' </summary>
    Public Function ReadXMLFilename(ByVal sSwitch As String)
        Dim sCommandLine As String
        Dim sThisChar As String
        Dim sValue As String = ""
        Dim bQuoteStart As Boolean = False
        Dim bQuoteStop As Boolean = False
        Dim i As Integer

        sCommandLine = Command()

        For i = 0 To sCommandLine.Length - 1
            sThisChar = sCommandLine.Substring(i, 1)
            If sThisChar = "/" Then
                bQuoteStart = True
                ' A new switch name starts here, after a switch that had no quoted value.
                If Not bQuoteStop Then sValue = ""
            ElseIf sThisChar = ControlChars.Quote And bQuoteStart Then
                If sSwitch = sValue Then
                    bQuoteStart = False
                    bQuoteStop = True
                    sValue = ""
                Else : bQuoteStart = False
                    sValue = ""
                End If
            Else
                If sThisChar = ControlChars.Quote And bQuoteStop Then
                    Return (sValue)
                ElseIf bQuoteStart Or bQuoteStop Then
                    sValue = sValue & sThisChar
                End If
            End If
        Next
        Return ("")
    End Function

    ''' <summary>
    ''' Needs a gsLicenseKey of at least 22 characters and acts only when the 22nd is "C". A
    ''' mismatch with giLKCheckSum logs an error, and End stops the process at once.
    ''' </summary>
    Public Sub VerifyChecksum()
        If gsLicenseKey.Substring(21, 1) = "C" Then
            giCheckSum = Checksum()
            If giCheckSum = giLKCheckSum Then
                AddLine("Checksum verifies", 1)
            Else
                AddLine("Checksum is incorrect. Please verify License Key is correct.", 3)
                End
            End If
        End If
    End Sub

    ''' <summary>The entry types AddLine writes.</summary>
    Public Enum enumLogType
        Information = 1
        Warning = 2
        [Error] = 3
    End Enum

    ''' <summary>
    ''' Opens and closes the log on every call, so no handle stays open between entries.
    ''' gsLogFileName must already be set.
    ''' </summary>
    Sub AddLine(ByVal Line As String, ByVal Type As Integer)

        Dim m_Component As String
        Dim m_Thread As String
        Dim m_File As String
        Dim m_LogFileMaxSize As Integer

        Dim m_FileStream As New IO.FileStream(gsLogFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        Dim m_StreamWriter As New IO.StreamWriter(m_FileStream)
        ' OpenOrCreate starts at offset 0, so seeking to the end makes the write append.
        m_StreamWriter.BaseStream.Seek(0, IO.SeekOrigin.End)

        m_Component = Application.ProductName
        m_Thread = "0"
        m_File = Application.ExecutablePath
        m_LogFileMaxSize = 2000000

        ' Right("0" & n, 2) pads each part, so 9:05:03 becomes 09:05:03. The .000+240 part is
        ' fixed text and is not read from the clock.
        m_StreamWriter.WriteLine("<![LOG[" & Line & "]LOG]!><time=""" & Right("0" & Hour(Now), 2) & _
                ":" & Right("0" & Minute(Now), 2) & ":" & Right("0" & Second(Now), 2) & ".000+240" _
                & """ date=""" & LogDate(Today) & """ component=""" & m_Component & """ context="""" type=""" _
                & Type & """ thread=""" & m_Thread & """ file=""" & m_File & """>")

        ' The writer is closed before CheckLogfile because CheckLogfile may move the file and
        ' needs it released.
        m_StreamWriter.Close()
        CheckLogfile(m_LogFileMaxSize)

    End Sub

    ''' <summary>
    ''' Parses with CDate under the current culture and joins month-day-year without padding, so 5
    ''' January 2000 gives 1-5-2000.
    ''' </summary>
    Public Function LogDate(ByVal sDate As String) As String
        Dim sDay As String = DateAndTime.Day(CDate(sDate))
        Dim sMonth As String = Month(CDate(sDate))
        Dim sYear As String = Year(CDate(sDate))
        LogDate = sMonth & "-" & sDay & "-" & sYear
    End Function

    ''' <summary>
    ''' Once the log is over logsize bytes it is renamed with its last character replaced by "_"
    ''' (EvleMex.log becomes EvleMex.lo_), replacing any earlier copy. The next AddLine then
    ''' starts a new file, so only one old copy is kept.
    ''' </summary>
    Sub CheckLogfile(ByVal logsize As Long)
        Dim oldfile As String
        oldfile = gsLogFileName
        Dim oLogFile As FileInfo
        oLogFile = New FileInfo(gsLogFileName)
        If oLogFile.Length > logsize Then
            oldfile = oldfile.Remove(oldfile.Length - 1) + "_"
            ' MoveTo fails if the target exists, so the old copy is deleted first. Delete on a
            ' missing file does nothing.
            Call New FileInfo(oldfile).Delete()
            Dim f As FileInfo
            f = New FileInfo(gsLogFileName)
            f.MoveTo(oldfile)
        End If
    End Sub

    ''' <summary>
    ''' Logs to the client's Local SMS Path, otherwise to the temp folder. The key is only read,
    ''' which needs no rights beyond a user's.
    ''' </summary>
    Public Sub GetLogFilePath()
        Dim localKey As RegistryKey
        Dim KeyPath As String = "Software\\Microsoft\\SMS\\Client\\Configuration\\Client Properties"

        localKey = Registry.LocalMachine.OpenSubKey(KeyPath)
        If Not localKey Is Nothing Then
            ' The registry value must end in a backslash; a missing value leaves the relative path
            ' logs\EvleMex.log.
            gsLogFileName = localKey.GetValue("Local SMS Path", "") & "logs\EvleMex.log"
            Call CheckForDirectoryAccess()
            localKey.Close()
        Else
            'Not able to access the logs folder for read/write access
            Call FindTempDirectory()
        End If
    End Sub

    Private Sub CheckForDirectoryAccess()
        Dim fs As FileStream

        Try
            fs = New FileStream(gsLogFileName, FileMode.OpenOrCreate, FileAccess.Write)
            fs.Close()
        Catch ex As Exception
            ' Switching the path before AddLine sends the message to the temp log rather than to
            ' the path that just failed.
            Call FindTempDirectory()
            AddLine("Current User does not have permissions to Local SMS Path.", enumLogType.Information)
            'the current used does not have permissions on the logs folder
        End Try

    End Sub

    ''' <summary>
    ''' Cuts a temp file name at its last backslash. For C:\T\tmp1A.tmp (14 characters) the loop
    ''' steps back 10 times to i = 4 with n = 10, and Remove(4, 10) leaves C:\T, which gives
    ''' C:\T\EvleMex.log.
    ''' </summary>
    Private Sub FindTempDirectory()
        Dim sFile As String
        Dim sSlash As String = ""
        Dim i As Integer
        Dim n As Integer

        sFile = My.Computer.FileSystem.GetTempFileName()
        i = sFile.Length()
        While sSlash <> "\" And i <> 1
            i = i - 1
            sSlash = sFile.Substring(i, 1)
            n = n + 1
        End While

        gsLogFileName = sFile.Remove(i, n) + "\EvleMex.log"

    End Sub


    ''' <summary>
    ''' Environment.Version is the runtime version; the operating system itself comes from WMI in
    ''' GetWMIOS.
    ''' </summary>
    Public Sub AddIntroToLogFile()
        Dim sUser As String = GetCurrentUser()

        AddLine("::::::::::::::::::::::::::::::::::", enumLogType.Information)
        AddLine("Custom Report Setup", enumLogType.Information)
        AddLine("Writen by Ralrato Inc.", enumLogType.Information)
        AddLine(" ", enumLogType.Information)
        AddLine("Date: " & Now, enumLogType.Information)
        AddLine("Current User: " & sUser, enumLogType.Information)

        sUser = My.Computer.Name
        AddLine("Computer Name: " & sUser, enumLogType.Information)
        AddLine("OS (Enviroment): " & Environment.Version.ToString, enumLogType.Information)

        Call GetWMIOS()

    End Sub

    ''' <summary>
    ''' Logs a name line and a version line for each Win32_OperatingSystem instance.
    ''' </summary>
    Private Sub GetWMIOS()
        Dim wmiSearcher As New ManagementObjectSearcher
        Dim wmiInstance As ManagementObject = New ManagementObject
        Dim sOS As String
        Dim sVersion As String

        wmiSearcher.Query.QueryString = "Select * from win32_OperatingSystem"
        For Each wmiInstance In wmiSearcher.Get
            sOS = wmiInstance.Item("name").ToString
            sVersion = wmiInstance.Item("version").ToString
            AddLine("OS (WMI)): " & sOS, enumLogType.Information)
            AddLine("OS version: " & sVersion, enumLogType.Information)
        Next

    End Sub

    ''' <summary>
    ''' Returns the text before the first null that the API writes into the 50-space buffer, so the
    ''' name and its null must fit in 50 characters.
    ''' </summary>
    Private Function GetCurrentUser() As String

        Dim strBuffer As String
        Dim nSize As Integer
        Dim str As String

        strBuffer = New String(CChar(" "), 50)
        nSize = 50

        Call GetUserName(strBuffer, nSize)

        str = strBuffer.Substring(0, strBuffer.IndexOf(ControlChars.NullChar))

        Return str

    End Function

    Public Property LogFile()
        Get
            LogFile = gsLogFileName
        End Get
        Set(ByVal value)
            gsLogFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Formats 5 January 2000, and a short date starting with 5 or 05 means a day-first culture. In
    ''' that case the first two 2-digit fields of sDate are swapped, so 01/05/2000 becomes
    ''' 05/01/2000. Other cultures leave sDate unchanged.
    ''' </summary>
    Public Sub CheckDateFormatvsComputer(ByRef sDate As String)
        Dim dFutureDate As Date
        Dim sShortDate As String
        dFutureDate = "January 5, 2000"
        sShortDate = dFutureDate.ToShortDateString
        If sShortDate.Substring(0, 2) = "05" Or sShortDate.Substring(0, 1) = "5" Then
            sDate = sDate.Substring(3, 2) + "/" + sDate.Substring(0, 2) + "/" + sDate.Substring(6)
        End If
        '   "use m/d/yyyy"
    End Sub

    ''' <summary>
    ''' Sums the character codes of gsTitle followed by gsHashCode, keeps the low 8 bits and Xors
    ''' them with 255, giving 0 to 255. For example, "AB" gives 131, then 124. On an exception it
    ''' logs the message and returns Nothing.
    ''' </summary>
    Public Function Checksum()

        Dim sData As String
        Dim lAsciiValueSum As Integer
        Dim i As Integer

        Try

            sData = gsTitle + gsHashCode

            lAsciiValueSum = 0
            For i = 1 To Len(sData)
                lAsciiValueSum = lAsciiValueSum + Asc(Mid(sData, i, 1))
            Next i

            lAsciiValueSum = lAsciiValueSum And &HFF&

            lAsciiValueSum = lAsciiValueSum Xor &HFF&
            sData = lAsciiValueSum.ToString

            If Len(sData) > 3 Then
                sData = sData.Substring(0, 3)
            End If

            lAsciiValueSum = CInt(sData)

            Return lAsciiValueSum

        Catch ex As Exception
            AddLine("Error occurred in Checksum: " & ex.Message, 3)
        End Try

    End Function

    Public Sub CheckFolderRequirements()
        Dim i As Integer

        gbCreateFolder = False
        For i = 1 To giReportCount
            ' Uses the list from index 1. The first report in one of these categories sets
            ' gsFolderName and ends the scan, and with no match gbCreateFolder stays False.
            If gsListofReports(i).sCategory = "Ralrato Custom Reports" Or _
                gsListofReports(i).sCategory = "Pelvatra Custom Reports" Or _
                gsListofReports(i).sCategory = "SSRS Dashboard" Then

                gbCreateFolder = True
                gsFolderName = gsListofReports(i).sCategory
                AddLine("gsFolderName: " & gsFolderName, enumLogType.Information)
                Exit Sub
            End If
        Next
    End Sub

    Public Sub VerifySiteServer()
        'Sub to be used to verify that system being installed on is a configuration manager server
        'if registry entries exist - then OK
        'if not, check for registry key to determine if a CAS
        'if CAS, set licence key for CAS only.
        'if Site Server, set licence key = until then use all
        'if neither - message and then quit app.

        Dim rKey As RegistryKey
        Dim iType As Integer

        Try
            'check if CAS server
            rKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
            ' The 32-bit view is tried first, then the 64-bit one. If neither has the key,
            ' GetValue on Nothing throws and the Catch shows the message.
            rKey = rKey.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")

            'If rKey Is Nothing Then throws an error. Seems like bug in VB.Net 2008
            If Not rKey Is Nothing Then ' if SMS Setup key present then 32-bit OS
                iType = rKey.GetValue("Type")
            Else ' if SMS Setup key not present then must me 64-bit OS
                rKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                rKey = rKey.OpenSubKey("SOFTWARE\Microsoft\SMS\Setup")
                iType = rKey.GetValue("Type")
            End If

            gbSiteServer = False
            gbCAS = False
            ' A missing Type value converts to 0 and reaches Else. Both flags were cleared first,
            ' so at most one ends up True.
            If iType = "1" Then
                AddLine("This is a SMS Server", enumLogType.Information)
                gbSiteServer = True
            ElseIf iType = "8" Then
                AddLine("This is a CAS", enumLogType.Information)
                gbCAS = True
            Else
                MsgBox("The setup must be run on a Configuration Management Site Server", MsgBoxStyle.Exclamation, "Enhanced Report Setup")
                AddLine("Not a SMS site Server", enumLogType.Error)
                ' Application.Exit returns after asking the message loops to close, so control
                ' goes back to the caller, unlike End in VerifyChecksum.
                Application.Exit()
            End If

        Catch ex As Exception
            MsgBox("The setup must be run on a Configuration Management Site Server", MsgBoxStyle.Exclamation, "Enhanced Report Setup")
            AddLine("Not a SMS site Server", enumLogType.Error)
            Application.Exit()
        End Try

    End Sub

End Module
