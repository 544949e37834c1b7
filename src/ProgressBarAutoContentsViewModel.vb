''' <summary>
''' Draws a progress bar as a single shape. A grey track fills the whole box, and on top of it, from
''' the same corner, a bar in the bound foreground colour is as wide as the value's share of the
''' min-to-max range. The shape gets the bound opacity, and the animation script is appended after
''' it.
''' </summary>
Public Class ProgressBarAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    Private ReadOnly JsTemplate As String = "var g = new createjs.Graphics();" &
                                  "g.beginFill(""#DCDCDC"");" &
                                  "g.drawRect({0},{1},{2},{3});" &
                                  "g.beginFill(""{4}"");" &
                                  "g.drawRect({5},{6},{7},{8});" &
                                  "var pBar = new createjs.Shape(g);" &
                                  "pBar.alpha={9};" &
                                  "stage.addChild(pBar);"

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim minValue = ViewContents.MinimumBindSetting.GetMatchData(Of Double)(BindData)
        Dim maxValue = ViewContents.MaximumBindSetting.GetMatchData(Of Double)(BindData)
        ' Example: min 0, max 200, value 50 and Width 300 give (50/200)*300 = 75 pixels.
        Dim valueWidth As Double = ((ViewContents.ValueBindSetting.GetMatchData(Of Double)(BindData) - minValue) / (maxValue - minValue)) * Width
        ' When value, min and max are equal, 0/0 gives NaN and an empty bar. Negative infinity is
        ' also caught here, while positive infinity or a value past max gives a full bar.
        If valueWidth < 0 OrElse Double.IsNaN(valueWidth) Then valueWidth = 0
        If Double.IsInfinity(valueWidth) OrElse valueWidth > Width Then valueWidth = Width
        ' Both rectangles share Left, Top and Height; only their widths differ.
        Return String.Format(JsTemplate, Left.ToString, Top.ToString, Width.ToString, Height.ToString, GetJSCode(ViewContents.ForegroundBindSetting.GetMatchData(Of Windows.Media.Color)(BindData)), Left.ToString, Top.ToString, valueWidth.ToString, Height.ToString, ViewContents.OpacityBindSetting.GetMatchData(Of Double)(BindData).ToString) & GetAnimationJs("pBar")
    End Function

End Class
