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

    Public Function GetPrivate(ByVal oType As Type, ByVal sName As String) As Object
        Return oType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Public Sub SetPrivate(ByVal oType As Type, ByVal sName As String, ByVal oValue As Object)
        oType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, oValue)
    End Sub
End Module
