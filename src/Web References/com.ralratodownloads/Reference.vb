Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.ralratodownloads

    ''' <summary>
    ''' SOAP client proxy for the tracker web service that records each setup run. Its address is
    ''' the application setting EvleMex_com_ralratodownloads_Tracker_Service.
    ''' </summary>
    <WebServiceBinding(Name:="Tracker_ServiceSoap", [Namespace]:=Tracker_Service.ServiceNamespace)>
    Partial Public Class Tracker_Service
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' The same namespace serves as the SOAP action prefix, the request and response wrapper
        ''' namespace and TrackerData's XML type namespace, so all of them change together.
        ''' </summary>
        Public Const ServiceNamespace As String = "http://tempuri.org/"

        Public Sub New()
            MyBase.New()
            ' The URL is read once here, so a later change to the setting does not reach an
            ' instance already built.
            Me.Url = My.Settings.EvleMex_com_ralratodownloads_Tracker_Service
        End Sub

        <SoapDocumentMethod(ServiceNamespace & "AddSetupData", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function AddSetupData(ByVal oData As TrackerData) As String
            ' Invoke serializes oData as the wrapped request and returns the response values in
            ' order; index 0 is AddSetupData's result, cast to String.
            Return CType(Me.Invoke("AddSetupData", New Object() {oData})(0), String)
        End Function
    End Class

    <XmlType([Namespace]:=Tracker_Service.ServiceNamespace)>
    Partial Public Class TrackerData
        Public sCompany As String
        Public sLK As String
        Public sProduct As String
        Public sSCCMVer As String
        Public sSQLVer As String
        Public sOSVer As String
        Public sRBA As String
        Public sErrors As String
        Public sRemoteSSRS As String
        Public sRemoteSQL As String
    End Class
End Namespace
