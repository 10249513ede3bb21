Imports System.Dynamic
Imports System.Runtime.InteropServices

Namespace SmsProviderStandIn

    ''' <summary>Stand-in for the scripting locator (ProgId WbemScripting.SWbemLocator); see SiteStore.</summary>
    <ProgId("WbemScripting.SWbemLocator")>
    Public Class SWbemLocator
        Public ReadOnly Property Security_ As New SecuritySettings

        Public Function ConnectServer(Optional ByVal strServer As String = "", Optional ByVal strNamespace As String = "",
                                      Optional ByVal strUser As String = "", Optional ByVal strPassword As String = "") As SWbemServices
            ' User and password are ignored and any server or namespace connects, whereas the real
            ' ConnectServer authenticates and fails on a namespace that does not exist.
            Return New SWbemServices(If(strServer = "", Environment.MachineName, strServer.TrimStart("\"c, "/"c)), strNamespace)
        End Function
    End Class

    Public Class SecuritySettings
        Public Property AuthenticationLevel As Integer
    End Class

    ''' <summary>Stand-in for the scripting network object (ProgId WScript.NetWork).</summary>
    <ProgId("WScript.NetWork")>
    Public Class WScriptNetwork
        Public ReadOnly Property ComputerName As String = Environment.MachineName
    End Class

    ''' <summary>A connection to one WMI namespace; every namespace reads the same site data.</summary>
    Public Class SWbemServices
        Private ReadOnly msServer As String
        Private ReadOnly msNamespace As String

        Public Sub New(ByVal sServer As String, ByVal sNamespace As String)
            msServer = sServer
            msNamespace = sNamespace.Replace("/", "\")
        End Sub

        Public Function InstancesOf(ByVal strClass As String) As List(Of Object)
            Return SiteStore.Instances(strClass)
        End Function

        Public Function ExecQuery(ByVal strQuery As String, Optional ByVal strQueryLanguage As String = "WQL", Optional ByVal iFlags As Integer = 16) As List(Of Object)
            Return SiteStore.Query(strQuery)
        End Function

        ''' <summary>The class object, from which new instances are spawned.</summary>
        Public Function [Get](ByVal strObjectPath As String) As WmiObject
            ' Any name yields a class object here, even one the site data lacks; the real Get
            ' fails for an unknown class.
            Return WmiObject.NewClass(strObjectPath, Me)
        End Function

        Public Function SubclassesOf(Optional ByVal strSuperclass As String = "") As List(Of Object)
            ' The superclass argument is ignored and every class in the site data is returned,
            ' unlike WMI, which gives only that class's subclasses.
            Return SiteStore.ClassNames().Select(Function(c) CObj(WmiObject.NewClass(c, Me))).ToList()
        End Function

        ''' <summary>Runs a class method; the call and its parameters are recorded in the site data.</summary>
        Public Function ExecMethod(ByVal strObjectPath As String, ByVal strMethodName As String, Optional ByVal objInParams As WmiObject = Nothing) As WmiObject
            Dim oCall As WmiObject = WmiObject.NewInstance("MethodCall")
            oCall.SetProperty("Class", strObjectPath)
            oCall.SetProperty("Method", strMethodName)
            oCall.SetProperty("Namespace", msNamespace)
            If objInParams IsNot Nothing Then objInParams.CopyTo(oCall)
            SiteStore.Store(oCall)
            Dim oOut As WmiObject = WmiObject.NewInstance("__PARAMETERS")
            ' No method runs: the result always reports 0 as a string, while WMI returns what the
            ' provider's method gives.
            oOut.SetProperty("ReturnValue", "0")
            Return oOut
        End Function

        Public Function Path(ByVal sClass As String) As String
            Return "\\" & msServer & "\" & msNamespace & ":" & sClass
        End Function
    End Class

    ''' <summary>
    ''' A WMI class or instance: a bag of named properties (names without case), with the scripting
    ''' members SpawnInstance_, Put_, Methods_, InParameters and Path_.
    ''' </summary>
    Public Class WmiObject
        Inherits DynamicObject

        Private ReadOnly moProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private moServices As SWbemServices
        Public ClassName As String
        Public IsClass As Boolean

        Public Shared Function NewClass(ByVal sClass As String, ByVal oServices As SWbemServices) As WmiObject
            Return New WmiObject With {.ClassName = sClass, .IsClass = True, .moServices = oServices}
        End Function

        Public Shared Function NewInstance(ByVal sClass As String) As WmiObject
            Return New WmiObject With {.ClassName = sClass}
        End Function

        Public Shared Function FromElement(ByVal oElement As XmlElement) As WmiObject
            Dim oObject As WmiObject = NewInstance(oElement.Name)
            For Each oAttribute As XmlAttribute In oElement.Attributes
                oObject.moProperties(oAttribute.Name) = oAttribute.Value
            Next
            For Each sName In oElement.ChildNodes.OfType(Of XmlElement)().Select(Function(e) e.Name).Distinct()
                oObject.moProperties(sName) = oElement.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.Name = sName).Select(Function(e) CObj(FromElement(e))).ToArray()
            Next
            Return oObject
        End Function

        Public Function ToElement(ByVal oDoc As XmlDocument) As XmlElement
            Dim oElement As XmlElement = oDoc.CreateElement(ClassName)
            For Each oPair In moProperties
                oElement.SetAttribute(oPair.Key, Convert.ToString(oPair.Value, Globalization.CultureInfo.InvariantCulture))
            Next
            Return oElement
        End Function

        Public Function Project(ByVal names As IEnumerable(Of String)) As WmiObject
            Dim oCopy As WmiObject = NewInstance(ClassName)
            For Each sName In names.Where(Function(n) moProperties.ContainsKey(n))
                oCopy.moProperties(sName) = moProperties(sName)
            Next
            Return oCopy
        End Function

        Public Sub CopyTo(ByVal oOther As WmiObject)
            For Each oPair In moProperties
                oOther.moProperties(oPair.Key) = oPair.Value
            Next
        End Sub

        Public Function GetProperty(ByVal sName As String) As Object
            Dim oValue As Object = Nothing
            moProperties.TryGetValue(sName, oValue)
            Return oValue
        End Function

        Public Sub SetProperty(ByVal sName As String, ByVal oValue As Object)
            moProperties(sName) = oValue
        End Sub

        Private Function Member(ByVal sName As String, ByVal args() As Object, ByRef result As Object) As Boolean
            Select Case sName.ToUpperInvariant()
                Case "SPAWNINSTANCE_"
                    result = New WmiObject With {.ClassName = ClassName, .moServices = moServices}
                Case "PUT_"
                    ' Put_ appends a new element each time, even for an instance read from the
                    ' file, and gives Nothing; WMI's Put_ updates an existing instance and returns
                    ' its path.
                    SiteStore.Store(Me)
                    result = Nothing
                Case "METHODS_"
                    result = New WmiMethod With {.InParameters = NewClass("__PARAMETERS", moServices)}
                Case "PATH_"
                    result = New WmiPath With {.Path = If(moServices Is Nothing, ClassName, moServices.Path(ClassName))}
                Case Else
                    If args.Length > 0 Then Return False
                    result = GetProperty(sName)
            End Select
            Return True
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            Return Member(binder.Name, New Object() {}, result)
        End Function

        Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            Return Member(binder.Name, args, result)
        End Function

        Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
            moProperties(binder.Name) = value
            Return True
        End Function
    End Class

    Public Class WmiMethod
        Public Property InParameters As WmiObject
    End Class

    Public Class WmiPath
        Public Property Path As String
    End Class
End Namespace
