' Produces the script that draws a timeline chart of time units onto the page's chartCanvas
' through a TimelineChart object. SetBindDatas stores the rows, sorted when a sort column applies.
' GetCreateJS turns each row into a start, end, colour and label record and serializes the records
' as JSON. That JSON, the chart's overall start and end, the colours and the padding are then
' placed into a composite-format template. SetBindDatas must run first, since TableData is filled
' only there.
Imports Newtonsoft.Json

Public Class TimelineChartAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    Private TableData As IEnumerable(Of Dictionary(Of String, String))
    Private Datatable As System.Data.DataTable
    ''' <summary>
    ''' In this String.Format template, doubled braces become literal JS braces. Holes 5 to 14 take
    ''' the colours, padding, data, time range and label flag, and {12} and {13} carry no quotes
    ''' because their values arrive as quoted literals.
    ''' </summary>
    Private Shared ReadOnly JsTemplate As String =
"
    (function() {{
        var canvas = document.getElementById('chartCanvas');
        canvas.style.position = 'absolute';
        var chart = new TimelineChart(canvas, {{
            config: {{
                borderColor: '{5}',
                borderWidth: '1px',
                backgroundColor: '{6}',
                time:  {{
                    start: {12},
                    end: {13}
                }},
                layout: {{
                    padding: {{
                        left: '{7}px',
                        top: '{8}px',
                        right: '{9}px',
                        bottom: '{10}px'
                    }}
                }},
                label: {{
                    showLabel: {14},
                    fontFamily: 'メイリオ',
                    fontSize: '18px'
                }},
                tooltip: function(unit) {{
                    return '開始時間:' + unit.startTimeText + '<br>' 
                    + '終了時間:' + unit.endTimeText + '<br>'
                    + unit.label;
                }}
            }},
            data: {11}.map(function(item) {{
                return {{
                    startTime: item.startTime,
                    endTime: item.endTime,
                    color: item.color,
                    label: item.label
                }};
            }})
        }});
        chart.draw();
    }})();"

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        MyBase.SetBindDatas(datas)

        Dim dv As DataView
        ' Sorting goes through a DataView only when a sort column is bound, rows exist and the
        ' first row has that column; otherwise the table keeps the input order.
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any() Then
            Dim first = datas.First
            Dim value As String = Nothing
            If first.TryGetValue(ViewContents.SortBindSetting.BindColmun.ColumnName, value) Then
                dv = datas.ToDataTable({ViewContents.SortBindSetting.BindColmun.ColumnName}).DefaultView
                ' A true default value on OrderBindSetting sorts ascending. The column name is
                ' bracketed in the Sort expression so names with spaces or symbols still parse.
                Dim sortDirection = If(ViewContents.OrderBindSetting.DefaultValue, "ASC", "DESC")
                dv.Sort = "[" & ViewContents.SortBindSetting.BindColmun.ColumnName & "] " & sortDirection
            Else
                dv = datas.ToDataTable().DefaultView
            End If
        Else
            dv = datas.ToDataTable().DefaultView
        End If

        ' ToTable materializes the view in its sorted order, and the rows are then turned back
        ' into dictionaries for GetCreateJS.
        Datatable = dv.ToTable()
        ' The chart draws the rows in the table's order, sorted or not.
        TableData = Datatable.ToDictionaries()
    End Sub

    Public ReadOnly Property StartTimeColumn As String
        Get
            Return ViewContents.TimelineChartTimeUnitStartTimeColumnBindSetting.BindColmun.ColumnName
        End Get
    End Property

    Public ReadOnly Property EndTimeColumn As String
        Get
            Return ViewContents.TimelineChartTimeUnitEndTimeColumnBindSetting.BindColmun.ColumnName
        End Get
    End Property

    ''' <summary>
    ''' The chart's overall time range comes from the bound data, not from a column of each row.
    ''' </summary>
    Public ReadOnly Property StartTimeOfChartTime As String
        Get
            Return ViewContents.TimelineChartStartTimeColumnBindSetting.GetMatchData(Of String)(BindData)
        End Get
    End Property

    Public ReadOnly Property EndTimeOfChartTime As String
        Get
            Return ViewContents.TimelineChartEndTimeColumnBindSetting.GetMatchData(Of String)(BindData)
        End Get
    End Property

    Public ReadOnly Property LabelColumn As String
        Get
            ' An empty string means no label column; GetCreateJS then sends empty labels and turns
            ' showLabel off.
            If IsNothing(ViewContents.TimelineChartTimeUnitLabelColumnBindSetting.BindColmun) Then Return String.Empty
            Return ViewContents.TimelineChartTimeUnitLabelColumnBindSetting.BindColmun.ColumnName
        End Get
    End Property

    ''' <summary>
    ''' Every row must hold the start and end columns. Labels go through HTMLUtil.Encode, and the
    ''' JSON escapes HTML characters so it can sit inside the script.
    ''' </summary>
    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' Generate Json Data
        Dim dataJson = JsonConvert.SerializeObject(
                TableData.Select(
                Function(row) New With {
                    .startTime = row(StartTimeColumn),
                    .endTime = row(EndTimeColumn),
                    .color = ViewContents.GetTimelineChartTimeUnitRowColor(row).GetJSRGBA(),
                    .label = If(String.IsNullOrEmpty(LabelColumn), String.Empty, HTMLUtil.Encode(row(LabelColumn)))}).ToArray(), Formatting.Indented,
                New JsonSerializerSettings With {.StringEscapeHandling = StringEscapeHandling.EscapeHtml})
        ' Right and bottom padding are what remains of the view beyond the element; for example,
        ' viewHeight 600, Top 50 and Height 400 give paddingBottom 150.
        Dim paddingRight = viewWidth - (Left + Width)
        Dim paddingBottom = viewHeight - (Top + Height)

        ' The Boolean text is lowercased so the template gets the JS literal true or false.
        Dim showLabel = (Not String.IsNullOrEmpty(LabelColumn)).ToString().ToLower
        ' The chart's start and end become single-quoted JS string literals with HTML characters
        ' escaped, and the template inserts them without quotes of its own.
        Return String.Format(JsTemplate,
                             ViewParts.ID, Width, Height, Top, Left,
                             ViewContents.StrokeBindSetting.GetMatchData(Of System.Windows.Media.Color)(BindData).GetJSRGBA(),
                             ViewContents.FillBindSetting.GetMatchData(Of System.Windows.Media.Color)(BindData).GetJSRGBA(),
                             Left, Top, paddingRight, paddingBottom, dataJson,
                             JsonConvert.ToString(StartTimeOfChartTime, "'"c, StringEscapeHandling.EscapeHtml),
                             JsonConvert.ToString(EndTimeOfChartTime, "'"c, StringEscapeHandling.EscapeHtml), showLabel)
    End Function

End Class
