Namespace My.Resources
    ''' <summary>
    ''' The images of the project's resources (My Project/Resources.resx).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ImportPozycjiTowarowMELRATRA.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Cancel_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cancel_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Check_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Check_16x16"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
