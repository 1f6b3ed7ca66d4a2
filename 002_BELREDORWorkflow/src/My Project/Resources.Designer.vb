Namespace My.Resources

    ' The part's images are missing from the repository, so each is a blank placeholder of the same name.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function Blank() As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(16, 16)
        End Function

        Private _resourceManager As Global.System.Resources.ResourceManager

        ''' <summary>Reads images by name (GetResourceImage); each is a blank placeholder.</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If _resourceManager Is Nothing Then _resourceManager = New PlaceholderResourceManager()
                Return _resourceManager
            End Get
        End Property

        Friend ReadOnly Property add_22() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property add_22_b() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property add_22_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property alert_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property clock_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property clock_20_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property close_14() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property close_14_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property close_14_r() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_16() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_16_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_16_r() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_18() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_18_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property delete_18_r() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property edit_16() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property edit_16_b() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property edit_16_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property message_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property message_20_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property select_arrow_b() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property select_arrow_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property task_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property task_20_g() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property workflow_sel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property workflow_unsel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property workflow_unsel_light() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

    End Module

End Namespace
