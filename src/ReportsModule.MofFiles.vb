' Generates hardware-inventory MOF files that declare WMI classes for IIS virtual directories, SQL
' Server databases and service properties, package runs, deployment data, services, local group
' members, printers, computer-system details and experience-index scores, each marked with SMS
' reporting qualifiers and written under gsDir. Each Write… routine overwrites its own file,
' closes it, logs through AddLine and hands the full path to UploadMOFFile; the services, baseline
' and computer-system writers also call SetSynonymPermissions. WriteConfigMOFs works differently:
' it points the module fields msPath, msPathToEdit and msPathEdited at files beside gsSMSDefMof,
' then runs BackupMOF, WriteMOFFromFile and RenameMOF in that order.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Reflection
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Module ReportsModule

    ''' <summary>
    ''' Declares the VirtualDirectory class read from the root\WebAdministration namespace.
    ''' SiteName, ApplicationPath and Path are all key properties, so one inventory row exists per
    ''' distinct combination of the three; two directories sharing a site and application but
    ''' differing in Path stay separate rows.
    ''' </summary>
    Private Sub WriteIIS7MOFEdit()
        Dim lsFile As String 'let's create the sub we need

        lsFile = gsDir & "\IIS7.mof"
        ' The StreamWriter constructor without an append flag truncates any existing IIS7.mof, so
        ' a rerun produces a fresh file instead of a second copy of the class block.
        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")

        myFile.WriteLine("// Ralrato - Start Ralrato IIS7")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""IIS 7""), SMS_Class_ID(""Ralrato|IIS7|1.0""),")
        myFile.WriteLine("SMS_Namespace  (False),")
        ' Visual Basic does not treat backslash as an escape character, so all eight leading
        ' backslashes reach the file exactly as typed; the MOF compiler then treats each pair as
        ' one escaped backslash when it parses the string literal.
        myFile.WriteLine("Namespace (""\\\\\\\\localhost\\\\root\\\\WebAdministration"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class VirtualDirectory: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE),key] string SiteName;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string ApplicationPath;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string Path;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string PhysicalPath;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato IIS (v7)")
        myFile.WriteLine("") 'so ends our mof
        ' Closing flushes the buffered lines to disk, so the file is complete by the time
        ' UploadMOFFile receives its path.
        myFile.Close()

        AddLine("IIS (v7) Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Same pattern as the IIS 7 writer, but it targets the IIsWebVirtualDirSetting class in
    ''' root\MicrosoftIISv2 and has a single key, Name, so rows are unique per virtual-directory
    ''' name only.
    ''' </summary>
    Private Sub WriteIIS6MOFEdit()
        Dim lsFile As String 'let's create the sub we need

        lsFile = gsDir & "\IIS6.mof"
        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)
        myFile.WriteLine("")

        myFile.WriteLine("// Ralrato - Start Ralrato IIS6")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""IIS 6""), SMS_Class_ID(""Ralrato|IIS6|1.0""),")
        myFile.WriteLine("SMS_Namespace  (False),")
        myFile.WriteLine("Namespace (""\\\\\\\\localhost\\\\root\\\\MicrosoftIISv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class IIsWebVirtualDirSetting: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE),key] string Name;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string AppFriendlyName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string AppPoolId;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string Path;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato IIS (v6)")
        myFile.WriteLine("") 'so ends our mof
        myFile.Close()

        AddLine("IIS (v6) Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Declares ES_Database in root\cimv2 with SQLServer and Database as a composite key, giving
    ''' one row per database on each server. It has no Try block, so any I/O exception goes straight
    ''' to the caller.
    ''' </summary>
    Private Sub WriteSQLDBSMOFEdit()
        Dim lsFile As String 'let's create the sub we need

        lsFile = gsDir & "\SQLdbs.mof"
        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)
        myFile.WriteLine("")

        myFile.WriteLine("// Ralrato - Start Ralrato SQL DBS ")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_Database""), SMS_Class_ID(""Ralrato|ES_Database|1.0""),")
        ' Here the namespace uses "." for the local machine, where the IIS writers use localhost;
        ' the backslashes pass through unescaped as in every other writer.
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class ES_Database: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE),key] string SQLServer;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string Database;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string CMPTLevel;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato SQL dbs")
        myFile.WriteLine("") 'so ends our mof
        myFile.Close()

        AddLine("SQLdbs Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' ES_SQL2K carries only the key property Name, so each distinct Name value yields exactly one
    ''' row.
    ''' </summary>
    Private Sub WriteSQL2000MOFEdit()

        Dim lsFile As String = gsDir & "\SQL2000.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")
        myFile.WriteLine("// Ralrato - Start Ralrato SQL 2000 ")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_SQL2K""), SMS_Class_ID(""Ralrato|ES_SQL2K|1.0""),")
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class ES_SQL2K: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE),key] string Name;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato SQL 2000")
        myFile.WriteLine("") 'so ends our mof

        myFile.Close()

        AddLine("SQL2000 Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Shares its property list with the 2005, 2012 and 2014 writers; only the group name, class ID
    ''' and class name change. PropertyIndex, PropertyName, ServiceName and SqlServiceType together
    ''' form the key, so two services that both report PropertyIndex 1 still produce separate rows
    ''' because their ServiceName differs.
    ''' </summary>
    Private Sub WriteSQL2008MOFEdit()

        Dim lsFile As String = gsDir & "\SQL2008.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")
        myFile.WriteLine("// Ralrato - Start Ralrato SQL 2008 ")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_SQL08""), SMS_Class_ID(""Ralrato|ES_SQL08|1.0""),")
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class ES_SQL08: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
        myFile.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
        myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
        myFile.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato SQL 2008")
        myFile.WriteLine("") 'so ends our mof

        myFile.Close()

        AddLine("SQL2008 Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' The writer is created before the Try, so a failure to open SQL2012.mof propagates to the
    ''' caller. Any exception raised while writing, closing, logging or uploading is caught, logged
    ''' as an Error entry and not rethrown, so the caller carries on.
    ''' </summary>
    Private Sub WriteSQL2012MOFEdit()

        Dim lsFile As String = gsDir & "\SQL2012.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        Try

            myFile.WriteLine("")
            myFile.WriteLine("// Ralrato - Start Ralrato SQL 2012 ")
            myFile.WriteLine("//----------------------------------------------------")
            ' Unlike the 2005 and 2008 group names, this one contains spaces ("ES SQL 2012"),
            ' while the class ID and class name keep the underscore form ES_SQL12.
            myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES SQL 2012""), SMS_Class_ID(""Ralrato|ES_SQL12|1.0""),")
            myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
            myFile.WriteLine("")
            myFile.WriteLine("Class ES_SQL12: SMS_Class_Template")
            myFile.WriteLine("{")
            myFile.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            myFile.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            myFile.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            myFile.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            myFile.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            myFile.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            myFile.WriteLine("};")
            myFile.WriteLine("// Ralrato - End Ralrato SQL 2012")
            myFile.WriteLine("") 'so ends our mof

            myFile.Close()

            AddLine("SQL2012 Mof file written", enumLogType.Information)
            UploadMOFFile(lsFile)

        Catch ex As Exception
            AddLine("Error in WriteSql2012MOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Identical in structure to the 2012 writer: the open failure propagates, and later exceptions
    ''' are logged under the WriteSql2014MOF label and swallowed.
    ''' </summary>
    Private Sub WriteSQL2014MOFEdit()

        Dim lsFile As String = gsDir & "\SQL2014.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        Try

            myFile.WriteLine("")
            myFile.WriteLine("// Ralrato - Start Ralrato SQL 2014 ")
            myFile.WriteLine("//----------------------------------------------------")
            myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES SQL 2014""), SMS_Class_ID(""Ralrato|ES_SQL14|1.0""),")
            myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
            myFile.WriteLine("")
            myFile.WriteLine("Class ES_SQL14: SMS_Class_Template")
            myFile.WriteLine("{")
            myFile.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
            myFile.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
            myFile.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
            myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
            myFile.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
            myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
            myFile.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
            myFile.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
            myFile.WriteLine("};")
            myFile.WriteLine("// Ralrato - End Ralrato SQL 2014")
            myFile.WriteLine("") 'so ends our mof

            myFile.Close()

            AddLine("SQL2014 Mof file written", enumLogType.Information)
            UploadMOFFile(lsFile)

        Catch ex As Exception
            AddLine("Error in WriteSql2014MOF: " & ex.Message, enumLogType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Same key layout as the 2008 writer but without a Try block, so both open and write failures
    ''' reach the caller.
    ''' </summary>
    Private Sub WriteSQL2005MOFEdit()

        Dim lsFile As String = gsDir & "\SQL2005.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")
        myFile.WriteLine("// Ralrato - Start Ralrato SQL 2005 ")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_SQL05""), SMS_Class_ID(""Ralrato|ES_SQL05|1.0""),")
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class ES_SQL05: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE)]   boolean IsReadOnly;")
        myFile.WriteLine("[SMS_Report(TRUE),key] uint32 PropertyIndex;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string PropertyName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyNumValue;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string PropertyStrValue;")
        myFile.WriteLine("[SMS_Report(TRUE)]   uint32 PropertyValueType;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string ServiceName;")
        myFile.WriteLine("[SMS_Report(TRUE),key] uint32 SqlServiceType;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato SQL 2005")
        myFile.WriteLine("") 'so ends our mof

        myFile.Close()

        AddLine("SQL2005 Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Writes two near-identical MOF files, one for the 32-bit provider view and one for the 64-bit
    ''' view, and uploads each as soon as it is closed. KeyName is the only key, so each registry
    ''' key name yields one row per view.
    ''' </summary>
    Private Sub WritePackageMOFEdit()

        Dim lsFile As String = gsDir & "\Package.mof"

        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")
        myFile.WriteLine("// Ralrato - Start Ralrato Package INV ")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""PackageInv""), SMS_Class_ID(""PackageInv""),")
        ' These context qualifiers ask WMI to use the 32-bit provider, and
        ' __RequiredArchitecture=true makes that choice mandatory rather than a preference; the
        ' second file repeats this with 64.
        myFile.WriteLine("SMS_Context_1(""__ProviderArchitecture=32|uint32""), SMS_Context_2(""__RequiredArchitecture=true|boolean""),")
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class PackageInv: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE)]   string UserID;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string KeyName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string PackageID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string GUID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string ProgramID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string RunStartTime;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string State;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string SuccessOrFailureCode;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string SuccessOrFailureReason;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End Ralrato PackageINV")
        myFile.WriteLine("") 'so ends our mof
        myFile.Close()

        AddLine("PackageINV Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

        ' lsFile is reused, so the second UploadMOFFile call below receives the Package_64.mof
        ' path, not Package.mof.
        lsFile = gsDir & "\Package_64.mof"
        Dim myFile64 As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile64.WriteLine("")
        myFile64.WriteLine("// Ralrato - Start Ralrato Package INV_64 ")
        myFile64.WriteLine("//----------------------------------------------------")
        ' The group name, class ID and class name all differ from the 32-bit block (PackageInv64,
        ' PackageInv_64), which lets both classes exist side by side; reusing the 32-bit names
        ' here would make the two definitions collide.
        myFile64.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""PackageInv64""), SMS_Class_ID(""PackageInv64""),")
        myFile64.WriteLine("SMS_Context_1(""__ProviderArchitecture=64|uint32""), SMS_Context_2(""__RequiredArchitecture=true|boolean""),")
        myFile64.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile64.WriteLine("")
        myFile64.WriteLine("Class PackageInv_64: SMS_Class_Template")
        myFile64.WriteLine("{")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string UserID;")
        myFile64.WriteLine("[SMS_Report(TRUE),key] string KeyName;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string PackageID;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string GUID;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string ProgramID;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string RunStartTime;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string State;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string SuccessOrFailureCode;")
        myFile64.WriteLine("[SMS_Report(TRUE)]   string SuccessOrFailureReason;")
        myFile64.WriteLine("};")
        myFile64.WriteLine("// Ralrato - End Ralrato PackageINV64")
        myFile64.WriteLine("") 'so ends our mof
        myFile64.Close()

        AddLine("PackageINV64 Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Declares Microsoft_BDD_Info with InstanceKey as its sole key, so each instance key maps to
    ''' one row holding the deployment, build and task-sequence strings. Every property is a string,
    ''' including the timestamp.
    ''' </summary>
    Private Sub WriteBDDMOFEdit()
        Dim lsFile As String 'let's create the sub we need

        lsFile = gsDir & "\BDD.mof"
        Dim myFile As IO.StreamWriter = New IO.StreamWriter(lsFile)

        myFile.WriteLine("")
        myFile.WriteLine("// MDT 2010 Deployment Data")
        myFile.WriteLine("//----------------------------------------------------")
        myFile.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""Microsoft BDD Info""), SMS_Class_ID(""MICROSOFT|MicrosoftBDDInfo|1.0""),")
        myFile.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        myFile.WriteLine("")
        myFile.WriteLine("Class Microsoft_BDD_Info: SMS_Class_Template")
        myFile.WriteLine("{")
        myFile.WriteLine("[SMS_Report(TRUE)]   string DeploymentMethod;")
        myFile.WriteLine("[SMS_Report(TRUE),key] string InstanceKey;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string DeploymentType;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string DeploymentTimeStamp;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string BuildID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string BuildName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string BuildVersion;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string OSDPackageID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string OSDProgramName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string TaskSequenceID;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string TaskSequenceName;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string TaskSequenceVersion;")
        myFile.WriteLine("[SMS_Report(TRUE)]   string DeviceClass;")
        myFile.WriteLine("};")
        myFile.WriteLine("// Ralrato - End MDT")
        myFile.WriteLine("") 'so ends our mof
        myFile.Close()

        AddLine("MDT Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Unlike most writers, this one emits no leading blank line or banner comment; the file starts
    ''' directly with the qualifier block. Name is the only key.
    ''' </summary>
    Private Sub WriteServiceMOFToFiles()

        Dim lsFile As String = gsDir & "\Services.mof"

        Dim objWriter As New System.IO.StreamWriter(lsFile)

        objWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Services""), SMS_Class_ID(""Ralrato|ES_SERVICES|1.0""),")
        objWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        objWriter.WriteLine("")
        objWriter.WriteLine("class ES_Services : SMS_Class_Template")
        objWriter.WriteLine("{")
        ' The gaps inside these literals are tab characters written to the file as-is; MOF syntax
        ' treats them as ordinary whitespace, so the alignment has no effect on the class.
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	DisplayName;")
        objWriter.WriteLine("[SMS_Report (TRUE), key	] string	Name;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	ServiceType;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	StartMode;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	StartName;")
        objWriter.WriteLine("[SMS_Report (True)		] string	State;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	Status;")
        objWriter.WriteLine("};")
        objWriter.WriteLine("")

        objWriter.Close()

        AddLine("Services Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

        ' SetSynonymPermissions receives the full path of Services.mof here, whereas the baseline
        ' and computer-system writers pass a short name.
        SetSynonymPermissions(lsFile)

    End Sub

    ''' <summary>
    ''' Declares ES_LocalGroupMembers, keyed on Account and Name together, so one account listed in
    ''' two groups gives two rows. Its qualifier block ends after the class ID with no Namespace
    ''' qualifier, unlike the other writers.
    ''' </summary>
    Private Sub WriteBaselineMOFToFile()

        Dim lsFile As String = gsDir & "\Baseline.mof"

        Dim objWriter As New System.IO.StreamWriter(lsFile)
        ' The target path is logged before anything is written, so a failure during writing still
        ' leaves a record of which file was being built.
        AddLine("Write Baseline MOF Edit: " & lsFile, enumLogType.Information)

        'Local Group Members
        objWriter.WriteLine("")
        objWriter.WriteLine("// // Ralrato - Local Group Members ")
        objWriter.WriteLine("//----------------------------------------------------")
        objWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES_LocalGroupMembers""), SMS_Class_ID(""Ralrato|LocalGroupMembers|1.0"")]")
        objWriter.WriteLine("")
        objWriter.WriteLine("class ES_LocalGroupMembers : SMS_Class_Template ")
        objWriter.WriteLine("{")
        objWriter.WriteLine("[SMS_Report(TRUE),key] string Account;")
        objWriter.WriteLine("[SMS_Report(TRUE)]   string Category;")
        objWriter.WriteLine("[SMS_Report(TRUE)]   string Domain;")
        objWriter.WriteLine("[SMS_Report(TRUE),key] string Name;")
        objWriter.WriteLine("[SMS_Report(TRUE)]   string Type;")
        objWriter.WriteLine("};")
        objWriter.WriteLine("// Ralrato - End Local Group Members")

        objWriter.Close()

        AddLine("Baseline Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

        ' Called only after UploadMOFFile returns, with the short name "Baseline" rather than the
        ' file path.
        SetSynonymPermissions("Baseline")

    End Sub

    ''' <summary>
    ''' CapabilityDescriptions and PrinterPaperNames are declared as string arrays with []; DeviceID
    ''' is the only key, so each printer device yields one row.
    ''' </summary>
    Private Sub WritePrinterEdit()

        Dim lsFile As String = gsDir & "\Printer.mof"

        Dim objWriter As New System.IO.StreamWriter(lsFile)

        objWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Printers""), SMS_Class_ID(""Ralrato|ES_Printers|1.0""),")
        objWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        objWriter.WriteLine("")
        objWriter.WriteLine("class ES_Printers : SMS_Class_Template")
        objWriter.WriteLine("{")
        objWriter.WriteLine("[SMS_Report (TRUE)]	string	CapabilityDescriptions[];")
        objWriter.WriteLine("[SMS_Report (TRUE)]	boolean	Default;")
        objWriter.WriteLine("[SMS_Report (TRUE),key]	string	DeviceID;")
        objWriter.WriteLine("[SMS_Report (TRUE)]	string	DriverName;")
        objWriter.WriteLine("[SMS_Report (TRUE)]	string	PrinterPaperNames[];")
        objWriter.WriteLine("[SMS_Report (TRUE)]	string	PortName;")
        objWriter.WriteLine("};")
        objWriter.WriteLine("")

        objWriter.Close()

        AddLine("Printer Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

    End Sub

    ''' <summary>
    ''' Declares ES_ComputerSystem with Name as the only key. DomainRole, ThermalState and
    ''' WakeUpType are declared uint16 rather than string, so they are reported as numbers.
    ''' </summary>
    Private Sub WriteCSEdit()

        Dim lsFile As String = gsDir & "\CS.mof"

        Dim objWriter As New System.IO.StreamWriter(lsFile)

        objWriter.WriteLine("")
        objWriter.WriteLine("//----------------------------------------------------")
        objWriter.WriteLine("// Ralrato Computer System View ")
        objWriter.WriteLine("//----------------------------------------------------")
        objWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Computer System""), SMS_Class_ID(""Ralrato|ES_COMPUTER_SYSTEM|1.0""),")
        objWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        objWriter.WriteLine("")
        objWriter.WriteLine("class ES_ComputerSystem : SMS_Class_Template")
        objWriter.WriteLine("{")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	ChassisBootupState;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] boolean	DaylightInEffect;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	Domain;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] uint16	DomainRole;")
        objWriter.WriteLine("[SMS_Report (TRUE), key	] string	Name;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] uint16	ThermalState;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] string	UserName;")
        objWriter.WriteLine("[SMS_Report (TRUE)		] uint16	WakeUpType;")
        objWriter.WriteLine("};")
        objWriter.WriteLine("")

        objWriter.Close()

        AddLine("Computer System Mof file written", enumLogType.Information)
        UploadMOFFile(lsFile)

        ' Called after the upload, with the short name "CS".
        SetSynonymPermissions("CS")

    End Sub

    ''' <summary>
    ''' Declares ES_WEI with TimeTaken as its only key, so each assessment time yields one row; the
    ''' score properties are declared as strings, while WinSATAssessmentState is uint32.
    ''' </summary>
    Private Sub Write2012WEIEdit()

        Dim lsFile As String = gsDir & "\WEI.mof"

        Dim objWriter As New IO.StreamWriter(lsFile)

        'set up the writer
        objWriter.WriteLine("")
        objWriter.WriteLine("//----------------------------------------------------")
        objWriter.WriteLine("// Ralrato Windows Experience Index View")
        objWriter.WriteLine("//----------------------------------------------------")

        objWriter.WriteLine("")
        objWriter.WriteLine("[SMS_Report(TRUE), SMS_Group_Name(""ES Windows Experience Index""), SMS_Class_ID(""Ralrato|ES_WEI|1.0""),")
        objWriter.WriteLine("Namespace (""\\\\\\\\.\\\\root\\\\cimv2"") ]")
        objWriter.WriteLine("")

        objWriter.WriteLine("class ES_WEI: SMS_Class_Template")
        objWriter.WriteLine("{")
        objWriter.WriteLine("[SMS_Report(TRUE),key]	string TimeTaken;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	string WinSPRLevel;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	uint32 WinSATAssessmentState;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	string CPUScore;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	string D3DScore;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	string DiskScore;")
        objWriter.WriteLine("[SMS_Report(True)]   string GraphicsScore;")
        objWriter.WriteLine("[SMS_Report(TRUE)]	string MemoryScore;")
        objWriter.WriteLine("};")
        objWriter.WriteLine("//End Windows Experience Index")

        'finish up
        objWriter.Close()
        ' Here the upload runs before the log line, so "WEI Mof file written" appears only if
        ' UploadMOFFile returns without throwing.
        UploadMOFFile(lsFile)

        AddLine("WEI Mof file written", enumLogType.Information)

    End Sub

    ''' <summary>
    ''' Edits Configuration.mof, kept in the same folder as the SMS definition MOF, through three
    ''' shared module fields. BackupMOF, WriteMOFFromFile and RenameMOF all run after the paths are
    ''' set, and WriteMOFFromFile appends to msPathToEdit, so the assignments below must come first
    ''' and the three calls must keep this order.
    ''' </summary>
    Private Sub WriteConfigMOFs()

        'The Config MOF is a beast because they need entire class redefinition
        'SMS CONFIG, SMS PACKAGE, CCM SECURITY, STCD, STCS, STVS, PDC_WMI_QUERY, PDC_FILE_PROPERTY
        'We need to fully extract the Configuration.mof, edit and reassemble.
        'We will lose the Device Client Agent class for Configuration MOF but we still have the CORInventory class so we can collect that as well

        AddLine("Editing Configuration MOF", enumLogType.Information)

        ' Example trace: if gsSMSDefMof is D:\Site\sms_def.mof, msPathEdited briefly holds
        ' D:\Site, and the lines below yield D:\Site\Configuration.mof,
        ' D:\Site\ConfigurationBackup.mof and D:\Site\ConfigurationEdited.mof.
        msPath = gsSMSDefMof
        msPathEdited = My.Computer.FileSystem.GetParentPath(msPath)

        ' msPathEdited holds the parent folder at this point, so msPath and msPathToEdit must be
        ' built from it before the next line overwrites it with the edited file's path.
        msPath = msPathEdited & "\Configuration.mof"
        msPathToEdit = msPathEdited & "\ConfigurationBackup.mof" 'this is what we are going to edit
        msPathEdited = msPathEdited & "\ConfigurationEdited.mof" 'and here is our edited file

        'ok so let's back this sucka up and create a working mof file
        BackupMOF("ConfigurationBackup")

        'we only want to write this in if it is not there already 
        WriteMOFFromFile() ' include the hardware inventory classes sms_config, ccm_client

        '*****************************************************************************************************************
        'ok now let's move the configurationbackup to configurationedited and configuration back to sms_def 
        '*****************************************************************************************************************
        RenameMOF("Configuration") 'this should drop the changes
        '*****************************************************************************************************************

    End Sub


    ''' <summary>
    ''' Appends every line of gsDir\MOF\config.mof to msPathToEdit. This happens only when
    ''' CheckMOFforEdit("Ralrato PowerShell") does not return True, so a rerun does not append the
    ''' same block twice.
    ''' </summary>
    Private Sub WriteMOFFromFile()

        'check if we already have been written here before with the original query
        If CheckMOFforEdit("Ralrato PowerShell") = True Then
            'do nothing
        Else
            ' An error raised anywhere in the copy is logged, not rethrown, so WriteConfigMOFs
            ' still goes on to RenameMOF after a failed append.
            Try
                Dim sLine As String
                Dim oRead As IO.StreamReader
                oRead = IO.File.OpenText(gsDir & "\MOF\config.mof")
                ' The second argument True opens msPathToEdit in append mode, so its existing
                ' content is kept and config.mof is added at the end; if the file does not exist,
                ' it is created.
                Dim MyFile As New System.IO.StreamWriter(msPathToEdit, True)
                'read each line and write it into the backup file
                Do While oRead.EndOfStream = False
                    ' ReadLine strips each line terminator and WriteLine adds the writer's own
                    ' newline, so line endings are normalised, and a final line with no terminator
                    ' gains one.
                    sLine = oRead.ReadLine()
                    MyFile.WriteLine(sLine)
                Loop
                ' Both streams are closed only on the success path, after the whole file has been
                ' copied.
                oRead.Close()
                MyFile.Close()

                AddLine("Config MOF updated", enumLogType.Information)

            Catch eX As Exception
                ' The message reaches the log only as text, with the Error log type; the exception
                ' is not passed on.
                AddLine("Error Integer WriteMOFFromFile: " & eX.Message, enumLogType.Error)
            End Try
        End If
    End Sub

End Module
