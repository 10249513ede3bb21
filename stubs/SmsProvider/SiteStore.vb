Imports System.IO
Imports System.Text.RegularExpressions

Namespace SmsProviderStandIn

    ''' <summary>
    ''' Stand-in for the SMS Provider of a Configuration Manager site (WMI on the site server), which
    ''' cannot be had here. The site's classes and instances live in a small XML site data file: one
    ''' element an instance, named by its class, attributes its properties, child elements its
    ''' embedded objects (such as SMS_SCI_SysResUse's Props). "{host}" in the file stands for this
    ''' machine's name. WQL "Select props from Class [where a = 'v' and ...]" is evaluated over it,
    ''' and instances written with Put_, MOF imports and method calls are added to the file, so that
    ''' later queries see them and they can be listed after a run. The file is the one named by the
    ''' environment variable EVLEMEX_SITE_DATA, else site.xml beside this assembly.
    ''' </summary>
    Public NotInheritable Class SiteStore
        Private Shared moDoc As XmlDocument
        Private Shared msLoadedPath As String

        Public Shared ReadOnly Property DataFile As String
            Get
                Dim sPath As String = Environment.GetEnvironmentVariable("EVLEMEX_SITE_DATA")
                If String.IsNullOrEmpty(sPath) Then
                    sPath = Path.Combine(Path.GetDirectoryName(GetType(SiteStore).Assembly.Location), "site.xml")
                End If
                Return sPath
            End Get
        End Property

        Private Shared Function Document() As XmlDocument
            If moDoc Is Nothing OrElse msLoadedPath <> DataFile Then
                msLoadedPath = DataFile
                moDoc = New XmlDocument()
                moDoc.LoadXml(File.ReadAllText(msLoadedPath).Replace("{host}", Environment.MachineName))
            End If
            Return moDoc
        End Function

        Public Shared Function ClassNames() As List(Of String)
            Return Document().DocumentElement.ChildNodes.OfType(Of XmlElement)().Select(Function(e) e.Name).Distinct().ToList()
        End Function

        ''' <summary>Evaluates a WQL select and returns the matching instances.</summary>
        Public Shared Function Query(ByVal sWQL As String) As List(Of Object)
            Dim oMatch As Match = Regex.Match(sWQL, "^\s*select\s+(?<props>.+?)\s+from\s+(?<class>\w+)(\s+where\s+(?<where>.+?))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not oMatch.Success Then Throw New ArgumentException("Invalid query: " & sWQL)
            Dim conditions = ParseWhere(oMatch.Groups("where").Value)
            Dim sProps As String = oMatch.Groups("props").Value.Trim()
            Dim results As New List(Of Object)
            For Each oInstance As WmiObject In Instances(oMatch.Groups("class").Value)
                If conditions.All(Function(c) c.Matches(oInstance)) Then
                    results.Add(If(sProps = "*", oInstance, oInstance.Project(sProps.Split(","c).Select(Function(p) p.Trim()))))
                End If
            Next
            Return results
        End Function

        Public Shared Function Instances(ByVal sClass As String) As List(Of Object)
            Return Document().DocumentElement.ChildNodes.OfType(Of XmlElement)().
                Where(Function(e) String.Equals(e.Name, sClass, StringComparison.OrdinalIgnoreCase)).
                Select(Function(e) CObj(WmiObject.FromElement(e))).ToList()
        End Function

        Private Class Condition
            Public Name As String
            Public Op As String
            Public Value As String
            Public Function Matches(ByVal oInstance As WmiObject) As Boolean
                Dim bEqual As Boolean = String.Equals(CStr(If(oInstance.GetProperty(Name), "")), Value, StringComparison.OrdinalIgnoreCase)
                Return If(Op = "=", bEqual, Not bEqual)
            End Function
        End Class

        Private Shared Function ParseWhere(ByVal sWhere As String) As List(Of Condition)
            Dim conditions As New List(Of Condition)
            If sWhere = "" Then Return conditions
            Dim oRegex As New Regex("\G\s*(?<name>\w+)\s*(?<op>=|<>|!=)\s*(?:'(?<value>(?:[^'\\]|\\.)*)'|(?<value>[^\s']+))\s*(?:and\b|$)", RegexOptions.IgnoreCase)
            Dim iPos As Integer = 0
            While iPos < sWhere.Length
                Dim oMatch As Match = oRegex.Match(sWhere, iPos)
                If Not oMatch.Success Then Throw New ArgumentException("Invalid query condition: " & sWhere.Substring(iPos))
                conditions.Add(New Condition With {.Name = oMatch.Groups("name").Value, .Op = If(oMatch.Groups("op").Value = "=", "=", "<>"),
                                                   .Value = Regex.Replace(oMatch.Groups("value").Value, "\\(.)", "$1")})
                iPos = oMatch.Index + oMatch.Length
            End While
            Return conditions
        End Function

        ''' <summary>Adds an instance to the site data and saves it; a new SMS_Package gets its PackageID.</summary>
        Public Shared Sub Store(ByVal oInstance As WmiObject)
            Dim oDoc As XmlDocument = Document()
            If oInstance.ClassName.Equals("SMS_Package", StringComparison.OrdinalIgnoreCase) AndAlso oInstance.GetProperty("PackageID") Is Nothing Then
                Dim sSite As String = CStr(CType(Instances("SMS_Site").FirstOrDefault(), WmiObject)?.GetProperty("SiteCode"))
                oInstance.SetProperty("PackageID", sSite & (Instances("SMS_Package").Count + 1).ToString("X5"))
            End If
            oDoc.DocumentElement.AppendChild(oInstance.ToElement(oDoc))
            oDoc.Save(msLoadedPath)
        End Sub
    End Class
End Namespace
