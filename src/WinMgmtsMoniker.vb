''' <summary>
''' Compiled only off Windows (see EvleMex.vbproj): a stand-in for GetObject, which under Mono
''' fails with error 429 because it goes through COM monikers. A "winmgmts:" moniker such as
''' winmgmts:\\server\root\sms\site_ABC or winmgmts://server/root/ccm is handed to the WMI
''' scripting locator that CreateObject finds (the SMS Provider); any other path goes to
''' Interaction.GetObject as before.
''' </summary>
Partial Module ReportsModule
    Private Function GetObject(ByVal sPathName As String) As Object
        If Not sPathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return Interaction.GetObject(sPathName)
        Dim sPath As String = sPathName.Substring(9).Replace("/", "\").TrimStart("\"c)
        Dim iPos As Integer = sPath.IndexOf("\")
        Return CreateObject("WbemScripting.SWbemLocator").ConnectServer(sPath.Substring(0, iPos), sPath.Substring(iPos + 1))
    End Function
End Module
