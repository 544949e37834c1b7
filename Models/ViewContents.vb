Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Holds only the animation enums. ViewContents reads them through its Get...Animation methods,
''' parsing the setting's text by name without regard to case.
''' </summary>
Public Class Contents
    Inherits EntityBase

    Public Enum RotateAnimationTypes
        None
        CW
        CCW
    End Enum

    Public Enum BlinkAnimationTypes
        None
        Fast
        Slow
    End Enum

    Public Enum MoveAnimationTypes
        None
        Right
        Left
    End Enum
End Class

''' <summary>
''' One content of a part. Its settings are kept by name; each XxxBindSetting is the setting named Xxx.
''' </summary>
Public Class ViewContents
    Inherits Contents

    ''' <summary>
    ''' Parsed by name from the ViewContentsType column. Because AudioIcon is given the same value
    ''' as Audio (14), the stored text "AudioIcon" loads as exactly the same content type as
    ''' "Audio", and a loaded value cannot tell the two apart.
    ''' </summary>
    Public Enum ViewContentsTypes
        Text
        Image
        Rectangle
        Circle
        DataGrid
        PieChart
        ColumnChart
        BarChart
        StackedBarChart
        StackedColumnChart
        ProgressBar
        Camera
        LineChart
        LinkButton
        Audio
        TimelineChart
        AudioIcon = Audio
    End Enum

    ''' <summary>What a setting gives when the content has none of that name.</summary>
    Private Shared ReadOnly UnsetDefaults As New Dictionary(Of String, Object) From {
        {"Visibility", True}, {"Opacity", 1.0}, {"DataGridHeadVisible", True}, {"PlaySound", True}}

    Public Property Left As Double
    Public Property Top As Double
    Public Property Width As Double
    Public Property Height As Double
    Public Property Angle As Double
    Public Property ZIndex As Integer
    Public Property ViewContentsType As ViewContentsTypes
    ''' <summary>
    ''' A setting can be bound to a row column while others keep only defaults. The list comes from
    ''' the BindSetting rows with this content's ID.
    ''' </summary>
    Public Property BindSettings As New List(Of BindSetting)
    ''' <summary>Nothing when the content has no column properties.</summary>
    Public Property ViewContentsColumnProperties As List(Of ViewContentsColumnProperty)
    ''' <summary>
    ''' Loaded from the Parameter rows whose ViewContentsID is this content's ID.
    ''' </summary>
    Public Property Parameters As New List(Of Parameter)

    Public Function GetBindSetting(name As String) As BindSetting
        ' When several settings share a name, the earliest in the list wins.
        Dim found = BindSettings.FirstOrDefault(Function(s) s.Name = name)
        If found IsNot Nothing Then Return found
        ' For a missing name, a new unbound setting is built on every call and is not added to
        ' BindSettings, so changes made to it are lost. Its default is the UnsetDefaults entry, or
        ' Nothing, which converts to False, 0, "" or Nothing by type. With no "Opacity" setting
        ' the result is 1.0; with no "FontSize" setting it is 0.0.
        Dim unset As Object = Nothing
        UnsetDefaults.TryGetValue(name, unset)
        Return New BindSetting With {.Name = name, .DefaultValue = unset}
    End Function

    Private Function Read(Of T)(name As String, row As Dictionary(Of String, String)) As T
        ' A row of Nothing means a bound column is never consulted; only DefaultValue counts.
        Return GetBindSetting(name).GetMatchData(Of T)(row)
    End Function

#Region "Settings by name"
    ''' <summary>
    ''' Each property here looks the name up again on every access, and returns a fresh unbound
    ''' setting when the name is missing.
    ''' </summary>
    Public ReadOnly Property TextBindSetting As BindSetting
        Get
            Return GetBindSetting("Text")
        End Get
    End Property
    Public ReadOnly Property TextAlignmentBindSetting As BindSetting
        Get
            Return GetBindSetting("TextAlignment")
        End Get
    End Property
    Public ReadOnly Property VerticalAlignmentBindSetting As BindSetting
        Get
            Return GetBindSetting("VerticalAlignment")
        End Get
    End Property
    Public ReadOnly Property FontFamilyBindSetting As BindSetting
        Get
            Return GetBindSetting("FontFamily")
        End Get
    End Property
    Public ReadOnly Property FontSizeBindSetting As BindSetting
        Get
            Return GetBindSetting("FontSize")
        End Get
    End Property
    Public ReadOnly Property FontStyleBindSetting As BindSetting
        Get
            Return GetBindSetting("FontStyle")
        End Get
    End Property
    Public ReadOnly Property FontWeightBindSetting As BindSetting
        Get
            Return GetBindSetting("FontWeight")
        End Get
    End Property
    Public ReadOnly Property ForegroundBindSetting As BindSetting
        Get
            Return GetBindSetting("Foreground")
        End Get
    End Property
    Public ReadOnly Property FillBindSetting As BindSetting
        Get
            Return GetBindSetting("Fill")
        End Get
    End Property
    Public ReadOnly Property StrokeBindSetting As BindSetting
        Get
            Return GetBindSetting("Stroke")
        End Get
    End Property
    Public ReadOnly Property StrokeThicknessBindSetting As BindSetting
        Get
            Return GetBindSetting("StrokeThickness")
        End Get
    End Property
    Public ReadOnly Property RadiusBindSetting As BindSetting
        Get
            Return GetBindSetting("Radius")
        End Get
    End Property
    Public ReadOnly Property OpacityBindSetting As BindSetting
        Get
            Return GetBindSetting("Opacity")
        End Get
    End Property
    Public ReadOnly Property ValueBindSetting As BindSetting
        Get
            Return GetBindSetting("Value")
        End Get
    End Property
    Public ReadOnly Property MaximumBindSetting As BindSetting
        Get
            Return GetBindSetting("Maximum")
        End Get
    End Property
    Public ReadOnly Property MinimumBindSetting As BindSetting
        Get
            Return GetBindSetting("Minimum")
        End Get
    End Property
    Public ReadOnly Property ImageSourceBindSetting As BindSetting
        Get
            Return GetBindSetting("ImageSource")
        End Get
    End Property
    Public ReadOnly Property UrlBindSetting As BindSetting
        Get
            Return GetBindSetting("Url")
        End Get
    End Property
    Public ReadOnly Property SortBindSetting As BindSetting
        Get
            Return GetBindSetting("Sort")
        End Get
    End Property
    Public ReadOnly Property OrderBindSetting As BindSetting
        Get
            Return GetBindSetting("Order")
        End Get
    End Property
    Public ReadOnly Property IndependentValuePathBindSetting As BindSetting
        Get
            Return GetBindSetting("IndependentValuePath")
        End Get
    End Property
    Public ReadOnly Property DependentValuePathBindSetting As BindSetting
        Get
            Return GetBindSetting("DependentValuePath")
        End Get
    End Property
    Public ReadOnly Property DependentValuePath2BindSetting As BindSetting
        Get
            Return GetBindSetting("DependentValuePath2")
        End Get
    End Property
    Public ReadOnly Property TimelineChartStartTimeColumnBindSetting As BindSetting
        Get
            Return GetBindSetting("TimelineChartStartTimeColumn")
        End Get
    End Property
    Public ReadOnly Property TimelineChartEndTimeColumnBindSetting As BindSetting
        Get
            Return GetBindSetting("TimelineChartEndTimeColumn")
        End Get
    End Property
    Public ReadOnly Property TimelineChartTimeUnitStartTimeColumnBindSetting As BindSetting
        Get
            Return GetBindSetting("TimelineChartTimeUnitStartTimeColumn")
        End Get
    End Property
    Public ReadOnly Property TimelineChartTimeUnitEndTimeColumnBindSetting As BindSetting
        Get
            Return GetBindSetting("TimelineChartTimeUnitEndTimeColumn")
        End Get
    End Property
    Public ReadOnly Property TimelineChartTimeUnitLabelColumnBindSetting As BindSetting
        Get
            Return GetBindSetting("TimelineChartTimeUnitLabelColumn")
        End Get
    End Property
#End Region

#Region "Rules"
    Public Function GetVisibility(row As Dictionary(Of String, String)) As Boolean
        ' Row text "True" or "1" gives True through CBool. A stored default of integer 0 is not a
        ' Boolean, so it goes through its text "0" and gives False. With no Visibility setting the
        ' result is True.
        Return Read(Of Boolean)("Visibility", row)
    End Function

    Public Function GetOpacity(row As Dictionary(Of String, String)) As Double
        ' Text is parsed with the invariant culture, so "0.5" reads as 0.5. With no setting the
        ' result is 1.0.
        Return Read(Of Double)("Opacity", row)
    End Function

    Public Function GetRotateAnimation(row As Dictionary(Of String, String)) As RotateAnimationTypes
        ' Names are parsed case-insensitively, so "cw" gives CW, and numeric text such as "2"
        ' gives CCW. Empty or missing text gives None, the value 0.
        Return Read(Of RotateAnimationTypes)("RotateAnimation", row)
    End Function

    Public Function GetBlinkAnimation(row As Dictionary(Of String, String)) As BlinkAnimationTypes
        Return Read(Of BlinkAnimationTypes)("BlinkAnimation", row)
    End Function

    Public Function GetMoveAnimation(row As Dictionary(Of String, String)) As MoveAnimationTypes
        Return Read(Of MoveAnimationTypes)("MoveAnimation", row)
    End Function

    Public Function GetFontSize(row As Dictionary(Of String, String)) As Double
        Return Read(Of Double)("FontSize", row)
    End Function

    Public Function GetForeground(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("Foreground", row)
    End Function

    Public Function GetFontFamily(row As Dictionary(Of String, String)) As FontFamily
        ' An unset FontFamily setting reads as "", which is passed to the constructor unchanged.
        Return New FontFamily(Read(Of String)("FontFamily", row))
    End Function

    Public Function GetFontStyle(row As Dictionary(Of String, String)) As FontStyle
        Return New FontStyle(Read(Of String)("FontStyle", row))
    End Function

    Public Function GetFontWeight(row As Dictionary(Of String, String)) As FontWeight
        Dim name = Read(Of String)("FontWeight", row)
        ' Empty text, whether from a missing setting, Nothing or "", gives Normal instead of
        ' reaching the converter. Otherwise names such as "Bold" are parsed by
        ' FontWeightConverter.
        If name = String.Empty Then Return FontWeights.Normal
        Return DirectCast(New FontWeightConverter().ConvertFromString(name), FontWeight)
    End Function

    Public Function GetDisplayFormat(row As Dictionary(Of String, String)) As DisplayFormat
        ' "Number" or "None", the choice that DisplayFormatter.Format uses. Empty text gives None.
        Return Read(Of DisplayFormat)("DisplayFormat", row)
    End Function

    Public Function IsTextWrap(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("TextWrap", row)
    End Function

    Public Function GetImageStretch(row As Dictionary(Of String, String)) As Stretch
        ' Names of the WPF Stretch enum, such as "Uniform". Empty text gives Stretch.None, the
        ' value 0.
        Return Read(Of Stretch)("Stretch", row)
    End Function

    Public Function GetUrl(row As Dictionary(Of String, String)) As String
        Return Read(Of String)("Url", row)
    End Function

    Public Function GetViewId(row As Dictionary(Of String, String)) As Integer
        ' An empty or missing setting gives 0.
        Return Read(Of Integer)("ViewId", row)
    End Function

    Public Function GetLinkOpenBehavior(row As Dictionary(Of String, String)) As LinkOpenBehavior
        Return Read(Of LinkOpenBehavior)("LinkOpenBehavior", row)
    End Function

    Public Function GetParameters() As List(Of Parameter)
        Return Parameters
    End Function

    Public Function GetIsNetwork(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("IsNetwork", row)
    End Function

    Public Function IsDisplayControlPanel(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("DisplayControlPanel", row)
    End Function

    ''' <summary>
    ''' T is chosen by the caller, so the same stored text "100" reads as 100 for Integer or 100.0
    ''' for Double. The Minimum, Maximum2 and Minimum2 readers work the same way.
    ''' </summary>
    Public Function GetMaximum(Of T)(row As Dictionary(Of String, String)) As T
        Return Read(Of T)("Maximum", row)
    End Function

    Public Function GetMinimum(Of T)(row As Dictionary(Of String, String)) As T
        Return Read(Of T)("Minimum", row)
    End Function

    Public Function GetMaximum2(Of T)(row As Dictionary(Of String, String)) As T
        Return Read(Of T)("Maximum2", row)
    End Function

    Public Function GetMinimum2(Of T)(row As Dictionary(Of String, String)) As T
        Return Read(Of T)("Minimum2", row)
    End Function

    Public Function IsTickLabelAutoSkip(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("TickLabelAutoSkip", row)
    End Function

    Public Function IsVisibleValueLabel(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("ValueLabelVisible", row)
    End Function

    Public Function GetGridLineColor(row As Dictionary(Of String, String)) As Color
        ' Text goes through ColorConverter, so "#FF0000" or a named colour such as "Red" both
        ' work. Empty or missing text gives Color's default value.
        Return Read(Of Color)("GridLineColor", row)
    End Function

    Public Function GetChartSeriesColor(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("SeriesColor", row)
    End Function

    Public Function GetChartSeries2Color(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("Series2Color", row)
    End Function

    Public Function GetChartSeriesColors(rows As IEnumerable(Of Dictionary(Of String, String))) As IEnumerable(Of Color)
        ' ToList evaluates the colours at once, one per row, so a lazy rows sequence is enumerated
        ' a single time here.
        Return rows.Select(Function(r) GetChartSeriesColor(r)).ToList()
    End Function

    Public Function GetChartType2(Of T)(row As Dictionary(Of String, String)) As T
        Return Read(Of T)("ChartType2", row)
    End Function

    Public Function IsVisibleXAsixLabelTicks(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("XAxisLabelTicksVisible", row)
    End Function

    Public Function IsDisplayChartLegend(row As Dictionary(Of String, String)) As Boolean
        Return Read(Of Boolean)("LegendVisible", row)
    End Function

    Public Function GetLegendFontSize() As Double
        ' Read with no row, so only the stored default counts even when a column is bound. The
        ' same holds for TooltipFontSize, DataGridHeadVisible, AutoScroll and the audio settings.
        Return Read(Of Double)("LegendFontSize", Nothing)
    End Function

    Public Function GetTooltipFontSize() As Double
        Return Read(Of Double)("TooltipFontSize", Nothing)
    End Function

    Public Function GetFill(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("Fill", row)
    End Function

    Public Function IsDataGridHeadVisible() As Boolean
        ' With no DataGridHeadVisible setting, UnsetDefaults makes this True.
        Return Read(Of Boolean)("DataGridHeadVisible", Nothing)
    End Function

    Public Function GetDataGridHeadBackgroundColor(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("DataGridHeadBackground", row)
    End Function

    Public Function GetDataGridRowBackgroundColor(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("DataGridRowBackground", row)
    End Function

    Public Function UseAutoScroll() As Boolean
        Return Read(Of Boolean)("AutoScroll", Nothing)
    End Function

    Public Function GetAutoScrollInterval(row As Dictionary(Of String, String)) As Integer?
        ' A nullable T makes empty or missing text give Nothing instead of 0, so callers can tell
        ' unset from zero; "5" gives 5.
        Return Read(Of Integer?)("AutoScrollInterval", row)
    End Function

    Public Function GetAutoScrollRowCount(row As Dictionary(Of String, String)) As Integer?
        Return Read(Of Integer?)("AutoScrollRowCount", row)
    End Function

    Public Function IsAutoPosition() As Boolean
        ' True only when an AutoPosition setting exists and is bound to a column. A missing
        ' setting yields a fresh unbound one, so the result is False.
        Return GetBindSetting("AutoPosition").BindColmun IsNot Nothing
    End Function

    ''' <summary>The index of the first row whose AutoPosition value is true, 0 when none.</summary>
    Public Function GetAutoPositionStartIndex(rows As IEnumerable(Of Dictionary(Of String, String))) As Integer
        ' FindIndex returns -1 when no row is true, and that is clamped to 0. Rows whose values
        ' are "False", "False", "True" give 2. A row that lacks the column falls back to the
        ' setting's DefaultValue.
        Dim index = rows.ToList().FindIndex(Function(r) Read(Of Boolean)("AutoPosition", r))
        Return Math.Max(index, 0)
    End Function

    Public Function GetAutoPositionOffset(row As Dictionary(Of String, String)) As Integer
        Return Read(Of Integer)("AutoPositionOffset", row)
    End Function

    Public Function GetTimelineChartTimeUnitRowColor(row As Dictionary(Of String, String)) As Color
        Return Read(Of Color)("TimelineChartTimeUnitColor", row)
    End Function

    Public Function GetAudio() As AudioSource
        ' With none of these settings present, Path is "", PlayMode is RepeatCount (value 0) and
        ' SettingValue is 0.
        Return New AudioSource With {
            .Path = Read(Of String)("AudioPath", Nothing),
            .PlayMode = Read(Of AudioPlayMode)("AudioPlayMode", Nothing),
            .SettingValue = Read(Of Integer)("AudioSettingValue", Nothing)}
    End Function

    ''' <summary>
    ''' When PlaySound is bound, true if any row's value is true; else its default.
    ''' </summary>
    Public Function ShouldPlaySound(rows As IEnumerable(Of Dictionary(Of String, String))) As Boolean
        Dim setting = GetBindSetting("PlaySound")
        ' With no PlaySound setting at all, UnsetDefaults makes this True. A setting whose stored
        ' default is NULL gives False.
        If setting.BindColmun Is Nothing OrElse rows Is Nothing Then Return setting.GetMatchData(Of Boolean)(Nothing)
        ' An empty rows sequence gives False. A row that lacks the column uses DefaultValue, so a
        ' True default makes any such row count.
        Return rows.Any(Function(r) setting.GetMatchData(Of Boolean)(r))
    End Function
#End Region

End Class
