Namespace My.Resources

    ''' <summary>
    ''' The project's resources, read from My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("EvleMex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The logo shown at the top right of each wizard page (a blank placeholder, kept in the resx as a
        ''' base64 PNG so the resource stays a string).</summary>
        Friend ReadOnly Property Logo() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(Global.System.Convert.FromBase64String(ResourceManager.GetString("Logo"))))
            End Get
        End Property
    End Module
End Namespace
