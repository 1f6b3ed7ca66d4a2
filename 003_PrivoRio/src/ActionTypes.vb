''' <summary>
''' Maps an XML document whose root element is "OUM" onto a list of plug-in entries, with each
''' "Plugin" child element becoming one ServerPluginDetails through XmlSerializer. The serializer
''' builds each object with its parameterless constructor and then assigns only the properties whose
''' elements are present, so values set in the constructors act as defaults for absent elements.
''' Every value is stored as given; nothing here parses, validates or checks the URLs or flags.
''' </summary>
<System.Xml.Serialization.XmlRoot("OUM")>
Public Class ServerPluginList
    <System.Xml.Serialization.XmlElement("Plugin")>
    Public Plugins As List(Of ServerPluginDetails)
    ''' <summary>
    ''' Starting with an empty list means a document with no Plugin elements yields Plugins.Count =
    ''' 0 rather than Nothing.
    ''' </summary>
    Public Sub New()
        Plugins = New List(Of ServerPluginDetails)
    End Sub
End Class
''' <summary>
''' Holds one plug-in's settings. The on-premises and appear-offline flags are kept as raw text
''' rather than Boolean, so any conversion is left to the code that reads them.
''' </summary>
Public Class ServerPluginDetails
    Private _Name As String
    Private _URL As String
    Private _ClientID As String
    Private _ClientSecret As String
    Private _NotificationCountURL As String
    Private _IsOnPremises As String
    Private _IsAppearOffline As String
    Private _MoreDetails As String
    Private _LocalName As String
    Private _SortOrder As Short
    Private _IsVisible As Boolean
    ''' <summary>
    ''' IsVisible starts True, so an entry whose XML omits IsVisible stays visible, while SortOrder
    ''' keeps its default of 0.
    ''' </summary>
    Public Sub New()
        IsVisible = True
    End Sub
    <System.Xml.Serialization.XmlElement("Name")>
    Public Property Name() As String
        Set(ByVal value As String)
            _Name = value
        End Set
        Get
            Return _Name
        End Get
    End Property
    <System.Xml.Serialization.XmlElement("URL")>
    Public Property URL() As String
        Set(ByVal value As String)
            _URL = value
        End Set
        Get
            Return _URL
        End Get
    End Property
    <System.Xml.Serialization.XmlElement("ClientID")>
    Public Property ClientID() As String
        Set(ByVal value As String)
            _ClientID = value
        End Set
        Get
            Return _ClientID
        End Get
    End Property

    <System.Xml.Serialization.XmlElement("ClientSecret")>
    Public Property ClientSecret() As String
        Set(ByVal value As String)
            _ClientSecret = value
        End Set
        Get
            Return _ClientSecret
        End Get
    End Property

    ''' <summary>The root of the plug-in's v2 API (the Wall); empty for a v1 plug-in.</summary>
    <System.Xml.Serialization.XmlElement("ApiURL")>
    Public Property ApiURL As String

    <System.Xml.Serialization.XmlElement("NotificationCountURL")>
    Public Property NotificationCountURL() As String
        Set(ByVal value As String)
            _NotificationCountURL = value
        End Set
        Get
            Return _NotificationCountURL
        End Get
    End Property

    <System.Xml.Serialization.XmlElement("IsOnPremises")>
    Public Property IsOnPremises() As String
        Set(ByVal value As String)
            _IsOnPremises = value
        End Set
        Get
            Return _IsOnPremises
        End Get
    End Property

    <System.Xml.Serialization.XmlElement("IsAppearOffline")>
    Public Property IsAppearOffline() As String
        Set(ByVal value As String)
            _IsAppearOffline = value
        End Set
        Get
            Return _IsAppearOffline
        End Get
    End Property

    <System.Xml.Serialization.XmlElement("MoreDetails")>
    Public Property MoreDetails() As String
        Set(ByVal value As String)
            _MoreDetails = value
        End Set
        Get
            Return _MoreDetails
        End Get
    End Property
    ''' <summary>
    ''' This public read-write property has no XmlElement attribute, but XmlSerializer still reads
    ''' and writes it under its own name, LocalName. SortOrder and IsVisible below are handled the
    ''' same way.
    ''' </summary>
    Public Property LocalName() As String
        Set(ByVal value As String)
            _LocalName = value
        End Set
        Get
            Return _LocalName
        End Get
    End Property
    ''' <summary>
    ''' Because this is a Short, its XML text must lie between -32768 and 32767, or deserialization
    ''' throws.
    ''' </summary>
    Public Property SortOrder() As Short
        Set(ByVal value As Short)
            _SortOrder = value
        End Set
        Get
            Return _SortOrder
        End Get
    End Property
    Public Property IsVisible() As Boolean
        Set(ByVal value As Boolean)
            _IsVisible = value
        End Set
        Get
            Return _IsVisible
        End Get
    End Property

End Class
