' Builds CreateJS script that draws a filled, optionally outlined ellipse over the part's
' rectangle and adds it to the stage, then appends the base class's animation script for that
' shape.
Imports Newtonsoft.Json.Linq
Imports System.Windows.Media
Imports Models

Public Class CircleAutoContentsViewModel
    Inherits AutoContentsViewModelBase
    Private ReadOnly JsTemplate As String

    ''' <summary>
    ''' Placeholders: {0} fill colour, {1} stroke width, {2} stroke colour, {3}-{6} x, y, width and
    ''' height. The script declares g and cir and needs a stage variable in scope.
    ''' </summary>
    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
        Me.JsTemplate = "var g = new createjs.Graphics();" +
                        "g.beginFill(""{0}"");" +
                        "g.setStrokeStyle({1});" +
                        "g.beginStroke(""{2}"");" +
                        "g.drawEllipse({3},{4},{5},{6});" +
                        "var cir = new createjs.Shape(g);" +
                        "stage.addChild(cir);"
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim StrokeThickness As Double = ViewContents.StrokeThicknessBindSetting.GetMatchData(Of Double)(BindData)

        ' A negative thickness is used as its absolute value.
        If (StrokeThickness < 0.0) Then
            StrokeThickness = StrokeThickness * (-1.0)
        End If

        Dim x As Double = Me.Left
        Dim y As Double = Me.Top
        Dim w As Double = Me.Width
        Dim h As Double = Me.Height

        ' A stroke with width but full transparency is dropped, and the ellipse shrinks by half
        ' the thickness on each side so the fill covers only the area inside that stroke. Left 10,
        ' Width 100 and thickness 4 give x 12 and w 96.
        If (StrokeThickness > 0.0 AndAlso Double.Parse(ViewContents.StrokeBindSetting.GetMatchData(Of Color)(BindData).GetOpacity()) = 0.0) Then
            x += StrokeThickness / 2.0
            y += StrokeThickness / 2.0
            w -= StrokeThickness
            h -= StrokeThickness
            StrokeThickness = 0.0
        End If

        ' At thickness 0 the stroke colour is set to the fill colour, so no contrasting outline
        ' shows. "cir" names the shape for the animation script.
        Return String.Format(Me.JsTemplate,
                         ViewContents.FillBindSetting.GetMatchData(Of Color)(BindData).GetJSCode(),
                         StrokeThickness.ToString(),
                         If(StrokeThickness = 0, ViewContents.FillBindSetting.GetMatchData(Of Color)(BindData).GetJSCode(), ViewContents.StrokeBindSetting.GetMatchData(Of Color)(BindData).GetJSCode()),
                         x, y, w, h) + Me.GetAnimationJs("cir")
    End Function

End Class
