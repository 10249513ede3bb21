Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Helpers shared by the tests: a scratch folder and log, and calls into private members.</summary>
Module TestSupport

    ''' <summary>The folder the tests run from; it holds the shipped content beside EvleMex.exe.</summary>
    Public ReadOnly Property ContentDir As String
        Get
            Return Path.GetDirectoryName(GetType(TestSupport).Assembly.Location)
        End Get
    End Property

    Public Function NewScratchDir() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "EvleMexTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>Points AddLine at a fresh log and returns its path.</summary>
    Public Function UseScratchLog() As String
        gsLogFileName = Path.Combine(NewScratchDir(), "EvleMex.log")
        Return gsLogFileName
    End Function

    Public Function LogText() As String
        Return If(File.Exists(gsLogFileName), File.ReadAllText(gsLogFileName), "")
    End Function

    Public Function CallPrivate(ByVal oType As Type, ByVal sName As String, ParamArray args() As Object) As Object
        Try
            Return oType.GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance).Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function CallOn(ByVal oTarget As Object, ByVal sName As String, ParamArray args() As Object) As Object
        Try
            Return oTarget.GetType().GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(oTarget, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Function GetPrivate(ByVal oType As Type, ByVal sName As String) As Object
        Return oType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Public Sub SetPrivate(ByVal oType As Type, ByVal sName As String, ByVal oValue As Object)
        oType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, oValue)
    End Sub
End Module

''' <summary>
''' A site server for the tests, as the start command lays it out: Mono's registry (Setup key,
''' install folder, client log path, Power BI key) and a site folder, fixed once per test process
''' (Mono caches registry keys), laid out afresh for each test with a copy of the site data of the
''' SMS Provider stand-in.
''' </summary>
Module TestSite
    Private msRoot As String

    Public ReadOnly Property Root As String
        Get
            Return msRoot
        End Get
    End Property

    Public ReadOnly Property InstallDir As String
        Get
            Return Path.Combine(msRoot, "install")
        End Get
    End Property

    ''' <summary>Lays out a fresh site; sSiteData edits the stand-in's site data text.</summary>
    Public Sub Prepare(Optional ByVal iType As Integer = 1, Optional ByVal sSiteData As Func(Of String, String) = Nothing)
        If msRoot Is Nothing Then
            msRoot = NewScratchDir()
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(msRoot, "registry"))
            SetRegistry("SOFTWARE\Microsoft\SMS\Setup", "Installation Directory", Path.Combine(msRoot, "site"))
            SetRegistry("SOFTWARE\Ralrato\Custom_Setup", "File_Location", InstallDir & "/")
            SetRegistry("SOFTWARE\Microsoft\SMS\Client\Configuration\Client Properties", "Local SMS Path", Path.Combine(msRoot, "client") & "/")
            SetRegistry("SOFTWARE\Microsoft\Microsoft SQL Server\PBIRS", "Version", "15.0")
        End If
        SetRegistry("SOFTWARE\Microsoft\SMS\Setup", "Type", iType)
        For Each sDir In {"site", "client", "install"}
            If Directory.Exists(Path.Combine(msRoot, sDir)) Then Directory.Delete(Path.Combine(msRoot, sDir), True)
        Next
        ' The install folder: what the build lays beside EvleMex.exe.
        For Each sFile In {"EvleMex.xml", "RDL", "MOF", "bin", "Power BI"}.SelectMany(Function(f) If(File.Exists(Path.Combine(ContentDir, f)), {Path.Combine(ContentDir, f)}, Directory.GetFiles(Path.Combine(ContentDir, f), "*", SearchOption.AllDirectories)))
            Dim sTarget As String = Path.Combine(InstallDir, sFile.Substring(ContentDir.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget)
        Next
        Dim sHinv As String = Path.Combine(msRoot, "site", "inboxes", "clifiles.src", "hinv")
        Directory.CreateDirectory(sHinv)
        Directory.CreateDirectory(Path.Combine(msRoot, "client", "logs"))
        For Each sMof In {"Configuration.mof", "sms_def.mof"}
            File.Copy(Path.Combine(ContentDir, sMof), Path.Combine(sHinv, sMof))
        Next
        Dim sData As String = File.ReadAllText(Path.Combine(ContentDir, "site.xml"))
        ' A new file each time, so the stand-in reads it afresh.
        Dim sSiteFile As String = Path.Combine(msRoot, "site-" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(sSiteFile, If(sSiteData Is Nothing, sData, sSiteData(sData)))
        Environment.SetEnvironmentVariable("EVLEMEX_SITE_DATA", sSiteFile)
        gsLogFileName = Path.Combine(msRoot, "client", "logs", "EvleMex.log")
    End Sub

    ''' <summary>Sets a value and writes the key to disk, where differently spelt paths read it.</summary>
    Public Sub SetRegistry(ByVal sKey As String, ByVal sName As String, ByVal oValue As Object)
        Using oKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(sKey)
            oKey.SetValue(sName, oValue)
        End Using
    End Sub

    ''' <summary>The site data as the stand-in has kept it.</summary>
    Public Function SiteData() As XDocument
        Return XDocument.Load(Environment.GetEnvironmentVariable("EVLEMEX_SITE_DATA"))
    End Function
End Module

''' <summary>
''' Watches the windows the program opens while a test runs on this thread: answers each message
''' box (recording its text) and hands every other visible form to OnForm, on the form's thread,
''' until OnForm returns True for it. A form still open after 30 seconds is closed, so no test hangs.
''' </summary>
Public Class FormWatcher
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public MessageAnswer As DialogResult = DialogResult.OK
    Public OnForm As Func(Of Form, Boolean)
    Private ReadOnly moDone As New HashSet(Of Form)
    Private mbStop As Boolean
    Private ReadOnly moThread As Threading.Thread

    Public Sub New(Optional ByVal oOnForm As Func(Of Form, Boolean) = Nothing)
        OnForm = oOnForm
        moThread = New Threading.Thread(AddressOf Watch) With {.IsBackground = True}
        moThread.Start()
    End Sub

    Private Sub Watch()
        Dim dStart As Date = Now
        While Not mbStop
            Threading.Thread.Sleep(100)
            Dim oForms() As Form
            Try
                oForms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Continue While
            End Try
            For Each oForm In oForms
                If moDone.Contains(oForm) OrElse Not oForm.IsHandleCreated OrElse Not oForm.Visible Then Continue For
                Try
                    If oForm.GetType().Name = "MessageBoxForm" Then
                        moDone.Add(oForm)
                        oForm.Invoke(Sub()
                                         Dim oText = oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                         SyncLock Messages
                                             Messages.Add(If(oText?.GetValue(oForm), oForm.Text).ToString())
                                         End SyncLock
                                         oForm.DialogResult = MessageAnswer
                                     End Sub)
                    ElseIf (Now - dStart).TotalSeconds > 30 Then
                        moDone.Add(oForm)
                        oForm.Invoke(Sub() oForm.Close())
                    ElseIf OnForm IsNot Nothing Then
                        Dim bHandled As Boolean
                        oForm.Invoke(Sub() bHandled = OnForm(oForm))
                        If bHandled Then moDone.Add(oForm)
                    End If
                Catch ex As Exception
                    ' The form closed meanwhile; look again.
                End Try
            Next
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mbStop = True
        moThread.Join()
    End Sub
End Class

Module UiThread
    ''' <summary>
    ''' Runs a step of the program on a thread of its own, as Application.Exit leaves its thread's
    ''' message queue closed to later dialogs; the step's exception is rethrown here.
    ''' </summary>
    Public Sub Run(ByVal oStep As Action)
        Dim oError As Exception = Nothing
        Dim oThread As New Threading.Thread(Sub()
                                                Try
                                                    oStep()
                                                Catch ex As Exception
                                                    oError = ex
                                                End Try
                                            End Sub)
        oThread.SetApartmentState(Threading.ApartmentState.STA)
        oThread.Start()
        oThread.Join()
        If oError IsNot Nothing Then Throw New Exception(oError.Message & oError.StackTrace, oError)
    End Sub
End Module

''' <summary>
''' The Reporting Services and tracker stand-in, listening on port 80 from the first test that
''' needs it (the program's proxy keeps its connections open), with a fresh catalog for each test.
''' </summary>
Public Class ReportServerSite
    Private Shared moServer As ReportServerStandIn.Server

    Public ReadOnly DataFolder As String = NewScratchDir()

    Public Sub New()
        Dim oCatalog As New ReportServerStandIn.Catalog(DataFolder, "PS1")
        If moServer Is Nothing Then
            moServer = New ReportServerStandIn.Server("http://+:80/", oCatalog)
            Dim oThread As New Threading.Thread(AddressOf moServer.Run) With {.IsBackground = True}
            oThread.Start()
        End If
        moServer.Catalog = oCatalog
    End Sub

    Public ReadOnly Property Catalog As ReportServerStandIn.Catalog
        Get
            Return moServer.Catalog
        End Get
    End Property

    Public Shared ReadOnly Property Url As String
        Get
            Return "http://" & Environment.MachineName & "/ReportServer/ReportService2010.asmx"
        End Get
    End Property
End Class

''' <summary>
''' The SQL Server stand-in on port 1433 from the first test that needs it, serving for each test a
''' fresh copy of the site database (CM_PS1), which sDatabase may edit.
''' </summary>
Public Class SqlServerSite
    Private Shared moServer As SqlServerStandIn.Server

    Public ReadOnly DataFolder As String = NewScratchDir()

    Public Sub New(Optional ByVal sDatabase As Func(Of String, String) = Nothing)
        Dim sText As String = File.ReadAllText(Path.Combine(ContentDir, "CM_PS1.xml"))
        File.WriteAllText(Path.Combine(DataFolder, "CM_PS1.xml"), If(sDatabase Is Nothing, sText, sDatabase(sText)))
        If moServer Is Nothing Then
            moServer = New SqlServerStandIn.Server(1433, DataFolder)
            Dim oThread As New Threading.Thread(AddressOf moServer.Run) With {.IsBackground = True}
            oThread.Start()
        End If
        moServer.UseData(DataFolder)
        ' A failed sign-in of an earlier test would otherwise be answered from the pool.
        Data.SqlClient.SqlConnection.ClearAllPools()
    End Sub

    ''' <summary>The created object of that name, with its grants; Nothing when there is none.</summary>
    Public Function SqlObject(ByVal sName As String) As XElement
        Return XDocument.Load(Path.Combine(DataFolder, "CM_PS1.xml")).Root.Elements().FirstOrDefault(Function(e) e.@Name = sName)
    End Function

    Public Function Grants(ByVal sName As String) As String()
        Return SqlObject(sName).Elements("Grant").Select(Function(g) g.@Permission & " " & g.@To).OrderBy(Function(g) g).ToArray()
    End Function
End Class

Module ProgramForms
    ''' <summary>The program's default frmMain instance (My.Forms.frmMain) on this thread.</summary>
    Public Function MainForm() As frmMain
        Dim oForms As Object = GetType(frmMain).Assembly.GetType("EvleMex.My.MyProject").GetProperty("Forms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return CType(oForms.GetType().GetProperty("frmMain").GetValue(oForms), frmMain)
    End Function
End Module

Module InstallState
    ''' <summary>
    ''' A fresh site, discovered and read as the wizard's load does, and the state its pages leave
    ''' for Install: reports chosen (none yet) on the reporting point's custom folder, no MOF or
    ''' package work.
    ''' </summary>
    Public Sub Prepare()
        TestSite.Prepare()
        CollectAllInfoRequired()
        gsXMLFile = Path.Combine(TestSite.InstallDir, "EvleMex.xml")
        ReadNewXMLFileFormat()
        gsDir = TestSite.InstallDir
        gsCompanyName = ""
        gbSMS = False : gbConfig = False : gbMOFEditRequired = False : gbEditMOF = False
        gbCreatePackage = False
        gbCreateReports = True
        gbCreateFolder = True
        gsSRSConnect = {ReportServerSite.Url}
        gsSRSFolder = "ConfigMgr_PS1"
        gsParentFolder = "Ralrato Custom Reports"
        gsReports.Clear()
        gbError = False
    End Sub
End Module
