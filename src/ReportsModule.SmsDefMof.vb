' Adds reporting class definitions to the MOF file whose path is held in msPathToEdit, the one
' piece of state all these methods share. Most methods append a complete class definition through
' a StreamWriter opened in append mode. Before writing, each asks CheckMOFforEdit about a marker
' string that the same method writes, and skips the append when it gets True. Two methods instead
' read the whole file, switch selected qualifiers of an existing group to TRUE in memory, and pass
' the result to RecreateMOFFile. Progress and failures go to AddLine with an enumLogType level.
' Appends always land at the end of the file's current contents, so the order of calls sets the
' order of sections in the file.
Imports System.Management
Imports Microsoft.Win32
Imports System.IO


Partial Module ReportsModule

   
#Region "MOF Edits"
    ''' <summary>
    ''' Appends the ESP_Volume class definition. The guard text is the class line this method
    ''' writes, so a file that already holds it is left as it is. The second StreamWriter argument,
    ''' True, adds to the end of the file instead of replacing it.
    ''' </summary>
    Private Sub VolumesMOFEdit()
        If CheckMOFforEdit("Class ESP_Volume") = True Then Exit Sub ' Mof already edited
        ' The writer is created before the Try, so a failure to open the file is not handled here
        ' and reaches the caller. Errors raised after opening are logged.
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            AddLine("Starting Volume MOF Edit", enumLogType.Information)
            'Start edit
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Ralrato Volume ")
            sw.WriteLine("//----------------------------------------------------")
            ' VB strings treat only doubled quotes specially, so each doubled quote becomes one
            ' quote in the file. The backslashes in the Namespace value on the next line are
            ' written exactly as typed.
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Volume""), SMS_Class_ID(""Ralrato|ESP_Volume|1.0""),")
            sw.WriteLine("SMS_Namespace (False), Namespace (""\\\\\\\\localhost\\\\root\\\\Ralrato"") ]")
            sw.WriteLine("")
            sw.WriteLine("Class ESP_Volume: SMS_Class_Template")
            sw.WriteLine("{")
            ' Caption and DeviceID are both marked key, so the pair together identifies one
            ' reported instance.
            sw.WriteLine("[SMS_Report(TRUE),key] string Caption;")
            sw.WriteLine("[SMS_Report(TRUE),key] string DeviceID;")
            sw.WriteLine("[SMS_Report(TRUE)]   string BootVolume;")
            ' SMS_Units (MegaBytes) is attached only to Capacity and FreeSpace. The other
            ' properties carry no unit.
            sw.WriteLine("[SMS_Report(TRUE), SMS_Units (""MegaBytes"")]   UInt64 Capacity;")
            sw.WriteLine("[SMS_Report(TRUE)]   string DriveLetter;")
            sw.WriteLine("[SMS_Report(TRUE)]   string DriveType;")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Units (""MegaBytes"")]   UInt64 FreeSpace;")
            sw.WriteLine("[SMS_Report(TRUE)]   string Label;")
            sw.WriteLine("[SMS_Report(TRUE)]   string SerialNumber;")
            sw.WriteLine("[SMS_Report(TRUE)]   string SystemVolume;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato Volume")
            sw.WriteLine("")
            'End edit
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
            AddLine("Finished Volume Edit", enumLogType.Information)
        Catch ex As Exception
            ' Only a fixed text is logged here. The exception message is dropped, unlike in
            ' EditOSDefMOF.
            AddLine("Error handler triggered in Volume.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the ES_Services class, keyed on Name alone, and guarded by the class line it writes.
    ''' The closing log line comes after End Try, so it is written after a failure as well as after
    ''' success, and also when the guard makes the method exit early is not the case because Exit
    ''' Sub returns before it.
    ''' </summary>
    Private Sub EditServiceMOF()
        If CheckMOFforEdit("Class ES_Services") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("//Ralrato Services View")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Services""), SMS_Class_ID(""Ralrato|ES_SERVICE|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_Services: SMS_Class_Template")
            sw.WriteLine("{")
            ' vbTab separates qualifier, type and name, so these columns are tab-separated in the
            ' file rather than space-padded as in the Volume class.
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "DisplayName;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "ServiceType;")
            sw.WriteLine("[SMS_Report (TRUE),key]" & vbTab & "string" & vbTab & "Name;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "StartMode;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "StartName;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "State;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "Status;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato Services")
            sw.WriteLine("")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
        Catch ex As Exception
            AddLine("Error handler triggered in ServMOFEdit.", enumLogType.Error)
        End Try
        AddLine("End Serv MOF edit.", enumLogType.Information)
    End Sub
    ''' <summary>
    ''' Appends the ES_OS class. Here the guard check and the writer creation sit inside the Try, so
    ''' a failure to open the file is logged with its message instead of reaching the caller. No
    ''' start or finish line is logged on success.
    ''' </summary>
    Private Sub EditOSDefMOF()
        Try
            If CheckMOFforEdit("Class ES_OS") = True Then Exit Sub ' Mof already edited
            Dim sw As New StreamWriter(msPathToEdit, True)
            sw.WriteLine("")
            sw.WriteLine("// Ralrato Operating System ")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Operating System""), SMS_Class_ID(""RALRATO|OPERATING_SYSTEM|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_OS: SMS_Class_Template")
            sw.WriteLine("{")
            ' InstallDate and LastBootUpTime are the only datetime properties among the classes
            ' appended here.
            sw.WriteLine("[SMS_Report (TRUE)     ] datetime              InstallDate;")
            sw.WriteLine("[SMS_Report (TRUE)     ] datetime              LastBootUpTime;")
            sw.WriteLine("[SMS_Report (TRUE), key]             string                    Name;")
            sw.WriteLine("[SMS_Report (TRUE)     ] string                    RegisteredUser;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato Operating System")
            sw.WriteLine("")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
        Catch ex As Exception
            AddLine("Error in EditOSDefMOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the ES_Printers class. The start line is logged before the guard, so it appears even
    ''' when the class is already present and nothing is written. On success no finish line is
    ''' logged.
    ''' </summary>
    Private Sub PrinterMOFEdit()
        AddLine("Start Printer MOF edit.", enumLogType.Information)
        If CheckMOFforEdit("Class ES_Printers") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Printer")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_Printers""), SMS_Class_ID(""Ralrato|ES_Printers|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_Printers: SMS_Class_Template")
            sw.WriteLine("{")
            ' The trailing [] marks CapabilityDescriptions, and below it PrinterPaperNames, as
            ' array properties. Default is the only boolean in this class.
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "CapabilityDescriptions[];")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "boolean" & vbTab & "Default;")
            sw.WriteLine("[SMS_Report (TRUE),key]" & vbTab & "string" & vbTab & "DeviceID;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "DriverName;")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "PrinterPaperNames[];")
            sw.WriteLine("[SMS_Report (TRUE)]" & vbTab & "string" & vbTab & "PortName;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato Printer")
            sw.WriteLine("")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
        Catch ex As Exception
            AddLine("Error handler triggered in PrinterMOFEdit.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the ES_LocalGroupMembers class, keyed on the pair Account and Name. The guard spells
    ''' class in lower case, matching the line this method writes. The other guards use Class. No
    ''' blank line follows the end marker. The next append method starts with an empty WriteLine, so
    ''' sections stay separated.
    ''' </summary>
    Private Sub EditMOFBaseline()
        If CheckMOFforEdit("class ES_LocalGroupMembers") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Local Group Members")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_LocalGroupMembers""), SMS_Class_ID(""Ralrato|LocalGroupMembers|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("class ES_LocalGroupMembers : SMS_Class_Template ")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE),key] string Account;")
            sw.WriteLine("[SMS_Report(TRUE)]   string Category;")
            sw.WriteLine("[SMS_Report(TRUE)]   string Domain;")
            sw.WriteLine("[SMS_Report(TRUE),key] string Name;")
            sw.WriteLine("[SMS_Report(TRUE)]   string Type;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Local Group Members")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
            AddLine("Baseline Edit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in EditMOFBaseline.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Appends the ES_SQL05 class on its own. The guard is the start marker comment rather than the
    ''' class line. AddSQLMOFEdits writes the same marker with an identical section.
    ''' </summary>
    Private Sub SQL2005Edit()
        If CheckMOFforEdit("Ralrato - Start Ralrato SQL 2005") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Ralrato SQL 2005 ")
            sw.WriteLine("//----------------------------------------------------")
            ' When the MOF is compiled, deleteclass with NOFAIL removes any ES_SQL05 class already
            ' defined and does not fail if there is none. The class's qualifier list opens on this
            ' same line and continues on the next.
            sw.WriteLine("#pragma deleteclass(""ES_SQL05"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            sw.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_SQL05""), SMS_Class_ID(""Ralrato|ES_SQL05|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_SQL05: SMS_Class_Template")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            ' Four properties are keys, so one instance is identified by PropertyIndex,
            ' PropertyName, ServiceName and SqlServiceType together.
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            sw.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            sw.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato SQL 2005")
            sw.WriteLine("")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
        Catch ex As Exception
            AddLine("Error handler triggered in SQL2005Edit.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Appends six sections in one write: ES_SQL08, ES_SQL05, ES_SQL2K, ES_Databases and two IIS
    ''' classes. Only the SQL 2008 start marker guards the block. The later sections are not checked
    ''' one by one, so they are written or skipped together.
    ''' </summary>
    Private Sub AddSQLMOFEdits()
        If CheckMOFforEdit("Ralrato - Start Ralrato SQL 2008") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Ralrato SQL 2008")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""ES_SQL08"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            sw.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_SQL08""), SMS_Class_ID(""Ralrato|ES_SQL08|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_SQL08: SMS_Class_Template")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            sw.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            sw.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato SQL 2008")
            sw.WriteLine("")
            ' This section matches SQL2005Edit's output line for line, including the start marker
            ' that method checks.
            sw.WriteLine("// Ralrato - Start Ralrato SQL 2005 ")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""ES_SQL05"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            sw.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_SQL05""), SMS_Class_ID(""Ralrato|ES_SQL05|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_SQL05: SMS_Class_Template")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            sw.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            sw.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            sw.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            sw.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato SQL 2005")
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Ralrato SQL 2000")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""ES_SQL2K"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            sw.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_SQL2K""), SMS_Class_ID(""Ralrato|ES_SQL2K|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_SQL2K: SMS_Class_Template")
            sw.WriteLine("{")
            ' ES_SQL2K reports a single key property, Name.
            sw.WriteLine("[SMS_Report(TRUE),key] string Name;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato SQL 2000")
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Start Ralrato SQL dbs - 2000, 2005, 2008")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""ES_Databases"",NOFAIL) [dynamic, provider(""MS_VIEW_INSTANCE_PROVIDER""),")
            sw.WriteLine("SMS_Report(TRUE), SMS_Group_Name(""ES_Databases""), SMS_Class_ID(""Ralrato|ES_Databases|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class ES_Databases: SMS_Class_Template")
            sw.WriteLine("{")
            ' ES_Databases is keyed on the server and database pair. CMPTLevel is reported as a
            ' plain string.
            sw.WriteLine("[SMS_Report(TRUE),key] string SQLServer;")
            sw.WriteLine("[SMS_Report(TRUE),key] string Database;")
            sw.WriteLine("[SMS_Report(TRUE)]     string CMPTLevel;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato SQL dbs - 2000, 2005, 2008")
            sw.WriteLine("")

            sw.WriteLine("// Ralrato - Start Ralrato IIS (v6)")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""IIsWebVirtualDirSetting"",NOFAIL)")
            ' Like the Volume class, the IIS 6 class sets SMS_Namespace (False) and names the
            ' namespace to read from, MicrosoftIISv2. Its backslashes reach the file as typed.
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""IIS 6""), SMS_Class_ID(""Ralrato|IIS 6|1.0""), SMS_Namespace  (False), Namespace (""\\\\\\\\localhost\\\\root\\\\MicrosoftIISv2"")]")
            sw.WriteLine("")
            sw.WriteLine("Class IIsWebVirtualDirSetting : SMS_Class_Template")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE)]     string AppFriendlyName;")
            sw.WriteLine("[SMS_Report(TRUE)]     string AppPoolId;")
            sw.WriteLine("[SMS_Report(TRUE), Key]  string Name;")
            sw.WriteLine("[SMS_Report(TRUE)]     string Path;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Ralrato IIS (v6)")
            sw.WriteLine("")

            sw.WriteLine("// Ralrato - Start Ralrato IIS (v7)")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma deleteclass(""VirtualDirectory"",NOFAIL)")
            ' The IIS 7 class reads from the WebAdministration namespace instead, and is keyed on
            ' three properties: SiteName, ApplicationPath and Path.
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""IIS 7""), SMS_Class_ID(""Ralrato|IIS 7|1.0""), SMS_Namespace  (False), Namespace (""\\\\\\\\localhost\\\\root\\\\WebAdministration"")]")
            sw.WriteLine("")
            sw.WriteLine("Class VirtualDirectory : SMS_Class_Template")
            sw.WriteLine("{")
            sw.WriteLine("[SMS_Report(TRUE), Key]   string SiteName;")
            sw.WriteLine("[SMS_Report(TRUE), Key]   string ApplicationPath;")
            sw.WriteLine("[SMS_Report(TRUE), Key]   string Path;")
            sw.WriteLine("[SMS_Report(TRUE)]     string PhysicalPath;")
            sw.WriteLine("};")
            ' No blank line follows this last end marker, so the file ends on it until another
            ' section is appended.
            sw.WriteLine("// Ralrato - End Ralrato IIS (v7)")

            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
            AddLine("SQL Edit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in SQL Edit.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Switches one reporting qualifier in the existing Services group to TRUE by editing the whole
    ''' file text in memory and writing it back through RecreateMOFFile. There is no Try here. If no
    ''' Description follows the group name, a Substring call gets a negative argument and throws out
    ''' of the method before anything is written.
    ''' </summary>
    Private Sub MOFServicesEdit()
        AddLine("Start Services MOF edit.", enumLogType.Information)
        Dim strFull As String = My.Computer.FileSystem.ReadAllText(msPathToEdit) 'Reads the file into a String
        ' InStr is 1-based, so index is one past the zero-based start of the match. For a match at
        ' 1-based position 40, strStart holds 40 characters ending in the S of SMS, and strEnd
        ' begins with MS_Group_Name. A result of 0 means the group is absent and the file is left
        ' alone.
        Dim index As Integer = InStr(strFull, "SMS_Group_Name (""Services"",") ' find the services section
        If index > 0 Then
            Dim strStart As String = strFull.Substring(0, index) 'What to keep of MOF file
            Dim strEnd As String = strFull.Substring(index)
            ' The first Description after the group name marks the property whose qualifier is
            ' examined. The last parenthesis pair in the text before it, less its final two
            ' characters, is the one tested.
            Dim FoundLast As Integer = strEnd.IndexOf("Description")
            Dim AfterGenSize As String = strEnd.Substring(FoundLast)
            Dim BeforeGenSize As String = strEnd.Substring(0, (FoundLast - 2))
            Dim FindPrev As Integer = BeforeGenSize.LastIndexOf("(")
            Dim FindAfter As Integer = BeforeGenSize.LastIndexOf(")")
            ' The difference is 6 only when five characters sit between the last ( and ), as in
            ' (FALSE). Those five characters are replaced by TRUE. With ( at 100 and ) at 106, the
            ' result is the text up to 100, then (TRUE, then the text from 106 on, which starts
            ' with the closing parenthesis.
            If (FindAfter - FindPrev) = 6 Then
                BeforeGenSize = BeforeGenSize.Substring(0, FindPrev) & "(TRUE" & BeforeGenSize.Substring(FindAfter)
                strFull = strStart & BeforeGenSize & AfterGenSize
                AddLine("Services MOF edit Complete", enumLogType.Information)
            End If
            ' This runs whenever the group was found, so the file is rewritten even when the pair
            ' did not match and the text is unchanged.
            RecreateMOFFile(strFull) 'save contents of strFull to a new file
        End If
        AddLine("End Services MOF edit.", enumLogType.Information)
    End Sub
    Private Sub AddProxyMOFEdit()
        If CheckMOFforEdit("Ralrato - Proxy") = True Then Exit Sub ' Mof already edited
        Dim sw As New StreamWriter(msPathToEdit, True)
        Try
            sw.WriteLine("")
            sw.WriteLine("// Ralrato - Proxy")
            sw.WriteLine("//----------------------------------------------------")
            sw.WriteLine("#pragma namespace (""\\\\.\\root\\cimv2\\sms"")")
            sw.WriteLine("#pragma deleteclass(""Proxy"",NOFAIL)")
            sw.WriteLine("")
            sw.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""Proxy""), SMS_Class_ID(""Ralrato|Proxy|1.0"")]")
            sw.WriteLine("")
            sw.WriteLine("Class Proxy: SMS_Class_Template")
            sw.WriteLine("{")
            ' KeyName is the only key. ProxyEnable is declared Uint32, while the other values are
            ' strings.
            sw.WriteLine("[SMS_Report(TRUE),key]" & vbTab & "string KeyName;")
            sw.WriteLine("[SMS_Report(TRUE)]" & vbTab & "Uint32 ProxyEnable;")
            sw.WriteLine("[SMS_Report(TRUE)]" & vbTab & "string ProxyServer;")
            sw.WriteLine("[SMS_Report(TRUE)]" & vbTab & "string ProxyOverride;")
            sw.WriteLine("};")
            sw.WriteLine("// Ralrato - End Proxy")
            sw.Flush() 'Clear sw buffer
            sw.Close() 'close StreamWriter to file
            AddLine("Proxy Edit complete.", enumLogType.Information)
        Catch ex As Exception
            AddLine("Error handler triggered in Proxy Edit.", enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Switches the header and a series of property qualifiers in the existing Shares group to
    ''' TRUE, working on one in-memory copy of the file. Each property block splits the text, tests
    ''' whether the parenthesis pair before the property name encloses five characters, and swaps
    ''' those characters for TRUE. RecreateMOFFile runs once at the end. A property name that cannot
    ''' be found makes a Substring call throw before anything is written, which leaves the file as
    ''' it was.
    ''' </summary>
    Private Sub EditShare()
        AddLine("Start Share MOF edit.", enumLogType.Information)
        Dim strFull As String = My.Computer.FileSystem.ReadAllText(msPathToEdit) 'Reads the file into a String
        ' InStr returns 0 when the Shares group is missing. The method then only logs its start
        ' and end lines.
        Dim index As Integer = InStr(strFull, "SMS_Group_Name (""Shares""),") ' find the shares section
        If index > 0 Then
            Dim BeforeStr As String = strFull.Substring(0, index)
            ' AfterStr starts one character before BeforeStr ends, so the first character of the
            ' group name is held in both. The two spaces added in front indent the group name once
            ' the header is replaced.
            Dim AfterStr As String = strFull.Substring(index - 1)
            AfterStr = "  " & AfterStr
            ' The last "[" before the group name opens the header's qualifier list. If that list
            ' contains SMS_Report, everything from the "[" up to the group name is replaced by a
            ' header that reports TRUE. What stands before the "[" is kept, so a second run leaves
            ' the file as the first one did.
            Dim FindPrev As Integer = BeforeStr.LastIndexOf("[")
            Dim FindAfter As String = BeforeStr.Substring(FindPrev)
            Dim BeforeStrTwo As String = BeforeStr.Substring(0, FindPrev)
            ' InStr returns a position, and any non-zero value counts as True in this If, so the
            ' header is replaced whenever SMS_Report appears anywhere between the last [ and the
            ' group name.
            If InStr(FindAfter, "SMS_Report") Then
                ' The new header ends after the comma with a line break, so the indented group
                ' name from AfterStr starts the following line.
                FindAfter = "[ SMS_Report     (TRUE)," & vbNewLine
                FindAfter.TrimStart()
            End If
            strFull = BeforeStrTwo & FindAfter & AfterStr
            AddLine("Header MOF edit of Share group Complete", enumLogType.Information)

            ' index is reused from the first search here. Every later block searches for the group
            ' name again in the current text.
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("AccessMask")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev)
            ' The nearest ( before AccessMask, with everything after it, is moved into FindAfter
            ' first. The pair tested is therefore the one before that nearest parenthesis, not the
            ' nearest one itself.
            Dim start As Integer = BeforeStrTwo.LastIndexOf("(")
            FindAfter = BeforeStrTwo.Substring(start) & FindAfter
            BeforeStrTwo = BeforeStrTwo.Substring(0, start)
            Dim FindPrevTwo As Integer = BeforeStrTwo.LastIndexOf("(")
            Dim FindAfterTwo As Integer = BeforeStrTwo.LastIndexOf(")")
            ' Same rule as in the Services edit: ) must be six places after (. So a ( at 200 and a
            ' ) at 206 become (TRUE followed by the original ) and the rest of the text.
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)

                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of AccessMask Complete", enumLogType.Information)
            End If

            ' From here on, each block finds the group name again in the text as it now stands.
            ' Before looking for the last parenthesis pair, it leaves the two characters just
            ' before the property name out of the searched part.
            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("AllowMaximum")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of AllowMaximum Complete", enumLogType.Information)
            End If


            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("Caption")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Caption Complete", enumLogType.Information)
            End If


            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("Description")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Description Complete", enumLogType.Information)
            End If

            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("InstallDate")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of InstallDate Complete", enumLogType.Information)
            End If

            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            ' MaximumAllowed is searched without the two-character cut, so the tested pair may end
            ' directly before the name.
            FindPrev = AfterStr.IndexOf("MaximumAllowed")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of MaximumAllowed Complete", enumLogType.Information)
            End If

            ' This block anchors on the class line instead of the group name. Text after the group
            ' name begins with MS_Group_Name, so a search for Name from there would stop inside
            ' the group name itself.
            index = InStr(strFull, "class Win32_Share : SMS_Class_Template")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("Name")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Name Complete", enumLogType.Information)
            End If


            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            ' Path, Status and Type are plain substring searches. IndexOf takes the first
            ' occurrence after the group name, even when it is part of a longer word.
            FindPrev = AfterStr.IndexOf("Path")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Path Complete", enumLogType.Information)
            End If


            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            FindPrev = AfterStr.IndexOf("Status")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev - 2)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Status Complete", enumLogType.Information)
            End If


            index = InStr(strFull, "SMS_Group_Name (""Shares""),")
            BeforeStr = strFull.Substring(0, index)
            AfterStr = strFull.Substring(index)
            ' As with AccessMask, the nearest ( before Type is set aside first, and the pair
            ' before it is the one tested.
            FindPrev = AfterStr.IndexOf("Type")
            FindAfter = AfterStr.Substring(FindPrev)
            BeforeStrTwo = AfterStr.Substring(0, FindPrev)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfter = BeforeStrTwo.Substring(FindPrevTwo) & FindAfter
            BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo)
            FindPrevTwo = BeforeStrTwo.LastIndexOf("(")
            FindAfterTwo = BeforeStrTwo.LastIndexOf(")")
            If (FindAfterTwo - FindPrevTwo) = 6 Then
                BeforeStrTwo = BeforeStrTwo.Substring(0, FindPrevTwo) & "(TRUE" & BeforeStrTwo.Substring(FindAfterTwo)
                strFull = BeforeStr & BeforeStrTwo & FindAfter
                AddLine("Share MOF edit of Type Complete", enumLogType.Information)

            End If

            ' All header and property edits reach disk together in this one call. Nothing is
            ' written when the Shares group was not found.
            RecreateMOFFile(strFull) 'save contents of strFull to a new file
        End If
        AddLine("End Share MOF edit.", enumLogType.Information)
    End Sub
#End Region

End Module
