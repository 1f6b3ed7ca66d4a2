' Describes one row of a message log read through the LINQtoCSV library. CsvLogDetails maps 44
' columns onto string members by position, and CsvLogMessageType holds three one-letter codes.
' Every mapped column is kept as raw text, so times, flags and IDs are never converted here. Four
' members at the end have no column attribute and are typed as Long, String, Boolean and Date.
Imports System.ComponentModel
Imports LINQtoCSV

''' <summary>
''' FieldIndex fixes each member's column position, from 1 to 44 in file order. A new column needs
''' its own unique index in that sequence. CanBeNull on every column lets a row leave any field
''' empty without failing the read.
''' </summary>
Public Class CsvLogDetails
    ''' <summary>
    ''' CreatedTime stays a string. CreatedDateOnly near the end is a separate Date member with no
    ''' column of its own.
    ''' </summary>
    <CsvColumn(FieldIndex:=1, CanBeNull:=True)>
    Public Property CreatedTime As String = String.Empty

    <CsvColumn(FieldIndex:=2, CanBeNull:=True)>
    Public Property UserID As String = String.Empty

    <CsvColumn(FieldIndex:=3, CanBeNull:=True)>
    Public Property Type As String = String.Empty

    <CsvColumn(FieldIndex:=4, CanBeNull:=True)>
    Public Property DisplayName As String = String.Empty

    <CsvColumn(FieldIndex:=5, CanBeNull:=True)>
    Public Property MessageID As String = String.Empty

    <CsvColumn(FieldIndex:=6, CanBeNull:=True)>
    Public Property Message As String = String.Empty

    ''' <summary>
    ''' IsUnread and the other Is-named columns hold the text exactly as read. Nothing here parses
    ''' them to Boolean.
    ''' </summary>
    <CsvColumn(FieldIndex:=7, CanBeNull:=True)>
    Public Property IsUnread As String = String.Empty

    <CsvColumn(FieldIndex:=8, CanBeNull:=True)>
    Public Property GroupChatKey As String = String.Empty

    <CsvColumn(FieldIndex:=9, CanBeNull:=True)>
    Public Property IsGroupChat As String = String.Empty

    <CsvColumn(FieldIndex:=10, CanBeNull:=True)>
    Public Property IsFile As String = String.Empty

    <CsvColumn(FieldIndex:=11, CanBeNull:=True)>
    Public Property IsCustomMessage As String = String.Empty

    <CsvColumn(FieldIndex:=12, CanBeNull:=True)>
    Public Property MailType As String = String.Empty

    <CsvColumn(FieldIndex:=13, CanBeNull:=True)>
    Public Property MailSubject As String = String.Empty

    ''' <summary>
    ''' FilesAttached and PluginID have no initializer, unlike the other columns. On a new instance
    ''' they are Nothing rather than String.Empty, so String.IsNullOrEmpty covers both cases.
    ''' </summary>
    <CsvColumn(FieldIndex:=14, CanBeNull:=True)>
    Public Property FilesAttached As String

    <CsvColumn(FieldIndex:=15, CanBeNull:=True)>
    Public Property PluginID As String

    ''' <summary>
    ''' FromServerKey is a public field, not a property. The same holds for every later member from
    ''' IsRightsideNotify onward except TableName. Code that reflects over properties only would not
    ''' see them.
    ''' </summary>
    <CsvColumn(FieldIndex:=16, CanBeNull:=True)>
    Public FromServerKey As String = String.Empty

    <CsvColumn(FieldIndex:=17, CanBeNull:=True)>
    Public Property IsEdit As String = String.Empty

    <CsvColumn(FieldIndex:=18, CanBeNull:=True)>
    Public Property IsDelete As String = String.Empty

    <CsvColumn(FieldIndex:=19, CanBeNull:=True)>
    Public Property IsSecure As String = String.Empty

    <CsvColumn(FieldIndex:=20, CanBeNull:=True)>
    Public Property AutoClose As String = String.Empty

    <CsvColumn(FieldIndex:=21, CanBeNull:=True)>
    Public Property IsApiNotify As String = String.Empty

    <CsvColumn(FieldIndex:=22, CanBeNull:=True)>
    Public Property ApiColor As String = String.Empty

    <CsvColumn(FieldIndex:=23, CanBeNull:=True)>
    Public Property IsApiAlert As String = String.Empty

    <CsvColumn(FieldIndex:=24, CanBeNull:=True)>
    Public Property IsDelivered As String = String.Empty

    <CsvColumn(FieldIndex:=25, CanBeNull:=True)>
    Public Property IsGroupChatSubject As String = String.Empty
    <CsvColumn(FieldIndex:=26, CanBeNull:=True)>
    Public Property MailToUsers As String = String.Empty

    <CsvColumn(FieldIndex:=27, CanBeNull:=True)>
    Public Property MailCCUsers As String = String.Empty
    <CsvColumn(FieldIndex:=28, CanBeNull:=True)>
    Public IsRightsideNotify As String = String.Empty

    <CsvColumn(FieldIndex:=29, CanBeNull:=True)>
    Public IsVoiceCall As String = String.Empty

    <CsvColumn(FieldIndex:=30, CanBeNull:=True)>
    Public IsPluginFile As String = String.Empty

    <CsvColumn(FieldIndex:=31, CanBeNull:=True)>
    Public ReplyMessageID As String = String.Empty

    <CsvColumn(FieldIndex:=32, CanBeNull:=True)>
    Public IsAcknowledgementMessage As String = String.Empty

    <CsvColumn(FieldIndex:=33, CanBeNull:=True)>
    Public ApiTitle As String = String.Empty

    <CsvColumn(FieldIndex:=34, CanBeNull:=True)>
    Public AtNotificationUser As String = String.Empty

    <CsvColumn(FieldIndex:=35, CanBeNull:=True)>
    Public IsAtNotification As String = String.Empty

    <CsvColumn(FieldIndex:=36, CanBeNull:=True)>
    Public FileDescription As String = String.Empty

    <CsvColumn(FieldIndex:=37, CanBeNull:=True)>
    Public IsHTML As String = String.Empty

    <CsvColumn(FieldIndex:=38, CanBeNull:=True)>
    Public IsPeer As String = String.Empty

    <CsvColumn(FieldIndex:=39, CanBeNull:=True)>
    Public MailToNames As String = String.Empty

    <CsvColumn(FieldIndex:=40, CanBeNull:=True)>
    Public MailCCNames As String = String.Empty


    <CsvColumn(FieldIndex:=41, CanBeNull:=True)>
    Public RemoteServerID As String = String.Empty

    <CsvColumn(FieldIndex:=42, CanBeNull:=True)>
    Public IsReactedMessage As String = String.Empty

    <CsvColumn(FieldIndex:=43, CanBeNull:=True)>
    Public Property TableName As String = String.Empty

    <CsvColumn(FieldIndex:=44, CanBeNull:=True)>
    Public IsVotedMessage As String = String.Empty


    ''' <summary>
    ''' SortNumber, SortMonth, IsOriginal and CreatedDateOnly carry no CsvColumn attribute, so no
    ''' FieldIndex ties them to a position in the row. Until assigned they hold 0, Nothing, False
    ''' and Date.MinValue.
    ''' </summary>
    Public Property SortNumber As Long
    Public Property SortMonth As String
    Public Property IsOriginal As Boolean
    Public Property CreatedDateOnly As Date
End Class

''' <summary>
''' Single-letter codes named Send, Receive and Announcement. As constants, their values are fixed
''' at compile time and copied into any assembly that uses them, so changing one means rebuilding
''' those callers.
''' </summary>
Public Class CsvLogMessageType
    Public Const Send = "S"
    Public Const Receive = "R"
    Public Const Announcement = "A"
End Class
