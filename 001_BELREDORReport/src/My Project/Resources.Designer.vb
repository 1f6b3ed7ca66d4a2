Namespace My.Resources

    ' The part's images are missing from the repository, so each is a blank placeholder of the same name.
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private Function Blank() As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(16, 16)
        End Function

        Friend ReadOnly Property announcement() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property arrow_back3() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property bar_chart_white_16() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property close_18() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property closegc() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property csv_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property document_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property document_20_w() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property downarrow() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property emaill() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property GC1() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property hash_dark_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property load_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property refresh_20() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property report_sel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property report_unsel() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property report_unsel_light() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property search1() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property uparrow() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property bullets() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property Male_online() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property miss_call() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

        Friend ReadOnly Property voice_chat1() As Global.System.Drawing.Bitmap
            Get
                Return Blank()
            End Get
        End Property

    End Module

End Namespace
