Imports System.IO
Imports EvleMex.SmsProviderStandIn

Namespace Global.System.Management

    ' Stand-in for the System.Management assembly, whose Mono build throws NotImplementedException.
    ' It holds only what EvleMex.exe was compiled against, with the same signatures:
    ' Win32_OperatingSystem is answered from this machine, and SMS_InventoryReport's
    ' ImportInventoryReport hands the MOF buffer to the SMS Provider stand-in, which keeps it.

    Public Enum ManagementStatus
        NotFound = &H80041002
        InvalidClass = &H80041010
    End Enum

    Public Class ManagementException
        Inherits SystemException

        Private ReadOnly meCode As ManagementStatus

        Public Sub New(ByVal eCode As ManagementStatus, ByVal sMessage As String)
            MyBase.New(sMessage)
            meCode = eCode
        End Sub

        Public ReadOnly Property ErrorCode As ManagementStatus
            Get
                Return meCode
            End Get
        End Property

        Public ReadOnly Property ErrorInformation As ManagementBaseObject
            Get
                ' This is always a new, empty __ExtendedStatus object, while System.Management
                ' gives the extended status that WMI returned with the error.
                Return New ManagementBaseObject("__ExtendedStatus", "root\cimv2")
            End Get
        End Property
    End Class

    Public Class ManagementPath
        Public Sub New(ByVal sNamespace As String)
            NamespacePath = sNamespace
        End Sub

        Public Property NamespacePath As String
    End Class

    Public Class ObjectGetOptions
    End Class

    Public Class InvokeMethodOptions
    End Class

    Public Class ManagementBaseObject
        Implements IDisposable

        Protected ReadOnly moProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Protected msClass As String
        Protected msNamespace As String

        Friend Sub New(ByVal sClass As String, ByVal sNamespace As String)
            msClass = sClass
            msNamespace = sNamespace
        End Sub

        Default Public Property Item(ByVal propertyName As String) As Object
            Get
                If Not moProperties.ContainsKey(propertyName) Then Throw New ManagementException(ManagementStatus.NotFound, "Not found")
                Return moProperties(propertyName)
            End Get
            Set(ByVal value As Object)
                moProperties(propertyName) = value
            End Set
        End Property

        Public ReadOnly Property ClassPath As ManagementPath
            Get
                Return New ManagementPath(msNamespace)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Public Sub New()
            MyBase.New("", "root\cimv2")
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            ' Returns an empty parameter object for any method name, while System.Management fills
            ' it with the method's declared in-parameters. InvokeMethod then throws NotFound for
            ' any of its three parameters the caller has not set.
            Return New ManagementBaseObject("__PARAMETERS", msNamespace)
        End Function

        ''' <summary>
        ''' SMS_InventoryReport.ImportInventoryReport is kept by the SMS Provider stand-in and
        ''' answers StatusCode 0; any other method is not found.
        ''' </summary>
        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As InvokeMethodOptions) As ManagementBaseObject
            If Not (msClass.Equals("SMS_InventoryReport", StringComparison.OrdinalIgnoreCase) AndAlso methodName.Equals("ImportInventoryReport", StringComparison.OrdinalIgnoreCase)) Then
                Throw New ManagementException(ManagementStatus.NotFound, "Method not found: " & msClass & "." & methodName)
            End If
            Dim oImport As WmiObject = WmiObject.NewInstance("SMS_InventoryReport")
            oImport.SetProperty("Namespace", msNamespace)
            For Each sName In New String() {"InventoryReportID", "ImportType", "MofBuffer"}
                oImport.SetProperty(sName, inParameters(sName))
            Next
            SiteStore.Store(oImport)
            Dim oOut As New ManagementBaseObject("__PARAMETERS", msNamespace)
            oOut("StatusCode") = 0UI
            Return oOut
        End Function
    End Class

    Public Class ManagementClass
        Inherits ManagementObject

        Public Sub New(ByVal scope As String, ByVal path As String, ByVal options As ObjectGetOptions)
            msNamespace = scope
            msClass = path
        End Sub
    End Class

    Public MustInherit Class ManagementQuery
        Public Overridable Property QueryString As String
    End Class

    Public Class ObjectQuery
        Inherits ManagementQuery
    End Class

    Public Class ManagementObjectSearcher
        Public Sub New()
        End Sub

        Public ReadOnly Property Query As New ObjectQuery

        ''' <summary>Answers "Select * from Win32_OperatingSystem" from this machine.</summary>
        Public Function [Get]() As ManagementObjectCollection
            ' Only a query ending in Win32_OperatingSystem is answered; System.Management would
            ' run any WQL query.
            If Not Query.QueryString.Trim().EndsWith("win32_OperatingSystem", StringComparison.OrdinalIgnoreCase) Then
                Throw New ManagementException(ManagementStatus.InvalidClass, "Invalid class: " & Query.QueryString)
            End If
            Dim sName As String = Environment.OSVersion.ToString()
            If File.Exists("/etc/os-release") Then
                sName = File.ReadAllLines("/etc/os-release").Where(Function(l) l.StartsWith("PRETTY_NAME=")).Select(Function(l) l.Substring(12).Trim(""""c)).DefaultIfEmpty(sName).First()
            End If
            Dim oOS As New ManagementObject()
            ' Only Name and Version are filled, while the real Win32_OperatingSystem instance
            ' carries many more properties.
            oOS("Name") = sName & "|/|"
            oOS("Version") = Environment.OSVersion.Version.ToString()
            Return New ManagementObjectCollection(New List(Of ManagementBaseObject) From {oOS})
        End Function
    End Class

    Public Class ManagementObjectCollection
        Private ReadOnly moItems As List(Of ManagementBaseObject)

        Friend Sub New(ByVal items As List(Of ManagementBaseObject))
            moItems = items
        End Sub

        Public Function GetEnumerator() As ManagementObjectEnumerator
            Return New ManagementObjectEnumerator(moItems)
        End Function

        Public Class ManagementObjectEnumerator
            Implements IDisposable

            Private ReadOnly moItems As List(Of ManagementBaseObject)
            Private miIndex As Integer = -1

            Friend Sub New(ByVal items As List(Of ManagementBaseObject))
                moItems = items
            End Sub

            Public Function MoveNext() As Boolean
                miIndex += 1
                Return miIndex < moItems.Count
            End Function

            Public ReadOnly Property Current As ManagementBaseObject
                Get
                    Return moItems(miIndex)
                End Get
            End Property

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class
End Namespace
