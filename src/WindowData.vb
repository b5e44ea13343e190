Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Persisted as JSON. Log levels are written through the string properties MaxLogLevel_S and
''' MinLogLevel_S, because the NLog.LogLevel properties are JsonIgnore.
''' </summary>
<Newtonsoft.Json.JsonObject("appconfig")>
Public Class AppConfig

#Region "Constructors"

    Public Sub New()
        ' With Info as the minimum and Off as the maximum, Info through Fatal is recorded, because
        ' Off ranks above Fatal.
        MaxLogLevel = NLog.LogLevel.Off
        MinLogLevel = NLog.LogLevel.Info
        AutoScroll = True
        ' Starts empty; InitConfig adds one entry per window name the first time that window is
        ' set up.
        Windows = New Dictionary(Of String, WindowData)
    End Sub

#End Region

#Region "JSONProperties"

    ''' <summary>Whether the log should automatically scroll to the bottom.</summary>
    <Newtonsoft.Json.JsonProperty("autoscroll")>
    Public Property AutoScroll As Boolean

    ''' <summary>Gets or sets the log level at which recording a log message should stop.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property MaxLogLevel As NLog.LogLevel

    ''' <summary>Gets or sets the log level starting from which log messages are recorded.</summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property MinLogLevel As NLog.LogLevel

    ''' <summary>Gets or sets the window configurations.</summary>
    <Newtonsoft.Json.JsonProperty("windows")>
    Public Property Windows As IDictionary(Of String, WindowData)

    ''' <summary>
    ''' String form of MaxLogLevel for JSON, for example "Info".
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <Newtonsoft.Json.JsonProperty("maxloglevel")>
    Public Property MaxLogLevel_S As String
        Get
            Return MaxLogLevel.ToString()
        End Get
        Set(value As String)
            ' LogLevel.FromString throws on Nothing or an unknown level name, so a bad config
            ' value fails deserialization.
            MaxLogLevel = NLog.LogLevel.FromString(value)
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Newtonsoft.Json.JsonProperty("minloglevel")>
    Public Property MinLogLevel_S As String
        Get
            Return MinLogLevel.ToString()
        End Get
        Set(value As String)
            MinLogLevel = NLog.LogLevel.FromString(value)
        End Set
    End Property

#End Region

End Class

<Newtonsoft.Json.JsonObject("sortinginfo")>
Public Class SortingInfo

#Region "Constructors"

    ''' <summary>Creates a new instance of the <see cref="SortingInfo"/> class.</summary>
    Public Sub New()
        ' Defaults sort the first column ascending.
        ColumnIndex = 0
        Direction = ListSortDirection.Ascending
    End Sub

    ''' <summary>Creates a new instance of the <see cref="SortingInfo"/> class using the given properties.</summary>
    ''' <param name="columnIndex">The index of the column to sort.</param>
    ''' <param name="direction">The <see cref="ListSortDirection"/> to use while sorting.</param>
    Public Sub New(columnIndex As Integer, direction As ListSortDirection)
        Me.ColumnIndex = columnIndex
        Me.Direction = direction
    End Sub

#End Region

#Region "JSONProperties"

    <Newtonsoft.Json.JsonProperty("column")>
    Public Property ColumnIndex As Integer

    <Newtonsoft.Json.JsonIgnore>
    Public Property Direction As ListSortDirection

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Newtonsoft.Json.JsonProperty("direction")>
    Public Property Direction_S As String
        Get
            Return Direction.ToString
        End Get
        Set(value As String)
            ' Enum.Parse is case-sensitive here and throws on Nothing or unknown names; numeric
            ' strings such as "1" are also accepted.
            Direction = CType(System.Enum.Parse(GetType(ListSortDirection), value), ListSortDirection)
        End Set
    End Property

#End Region

End Class

<Newtonsoft.Json.JsonObject("windowdata")>
Public Class WindowData

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "JSONProperties"

    ''' <summary>
    ''' A width of 0 means no saved bounds; InitConfig then keeps the window's own layout.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("height")>
    Public Property Height As Double = 0.0

    <Newtonsoft.Json.JsonProperty("left")>
    Public Property Left As Double = 0.0

    <Newtonsoft.Json.JsonProperty("top")>
    Public Property Top As Double = 0.0

    <Newtonsoft.Json.JsonProperty("width")>
    Public Property Width As Double = 0.0

    ''' <summary>
    ''' Serialized by name, for example "Maximized", through WindowState_S.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property WindowState As WindowState = WindowState.Normal

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Newtonsoft.Json.JsonProperty("windowstate")>
    Public Property WindowState_S As String
        Get
            Return WindowState.ToString
        End Get
        Set(value As String)
            ' Throws on Nothing or an unknown name, the same as Direction_S.
            WindowState = CType(System.Enum.Parse(GetType(WindowState), value), WindowState)
        End Set
    End Property

#End Region

End Class
