Namespace My.Resources

    ' The part's images are missing from the repository, so each is a blank placeholder of the same name.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function Blank() As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(16, 16)
        End Function

        Friend ReadOnly Property ai_22() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property ai_36() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property bot_sel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property bot_unsel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property bot_unsel_light() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property folder_26() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property obo_22() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property obo_36() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

    End Module

End Namespace
