' Generates hardware-inventory MOF class definitions as text files and imports some of them into a
' site's SMS Provider over WMI. Each Write…Edit method opens a StreamWriter on a fixed path under
' gsDir and writes one class derived from SMS_Class_Template, with SMS_Report qualifiers and key
' markers on its properties. It then closes the file and logs through AddLine. Only the share,
' share-permission and operating-system writers go on to import their file, and each does so after
' Close, so the importer reads the complete text. UploadMOFFile reads a file back, calls
' ImportInventoryReport in the site namespace built from msSiteCode, and logs the returned
' StatusCode. WritePELVATRAMOFToFiles only runs other writers in sequence.
Imports System.IO

Imports System.Data.OleDb
Imports System.Management
Imports System.Reflection

Partial Module ReportsModule
#Region "Global Variables"
#End Region
#Region "Pre-requisites for Reporting"
    ''' <summary>
    ''' Writes Package.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WritePackageEdit()
        ' Declaring the writer as Nothing has no effect, because it is assigned two lines later.
        ' With no Try here, an exception from opening or writing leaves this method and reaches
        ' the caller.
        Dim ofilestream As StreamWriter = Nothing
        Dim sFile As String = gsDir & "\MOF\Package.mof"
        ' StreamWriter(path) creates the file or truncates an existing one, so every call replaces
        ' the previous Package.mof rather than appending to it. The MOF folder under gsDir must
        ' already exist, or the constructor throws.
        ofilestream = New StreamWriter(sFile)
        ' VB doubles quotes to embed them, so the file receives single-quoted strings. The
        ' qualifier bracket opened on this line is closed by the ] on the next line.
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Package""), SMS_Class_ID(""Ralrato|ESP_CM12Package|1.0""),")
        ' VB string literals do not treat backslashes as escapes, so every backslash here reaches
        ' the file unchanged. MOF string parsing then reads each pair as one backslash. The same
        ' namespace line is repeated in every root\Ralrato class below.
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("class ESP_CM12Package : SMS_Class_Template")
        ofilestream.WriteLine("{")
        ' The three key properties together identify an instance, giving one row per package,
        ' program and user combination. The tabs inside the brackets are layout only.
        ofilestream.WriteLine("[SMS_Report (TRUE), key	] string	PackageID;")
        ofilestream.WriteLine("[SMS_Report (TRUE), key	] string	ProgramID;")
        ofilestream.WriteLine("[SMS_Report (TRUE), key	] string	UserID;")
        ofilestream.WriteLine("[SMS_Report (TRUE)		] string	State;")
        ofilestream.WriteLine("[SMS_Report (TRUE)		] string	SuccessOrFailureCode;")
        ofilestream.WriteLine("[SMS_Report (TRUE)		] DateTime	RunStartTime;")
        ofilestream.WriteLine("[SMS_Report (TRUE)		] string	SuccessOrFailureReason;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("")
        ' Close flushes the buffered text. The log line runs only if the close succeeds, and this
        ' file is never uploaded here.
        ofilestream.Close()
        AddLine("Pkg Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Writes Share.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteSharePlusEdit()
        Dim sFile As String = gsDir & "\MOF\Share.mof"
        ' Unlike the package writer, this method logs right after opening the file, so the entry
        ' appears even if a later write fails.
        Dim ofilestream As StreamWriter = New StreamWriter(sFile)
        AddLine("Write Share Edit", enumLogType.Information)
        ofilestream.WriteLine("")
        ' Lines starting with // are MOF comments that mark where the block starts and ends. They
        ' do not change the class.
        ofilestream.WriteLine("// Ralrato - Start Ralrato Share")
        ofilestream.WriteLine("//----------------------------------------------------")
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Share""), SMS_Class_ID(""Ralrato|ESP_Share|1.0""),")
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("Class ESP_Share: SMS_Class_Template")
        ofilestream.WriteLine("{")
        ' Name is the only key, so share instances are distinguished by name alone.
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string Name;")
        ofilestream.WriteLine("[SMS_Report(TRUE)] string Caption;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Path;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Type;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("// Ralrato - End Ralrato Share ")
        ofilestream.WriteLine("")
        ' The file must be closed before UploadMOFEdit runs, so that the file it receives holds
        ' all the flushed text.
        ofilestream.Close()
        ' This calls UploadMOFEdit, not UploadMOFFile below. The completion message is logged only
        ' after UploadMOFEdit returns.
        UploadMOFEdit(sFile)
        AddLine("Share Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Writes SharePermission.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteSharePermissionEdit()
        Dim sFile As String = gsDir & "\MOF\SharePermission.mof"
        Dim ofilestream As StreamWriter = New StreamWriter(sFile)
        AddLine("WriteSharePermissionEdit", enumLogType.Information)
        ofilestream.WriteLine("")
        ofilestream.WriteLine("// Ralrato - Start Ralrato SharePermission ")
        ofilestream.WriteLine("//----------------------------------------------------")
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Share Permisions""), SMS_Class_ID(""Ralrato|ESP_SharePerm|1.0""),")
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("Class ESP_SharePerm: SMS_Class_Template")
        ofilestream.WriteLine("{")
        ' Three keys identify one trustee's entry on one share. Access and Allowed are declared as
        ' strings, so their values are reported as text.
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string ShareName;")
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string TrusteeDomain;")
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string TrusteeName;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Access;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Allowed;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("// Ralrato - End Ralrato Share Permission")
        ofilestream.WriteLine("")
        ' As in the share writer, the file is closed first so that the upload sees the finished
        ' file.
        ofilestream.Close()
        UploadMOFEdit(sFile)
        AddLine("Share Permission Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Writes LocalGroup.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteLocalGroupEdit()
        ' This path is gsDir itself, not the MOF subfolder used by the package, share, permission
        ' and volume writers.
        Dim sFile As String = gsDir & "\LocalGroup.mof"
        Dim ofilestream As StreamWriter = New StreamWriter(sFile)
        ofilestream.WriteLine("")
        ofilestream.WriteLine("// Ralrato - Start Ralrato Local Group ")
        ofilestream.WriteLine("//----------------------------------------------------")
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP LocalGroup""), SMS_Class_ID(""Ralrato|ESP_LocalGroup|1.0""),")
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("Class ESP_LocalGroup: SMS_Class_Template")
        ofilestream.WriteLine("{")
        ' The keys are UserName, LocalGroupName and UserDomain; UserDomain is declared after the
        ' non-key Category property.
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string UserName;")
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string LocalGroupName;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Category;")
        ofilestream.WriteLine("[SMS_Report(TRUE),key]   string UserDomain;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Type;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("// Ralrato - End Ralrato LocalGroup")
        ofilestream.WriteLine("")
        ' LocalGroup.mof is only written to disk; no import follows.
        ofilestream.Close()
        AddLine("LocalGroup Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Writes LocalUser.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteLocalUserEdit()
        ' Like LocalGroup.mof, this file goes directly into gsDir.
        Dim sFile As String = gsDir & "\LocalUser.mof"
        Dim ofilestream As StreamWriter = New StreamWriter(sFile)
        ofilestream.WriteLine("")
        ofilestream.WriteLine("// Ralrato - Start Ralrato LocalUser ")
        ofilestream.WriteLine("//----------------------------------------------------")
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP LocalUser""), SMS_Class_ID(""Ralrato|ESP_LocalUser|1.0""),")
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("Class ESP_LocalUser: SMS_Class_Template")
        ofilestream.WriteLine("{")
        ' Domain and Name form the key. The flag-like properties below, such as Disabled and
        ' Lockout, are declared as strings.
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string Domain;")
        ofilestream.WriteLine("[SMS_Report(TRUE),key] string Name;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Caption;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Description;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Disabled;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string FullName;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string Lockout;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string PasswordChangeable;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string PasswordExpires;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string SID;")
        ofilestream.WriteLine("[SMS_Report(TRUE)]   string WellKnownUser;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("// Ralrato - End Ralrato LocalUser")
        ofilestream.WriteLine("")
        ofilestream.Close()
        AddLine("LocalUser Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Writes NET.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteNETEdit()
        Dim sFile As String = gsDir & "\NET.mof"
        ' The Try covers both opening and writing, so any failure is logged as an error and the
        ' caller receives no exception.
        Try
            Dim ofilestream As StreamWriter = New StreamWriter(sFile)
            ofilestream.WriteLine("")
            ofilestream.WriteLine("// Ralrato - Start Ralrato .NET ")
            ofilestream.WriteLine("//----------------------------------------------------")
            ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name("".Net Frameworks""), SMS_Class_ID(""ES_DotNETFrameworks""),")
            ' This class targets root\cimv2, unlike the root\Ralrato classes, and its class ID has
            ' no vendor or version parts.
            ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
            ofilestream.WriteLine("")
            ofilestream.WriteLine("Class ES_DotNETFrameworks: SMS_Class_Template")
            ofilestream.WriteLine("{")
            ofilestream.WriteLine("[SMS_Report (TRUE)     ] string             BuildNumber;")
            ofilestream.WriteLine("[SMS_Report (TRUE)     ] string              Installed;")
            ' Version is the only key. Release is the only numeric property; every other property
            ' here is a string.
            ofilestream.WriteLine("[SMS_Report (TRUE), key] string                    Version;")
            ofilestream.WriteLine("[SMS_Report (TRUE)     ] string                   ServicePack;")
            ofilestream.WriteLine("[SMS_Report (TRUE)     ] UInt32                   Release;")
            ofilestream.WriteLine("};")

            ofilestream.WriteLine("// Ralrato - End Ralrato.NET")
            ofilestream.WriteLine("")
            ofilestream.Close()
            AddLine(".Net Mof file written", enumLogType.Information)

        Catch ex As System.Exception
            AddLine("Error in WriteNETEdit: " & ex.Message, enumLogType.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Write Volumes.Mof file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteVolumesEdit()
        Dim sFile As String = gsDir & "\MOF\Volumes.mof"
        ' As in WriteNETEdit, errors are logged and swallowed instead of being passed to the
        ' caller.
        Try
            Dim ofilestream As StreamWriter = New StreamWriter(sFile)
            ofilestream.WriteLine("")
            ofilestream.WriteLine("// Ralrato - Start Ralrato Volumes ")
            ofilestream.WriteLine("//----------------------------------------------------")
            ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ESP Volume""), SMS_Class_ID(""Ralrato|ESP_Volume|1.0""),")
            ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\Ralrato"") ]")
            ofilestream.WriteLine("")
            ofilestream.WriteLine("Class ESP_Volume: SMS_Class_Template")
            ofilestream.WriteLine("{")
            ' Caption and DeviceID together form the key.
            ofilestream.WriteLine("[SMS_Report(TRUE),key] string Caption;")
            ofilestream.WriteLine("[SMS_Report(TRUE),key] string DeviceID;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string BootVolume;")
            ' Capacity and FreeSpace are the only numeric properties in this class, and both carry
            ' a MegaBytes units qualifier.
            ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Units (""MegaBytes"")]   UInt64 Capacity;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string DriveLetter;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string DriveType;")
            ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Units (""MegaBytes"")]   UInt64 FreeSpace;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string Label;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string SerialNumber;")
            ofilestream.WriteLine("[SMS_Report(TRUE)]   string SystemVolume;")
            ofilestream.WriteLine("};")
            ofilestream.WriteLine("// Ralrato - End Ralrato Volume")
            ofilestream.WriteLine("")
            ofilestream.Close()
            AddLine("Volumes Mof file written", enumLogType.Information)

        Catch ex As System.Exception
            AddLine("Error in WriteVolumesEdit: " & ex.Message, enumLogType.Error)

        End Try

    End Sub

#End Region
#Region "Write PELVATRAMOF to Files"
    ''' <summary>
    ''' Writes PELVATRA MOF file to drive
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WritePELVATRAMOFToFiles()

        ' Thirteen writers run in this fixed order. If any of them lets an exception escape, the
        ' writers after it are skipped.
        WriteSQL2005MOFEdit()
        WriteSQL2008MOFEdit()
        WriteSQL2000MOFEdit()
        WriteSQL2012MOFEdit()
        WriteSQLDBSMOFEdit()
        WriteIIS6MOFEdit()
        WriteIIS7MOFEdit()
        WriteLocalAdminMOFEdit()
        WriteSharePermMOFEdit()
        WriteProxyMOFEdit()
        WriteShareMOFEdit()
        WriteBDDMOFEdit()
        WritePackageMOFEdit()

    End Sub

    ''' <summary>
    ''' Imports MOF file into SCCM2007/2012
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <remarks></remarks>
    Private Sub UploadMOFFile(ByVal sFile As String)

        ' Every step, including reading the file, runs inside the Try. Failures are therefore
        ' logged rather than thrown, and the caller can learn about them only from the log.
        Try
            Dim sMOF As String
            ' The whole file is read into memory. A missing or unreadable file throws here, and
            ' the Catch below handles it.
            sMOF = My.Computer.FileSystem.ReadAllText(sFile)
            AddLine("MOF File to be uploaded: " & sFile, enumLogType.Information)
            Dim spath As String
            ' For example, a site code of "ABC" gives the namespace path root\sms\site_ABC.
            spath = String.Format("root\sms\site_{0}", msSiteCode)
            'Establish connection with the WMI namespace
            'of the SMS Provider.
            Dim oClassToImport As _
            New Management.ManagementClass(spath, "SMS_InventoryReport", Nothing)
            'Get an InParameters object for the Method
            Dim objParams As ManagementBaseObject = _
            oClassToImport.GetMethodParameters("ImportInventoryReport")
            'Set the In Parameters InventoryReportID, ImportType and MofBuffer
            objParams("InventoryReportID") = "{00000000-0000-0000-0000-000000000001}"
            objParams("ImportType") = BOTHCLASSANDREPORT
            ' MofBuffer carries the file's text rather than its path, so the provider never opens
            ' the file itself.
            objParams("MofBuffer") = sMOF
            ' Execute the method and obtain the return values.
            Dim oOutParams As System.Management.ManagementBaseObject
            ' Passing Nothing for the options makes this a synchronous call, which returns the
            ' out-parameters once the import completes.
            oOutParams = oClassToImport.InvokeMethod("ImportInventoryReport", _
            objParams, Nothing)
            AddLine("Invoke method occurred.", enumLogType.Information)
            ' A StatusCode of 0 counts as imported. Any other value is logged as an error, but
            ' like an exception it does not stop the caller.
            If CUInt(oOutParams("StatusCode")) = 0 Then
                AddLine(sFile & " MOF File was imported", enumLogType.Information)
            Else
                AddLine(sFile & " MOF file was not imported.", enumLogType.Error)
            End If

        Catch ex As Exception
            AddLine("Error in Importing: " & sFile & ". " & ex.Message, enumLogType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Writes PELVATRA OS MOF file to drive
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteOSMOFToFiles()
        ' This file is written directly into gsDir, not the MOF subfolder.
        Dim sFile As String = gsDir & "\OS.mof"
        Dim ofilestream As StreamWriter = New StreamWriter(sFile)
        ofilestream.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Operating System""), SMS_Class_ID(""RALRATO|OPERATING_SYSTEM|1.0""),")
        ' Like the .NET class, this one lives in root\cimv2 rather than root\Ralrato.
        ofilestream.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        ofilestream.WriteLine("")
        ofilestream.WriteLine("class ES_OS : SMS_Class_Template")
        ofilestream.WriteLine("{")
        ofilestream.WriteLine("[SMS_Report (TRUE)     ] datetime              InstallDate;")
        ofilestream.WriteLine("[SMS_Report (TRUE)     ] datetime              LastBootUpTime;")
        ' Name is the only key, so instances are distinguished by name alone.
        ofilestream.WriteLine("[SMS_Report (TRUE), key]             string                    Name;")
        ofilestream.WriteLine("[SMS_Report (TRUE)     ] string                    RegisteredUser;")
        ofilestream.WriteLine("};")
        ofilestream.WriteLine("")

        ' Closing before UploadMOFFile ensures that ReadAllText sees the complete, flushed file.
        ofilestream.Close()
        AddLine("Operating System Mof file written", enumLogType.Information)

        ' If writing fails, the exception escapes before this line is reached. Import failures, by
        ' contrast, are only logged inside UploadMOFFile.
        UploadMOFFile(sFile)

    End Sub

#End Region

End Module
