Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ReportService2010

    ''' <summary>
    ''' SOAP client proxy for the Reporting Services ReportService2010 endpoint, holding only the
    ''' operations the setup calls.
    ''' </summary>
    <WebServiceBinding(Name:="ReportingService2010Soap", [Namespace]:=ReportingService2010.ServiceNamespace),
     XmlInclude(GetType(DataSourceDefinitionOrReference))>
    Partial Public Class ReportingService2010
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Every SOAPAction, every request and response element and every data class below uses
        ''' this namespace, and the service matches on it, so a change here breaks every call.
        ''' </summary>
        Public Const ServiceNamespace As String = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"

        ''' <summary>
        ''' Document/literal wrapped: the SOAPAction is the namespace plus "/GetSystemPermissions",
        ''' and the call is sent as an element of that name with its parameters as child elements.
        ''' </summary>
        <SoapDocumentMethod(ServiceNamespace & "/GetSystemPermissions", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetSystemPermissions() As <XmlArray("Permissions"), XmlArrayItem("Operation")> String()
            ' Invoke returns the return value at index 0, followed by any out values; New
            ' Object(-1) {} is a zero-length array because this operation takes no parameters.
            Return CType(Me.Invoke("GetSystemPermissions", New Object(-1) {})(0), String())
        End Function

        <SoapDocumentMethod(ServiceNamespace & "/ListChildren", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ListChildren(ByVal ItemPath As String, ByVal Recursive As Boolean) As <XmlArray("CatalogItems")> CatalogItem()
            ' Parameters are sent in declaration order and serialized under their parameter names,
            ' so ItemPath and Recursive must keep these names and this order.
            Return CType(Me.Invoke("ListChildren", New Object() {ItemPath, Recursive})(0), CatalogItem())
        End Function

        <SoapDocumentMethod(ServiceNamespace & "/CreateFolder", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function CreateFolder(ByVal Folder As String, ByVal Parent As String, ByVal Properties() As [Property]) As <XmlElement("ItemInfo")> CatalogItem
            ' The reply element is named ItemInfo, as the XmlElement attribute on the return type
            ' says, and is read into a CatalogItem.
            Return CType(Me.Invoke("CreateFolder", New Object() {Folder, Parent, Properties})(0), CatalogItem)
        End Function

        ''' <summary>
        ''' Definition travels as base64 text; Warnings is an out parameter, so it is filled from
        ''' the reply and never sent.
        ''' </summary>
        <SoapDocumentMethod(ServiceNamespace & "/CreateCatalogItem", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function CreateCatalogItem(ByVal ItemType As String, ByVal Name As String, ByVal Parent As String, ByVal Overwrite As Boolean, <XmlElement(DataType:="base64Binary")> ByVal Definition() As Byte, ByVal Properties() As [Property], <Runtime.InteropServices.Out> ByRef Warnings() As Warning) As <XmlElement("ItemInfo")> CatalogItem
            ' Only the six input values go into the request array; the out parameter Warnings has
            ' no slot there.
            Dim results() As Object = Me.Invoke("CreateCatalogItem", New Object() {ItemType, Name, Parent, Overwrite, Definition, Properties})
            ' The reply array holds the return value first and then the out values in declaration
            ' order, so index 1 is Warnings.
            Warnings = CType(results(1), Warning())
            Return CType(results(0), CatalogItem)
        End Function

        <SoapDocumentMethod(ServiceNamespace & "/GetItemDataSources", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function GetItemDataSources(ByVal ItemPath As String) As <XmlArray("DataSources")> DataSource()
            ' The DataSources wrapper element becomes an array with one DataSource per child.
            Return CType(Me.Invoke("GetItemDataSources", New Object() {ItemPath})(0), DataSource())
        End Function

        <SoapDocumentMethod(ServiceNamespace & "/SetItemDataSources", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Sub SetItemDataSources(ByVal ItemPath As String, ByVal DataSources() As DataSource)
            ' There is no return value, so Invoke's result array is discarded; a SOAP fault still
            ' surfaces as an exception.
            Me.Invoke("SetItemDataSources", New Object() {ItemPath, DataSources})
        End Sub

        <SoapDocumentMethod(ServiceNamespace & "/SetProperties", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Sub SetProperties(ByVal ItemPath As String, ByVal Properties() As [Property])
            Me.Invoke("SetProperties", New Object() {ItemPath, Properties})
        End Sub
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class [Property]
        ''' <summary>
        ''' One name and value pair, as passed to CreateFolder, CreateCatalogItem and SetProperties.
        ''' </summary>
        Public Name As String
        Public Value As String
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class CatalogItem
        ''' <summary>
        ''' Only these four elements of a catalog item are read; XmlSerializer skips any other
        ''' elements the server returns.
        ''' </summary>
        Public ID As String
        Public Name As String
        Public Path As String
        Public TypeName As String
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class Warning
        ''' <summary>
        ''' Filled from the Warnings out value of CreateCatalogItem.
        ''' </summary>
        Public Code As String
        Public Severity As String
        Public ObjectName As String
        Public ObjectType As String
        Public Message As String
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class DataSource
        Public Name As String
        ''' <summary>
        ''' When reading, the element name picks the subclass; when writing, the runtime type picks
        ''' the element name. For example, a DataSourceReference object is sent as a
        ''' DataSourceReference element holding its Reference.
        ''' </summary>
        <XmlElement("DataSourceDefinition", GetType(DataSourceDefinition)),
         XmlElement("DataSourceReference", GetType(DataSourceReference)),
         XmlElement("InvalidDataSourceReference", GetType(InvalidDataSourceReference))>
        Public Item As DataSourceDefinitionOrReference
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace),
     XmlInclude(GetType(DataSourceDefinition)), XmlInclude(GetType(DataSourceReference)), XmlInclude(GetType(InvalidDataSourceReference))>
    Partial Public Class DataSourceDefinitionOrReference
    End Class

    ''' <summary>A data source embedded in the report; the setup replaces it with a reference.</summary>
    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class DataSourceDefinition
        Inherits DataSourceDefinitionOrReference
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class DataSourceReference
        Inherits DataSourceDefinitionOrReference
        ''' <summary>
        ''' Sent as a Reference child inside the DataSourceReference element.
        ''' </summary>
        Public Reference As String
    End Class

    <XmlType([Namespace]:=ReportingService2010.ServiceNamespace)>
    Partial Public Class InvalidDataSourceReference
        Inherits DataSourceDefinitionOrReference
    End Class
End Namespace
