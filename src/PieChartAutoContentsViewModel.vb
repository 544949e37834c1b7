' Turns bound rows into a Chart.js pie. SetBindDatas can sort the rows, hands them to the base
' class, and collects one ChartItem for each row that has both the name column and the value
' column. GetCreateJS then writes the data, colour and options script from those items. The two
' must run in that order, because GetCreateJS reads only ChartItems and returns an empty string
' while the list is empty. Slice colours come from each row's fill, and a named palette supplies
' colours for transparent fills.
Imports System.Text

Public Class PieChartAutoContentsViewModel
    Inherits ChartBaseAutoContentsViewModel

    ''' <summary>
    ''' Filled only by SetBindDatas, it holds each slice's label, number and source row in chart
    ''' order.
    ''' </summary>
    Private ChartItems As New List(Of ChartItem)
    Private OrderedData As IEnumerable(Of Dictionary(Of String, String))

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Sub SetBindDatas(datas As IEnumerable(Of Dictionary(Of String, String)))
        OrderedData = datas

        ' Sorting needs a bound sort column, at least one row, and that column present in the
        ' first row; the other rows are not checked.
        If Not IsNothing(ViewContents.SortBindSetting.BindColmun) AndAlso datas.Any Then
            Dim sortColumnName = ViewContents.SortBindSetting.BindColmun.ColumnName
            If datas.First.TryGetValue(sortColumnName, Nothing) Then
                ' A true DefaultValue sorts ascending and anything else sorts descending. Keys are
                ' compared as strings, so "10" comes before "9", and a row without the column gets
                ' a Nothing key, which sorts first when ascending.
                Select Case If(ViewContents.OrderBindSetting.DefaultValue, "ASC", "DESC")
                    Case "ASC"
                        OrderedData = datas.OrderBy(Function(d) d.FirstOrDefault(Function(c) c.Key = sortColumnName).Value)
                    Case "DESC"
                        OrderedData = datas.OrderByDescending(Function(d) d.FirstOrDefault(Function(c) c.Key = sortColumnName).Value)
                End Select
            End If
        End If
        ' The base class receives the same row order that the slices use.
        MyBase.SetBindDatas(OrderedData)

        Dim nameBinding As String = String.Empty
        Dim valueBinding As String = String.Empty
        If Not IsNothing(ViewContents.IndependentValuePathBindSetting.BindColmun) Then nameBinding = ViewContents.IndependentValuePathBindSetting.BindColmun.ColumnName
        If Not IsNothing(ViewContents.DependentValuePathBindSetting.BindColmun) Then valueBinding = ViewContents.DependentValuePathBindSetting.BindColmun.ColumnName
        ' Cleared so that a second call replaces the slices rather than adding to them.
        ChartItems.Clear()
        For Each row In OrderedData
            Dim nameValue As String = String.Empty
            Dim valueText As String = String.Empty
            ' Rows lacking either bound column are left out. A value that is not a number becomes
            ' 0, while "12.5" stays 12.5.
            If row.TryGetValue(nameBinding, nameValue) AndAlso row.TryGetValue(valueBinding, valueText) Then
                Dim value As Double = 0
                Double.TryParse(valueText, value)
                ChartItems.Add(New ChartItem With {.Name = nameValue, .Value1 = value, .Row = row})
            End If
        Next
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        If Not ChartItems.Any Then Return String.Empty
        ' Labels are escaped and double-quoted to form a JS array of strings.
        Dim labels As String = String.Join(",", ChartItems.Select(Function(x) """" & EncodeJsString(x.Name) & """"))
        Dim values As String = String.Join(",", ChartItems.Select(Function(x) x.Value1))
        Dim minValue As Integer? = If(MinimumValue.HasValue, CInt(MinimumValue.Value), ChartItems.Where(Function(x) x.Value1.HasValue).Min(Function(x) CInt(Math.Floor(x.Value1.Value))))
        Dim maxValue As Integer? = If(MaximumValue.HasValue, CInt(MaximumValue.Value), ChartItems.Where(Function(x) x.Value1.HasValue).Max(Function(x) CInt(Math.Ceiling(x.Value1.Value))))
        ' The padding pushes the pie into its box: with viewWidth 800, Left 100 and Width 300, the
        ' right padding is 400.
        Dim rightPadding As Double = viewWidth - (Left + Width)
        Dim bottomPadding As Double = viewHeight - (Top + Height)
        Dim legendFontSize As Double = ViewContents.GetLegendFontSize
        Dim tooltipFontSize As Double = ViewContents.GetTooltipFontSize
        Dim sb As New StringBuilder
        sb.AppendLine("var data = {")
        sb.AppendLine("    labels : [{0}],", labels)
        sb.AppendLine("    datasets : [{")
        sb.AppendLine("        data: [{0}],", values)
        ' Colours come from the rows that gave the slices, so they line up with them.
        sb.AppendLine("        backgroundColor: [{0}]", String.Join(",", CreateColorPalettes(ChartItems.Select(Function(x) x.Row)).Select(Function(c) $"'{GetJSRGBA(c)}'")))
        sb.AppendLine("    }]")
        sb.AppendLine("};")
        sb.AppendLine("var chartData = {")
        sb.AppendLine("    type : 'pie',")
        sb.AppendLine("    data : data,")
        sb.AppendLine("    options:  {")
        sb.AppendLine("        maintainAspectRatio: false,")
        sb.AppendLine("        responsive: false,")
        sb.AppendLine("        animation: false,")
        sb.AppendLine("        layout:{")
        sb.AppendLine("            padding : {")
        sb.AppendLine("                left: {0},", Left)
        sb.AppendLine("                top: {0},", Top)
        sb.AppendLine("                right: {0},", rightPadding)
        sb.AppendLine("                bottom: {0}", bottomPadding)
        sb.AppendLine("            }")
        sb.AppendLine("        },")
        sb.AppendLine("        legend: {")
        sb.AppendLine("            display: true,")
        sb.AppendLine("            labels: {")
        sb.AppendLine("                fontColor: '{0}',", GetJSRGBA(ForegroundValue))
        sb.AppendLine("                fontSize: {0} ", legendFontSize)
        sb.AppendLine("            }")
        sb.AppendLine("        },")
        sb.AppendLine("        tooltips: { ")
        sb.AppendLine("            titleFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("            bodyFontSize: {0}, ", tooltipFontSize)
        sb.AppendLine("        }, ")
        sb.AppendLine("        plugins: {")
        sb.AppendLine(AddChartJSPluginLabel)
        sb.AppendLine("        }")
        sb.AppendLine("    }")
        sb.AppendLine("};")
        ' A copy of the template canvas gets an ID that includes the contents ID, so several
        ' charts can share the page, and it is added to cDiv before the chart is drawn on it.
        sb.AppendLine("var cc = document.getElementById('chartCanvas').cloneNode(true);")
        sb.AppendLine("cc.id = 'chartCanvas{0}';", ViewContents.ID)
        sb.AppendLine("cDiv.appendChild(cc);")
        sb.AppendLine("var Char = new Chart(cc.getContext('2d'),chartData);")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Walks the rows in order and keeps each row's fill unless it is Transparent, in which case it
    ''' takes the next palette colour. The palette is asked for one colour per row, so the index
    ''' stays in range: fills of red, Transparent and Transparent give red, palette(0) and
    ''' palette(1).
    ''' </summary>
    Public Function CreateColorPalettes(datas As IEnumerable(Of Dictionary(Of String, String))) As IEnumerable(Of Windows.Media.Color)
        Dim colors As New List(Of Windows.Media.Color)
        Dim palette = Models.ColorPalettes.GetColors("mpn65", datas.Count)
        Dim index As Integer = 0
        For Each row In datas
            Dim c = ViewContents.GetFill(row)
            If c = Windows.Media.Colors.Transparent Then
                c = palette(index)
                index += 1
            End If
            colors.Add(c)
        Next
        Return colors
    End Function

    Private Shared Function EncodeJsString(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim sb As New StringBuilder(value.Length)
        For Each ch As Char In value
            Select Case ch
                Case "\"c, """"c, "'"c, "<"c, ">"c, "&"c, ChrW(&H2028), ChrW(&H2029)
                    sb.AppendFormat("\u{0:x4}", AscW(ch))
                Case Else
                    If AscW(ch) < &H20 Then
                        sb.AppendFormat("\u{0:x4}", AscW(ch))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns the body of the labels plugin entry: false hides the slice values, and otherwise the
    ''' values are drawn bold in the foreground colour. CInt rounds a half to the even number, so a
    ''' font size of 12.5 becomes 12.
    ''' </summary>
    Private Function AddChartJSPluginLabel() As String
        Dim sb As New StringBuilder
        If Not Me.ShowValueLabel Then
            sb.AppendLine("     labels: false")
        Else
            sb.AppendLine("     labels: {")
            sb.AppendLine("          render: 'value',")
            sb.AppendLine("          fontStyle: 'bold',")
            sb.AppendLine("          fontSize: {0},", CInt(Me.FontSizeValue))
            sb.AppendLine("          fontColor: '{0}',", GetJSRGBA(ForegroundValue))
            sb.AppendLine("     }")
        End If
        Return sb.ToString
    End Function

End Class
