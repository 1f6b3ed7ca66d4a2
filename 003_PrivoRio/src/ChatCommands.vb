''' <summary>
''' Groups constant holders and plain data carriers: text labels and value strings for day-range
''' choices, plugin display names, and poll, announcement, device and reaction records. It also
''' defines a menu item subclass that sets itself up fully in its constructor.
''' </summary>
Public Class ADDaysTextType
    Public Const TODAY As String = "Today"
    Public Const THREE_DAYS As String = "3 Days"
    Public Const SEVEN_DAYS As String = "7 Days"
    Public Const ONE_MONTH As String = "1 Month"
    Public Const THREE_MONTHS As String = "3 Months"
    Public Const SIX_MONTHS As String = "6 Months"
    Public Const ONE_YEAR As String = "One Year"
    Public Const All As String = "All"
    Public Const CUSTOM As String = "Custom"
End Class
''' <summary>
''' Holds day counts as strings, for example SEVEN_DAYS is "7" and ONE_MONTH is "30", plus the
''' markers "all" and "custom" and an empty DEFAULT; nothing here links a label in ADDaysTextType to
''' its value.
''' </summary>
Public Class ADDaysValueType
    Public Const [DEFAULT] As String = ""
    Public Const TODAY As String = "1"
    Public Const THREE_DAYS As String = "3"
    Public Const SEVEN_DAYS As String = "7"
    Public Const ONE_MONTH As String = "30"
    Public Const THREE_MONTHS As String = "90"
    Public Const ALL As String = "all"
    Public Const CUSTOM As String = "custom"
End Class
Public Class OUMServerPlugins
    Public Const OUTPUT_TIME As String = "Output Time"
    Public Const OUTPUT_WALL As String = "Output Wall"
    Public Const OUTPUT_DESK As String = "Output Desk"
    Public Const OUTPUT_TASK As String = "Output Task"
    Public Const OUTPUT_DRIVE As String = "Output Drive"
    Public Const OUTPUT_MAIL As String = "Output Mail"
    Public Const VIDEO_CONFERENCE As String = "Video Conference Integration"
    Public Const OUTPUT_OBO As String = "Obo"
End Class
Public Class PollDetails
    Public Question As String
    Public Options As List(Of String)
    Public MultiAnswer As String

End Class

Public Class GroupToolStripMenuItem
    Inherits ToolStripMenuItem

    ''' <summary>
    ''' Set from the optional chatw argument, so it is an empty string when that argument is
    ''' omitted.
    ''' </summary>
    Public chatwin As String

    ''' <summary>
    ''' Builds a ready-to-use item: value becomes both Name and Tag, and the handler is attached to
    ''' Click, so callers need no separate wiring.
    ''' </summary>
    Public Sub New(value As String, text As String, ByVal [checked] As Boolean,
        handler As EventHandler, Optional chatw As String = "", Optional tagValue As String = "")
        Me.Text = text
        Me.Visible = True
        Me.Name = value
        Me.Tag = value

        ' A non-empty tagValue replaces the Tag taken from value; with the default empty string,
        ' Tag stays equal to Name.
        If (Not String.IsNullOrEmpty(tagValue)) Then
            Me.Tag = tagValue
        End If

        Me.BackColor = Color.White
        Me.ForeColor = Color.Black
        Me.Checked = [checked]
        ' Checked is fixed by the constructor argument and clicking does not toggle it, so any
        ' change must be made in code.
        Me.CheckOnClick = False
        chatwin = chatw
        ' An item whose text is "None" is shown but disabled, so clicking it does not raise its
        ' handler.
        If (Me.Text = "None") Then
            Me.Enabled = False
        End If
        AddHandler Me.Click, handler

    End Sub
End Class
Public Class AnnouncementSortOrderDetails

    Public Key As String
    Public CreatedDate As DateTime

End Class
Public Class DeviceInfoDetails
    Public Device As String = String.Empty
    Public UserName As String = String.Empty
    Public HostName As String = String.Empty
    Public OS As String = String.Empty
    Public Processor As String = String.Empty
    Public Version As String = String.Empty
    Public IP As String = String.Empty
    Public LastLoggedIn As String = String.Empty
    Public IsKeepMeSignedIn As Boolean
    Public IsActiveNow As Boolean
    Public DeviceInfoID As Int64
End Class
Public Class ReactedUserDetails
    Public Name As String
    Public Emoji As String
    Public PostedDate As String
End Class
