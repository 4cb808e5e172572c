Namespace My.Resources

    ''' <summary>
    ''' The project's images, from Resources.resx, as My.Resources.X and My.Resources.Resources.X.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("MRConv.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property LantarioReg_Archer() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LantarioReg_Archer"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property modelriskW1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("modelriskW1"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
