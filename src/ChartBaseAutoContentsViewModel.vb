' Shared base for chart contents: each display setting (font size and colour, axis maximum and
' minimum, tick label auto-skip, value labels, grid line colour) is read from ViewContents using
' the current BindData. Each setting therefore reflects the row bound by the last refresh.
' GetChartItem converts a name and a text value into a ChartItem whose value stays empty when the
' text is not a number. RowItem pairs a name with a single integer.
Imports System.Windows.Media
Imports Models

Public MustInherit Class ChartBaseAutoContentsViewModel
    Inherits AutoContentsViewModelBase
    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub


    ''' <summary>
    ''' フォントサイズを取得します。
    ''' </summary>
    ''' <returns>フォントサイズ</returns>
    Public ReadOnly Property FontSizeValue() As Double
        Get
            Return ViewContents.GetFontSize(BindData)
        End Get
    End Property

    ''' <summary>
    ''' フォント色を取得します。
    ''' </summary>
    ''' <returns>フォント色</returns>
    Public ReadOnly Property ForegroundValue() As Color
        Get
            Return ViewContents.GetForeground(BindData)
        End Get
    End Property


    ''' <summary>
    ''' 最大値を取得します。
    ''' </summary>
    ''' <returns>グラフの最大値</returns>
    Public ReadOnly Property MaximumValue() As Double?
        Get
            Return ViewContents.GetMaximum(Of Double?)(BindData)
        End Get
    End Property

    ''' <summary>
    ''' 最小値を取得します。
    ''' </summary>
    ''' <returns>グラフの最小値</returns>
    Public ReadOnly Property MinimumValue() As Double?
        Get
            Return ViewContents.GetMinimum(Of Double?)(BindData)
        End Get
    End Property

    ''' <summary>
    ''' 目盛り区分の自動回避をするかを取得します。
    ''' </summary>
    ''' <returns>目盛り区分の自動回避をするか</returns>
    Public ReadOnly Property IsTickLabelAutoSkip() As String
        Get
            ' Boolean.ToString yields True or False; lowering it gives the JavaScript literals
            ' true and false.
            Return ViewContents.IsTickLabelAutoSkip(BindData).ToString().ToLower()
        End Get
    End Property

    ''' <summary>
    ''' 棒以上にラベルの内容を表示するかを取得します。
    ''' </summary>
    ''' <returns>棒以上にラベルの内容を表示するか</returns>
    Public ReadOnly Property ShowValueLabel() As Boolean
        Get
            Return ViewContents.IsVisibleValueLabel(BindData)
        End Get
    End Property

    ''' <summary>
    ''' グリッド線の色を取得します。
    ''' </summary>
    ''' <returns>グリッド線の色</returns>
    Public ReadOnly Property GridLineColor() As Color
        Get
            Return ViewContents.GetGridLineColor(BindData)
        End Get
    End Property

    Protected Function GetChartItem(name As String, value As String) As ChartItem
        Dim v As Double = 0R
        ' Text that does not parse, including an empty string or Nothing, gives Value1 = Nothing
        ' rather than 0, so a missing value stays distinct from zero: "12" gives 12, and "n/a"
        ' gives Nothing. Parsing follows the current culture.
        If Not Double.TryParse(value, v) Then
            Return New ChartItem With {
                .Name = name,
                .Value1 = Nothing
            }
        End If


        Return New ChartItem With {
            .Name = name,
            .Value1 = v
        }
    End Function

End Class

Public Class RowItem
    Public Property Name() As String

    Public Property Values() As Integer

End Class
