Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Security.Cryptography
Imports System.Management
Imports System.Security.Principal
Imports System.Net
Imports System.Web.Script.Serialization
Imports Microsoft.Win32

Partial Module ReportsModule
    ''' <summary>
    ''' WMI query flag passed to ExecQuery in CreatePackage. It asks WMI to hand back the result
    ''' enumerator without waiting for the whole result set.
    ''' </summary>
    Private Const wbemFlagReturnImmediately As Integer = &H10
    ''' <summary>
    ''' Walks every configured report server URL in gsSRSConnect and cuts each one down to a host
    ''' name in msCurrServer. Selected Power BI reports go only to hosts where the PBIRS registry
    ''' key is found, and SetupSRSReports(lInt) runs before the upload for that index. msCurrServer
    ''' is shared module state, so every call inside the loop works on the current host.
    ''' </summary>
    Private Sub CreateBIReports()
        AddLine("Upload Power BI Reports", enumLogType.Information)
        Dim lInt As Integer
        ' Count - 1 is the last index. An empty list gives -1, so the loop body never runs.
        Dim lIntNumSrvs = gsSRSConnect.Count - 1
        For lInt = 0 To lIntNumSrvs
            msCurrServer = gsSRSConnect(lInt)
            'lookup the correct server name
            GetDestinationServerName()
            If PowerBIExists() Then
                ' Skips any entry whose name still holds a slash after GetDestinationServerName,
                ' so only bare host names reach the upload. PowerBIExists has already run on that
                ' value by this point.
                If msCurrServer.IndexOf("/") = -1 Then
                    SetupSRSReports(lInt)
                    CreatePowerBIReports()
                End If
            End If
        Next lInt
    End Sub
    ''' <summary>
    ''' lInt advances with the For Each, so gLBIReports(lInt) is always the same item as o.
    ''' gsCategory is set for every item, selected or not, so after the loop it holds the last
    ''' item's category. Example: category "Hardware" with folder "Disks" uploads under
    ''' "Hardware/Disks"; with an empty folder it uploads under "Hardware".
    ''' </summary>
    Private Sub CreatePowerBIReports()
        Dim lInt As Integer = -1
        AddLine("Upload Power BI Reports", enumLogType.Information)
        For Each o In gLBIReports
            gsCategory = o.sCategory
            lInt += 1
            If o.bSelected Then
                If gLBIReports(lInt).sFolder <> "" Then
                    UploadReport(gLBIReports(lInt).sName, gLBIReports(lInt).sCategory & "/" & gLBIReports(lInt).sFolder)
                Else
                    UploadReport(gLBIReports(lInt).sName, gLBIReports(lInt).sCategory)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces one report on msCurrServer through the Report Server REST API. It first sends a
    ''' DELETE for the existing catalog item, then POSTs the .pbix file as JSON, both with the
    ''' process's Windows credentials. Every error is logged and swallowed, so the caller goes on to
    ''' the next report.
    ''' </summary>
    Private Sub UploadReport(sReportName As String, sReportFolder As String)
        Try
            AddLine("....Uploading: " & sReportName, enumLogType.Information)
            frmMain.IncrementProgress()
            Try
                ' The catalog path is /ConfigMgr_<site>/<folder>/<name>. For site ABC, folder
                ' "Hardware/Disks" and report "Usage" it is /ConfigMgr_ABC/Hardware/Disks/Usage.
                Dim deleteRequest = DirectCast(WebRequest.Create("http://" & msCurrServer &
                                                                    "/reports/api/v2.0/CatalogItems(Path='/ConfigMgr_" & msSiteCode & "/" & sReportFolder & "/" & sReportName & "')"), HttpWebRequest)

                deleteRequest.Method = "Delete"
                deleteRequest.UseDefaultCredentials = True
                Dim deleteResponse = DirectCast(deleteRequest.GetResponse(), HttpWebResponse)
                deleteResponse.Close()
            Catch ex As Exception
                ' A failed delete, such as when the report is not there yet, is logged only as
                ' information, and the upload still goes ahead.
                AddLine("Error deleting report: " & ex.Message, enumLogType.Information)
                ' An error's response holds its connection too, as the one above does.
                TryCast(ex, WebException)?.Response?.Close()
            End Try

            Dim httpWebRequest = DirectCast(WebRequest.Create("http://" & msCurrServer & "/reports/api/v2.0/PowerBIReports"), HttpWebRequest)
            httpWebRequest.Method = "POST"
            httpWebRequest.ContentType = "application/json"
            httpWebRequest.CookieContainer = New CookieContainer()
            httpWebRequest.UseDefaultCredentials = True
            ' read bytes from report file
            Dim bytReport As Byte() = File.ReadAllBytes(gsDir & "\Power BI\Report Server\" & sReportName & ".pbix")

            Using streamWriter = New StreamWriter(httpWebRequest.GetRequestStream())
                ' The anonymous type's properties become JSON fields of the same names. Base64
                ' turns every 3 bytes into 4 characters, so a 3 MB file sends about 4 MB of text,
                ' all built in memory.
                Dim values = New With {
                  .Name = sReportName & ".pbix",
                  .Content = Convert.ToBase64String(bytReport),
                  .Path = "/ConfigMgr_" & msSiteCode & "/" & sReportFolder,
                  .ContentType = ""}

                Dim jss As New JavaScriptSerializer()
                Dim value = jss.Serialize(values)

                streamWriter.Write(value)
                ' The body must be fully written and the request stream closed before GetResponse
                ' sends the request.
                streamWriter.Flush()
                streamWriter.Close()
            End Using

            ' GetResponse throws a WebException for an error status, so reaching the log line
            ' means the server accepted the upload.
            Dim httpResponse = DirectCast(httpWebRequest.GetResponse(), HttpWebResponse)

            AddLine("....Status Code: " & httpResponse.StatusCode.ToString(), enumLogType.Information)
            httpResponse.Close()
        Catch ex As Exception
            AddLine("....Error in UploadReport: " & ex.Message, enumLogType.Error)
            TryCast(ex, WebException)?.Response?.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether Power BI Report Server is installed on msCurrServer by looking for the PBIRS
    ''' key under HKLM, first in the 32-bit view and then in the 64-bit view. The local registry is
    ''' used when the host equals this computer's name, ignoring case and surrounding spaces.
    ''' Otherwise the remote registry is opened. Any exception, including refused write access on
    ''' these keys, which are opened writable, makes the result False.
    ''' </summary>
    Private Function PowerBIExists() As Boolean
        Dim lReturnValue As Boolean

        Try
            If msCurrServer.Trim.ToUpper = My.Computer.Name.Trim.ToUpper Then
                Dim regKeyView32 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                Dim pbirsKey32 As RegistryKey = regKeyView32.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\PBIRS", True)

                If pbirsKey32 IsNot Nothing Then
                    AddLine("Power BI exists on: " & msCurrServer, enumLogType.Information)
                    lReturnValue = True
                    Return lReturnValue
                Else
                    Dim regKeyView64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    Dim pbirsKey64 As RegistryKey = regKeyView64.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\PBIRS", True)

                    If pbirsKey64 IsNot Nothing Then

                        AddLine("Power BI exists on: " & msCurrServer, enumLogType.Information)
                        lReturnValue = True
                        Return lReturnValue

                    End If
                End If
                AddLine("Power BI does not exist on: " & msCurrServer, enumLogType.Information)
                lReturnValue = False
            Else
                ' A host given by another alias of this same machine, such as a full DNS name,
                ' takes this remote branch.
                Dim regKeyView32 As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry32)
                Dim pbirsKey32 As RegistryKey = regKeyView32.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\PBIRS", True)

                If pbirsKey32 IsNot Nothing Then
                    AddLine("Power BI exists on: " & msCurrServer, enumLogType.Information)
                    lReturnValue = True
                    Return lReturnValue
                Else
                    Dim regKeyView64 As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry64)
                    Dim pbirsKey64 As RegistryKey = regKeyView64.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\PBIRS", True)

                    If pbirsKey64 IsNot Nothing Then

                        AddLine("Power BI exists on: " & msCurrServer, enumLogType.Information)
                        lReturnValue = True
                        Return lReturnValue

                    End If
                End If
                AddLine("Power BI does not exist on: " & msCurrServer, enumLogType.Information)
                lReturnValue = False
            End If
        Catch ex As Exception
            AddLine("Error in PowerBIExists: " & ex.Message, enumLogType.Error)
            lReturnValue = False
        End Try
        Return lReturnValue
    End Function
    Private Sub GetDestinationServerName()
        Try
            Dim lIntInstancePosStart As Integer = msCurrServer.IndexOf("//")
            msCurrServer = msCurrServer.Substring(lIntInstancePosStart + 2)
            lIntInstancePosStart = msCurrServer.IndexOf("/")
            msCurrServer = msCurrServer.Substring(0, lIntInstancePosStart)
            AddLine("Destination Server: " & msCurrServer, enumLogType.Information)
        Catch ex As Exception
            AddLine("Error in GetDestinationServerName:  " & ex.Message, enumLogType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Creates five packages, each followed by one program. Pkgid is module-level and is
    ''' overwritten by each CreatePackage, so each CreateProgram must stay right after the package
    ''' it belongs to. All five packages use gsDir as their source path.
    ''' </summary>
    Private Sub CreatePackageAndProgram()

        Dim lSPackageName = "Ralrato - Local Admin and Share Permissions"
        Dim lSPackageDescription As String = "Ralrato - Local Admin and Share Permissions"
        Dim lNSourceFlag As Integer = 4


        Pkgid = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir)

        CreateProgram(goConnection, Pkgid, "Local Admin and Share", "Local Admin and Share Permissions", "cscript LAandSP.vbs", 30, 135299136)

        lSPackageName = "Ralrato - Proxy - Setup"
        lSPackageDescription = "Ralrato  Proxy - Setup"

        Pkgid = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir)


        CreateProgram(goConnection, Pkgid, "Proxy Setup", "Proxy Setup", "cscript ProxySec.vbs", 30, 152076352)

        lSPackageName = "Ralrato - Proxy - Collect Settings"
        lSPackageDescription = "Ralrato  Proxy - Collect Settings"


        Pkgid = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir)


        CreateProgram(goConnection, Pkgid, "Proxy Collect", "ProxySec", "cscript Proxy.vbs", 30, 152076352)


        lSPackageName = "Ralrato - DBS"
        lSPackageDescription = "Ralrato  DBS"


        Pkgid = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir)

        CreateProgram(goConnection, Pkgid, "Database", "DBS", "cscript dbs7.vbs", 30, 152076352)

        lSPackageName = "Ralrato - WSPackages3"
        lSPackageDescription = "Ralrato  WSPackages3"

        Pkgid = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir)


        CreateProgram(goConnection, Pkgid, "Package Details", "WSPackages3", "cscript WSPackages3.vbs", 30, 152076352)

    End Sub
    ''' <summary>
    ''' Follows the same pattern for a single package. Its source path is gsDir with "bin" appended
    ''' and no separator, so it names a subfolder only when gsDir ends with a backslash.
    ''' </summary>
    Private Sub CreatePackageandPrograms()

        Dim lSPackageName = "Ralrato Reporting- Jan. 2018"
        Dim lSPackageDescription As String = "Ralrato Reporting"
        Dim lNSourceFlag As Integer = 4


        Dim lPackageID = CreatePackage(goConnection,
                              lSPackageName, lSPackageDescription, lNSourceFlag, gsDir & "bin")

        CreateProgram(goConnection, lPackageID, "Ralrato Custom Giveaway-Feb 2018",
                      "Ralrato Custom Giveaway", "EWR5-Computer.exe", 30, 152077376)

    End Sub

    ''' <summary>
    ''' Works through late binding on the WMI connection: the parameters and locals are untyped, so
    ''' property and method names resolve at run time and a misspelling fails only then. The package
    ''' is saved with Put_ and then queried again to read the PackageID the provider assigned.
    ''' Returns Nothing when the save or the query fails, or when no row matches.
    ''' </summary>
    Private Function CreatePackage(goConnection, newPackageName, newPackageDescription, newPackageSourceFlag, newPackageSourcePath)
        Dim oPackageID
        Try
            Dim oClass, oPackage, oPackages, sQuery, dtmNow, sDate

            oClass = goConnection.Get("SMS_Package")
            oPackage = oClass.SpawnInstance_()
            oPackage.Name = newPackageName
            dtmNow = Now()
            ' The timestamp is taken once and used both in the saved description and in the
            ' lookup. The query therefore matches this exact package even when an older one has
            ' the same name.
            sDate = dtmNow.ToString()

            oPackage.Description = newPackageDescription + " - Created: " + sDate 'enter version number here
            oPackage.PkgSourceFlag = newPackageSourceFlag
            oPackage.PkgSourcePath = newPackageSourcePath

            oPackage.Version = "3.xx"
            oPackage.Language = "English"
            oPackage.ForcedDisconnectDelay = 5
            oPackage.ForcedDisconnectEnabled = True
            oPackage.ForcedDisconnectNumRetries = 7
            oPackage.manufacturer = "Ralrato"
            oPackage.priority = 2
            oPackage.Sharetype = 1
            oPackage.Put_()
            AddLine("Completed Packaging", enumLogType.Information)

            ' WQL escaping doubles backslashes before it escapes quotes. In the other order, the
            ' backslash added in front of a quote would be doubled too. Example: It's\Pkg becomes
            ' It\'s\\Pkg.
            sQuery = "Select * from sms_package where Name = '" + Replace(Replace(newPackageName, "\", "\\"), "'", "\'") + "' " & "and Description ='" + Replace(Replace(newPackageDescription + " - Created: " + sDate, "\", "\\"), "'", "\'") + "'"

            ' If several rows match, the loop keeps the last PackageID.
            For Each oPackages In goConnection.ExecQuery(sQuery, , wbemFlagReturnImmediately)
                oPackageID = oPackages.PackageID
            Next

            AddLine("Package ID: " + oPackages.PackageID, enumLogType.Information)

        Catch ex As Exception
            AddLine("Error handler triggered in CreatePackage: " & ex.Message, enumLogType.Error)
        End Try

        Return (oPackageID)
    End Function
    ''' <summary>
    ''' Reverses EncryptString128Bit in three steps: Base64 decode, Rijndael decryption with the
    ''' same padded 32-character ASCII key and 16-byte IV, then ASCII decode and null removal.
    ''' RijndaelManaged defaults to CBC mode with PKCS7 padding, so both methods must keep those
    ''' defaults to stay compatible.
    ''' </summary>
    Public Function Decrypt(vstrStringToBeDecrypted As String) As String
        Dim bytDataToBeDecrypted As Byte()
        Dim bytTemp As Byte()
        Dim bytIV As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
            &H0, &H0, &H0, &H0, &H0}
        Dim rijAlg As New RijndaelManaged()
        Dim msDecrypt As System.IO.MemoryStream
        Dim bytDecryptionKey As Byte()
        Dim strTempKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
        Dim strDecryptedValue As String = String.Empty


        bytDataToBeDecrypted = Convert.FromBase64String(vstrStringToBeDecrypted)

        Dim lngStringLength As Integer = Len(strTempKey)
        ' Makes the key exactly 32 characters, which gives a 32-byte key after ASCII encoding.
        ' Longer keys are cut to their first 32 characters and shorter ones are padded with "X";
        ' for example, a 20-character key gets 12 X's. Encrypt and Decrypt repeat this step and
        ' must stay identical.
        If lngStringLength >= 32 Then
            strTempKey = Microsoft.VisualBasic.Left(strTempKey, 32)
        Else
            lngStringLength = Len(strTempKey)
            Dim StringToAdd As Integer = 32 - lngStringLength
            strTempKey = strTempKey & Microsoft.VisualBasic.StrDup(StringToAdd, "X")
        End If

        'convert the secret key to byte array
        bytDecryptionKey = System.Text.Encoding.ASCII.GetBytes(strTempKey.ToCharArray)
        ' ReDim takes an upper bound, so the buffer is one byte longer than the ciphertext.
        ' Padding makes the plaintext shorter than the ciphertext, and the unused bytes stay zero
        ' until StripNullCharacters removes them. Example: 5 text bytes encrypt to 16, so the
        ' buffer has 17 bytes and 12 of them stay zero.
        ReDim bytTemp(bytDataToBeDecrypted.Length)

        msDecrypt = New System.IO.MemoryStream(bytDataToBeDecrypted)
        Try
            Dim csDecrypt As New CryptoStream(msDecrypt, rijAlg.CreateDecryptor(bytDecryptionKey, bytIV), CryptoStreamMode.Read)
            csDecrypt.Read(bytTemp, 0, bytTemp.Length)
            csDecrypt.FlushFinalBlock()
            msDecrypt.Close()
            csDecrypt.Close()
        Catch
        End Try

        ' Stripping the zero bytes also removes any null characters the plaintext itself held.
        ' EncryptString128Bit strips them before encrypting, so a round trip gives back the same
        ' text.
        Return StripNullCharacters(System.Text.ASCIIEncoding.ASCII.GetString(bytTemp))
    End Function
    ''' <summary>
    ''' Encrypts ASCII text with Rijndael, using the same 32-byte key and IV as Decrypt, and returns
    ''' Base64. Non-ASCII characters become "?" under ASCII encoding, so they do not survive a round
    ''' trip. Example: 5 characters pad to one 16-byte block, which gives 24 Base64 characters.
    ''' </summary>
    Public Function EncryptString128Bit(ByVal vstrTextToBeEncrypted As String) As String
        Dim bytValue() As Byte
        Dim bytKey() As Byte
        Dim bytEncoded() As Byte
        Dim bytIV() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, _
            &H0, &H0, &H0, &H0, &H0}
        Dim lngStringLength As Integer
        Dim strTempKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

        Dim lngDifference As Integer
        'convert the tempkey into 32 Byte String
        Dim msEncrypt As New System.IO.MemoryStream()

        vstrTextToBeEncrypted = StripNullCharacters(vstrTextToBeEncrypted)
        bytValue = System.Text.ASCIIEncoding.ASCII.GetBytes(vstrTextToBeEncrypted.ToCharArray)

        lngStringLength = Len(strTempKey)

        If lngStringLength >= 32 Then
            strTempKey = Microsoft.VisualBasic.Left(strTempKey, 32)
        Else

            lngStringLength = Len(strTempKey)
            lngDifference = 32 - lngStringLength
            strTempKey = strTempKey & Microsoft.VisualBasic.StrDup(lngDifference, "X")
        End If

        'convert the secret key to byte array
        bytKey = System.Text.Encoding.ASCII.GetBytes(strTempKey.ToCharArray)
        Dim rijAlg As New RijndaelManaged()
        Try
            Dim csEncrypt As New CryptoStream(msEncrypt, rijAlg.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)
            csEncrypt.Write(bytValue, 0, bytValue.Length)
            ' FlushFinalBlock writes the padded last block. ToArray must come after it, or the
            ' output would lack that block.
            csEncrypt.FlushFinalBlock()

            bytEncoded = msEncrypt.ToArray
            msEncrypt.Close()
            csEncrypt.Close()
        Catch
        End Try
        Return System.Convert.ToBase64String(bytEncoded)
    End Function
    ''' <summary>
    ''' Removes every null character. vintPosition is 1-based like InStr, so the character at
    ''' position p is dropped by joining Substring(0, p - 1) and Substring(p). The next search
    ''' starts at the same p, because the following characters have shifted left. Example: "a",
    ''' null, null, "b" finds p = 2 twice and ends as "ab".
    ''' </summary>
    Public Function StripNullCharacters(ByVal vstrStringWithNulls As String) As String
        Dim vintPosition As Integer
        Dim vstrStringWithoutNulls As String

        vintPosition = 1
        vstrStringWithoutNulls = vstrStringWithNulls

        Do While vintPosition > 0
            vintPosition = InStr(vintPosition, vstrStringWithoutNulls, vbNullChar)

            If vintPosition > 0 Then
                vstrStringWithoutNulls = vstrStringWithoutNulls.Substring(0, vintPosition - 1) & vstrStringWithoutNulls.Substring(vintPosition)
            End If

            If vintPosition > vstrStringWithoutNulls.Length Then
                Exit Do
            End If
        Loop

        Return vstrStringWithoutNulls
    End Function
    ''' <summary>
    ''' Sets msDestinationFolder from the InstallDIR value in the SMS\SRSRP key on msCurrServer,
    ''' trying the 32-bit view and then the 64-bit view. For a remote host the value becomes a UNC
    ''' path. If the 64-bit view also lacks the key, the call on the Nothing key throws, the error
    ''' is logged, and msDestinationFolder keeps its previous value.
    ''' </summary>
    Private Sub FindDestinationFolder()
        Try
            Dim msDI As String
            Dim regKeyDI As Microsoft.Win32.RegistryKey
            If msCurrServer.Trim.ToUpper = My.Computer.Name.Trim.ToUpper Then
                regKeyDI = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                regKeyDI = regKeyDI.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP")
                If regKeyDI IsNot Nothing Then
                    msDI = regKeyDI.GetValue("InstallDIR")
                Else
                    regKeyDI = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    regKeyDI = regKeyDI.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP")
                    msDI = regKeyDI.GetValue("InstallDIR")

                End If
            Else
                regKeyDI = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry32)
                regKeyDI = regKeyDI.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP")
                If regKeyDI IsNot Nothing Then
                    msDI = regKeyDI.GetValue("InstallDIR")
                    msDI = "\\" & msCurrServer & "\" & msDI
                Else
                    regKeyDI = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry64)

                    regKeyDI = regKeyDI.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP")
                    msDI = regKeyDI.GetValue("InstallDIR")
                    msDI = "\\" & msCurrServer & "\" & msDI
                End If
            End If

            If msDI <> "" Then
                ' Example: host srv01 with InstallDIR D:\SRSRP\ gives \\srv01\D:\SRSRP\, which
                ' becomes \\srv01\D$\SRSRP\. A local path keeps its colon.
                msDestinationFolder = msDI
                ' Only a remote path reaches the drive through its admin share (C$).
                If msDI.StartsWith("\\") Then msDestinationFolder = msDestinationFolder.Replace(":", "$")
            Else
                ' With an empty value msDestinationFolder is left unchanged, and the log line
                ' below prints that earlier value.
                AddLine("Destination folder is not found. Using secondary method to upload rdls", enumLogType.Warning)


            End If

            AddLine(".....Destination Folder: " & msDestinationFolder, enumLogType.Information)
        Catch ex As Exception
            AddLine("Error in FindDestinationFolder: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the DWORD SRSInitializeState to 0 in the SMS\SRSRP key on msCurrServer. It picks local
    ''' or remote by the same name test as PowerBIExists and tries the 32-bit view first. The key is
    ''' opened writable, so the process needs write rights there. A missing key or refused access
    ''' ends in the logged Catch.
    ''' </summary>
    Private Sub UpdateRegistryKeyToPickUpBI()
        Try
            Dim regKeySDT As Microsoft.Win32.RegistryKey
            If msCurrServer.Trim.ToUpper = My.Computer.Name.Trim.ToUpper Then
                regKeySDT = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine,
                                                    RegistryView.Registry32)
                regKeySDT = regKeySDT.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                If regKeySDT IsNot Nothing Then
                    regKeySDT.SetValue("SRSInitializeState", 0, RegistryValueKind.DWord)
                    AddLine("Updated registry SRS value 32 local", enumLogType.Information)
                Else
                    regKeySDT = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                    regKeySDT = regKeySDT.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                    regKeySDT.SetValue("SRSInitializeState", 0, RegistryValueKind.DWord)
                    AddLine("Updated registry SRS value 64 local", enumLogType.Information)

                End If


            Else
                regKeySDT = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry32)
                regKeySDT = regKeySDT.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                If regKeySDT IsNot Nothing Then
                    regKeySDT.SetValue("SRSInitializeState", 0, RegistryValueKind.DWord)
                    AddLine("Updated registry SRS value 32 remote", enumLogType.Information)
                Else
                    regKeySDT = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, msCurrServer, RegistryView.Registry64)

                    regKeySDT = regKeySDT.OpenSubKey("SOFTWARE\Microsoft\SMS\SRSRP", True)
                    regKeySDT.SetValue("SRSInitializeState", 0, RegistryValueKind.DWord)
                    AddLine("Updated registry SRS value 64 remote", enumLogType.Information)
                End If
            End If

        Catch ex As Exception
            AddLine("Error in UpdateRegistryKeyToPickupBIs: " & ex.Message, enumLogType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Copies each selected .pbix from gsDir\Power BI\Report Server into the
    ''' Reports\&lt;category&gt; folder under msDestinationFolder. "Reports\" is appended with no
    ''' separator, so the paths nest only when msDestinationFolder ends with a backslash.
    ''' </summary>
    Private Sub CopyBIReportsToDestinationFolder()
        Try
            'if destination folder does not exist then create it
            If Not Directory.Exists(msDestinationFolder & "Reports\" & "Ralrato Custom Reports") Then
                Directory.CreateDirectory(msDestinationFolder & "Reports\" & "Ralrato Custom Reports")
                AddLine("Ralrato Custom Reports directory successfully created.", enumLogType.Information)
            End If

            For Each o In gLBIReports
                If Not o.bSelected Then Continue For
                AddLine("BI Report: " & o.sName & " is being created.", enumLogType.Information)

                Dim lsDest As String = msDestinationFolder & "Reports\" & o.sCategory & "\" & o.sName & ".pbix"
                Dim lsSource As String = gsDir & "\Power BI\Report Server\" & o.sName & ".pbix"
                ' CreateDirectory does nothing when the folder already exists, so it can run for
                ' every report.
                Directory.CreateDirectory(msDestinationFolder & "Reports\" & o.sCategory)

                ' File.Copy without the overwrite flag throws when the target exists, so the old
                ' copy is deleted first. A missing source file is skipped with no log line.
                If File.Exists(lsDest) Then
                    File.Delete(lsDest)
                End If

                If File.Exists(lsSource) Then
                    File.Copy(lsSource, lsDest)
                    AddLine("File: " & o.sName & " successfully copied", enumLogType.Information)
                End If
            Next
        Catch ex As Exception
            ' One failure ends the loop, so the reports after it are not copied.
            AddLine("Error in CopyBIReportsToDestinationFolder: " & ex.Message, enumLogType.Error)

        End Try

    End Sub


End Module
