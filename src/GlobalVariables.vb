' Holds the program-wide state that the modules share instead of passing arguments: paths, license
' and checksum values, server details, environment flags and the loaded report, SQL and prompt
' lists. Values are filled in by whichever routine runs first, so readers depend on call order.
' For example, gsLogFileName must be set before any log line is written.
Imports System.Runtime.InteropServices

Module GlobalVariables
    Public gbSiteServer As Boolean
    Public gbCAS As Boolean
    Public gbCreateReports As Boolean
    Public gbCreateFolder As Boolean
    Public gsViewName As String
    Public gsLicenseFile As String
    ''' <summary>
    ''' Set by GetLogFilePath or FindTempDirectory and read by AddLine on every call; it is Nothing
    ''' until then.
    ''' </summary>
    Public gsLogFileName As String
    Public gsDir As String
    Public gsParentFolder As String
    Public gsParentDS As String
    Public gsSRSConnect() As String
    Public gsSRSFolder As String
    Public gsSRSServer As String
    Public gsServer As String
    ''' <summary>
    ''' Appended after gsTitle to form the text that Checksum sums.
    ''' </summary>
    Public gsHashCode As String
    Public gsCategory As String
    Public gsSCCMVer As String
    Public gsXMLVer As String
    Public gsExpiryDate As String
    Public gsXMLFile As String

    ''' <summary>
    ''' VerifyChecksum reads its 22nd character, so the key must be at least that long when a
    ''' checksum is checked.
    ''' </summary>
    Public gsLicenseKey As String
    Public gsCompanyName As String
    Public gsConfigFile As String
    Public gsPromptText As String
    Public gsTitle As String
    Public gsReportServerURI() As String
    Public gsFolderName As String
    Public gbError As Boolean
    Public gsSQLVer As String
    Public gdExpiryDate As Date

    Public goConnection As Object

    ''' <summary>
    ''' These arrays are Nothing until they are sized with ReDim. CheckFolderRequirements reads
    ''' gsListofReports from index 1 to giReportCount.
    ''' </summary>
    Public goSQL() As SQL
    Public gsListofReports() As Reports
    Public goPrompts() As Prompts

    Public giReportCount As Integer
    Public giTotalSQL As Integer
    Public giCheckSum As Integer
    ''' <summary>
    ''' VerifyChecksum compares this with giCheckSum, the value that Checksum computes.
    ''' </summary>
    Public giLKCheckSum As Integer
    Public giTotalPrompts As Integer

    Public gsSMSDefMof As String

    Public gbEditMOF As Boolean = False
    Public gbMOFEditRequired As Boolean = False
    Public gbCreatePackage As Boolean = False
    ''' <summary>
    ''' Defaults to 1433, the standard SQL Server port.
    ''' </summary>
    Public gsPort As String = "1433"
    Public gbCollectTracking As Boolean = False
    Public gbConnectedToRP As Boolean = False
    Public gbSMS As Boolean = False
    Public gbConfig As Boolean = False

    Public gsReports As New ArrayList

    Public gLBIReports As New List(Of BIReports)

    ''' <summary>
    ''' Taken from the assembly version when the module is first used.
    ''' </summary>
    Public gsVersion As String = My.Application.Info.Version.ToString ' version of the Setup


    ''' <summary>
    ''' Sequential layout keeps the fields in their declared order in memory.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)>
    Public Structure BIReports
        Dim sName As String
        Dim sFolder As String
        Dim iVersion As Integer
        Dim sCategory As String
        Dim bSelected As Boolean
    End Structure

    Public Structure SQL
        Dim sName As String
        Dim sDeclare As String
        Dim sSQL As String
        Dim sVersion As String
        Dim sType As String
        Dim sSchema As String
    End Structure
    Public Structure Reports
        Dim sName As String
        Dim sCategory As String
        Dim bSRS As Boolean
        Dim sRDL As String
        Dim bHidden As Boolean
        Dim iLink As Integer
        Dim sSPDeclare As String
        Dim sSP As String
        Dim sSPSQL As String
        Dim iNumPrompts As Integer
        Dim iEntryPoint As Integer
        Dim iNumSQL As Integer
        Dim iSQLEntryPoint As Integer
        Dim sMachineDetail As String
        Dim sMachineSource As String
        Dim sDrillThruColumns As String
        Dim sDrillThruReportID As String
        Dim sAllowEmpty As String
        Dim sVariableName As String
        Dim sGraphType As String
        Dim sGraphXCol As String
        Dim sGraphYCol As String
        Dim sGraphXLabel As String
        Dim sGraphYLabel As String
    End Structure
    Public Structure Prompts
        Dim sPromptName As String
        Dim sPromptSQL As String
        Dim sPromptDeclare As String
    End Structure
End Module
