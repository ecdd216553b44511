Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images of My Project\Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("携帯電話指導用ブラウザ.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>The phone's body, the form's background.</summary>
        Friend ReadOnly Property melsator907V() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("melsator907V"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
