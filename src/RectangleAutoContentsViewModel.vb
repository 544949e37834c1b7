''' <summary>
''' Draws a rounded rectangle with the bound fill colour, stroke colour, stroke thickness and corner
''' radius, then appends the animation script.
''' </summary>
Public Class RectangleAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    Private ReadOnly JsTemplate As String = "var g = new createjs.Graphics();" &
                                  "g.beginFill(""{0}"");" &
                                  "g.setStrokeStyle({1});" &
                                  "g.beginStroke(""{2}"");" &
                                  "g.drawRoundRect({3},{4},{5},{6},{7});" &
                                  "var rect = new createjs.Shape(g);" &
                                  " stage.addChild(rect);"

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim strokeThickness = ViewContents.StrokeThicknessBindSetting.GetMatchData(Of Double)(BindData)
        ' A negative thickness is taken as its magnitude, so -2 draws the same as 2.
        If strokeThickness < 0 Then strokeThickness *= -1

        Dim l As Double = Left, t As Double = Top, w As Double = Width, h As Double = Height

        ' A stroke whose colour has zero opacity is dropped, and the box shrinks by half the
        ' thickness on each side instead: Left 10, Width 100 and thickness 4 give l 12 and w 96.
        If strokeThickness > 0 AndAlso Double.Parse(GetOpacity(ViewContents.StrokeBindSetting.GetMatchData(Of Windows.Media.Color)(BindData))) = 0 Then
            l += strokeThickness / 2
            t += strokeThickness / 2
            w -= strokeThickness
            h -= strokeThickness
            strokeThickness = 0
        End If
        ' When no stroke width is left, the stroke colour is set to the fill colour so the edge
        ' matches the fill.
        Return String.Format(JsTemplate, GetJSRGBA(ViewContents.FillBindSetting.GetMatchData(Of Windows.Media.Color)(BindData)),
                             strokeThickness.ToString,
                             If(strokeThickness = 0, GetJSRGBA(ViewContents.FillBindSetting.GetMatchData(Of Windows.Media.Color)(BindData)), GetJSRGBA(ViewContents.StrokeBindSetting.GetMatchData(Of Windows.Media.Color)(BindData))),
                             l.ToString, t.ToString, w.ToString, h.ToString, ViewContents.RadiusBindSetting.GetMatchData(Of Double)(BindData).ToString) & GetAnimationJs("rect")
    End Function

End Class
