''' <summary>
''' Compiled only off Windows (see EvleMex.vbproj): a stand-in for Process.Start of a document,
''' which on Windows opens it in the program the desktop associates with its type. Mono instead
''' tries to execute the document and fails with "Access denied", so the document's path, with the
''' separators this machine uses, is handed to xdg-open, which opens it as the desktop associates.
''' </summary>
Partial Class frmMain
    Private Class Process
        Public Shared Function Start(ByVal sFileName As String) As System.Diagnostics.Process
            Return System.Diagnostics.Process.Start("xdg-open", """" & sFileName.Replace("\"c, IO.Path.DirectorySeparatorChar) & """")
        End Function
    End Class
End Class
