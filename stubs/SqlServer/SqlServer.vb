Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

    ''' <summary>
    ''' Stand-in for the site's SQL Server, which cannot be had here. It speaks as much TDS as the
    ''' setup's SqlClient needs: PRELOGIN (no encryption), LOGIN7 with integrated security (the
    ''' sign-in blob is taken as given; the Kerberos stand-in let the client make it), SQL batches.
    ''' Each database is a catalog on disk, &lt;data&gt;\&lt;name&gt;.xml (views, and the procedures
    ''' and functions created, with their grants). The statements the setup sends are run for real
    ''' against it; anything else gets an error, numbered as SQL Server numbers it.
    ''' Usage: SqlServer.exe [--port 1433] [--data folder]
    '''        SqlServer.exe --list folder     (prints each database's objects)
    ''' </summary>
    Public Module Program
        Public Function Main(ByVal args() As String) As Integer
            Dim iPort As Integer = 1433
            Dim sData As String = "sqlserver"
            For i As Integer = 0 To args.Length - 2 Step 2
                Select Case args(i)
                    Case "--port" : iPort = CInt(args(i + 1))
                    Case "--data" : sData = args(i + 1)
                    Case "--list"
                        For Each sFile In Directory.GetFiles(args(i + 1), "*.xml")
                            Console.Write(New Database(sFile).Listing())
                        Next
                        Return 0
                End Select
            Next
            Dim oServer As New Server(iPort, sData)
            Console.WriteLine("SQL Server stand-in listening on port " & iPort)
            oServer.Run()
            Return 0
        End Function
    End Module

    ''' <summary>An error as SQL Server reports it: number, class and message.</summary>
    Public Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public ReadOnly [Class] As Byte
        Public Sub New(ByVal iNumber As Integer, ByVal sMessage As String, Optional ByVal bClass As Byte = 16)
            MyBase.New(sMessage)
            Number = iNumber
            [Class] = bClass
        End Sub
    End Class

    ''' <summary>What a batch returns: one NVARCHAR column and its rows, or just a count.</summary>
    Public Class Result
        Public Column As String
        Public Rows As New List(Of String)
    End Class

    Public Class Database
        Public Const Version As String = "Microsoft SQL Server 2019 (RTM) - 15.0.2000.5 (X64) (stand-in)"
        Private ReadOnly msFile As String
        Private ReadOnly moDoc As XDocument

        Public Sub New(ByVal sFile As String)
            msFile = sFile
            moDoc = XDocument.Load(sFile)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return moDoc.Root.@Name
            End Get
        End Property

        Private Function Find(ByVal sName As String) As XElement
            Return moDoc.Root.Elements().FirstOrDefault(Function(e) String.Equals(e.@Name, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function Unquote(ByVal sName As String) As String
            Dim sPlain As String = sName.Replace("[", "").Replace("]", "")
            Return If(sPlain.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase), sPlain.Substring(4), sPlain)
        End Function

        Private Shared ReadOnly NamePattern As String = "(?<name>(?:\[?dbo\]?\.)?\[?[\w@#$]+\]?)"

        ''' <summary>Runs one batch; the statements the setup sends, each on its own.</summary>
        Public Function Execute(ByVal sSql As String) As Result
            SyncLock moDoc
                Dim oMatch As Match
                sSql = sSql.Trim()
                If Regex.IsMatch(sSql, "^select\s+@@version$", RegexOptions.IgnoreCase) Then
                    ' Gives this fixed string whatever machine it runs on, where SQL Server
                    ' reports its own build.
                    Return New Result With {.Column = "", .Rows = {Version}.ToList()}
                End If
                oMatch = Regex.Match(sSql, "^select\s+\*\s+from\s+" & NamePattern & "$", RegexOptions.IgnoreCase)
                If oMatch.Success Then
                    If Find(Unquote(oMatch.Groups("name").Value))?.Name <> "View" Then Throw New SqlError(208, "Invalid object name '" & oMatch.Groups("name").Value & "'.")
                    ' Returns the column Name0 with no rows for any view, where SQL Server would
                    ' return the view's own columns and rows. A name that is missing, or that
                    ' belongs to a procedure or function, gets error 208.
                    Return New Result With {.Column = "Name0"}
                End If
                oMatch = Regex.Match(sSql, "^IF EXISTS \(SELECT name FROM sysobjects WHERE name = '(?<name>(?:[^']|'')+)' AND type = '(?<type>P|FN|TF)'\) DROP (?<kind>PROCEDURE|FUNCTION) " & NamePattern & "$", RegexOptions.IgnoreCase)
                If oMatch.Success Then
                    Dim oObject As XElement = Find(oMatch.Groups("name").Value.Replace("''", "'"))
                    If oObject IsNot Nothing AndAlso oObject.@Type = oMatch.Groups("type").Value.ToUpperInvariant() Then
                        Dim bProcedure As Boolean = oMatch.Groups("kind").Value.ToUpperInvariant() = "PROCEDURE"
                        If bProcedure <> (oObject.@Type = "P") Then Throw New SqlError(3705, "Cannot use DROP " & oMatch.Groups("kind").Value.ToUpperInvariant() & " with '" & oObject.@Name & "' because '" & oObject.@Name & "' is a " & If(bProcedure, "function", "procedure") & ". Use DROP " & If(bProcedure, "FUNCTION", "PROCEDURE") & ".")
                        oObject.Remove()
                        Save()
                    End If
                    Return New Result
                End If
                ' Only a CREATE that carries WITH ENCRYPTION before AS is recognised. SQL Server
                ' also accepts one without it, which here falls through to error 102.
                oMatch = Regex.Match(sSql, "^Create\s+(?<kind>Procedure|Function)\s+" & NamePattern & "\s+(?<declare>.*?)\s*with\s+ENCRYPTION\s+as\s+(?<body>.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If oMatch.Success Then Return Create(oMatch)
                oMatch = Regex.Match(sSql, "^GRANT\s+(?<perm>EXECUTE|SELECT)\s+ON\s+" & NamePattern & "\s+TO\s+(?<roles>.+)$", RegexOptions.IgnoreCase)
                If oMatch.Success Then
                    Dim oObject As XElement = Find(Unquote(oMatch.Groups("name").Value))
                    If oObject Is Nothing Then Throw New SqlError(15151, "Cannot find the object '" & Unquote(oMatch.Groups("name").Value) & "', because it does not exist or you do not have permission.")
                    For Each sRole In oMatch.Groups("roles").Value.Split(","c).Select(Function(r) r.Trim().Trim("["c, "]"c))
                        Grant(oObject, oMatch.Groups("perm").Value.ToUpperInvariant(), sRole)
                    Next
                    Save()
                    Return New Result
                End If
                ' Grants SELECT on each view in the catalog, whereas sp_MSforeachTable in SQL
                ' Server runs the command once for each user table.
                oMatch = Regex.Match(sSql, "^exec\s+sp_MSforeachTable\s+@command1='grant\s+select\s+on\s+\?\s+to\s+(?<roles>[^']+)'$", RegexOptions.IgnoreCase)
                If oMatch.Success Then
                    For Each oView In moDoc.Root.Elements("View")
                        For Each sRole In oMatch.Groups("roles").Value.Split(","c).Select(Function(r) r.Trim().Trim("["c, "]"c))
                            Grant(oView, "SELECT", sRole)
                        Next
                    Next
                    Save()
                    Return New Result
                End If
                ' Any statement not matched above, whether it is valid T-SQL or not, gets syntax
                ' error 102 here instead of being run.
                Throw New SqlError(102, "Incorrect syntax near '" & sSql.Split(" "c)(0) & "'.", 15)
            End SyncLock
        End Function

        ''' <summary>
        ''' Creates a procedure or function. Its name must be free, and the views (v_...) and dbo
        ''' objects its text uses must exist, else SQL Server's error.
        ''' </summary>
        Private Function Create(ByVal oMatch As Match) As Result
            Dim sName As String = Unquote(oMatch.Groups("name").Value)
            If Find(sName) IsNot Nothing Then Throw New SqlError(2714, "There is already an object named '" & sName & "' in the database.")
            Dim sText As String = oMatch.Groups("declare").Value & " " & oMatch.Groups("body").Value
            For Each oUsed As Match In Regex.Matches(sText, "\b(?:dbo\.(?<obj>\w+)|(?<obj>v_\w+))", RegexOptions.IgnoreCase)
                If Find(oUsed.Groups("obj").Value) Is Nothing Then Throw New SqlError(208, "Invalid object name '" & oUsed.Value & "'.")
            Next
            Dim sType As String = "P"
            If oMatch.Groups("kind").Value.ToUpperInvariant() = "FUNCTION" Then
                sType = If(Regex.IsMatch(oMatch.Groups("declare").Value, "RETURNS\s+@\w+\s+TABLE", RegexOptions.IgnoreCase), "TF", "FN")
            End If
            moDoc.Root.Add(New XElement("Object", New XAttribute("Name", sName), New XAttribute("Type", sType), New XElement("Definition", oMatch.Value)))
            Save()
            Return New Result
        End Function

        Private Shared Sub Grant(ByVal oObject As XElement, ByVal sPermission As String, ByVal sRole As String)
            If Not oObject.Elements("Grant").Any(Function(g) g.@Permission = sPermission AndAlso g.@To = sRole) Then
                oObject.Add(New XElement("Grant", New XAttribute("Permission", sPermission), New XAttribute("To", sRole)))
            End If
        End Sub

        Private Sub Save()
            moDoc.Save(msFile)
        End Sub

        Public Function Listing() As String
            Dim oText As New StringBuilder("Database " & Name & Environment.NewLine)
            For Each oItem In moDoc.Root.Elements()
                oText.Append("  " & If(oItem.Name = "View", "View", oItem.@Type).PadRight(5) & oItem.@Name)
                Dim grants = oItem.Elements("Grant").Select(Function(g) g.@Permission & " to " & g.@To).ToList()
                If grants.Count > 0 Then oText.Append("  (" & String.Join(", ", grants) & ")")
                oText.AppendLine()
            Next
            Return oText.ToString()
        End Function
    End Class

    Public Class Server
        Private ReadOnly moListener As TcpListener
        Private msData As String
        Private ReadOnly moDatabases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal iPort As Integer, ByVal sData As String)
            msData = sData
            moListener = New TcpListener(IPAddress.Any, iPort)
            moListener.Start()
        End Sub

        ''' <summary>Serves the databases of another data folder from the next batch on.</summary>
        Public Sub UseData(ByVal sData As String)
            SyncLock moDatabases
                msData = sData
                moDatabases.Clear()
            End SyncLock
        End Sub

        ''' <summary>The database named in a sign-in, from &lt;data&gt;\&lt;name&gt;.xml.</summary>
        Public Function OpenDatabase(ByVal sName As String) As Database
            SyncLock moDatabases
                If Not moDatabases.ContainsKey(sName) Then
                    Dim sFile As String = Path.Combine(msData, sName & ".xml")
                    If Not File.Exists(sFile) Then Throw New SqlError(4060, "Cannot open database """ & sName & """ requested by the login. The login failed.", 11)
                    moDatabases(sName) = New Database(sFile)
                End If
                Return moDatabases(sName)
            End SyncLock
        End Function

        Public Sub [Stop]()
            moListener.Stop()
        End Sub

        Public Sub Run()
            While True
                Dim oClient As TcpClient
                Try
                    oClient = moListener.AcceptTcpClient()
                Catch ex As Exception
                    Exit While
                End Try
                Dim oThread As New Threading.Thread(Sub() Serve(oClient)) With {.IsBackground = True}
                oThread.Start()
            End While
        End Sub

        Private Sub Serve(ByVal oClient As TcpClient)
            Using oClient
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim sDatabase As String = Nothing
                Try
                    While True
                        Dim iType As Integer
                        Dim message() As Byte = Tds.ReadMessage(oStream, iType)
                        If message Is Nothing Then Exit While
                        Select Case iType
                            Case &H12 ' PRELOGIN
                                Tds.Send(oStream, Tds.PreloginReply())
                            Case &H10 ' LOGIN7
                                sDatabase = Tds.Login7Database(message)
                                Try
                                    Tds.Send(oStream, Tds.Concat(Tds.EnvChangeDatabase(OpenDatabase(sDatabase).Name, "master"), Tds.LoginAck(), Tds.Done(&H0, 0)))
                                Catch ex As SqlError
                                    Tds.Send(oStream, Tds.Concat(Tds.ErrorToken(ex), Tds.Done(&H2, 0)))
                                    Exit While
                                End Try
                            Case &H1 ' SQL batch
                                Try
                                    Dim oResult As Result = OpenDatabase(sDatabase).Execute(Tds.BatchText(message))
                                    If oResult.Column Is Nothing Then
                                        Tds.Send(oStream, Tds.Done(&H0, 0))
                                    Else
                                        Tds.Send(oStream, Tds.Concat(Tds.ColumnMetadata(oResult.Column), Tds.Concat(oResult.Rows.Select(Function(r) Tds.Row(r)).ToArray()), Tds.Done(&H10, oResult.Rows.Count)))
                                    End If
                                Catch ex As SqlError
                                    Tds.Send(oStream, Tds.Concat(Tds.ErrorToken(ex), Tds.Done(&H2, 0)))
                                End Try
                            Case Else
                                ' Any other message type, an RPC request among them, gets an empty
                                ' DONE and is not run, unlike SQL Server.
                                Tds.Send(oStream, Tds.Done(&H0, 0))
                        End Select
                    End While
                Catch ex As IOException
                    ' The client went away.
                End Try
            End Using
        End Sub
    End Class

    ''' <summary>The TDS packets and tokens the stand-in reads and writes.</summary>
    Public Module Tds
        ''' <summary>Reads one message (its packets up to end of message); Nothing at end of stream.</summary>
        Public Function ReadMessage(ByVal oStream As Stream, ByRef iType As Integer) As Byte()
            Dim oMessage As New MemoryStream()
            Dim header(7) As Byte
            Do
                If Not ReadFully(oStream, header, 8) Then Return Nothing
                iType = header(0)
                Dim payload(header(2) * 256 + header(3) - 8 - 1) As Byte
                If Not ReadFully(oStream, payload, payload.Length) Then Return Nothing
                oMessage.Write(payload, 0, payload.Length)
            Loop Until (header(1) And &H1) = 1
            Return oMessage.ToArray()
        End Function

        Private Function ReadFully(ByVal oStream As Stream, ByVal buffer() As Byte, ByVal iCount As Integer) As Boolean
            Dim iRead As Integer = 0
            While iRead < iCount
                Dim n As Integer = oStream.Read(buffer, iRead, iCount - iRead)
                If n = 0 Then Return False
                iRead += n
            End While
            Return True
        End Function

        ''' <summary>Sends a reply (type 4) in packets of at most 4096 bytes.</summary>
        Public Sub Send(ByVal oStream As Stream, ByVal payload() As Byte)
            Dim iPos As Integer = 0
            Dim bId As Byte = 1
            Do
                Dim iSize As Integer = Math.Min(4096 - 8, payload.Length - iPos)
                Dim bLast As Boolean = iPos + iSize >= payload.Length
                ' Packets are cut at 4096 bytes whatever packet size the LOGIN7 asked for, and no
                ' packet-size change is reported back.
                Dim packet As New List(Of Byte) From {&H4, CByte(If(bLast, 1, 0)), CByte((iSize + 8) >> 8), CByte((iSize + 8) And &HFF), 0, 0, bId, 0}
                packet.AddRange(payload.Skip(iPos).Take(iSize))
                oStream.Write(packet.ToArray(), 0, packet.Count)
                iPos += iSize
                bId = CByte((bId + 1) And &HFF)
                If bLast Then Exit Do
            Loop
            oStream.Flush()
        End Sub

        Public Function Concat(ParamArray parts()() As Byte) As Byte()
            Return parts.SelectMany(Function(p) p).ToArray()
        End Function

        Private Function U16(ByVal iValue As Integer) As Byte()
            Return {CByte(iValue And &HFF), CByte((iValue >> 8) And &HFF)}
        End Function

        Private Function BVarChar(ByVal sText As String) As Byte()
            Return Concat({CByte(sText.Length)}, Encoding.Unicode.GetBytes(sText))
        End Function

        Public Function PreloginReply() As Byte()
            ' VERSION (15.0.2000.0) at offset 11, ENCRYPTION = 2 (not supported) at 17.
            Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, &H7, &HD0, 0, 0, 2}
        End Function

        Public Function Login7Database(ByVal login() As Byte) As String
            Dim iOffset As Integer = login(68) + login(69) * 256
            Dim iLength As Integer = login(70) + login(71) * 256
            Return Encoding.Unicode.GetString(login, iOffset, iLength * 2)
        End Function

        Public Function BatchText(ByVal batch() As Byte) As String
            Dim iHeaders As Integer = BitConverter.ToInt32(batch, 0)
            If iHeaders < 4 OrElse iHeaders > batch.Length Then iHeaders = 0
            Return Encoding.Unicode.GetString(batch, iHeaders, batch.Length - iHeaders)
        End Function

        Public Function EnvChangeDatabase(ByVal sNew As String, ByVal sOld As String) As Byte()
            Dim body() As Byte = Concat({1}, BVarChar(sNew), BVarChar(sOld))
            Return Concat({&HE3}, U16(body.Length), body)
        End Function

        Public Function LoginAck() As Byte()
            Dim body() As Byte = Concat({1, &H74, 0, 0, 4}, BVarChar("Microsoft SQL Server"), {15, 0, &H7, &HD0})
            Return Concat({&HAD}, U16(body.Length), body)
        End Function

        Public Function Done(ByVal iStatus As Integer, ByVal lCount As Long) As Byte()
            Return Concat({&HFD}, U16(iStatus), U16(0), BitConverter.GetBytes(lCount))
        End Function

        Public Function ErrorToken(ByVal oError As SqlError) As Byte()
            Dim body() As Byte = Concat(BitConverter.GetBytes(oError.Number), {1, oError.Class}, U16(oError.Message.Length), Encoding.Unicode.GetBytes(oError.Message),
                                        BVarChar(Environment.MachineName), BVarChar(""), BitConverter.GetBytes(1))
            Return Concat({&HAA}, U16(body.Length), body)
        End Function

        Public Function ColumnMetadata(ByVal sName As String) As Byte()
            Return Concat({&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, BVarChar(sName))
        End Function

        Public Function Row(ByVal sValue As String) As Byte()
            Return Concat({&HD1}, U16(sValue.Length * 2), Encoding.Unicode.GetBytes(sValue))
        End Function
    End Module
End Namespace
