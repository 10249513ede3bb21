Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Namespace ReportServerStandIn

    ''' <summary>
    ''' Stand-in for SQL Server Reporting Services on the site's reporting point (with Power BI
    ''' Report Server) and for the setup's tracker web service, none of which can be had here. One
    ''' HTTP server answers:
    '''   .../ReportService2010.asmx   SOAP 1.1, the operations the setup calls, with SOAP faults
    '''                                where Reporting Services gives them;
    '''   /reports/api/v2.0/CatalogItems(Path='...')  DELETE, and /reports/api/v2.0/PowerBIReports POST;
    '''   .../Tracker_Service.asmx     SOAP AddSetupData, each call's fields recorded.
    ''' The catalog is kept on disk in the data folder (catalog.xml, definitions under items\),
    ''' seeded as a Configuration Manager reporting point has it; tracker calls go to tracker.xml.
    ''' Usage: ReportServer.exe [--prefix http://+:80/] [--data folder] [--site PS1]
    '''        ReportServer.exe --list folder     (prints the catalog)
    ''' </summary>
    Public Module Program
        Public Function Main(ByVal args() As String) As Integer
            Dim sPrefix As String = "http://+:80/"
            Dim sData As String = "reportserver"
            Dim sSite As String = "PS1"
            For i As Integer = 0 To args.Length - 2 Step 2
                Select Case args(i)
                    Case "--prefix" : sPrefix = args(i + 1)
                    Case "--data" : sData = args(i + 1)
                    Case "--site" : sSite = args(i + 1)
                    Case "--list"
                        Console.Write(New Catalog(args(i + 1), sSite).Listing())
                        Return 0
                End Select
            Next
            Dim oServer As New Server(sPrefix, New Catalog(sData, sSite))
            Console.WriteLine("Report server stand-in listening on " & sPrefix)
            oServer.Run()
            Return 0
        End Function
    End Module

    ''' <summary>A fault as Reporting Services gives it: its error code and message.</summary>
    Public Class CatalogException
        Inherits Exception
        Public ReadOnly Code As String
        Public Sub New(ByVal sCode As String, ByVal sMessage As String)
            MyBase.New(sMessage)
            Code = sCode
        End Sub
    End Class

    Public Class Catalog
        Public Const SharedDataSourceName As String = "{5C6358F2-4BB6-4a1b-A16E-8D96795D8602}"
        Private ReadOnly msFolder As String
        Private ReadOnly moDoc As XDocument

        Public Sub New(ByVal sFolder As String, ByVal sSite As String)
            msFolder = sFolder
            Directory.CreateDirectory(Path.Combine(sFolder, "items"))
            If File.Exists(CatalogFile) Then
                moDoc = XDocument.Load(CatalogFile)
            Else
                moDoc = New XDocument(New XElement("Catalog"))
                Dim sBase As String = "/ConfigMgr_" & sSite
                ' The seed holds only these folders and the shared data source, not the reports
                ' that a Configuration Manager reporting point installs.
                For Each sFolderPath In {sBase, sBase & "/Hardware - General", sBase & "/Software - Companies and Products", sBase & "/Operating System"}
                    Add(sFolderPath, "Folder")
                Next
                Add(sBase & "/" & SharedDataSourceName, "DataSource")
                Save()
            End If
        End Sub

        Public ReadOnly Property DataFolder As String
            Get
                Return msFolder
            End Get
        End Property

        Private ReadOnly Property CatalogFile As String
            Get
                Return Path.Combine(msFolder, "catalog.xml")
            End Get
        End Property

        Public Sub Save()
            SyncLock moDoc
                moDoc.Save(CatalogFile)
            End SyncLock
        End Sub

        Public Function Find(ByVal sPath As String) As XElement
            If sPath = "/" Then Return New XElement("Item", New XAttribute("Path", "/"), New XAttribute("Type", "Folder"))
            Return moDoc.Root.Elements("Item").FirstOrDefault(Function(e) String.Equals(CStr(e.@Path), sPath.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetItem(ByVal sPath As String) As XElement
            Dim oItem As XElement = Find(sPath)
            If oItem Is Nothing Then Throw New CatalogException("rsItemNotFound", "The item '" & sPath & "' cannot be found.")
            Return oItem
        End Function

        Public Shared Function Parent(ByVal sPath As String) As String
            Dim iPos As Integer = sPath.LastIndexOf("/"c)
            Return If(iPos <= 0, "/", sPath.Substring(0, iPos))
        End Function

        Public Function Children(ByVal sFolder As String, ByVal bRecursive As Boolean) As List(Of XElement)
            Dim sPrefix As String = sFolder.TrimEnd("/"c) & "/"
            Return moDoc.Root.Elements("Item").Where(Function(e) CStr(e.@Path).StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) AndAlso
                                                          (bRecursive OrElse Parent(e.@Path).Equals(sFolder.TrimEnd("/"c), StringComparison.OrdinalIgnoreCase) OrElse (sFolder = "/" AndAlso Parent(e.@Path) = "/"))).ToList()
        End Function

        ''' <summary>Adds an item under an existing folder; a taken path is a fault unless bOverwrite.</summary>
        Public Function Add(ByVal sPath As String, ByVal sType As String, Optional ByVal definition() As Byte = Nothing, Optional ByVal bOverwrite As Boolean = False) As XElement
            Dim oParent As XElement = Find(Parent(sPath))
            If oParent Is Nothing OrElse oParent.@Type <> "Folder" Then Throw New CatalogException("rsItemNotFound", "The item '" & Parent(sPath) & "' cannot be found.")
            Dim oItem As XElement = Find(sPath)
            If oItem IsNot Nothing Then
                If Not bOverwrite OrElse oItem.@Type <> sType Then Throw New CatalogException("rsItemAlreadyExists", "The item '" & sPath & "' already exists.")
                oItem.Remove()
            End If
            oItem = New XElement("Item", New XAttribute("Path", sPath), New XAttribute("Type", sType), New XAttribute("ID", Guid.NewGuid().ToString()))
            If definition IsNot Nothing Then
                Dim sFile As String = "items/" & oItem.@ID & If(sType = "Report", ".rdl", ".pbix")
                File.WriteAllBytes(Path.Combine(msFolder, sFile), definition)
                oItem.Add(New XAttribute("Definition", sFile))
            End If
            moDoc.Root.Add(oItem)
            Save()
            Return oItem
        End Function

        Public Sub Delete(ByVal sPath As String)
            Dim oItem As XElement = GetItem(sPath)
            For Each oChild In Children(sPath, True)
                oChild.Remove()
            Next
            oItem.Remove()
            Save()
        End Sub

        ''' <summary>The data sources a report's RDL names: name, and shared reference if any.</summary>
        Public Function RdlDataSources(ByVal oItem As XElement) As List(Of KeyValuePair(Of String, String))
            Dim oRdl As XDocument = XDocument.Load(Path.Combine(msFolder, oItem.@Definition))
            Return oRdl.Descendants().Where(Function(e) e.Name.LocalName = "DataSource" AndAlso e.Parent.Name.LocalName = "DataSources").
                Select(Function(e) New KeyValuePair(Of String, String)(e.@Name, e.Elements().Where(Function(c) c.Name.LocalName = "DataSourceReference").Select(Function(c) c.Value).FirstOrDefault())).ToList()
        End Function

        ''' <summary>A shared data source reference from an RDL, resolved against the report's folder.</summary>
        Public Function Resolve(ByVal sReport As String, ByVal sReference As String) As String
            Return If(sReference.StartsWith("/"), sReference, Parent(sReport).TrimEnd("/"c) & "/" & sReference)
        End Function

        Public Function Listing() As String
            Dim oText As New StringBuilder()
            For Each oItem In moDoc.Root.Elements("Item").OrderBy(Function(e) CStr(e.@Path), StringComparer.OrdinalIgnoreCase)
                oText.Append(oItem.@Type.PadRight(14) & oItem.@Path)
                If oItem.Elements("Property").Any(Function(p) p.@Name = "Hidden" AndAlso p.@Value.Equals("True", StringComparison.OrdinalIgnoreCase)) Then oText.Append("  (hidden)")
                For Each oSource In oItem.Elements("DataSource")
                    oText.Append("  [" & oSource.@Name & " -> " & oSource.@Reference & "]")
                Next
                oText.AppendLine()
            Next
            Return oText.ToString()
        End Function
    End Class

    Public Class Server
        Private Shared ReadOnly RS As XNamespace = "http://schemas.microsoft.com/sqlserver/reporting/2010/03/01/ReportServer"
        Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private Shared ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
        Private ReadOnly moListener As New HttpListener()
        Public Property Catalog As Catalog

        Public Sub New(ByVal sPrefix As String, ByVal oCatalog As Catalog)
            Catalog = oCatalog
            moListener.Prefixes.Add(sPrefix)
            ' The listener asks for no authentication, unlike a default Reporting Services
            ' installation, which requires Windows authentication.
            moListener.Start()
        End Sub

        Public Sub [Stop]()
            moListener.Close()
        End Sub

        Public Sub Run()
            While moListener.IsListening
                Dim oContext As HttpListenerContext
                Try
                    oContext = moListener.GetContext()
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    ' Requests are handled one at a time on this thread, whereas Reporting
                    ' Services serves them concurrently.
                    Handle(oContext)
                Catch ex As Exception
                    Reply(oContext, 500, "text/plain", ex.Message)
                End Try
            End While
        End Sub

        Private Sub Handle(ByVal oContext As HttpListenerContext)
            Dim sPath As String = Uri.UnescapeDataString(oContext.Request.Url.AbsolutePath)
            Dim sMethod As String = oContext.Request.HttpMethod.ToUpperInvariant()
            If sPath.EndsWith("/ReportService2010.asmx", StringComparison.OrdinalIgnoreCase) AndAlso sMethod = "POST" Then
                ReportService(oContext)
            ElseIf sPath.EndsWith("/Tracker_Service.asmx", StringComparison.OrdinalIgnoreCase) AndAlso sMethod = "POST" Then
                Tracker(oContext)
            ElseIf sPath.StartsWith("/reports/api/v2.0/CatalogItems(Path='", StringComparison.OrdinalIgnoreCase) AndAlso sMethod = "DELETE" Then
                Dim sItem As String = sPath.Substring(37).TrimEnd(")"c).TrimEnd("'"c).Replace("''", "'")
                If Catalog.Find(sItem) Is Nothing Then
                    Reply(oContext, 404, "application/json", "{""error"":{""code"":""ErrorItemNotFound"",""message"":""The item '" & sItem & "' cannot be found.""}}")
                Else
                    Catalog.Delete(sItem)
                    Reply(oContext, 204, "application/json", "")
                End If
            ElseIf sPath.Equals("/reports/api/v2.0/PowerBIReports", StringComparison.OrdinalIgnoreCase) AndAlso sMethod = "POST" Then
                Dim oBody = New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.Deserialize(Of Dictionary(Of String, Object))(New StreamReader(oContext.Request.InputStream).ReadToEnd())
                Dim sName As String = CStr(oBody("Name"))
                If sName.EndsWith(".pbix", StringComparison.OrdinalIgnoreCase) Then sName = sName.Substring(0, sName.Length - 5)
                Try
                    Dim oItem = Catalog.Add(CStr(oBody("Path")).TrimEnd("/"c) & "/" & sName, "PowerBIReport", Convert.FromBase64String(CStr(oBody("Content"))))
                    ' The reply holds only four fields, where the Power BI Report Server API
                    ' returns the full item description.
                    Reply(oContext, 201, "application/json", "{""Id"":""" & oItem.@ID & """,""Name"":""" & sName & """,""Path"":""" & oItem.@Path & """,""Type"":""PowerBIReport""}")
                Catch ex As CatalogException
                    Reply(oContext, If(ex.Code = "rsItemAlreadyExists", 409, 400), "application/json", "{""error"":{""code"":""" & ex.Code & """,""message"":""" & ex.Message & """}}")
                End Try
            Else
                Reply(oContext, 404, "text/plain", "Not found")
            End If
        End Sub

        Private Shared Sub Reply(ByVal oContext As HttpListenerContext, ByVal iStatus As Integer, ByVal sType As String, ByVal sBody As String)
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(sBody)
            oContext.Response.StatusCode = iStatus
            oContext.Response.ContentType = sType
            oContext.Response.ContentLength64 = bytes.Length
            oContext.Response.OutputStream.Write(bytes, 0, bytes.Length)
            oContext.Response.Close()
        End Sub

        Private Shared Function Envelope(ByVal oContent As XElement) As String
            Return New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", oContent))).ToString()
        End Function

        Private Shared Function Param(ByVal oOperation As XElement, ByVal sName As String) As XElement
            Return oOperation.Elements().FirstOrDefault(Function(e) e.Name.LocalName = sName)
        End Function

        Private Shared Function ItemInfo(ByVal sElement As String, ByVal oItem As XElement) As XElement
            Return New XElement(RS + sElement, New XElement(RS + "ID", oItem.@ID), New XElement(RS + "Name", oItem.@Path.Substring(oItem.@Path.LastIndexOf("/"c) + 1)),
                                New XElement(RS + "Path", oItem.@Path), New XElement(RS + "TypeName", oItem.@Type))
        End Function

        Private Sub ReportService(ByVal oContext As HttpListenerContext)
            Dim oOperation As XElement = XDocument.Load(oContext.Request.InputStream).Descendants(Soap + "Body").Elements().First()
            Dim sOperation As String = oOperation.Name.LocalName
            Dim oResponse As New XElement(RS + (sOperation & "Response"))
            Try
                Select Case sOperation
                    Case "GetSystemPermissions"
                        ' The list is fixed and does not depend on the caller, whereas Reporting
                        ' Services returns the system permissions of the calling user.
                        oResponse.Add(New XElement(RS + "Permissions", From s In {"Create Roles", "Delete Roles", "Read Roles", "Update Roles", "Read System Properties", "Update System Properties"} Select New XElement(RS + "Operation", s)))
                    Case "ListChildren"
                        Dim sFolder As String = Param(oOperation, "ItemPath").Value
                        If Catalog.GetItem(sFolder).@Type <> "Folder" Then Throw New CatalogException("rsWrongItemType", "The operation is not supported for the item '" & sFolder & "'.")
                        ' Each item carries only ID, Name, Path and TypeName; the real CatalogItem
                        ' also has fields such as creation and modification dates.
                        oResponse.Add(New XElement(RS + "CatalogItems", Catalog.Children(sFolder, CBool(Param(oOperation, "Recursive").Value)).Select(Function(i) ItemInfo("CatalogItem", i))))
                    Case "CreateFolder"
                        Dim sParent As String = Param(oOperation, "Parent").Value
                        oResponse.Add(ItemInfo("ItemInfo", Catalog.Add(sParent.TrimEnd("/"c) & "/" & Param(oOperation, "Folder").Value, "Folder")))
                    Case "CreateCatalogItem"
                        CreateCatalogItem(oOperation, oResponse)
                    Case "GetItemDataSources"
                        GetItemDataSources(Param(oOperation, "ItemPath").Value, oResponse)
                    Case "SetItemDataSources"
                        SetItemDataSources(oOperation)
                    Case "SetProperties"
                        Dim oItem As XElement = Catalog.GetItem(Param(oOperation, "ItemPath").Value)
                        For Each oProperty In Param(oOperation, "Properties").Elements()
                            Dim sName As String = Param(oProperty, "Name").Value
                            oItem.Elements("Property").Where(Function(p) p.@Name = sName).Remove()
                            oItem.Add(New XElement("Property", New XAttribute("Name", sName), New XAttribute("Value", If(Param(oProperty, "Value")?.Value, ""))))
                        Next
                        Catalog.Save()
                    Case Else
                        ' Any other ReportService2010 operation ends in a fault here, though
                        ' Reporting Services implements them.
                        Throw New CatalogException("rsOperationNotSupported", "The operation " & sOperation & " is not supported here.")
                End Select
                Reply(oContext, 200, "text/xml; charset=utf-8", Envelope(oResponse))
            Catch ex As CatalogException
                Dim oFault As New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message),
                                           New XElement("faultactor", oContext.Request.Url.ToString()),
                                           New XElement("detail", New XElement(XName.Get("ErrorCode", "http://www.microsoft.com/sql/reportingservices"), ex.Code),
                                                        New XElement(XName.Get("Message", "http://www.microsoft.com/sql/reportingservices"), ex.Message)))
                Reply(oContext, 500, "text/xml; charset=utf-8", Envelope(oFault))
            End Try
        End Sub

        Private Sub CreateCatalogItem(ByVal oOperation As XElement, ByVal oResponse As XElement)
            Dim sType As String = Param(oOperation, "ItemType").Value
            ' Only reports can be created here; Reporting Services also accepts other item types,
            ' such as data sources and resources, through CreateCatalogItem.
            If sType <> "Report" Then Throw New CatalogException("rsInvalidItemType", "The item type '" & sType & "' is not supported here.")
            Dim definition() As Byte = Convert.FromBase64String(Param(oOperation, "Definition").Value)
            Try
                XDocument.Load(New MemoryStream(definition))
            Catch ex As Exception
                Throw New CatalogException("rsInvalidReportDefinition", "The definition of this report is not valid: " & ex.Message)
            End Try
            Dim sPath As String = Param(oOperation, "Parent").Value.TrimEnd("/"c) & "/" & Param(oOperation, "Name").Value
            Dim oItem As XElement = Catalog.Add(sPath, "Report", definition, CBool(Param(oOperation, "Overwrite").Value))
            oResponse.Add(ItemInfo("ItemInfo", oItem))
            Dim oWarnings As New XElement(RS + "Warnings")
            For Each oSource In Catalog.RdlDataSources(oItem).Where(Function(s) s.Value IsNot Nothing AndAlso Catalog.Find(Catalog.Resolve(sPath, s.Value)) Is Nothing)
                oWarnings.Add(New XElement(RS + "Warning", New XElement(RS + "Code", "rsDataSourceReferenceNotPublished"), New XElement(RS + "Severity", "Warning"),
                                           New XElement(RS + "ObjectName", oSource.Key), New XElement(RS + "ObjectType", "DataSource"),
                                           New XElement(RS + "Message", "The report '" & sPath & "' refers to the shared data source '" & oSource.Value & "', which is not published on the report server.")))
            Next
            If oWarnings.HasElements Then oResponse.Add(oWarnings)
        End Sub

        Private Sub GetItemDataSources(ByVal sPath As String, ByVal oResponse As XElement)
            Dim oItem As XElement = Catalog.GetItem(sPath)
            If oItem.@Type <> "Report" Then Throw New CatalogException("rsWrongItemType", "The operation is not supported for the item '" & sPath & "'.")
            Dim oList As New XElement(RS + "DataSources")
            For Each oSource In Catalog.RdlDataSources(oItem)
                Dim sName As String = oSource.Key
                Dim sBound As String = oItem.Elements("DataSource").Where(Function(d) d.@Name = sName).Select(Function(d) d.@Reference).FirstOrDefault()
                Dim oKind As XElement
                If sBound IsNot Nothing Then
                    oKind = New XElement(RS + "DataSourceReference", New XElement(RS + "Reference", sBound))
                ElseIf oSource.Value Is Nothing Then
                    ' An embedded data source comes back as an empty definition, without the
                    ' extension and connection string that Reporting Services returns.
                    oKind = New XElement(RS + "DataSourceDefinition")
                ElseIf Catalog.Find(Catalog.Resolve(sPath, oSource.Value)) Is Nothing Then
                    oKind = New XElement(RS + "InvalidDataSourceReference")
                Else
                    oKind = New XElement(RS + "DataSourceReference", New XElement(RS + "Reference", Catalog.Resolve(sPath, oSource.Value)))
                End If
                oList.Add(New XElement(RS + "DataSource", New XElement(RS + "Name", sName), oKind))
            Next
            oResponse.Add(oList)
        End Sub

        Private Sub SetItemDataSources(ByVal oOperation As XElement)
            Dim sPath As String = Param(oOperation, "ItemPath").Value
            Dim oItem As XElement = Catalog.GetItem(sPath)
            Dim names = Catalog.RdlDataSources(oItem).Select(Function(s) s.Key).ToList()
            For Each oSource In Param(oOperation, "DataSources").Elements()
                Dim sName As String = Param(oSource, "Name")?.Value
                If Not names.Contains(sName) Then Throw New CatalogException("rsDataSourceNotFound", "The data source '" & sName & "' cannot be found in the report '" & sPath & "'.")
                ' Only a shared reference is accepted; a DataSourceDefinition, which Reporting
                ' Services lets callers set, ends in rsItemNotFound here.
                Dim sReference As String = Param(oSource, "DataSourceReference")?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Reference")?.Value
                If sReference Is Nothing OrElse Catalog.Find(sReference)?.@Type <> "DataSource" Then Throw New CatalogException("rsItemNotFound", "The item '" & sReference & "' cannot be found.")
                oItem.Elements("DataSource").Where(Function(d) d.@Name = sName).Remove()
                oItem.Add(New XElement("DataSource", New XAttribute("Name", sName), New XAttribute("Reference", sReference)))
            Next
            Catalog.Save()
        End Sub

        Private Sub Tracker(ByVal oContext As HttpListenerContext)
            Dim oData As XElement = XDocument.Load(oContext.Request.InputStream).Descendants().First(Function(e) e.Name.LocalName = "oData")
            Dim sFile As String = Path.Combine(Catalog.DataFolder, "tracker.xml")
            Dim oDoc As XDocument = If(File.Exists(sFile), XDocument.Load(sFile), New XDocument(New XElement("Tracker")))
            oDoc.Root.Add(New XElement("AddSetupData", New XAttribute("Received", DateTime.Now.ToString("s")), oData.Elements().Select(Function(e) New XAttribute(e.Name.LocalName, e.Value))))
            oDoc.Save(sFile)
            Reply(oContext, 200, "text/xml; charset=utf-8", Envelope(New XElement(Tempuri + "AddSetupDataResponse", New XElement(Tempuri + "AddSetupDataResult", "Recorded " & oDoc.Root.Elements().Count()))))
        End Sub
    End Class
End Namespace
