' Produces the CreateJS script that draws one text element and picks one of two templates
' depending on whether a move animation is set. The static template adds the text to an existing
' stage at the element's position. The animated one builds its own absolutely placed canvas and
' stage at the element's position and size, so the text sits near its origin. GetCreateJS works
' out position, font and colour from the bound data and fills the %NAME% placeholders by string
' replacement; any placeholder a template lacks is left untouched.
Imports System.Text
Imports Newtonsoft.Json

Public Class TextAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    ''' <summary>
    ''' JsonConvert.ToString with a single-quote delimiter gives an escaped string with HTML
    ''' characters escaped. Dropping the first and last characters removes the quotes, since the
    ''' templates supply their own, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function ToJSStringContent(value As String) As String
        Dim quoted = JsonConvert.ToString(If(value, String.Empty), "'"c, StringEscapeHandling.EscapeHtml)
        Return quoted.Substring(1, quoted.Length - 2)
    End Function

    ''' <summary>
    ''' Draws into a stage variable that must exist where the script runs; only this template sets
    ''' alpha and line width.
    ''' </summary>
    Private Function GetJSTemplate() As String
        Dim sb = New StringBuilder()

        sb.Append("(function() {" & vbLf)
        sb.Append("    var text = new createjs.Text('%TEXT%', '%FONT_STYLE% %FONT_WEIGHT% %FONT_SIZE%px ""%FONT_FAMILY%""', '%FONT_COLOR%');" & vbLf)
        sb.Append("    text.alpha = %ALPHA%;" & vbLf)
        sb.Append("    text.x = %POSITION_X%;" & vbLf)
        sb.Append("    text.y = %POSITION_Y%;" & vbLf)
        sb.Append("    text.textAlign = '%TEXT_ALIGN%';" & vbLf)
        sb.Append("    text.lineWidth = %LINE_WIDTH%;" & vbLf)
        sb.Append("    stage.addChild(text);" & vbLf)
        sb.Append("    CreateJSHelper.setWrapText(text);" & vbLf)
        sb.Append("    %ANIMATION%" & vbLf)
        sb.Append("})(stage);")

        Return sb.ToString()
    End Function

    Private Function GetJSTemplateWithAnimation() As String
        Dim sb = New StringBuilder()

        sb.Append("(function() {" & vbLf)
        sb.Append("    var canvas = document.createElement('canvas');" & vbLf)
        ' The random base-36 suffix gives each animated text its own canvas id, which its new
        ' stage is bound to.
        sb.Append("    var id = 'childCanvas-' + Math.random().toString(36).slice(-8);" & vbLf)
        sb.Append("    canvas.id = id;" & vbLf)
        sb.Append("    canvas.style.position = 'absolute';" & vbLf)
        sb.Append("    canvas.style.top = '%TOP%px';" & vbLf)
        sb.Append("    canvas.style.left = '%LEFT%px';" & vbLf)
        sb.Append("    canvas.width = %WIDTH%;" & vbLf)
        sb.Append("    canvas.height = %HEIGHT%;" & vbLf)
        sb.Append("    canvas.dataset.top = %TOP%;" & vbLf)
        sb.Append("    canvas.dataset.left = %LEFT%;" & vbLf)
        sb.Append("    canvas.dataset.width = %WIDTH%;" & vbLf)
        sb.Append("    canvas.dataset.height = %HEIGHT%;" & vbLf)
        sb.Append("    canvas.style.backgroundColor = 'transparent';" & vbLf)
        sb.Append("    canvas.style.zIndex = 105;" & vbLf)
        sb.Append("    document.getElementById('childCanvasDiv').appendChild(canvas);" & vbLf)
        sb.Append("    var new_stage = new createjs.Stage(id);" & vbLf)
        sb.Append("    var text = new createjs.Text('%TEXT%', '%FONT_STYLE% %FONT_WEIGHT% %FONT_SIZE%px ""%FONT_FAMILY%""', '%FONT_COLOR%');" & vbLf)
        sb.Append("    text.x = %POSITION_X%;" & vbLf)
        sb.Append("    text.y = %POSITION_Y%;" & vbLf)
        sb.Append("    text.textAlign = '%TEXT_ALIGN%';" & vbLf)
        sb.Append("    new_stage.addChild(text);" & vbLf)
        ' The inserted animation script decides whether the ticker runs by setting isAnimation;
        ' otherwise the stage draws once through update.
        sb.Append("    var isAnimation = false;" & vbLf)
        sb.Append("    %ANIMATION%" & vbLf)
        sb.Append("    if (isAnimation) {" & vbLf)
        sb.Append("        createjs.Ticker.setFPS(60);" & vbLf)
        sb.Append("        createjs.Ticker.addEventListener('tick', new_stage);" & vbLf)
        sb.Append("    }" & vbLf)
        sb.Append("    new_stage.update();" & vbLf)
        sb.Append("})(createjs);" & vbLf)

        Return sb.ToString()
    End Function

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        ' Any move animation other than None selects the animated template. The text then starts
        ' at 0,0, because the canvas itself is placed at Left and Top.
        Dim isAnimated = ViewContents.GetMoveAnimation(BindData) <> Models.Contents.MoveAnimationTypes.None
        Dim positionX = If(isAnimated, 0, Left)
        Dim positionY = If(isAnimated, 0, Top)

        Dim textAlign = ViewContents.TextAlignmentBindSetting.GetMatchData(Of String)(BindData).ToLower()
        ' CreateJS aligns text around its x, so center and right move the anchor inside the box;
        ' for example, Left 50, Width 200 and center give x 150, or 100 when animated.
        Select Case textAlign
            Case "center"
                positionX += Width / 2
            Case "right"
                positionX += Width
        End Select

        Dim verticalAlign = ViewContents.VerticalAlignmentBindSetting.GetMatchData(Of String)(BindData).ToLower()
        ' y is the top of the text, so centring subtracts half the font height as drawn (scaled by
        ' the larger ratio). For example, Height 100, font 20, ratio 1 and center add 40.
        Select Case verticalAlign
            Case "center"
                positionY += Height / 2 - ViewContents.GetFontSize(BindData) * Math.Max(XRatio, YRatio) / 2
            ' bottom subtracts the whole drawn font height, so Height 100, font 20 and ratio 1
            ' give 80.
            Case "bottom"
                positionY += Height - ViewContents.GetFontSize(BindData) * Math.Max(XRatio, YRatio)
        End Select

        Dim fontWeightCssStyle = ViewContents.FontWeightBindSetting.GetMatchData(Of String)(BindData)
        ' Without a weight setting the weight is Normal. Otherwise a name such as Bold is parsed
        ' by the WPF FontWeightConverter into its OpenType number, 700 for Bold.
        Dim fontWeightValue = System.Windows.FontWeights.Normal.ToOpenTypeWeight
        If Not String.IsNullOrEmpty(fontWeightCssStyle) Then
            Dim fontWeightConverter = New System.Windows.FontWeightConverter()
            fontWeightValue = CType(fontWeightConverter.ConvertFromString(fontWeightCssStyle), System.Windows.FontWeight).ToOpenTypeWeight()
        End If

        ' The font size uses the larger of the two ratios, matching the height used for vertical
        ' alignment above. The text wraps at Width only when wrapping is on; otherwise lineWidth
        ' is null, and CreateJS then does not wrap.
        Return (If(isAnimated, GetJSTemplateWithAnimation(), GetJSTemplate())) _
            .Replace("%TOP%", Top) _
            .Replace("%LEFT%", Left) _
            .Replace("%HEIGHT%", Height) _
            .Replace("%WIDTH%", Width) _
            .Replace("%TEXT%", ToJSStringContent(Models.DisplayFormatter.Format(ViewContents.TextBindSetting.GetMatchData(Of String)(BindData), ViewContents.GetDisplayFormat(BindData)))) _
            .Replace("%FONT_FAMILY%", ToJSStringContent(ViewContents.FontFamilyBindSetting.GetMatchData(Of String)(BindData))) _
            .Replace("%FONT_STYLE%", ToJSStringContent(ViewContents.FontStyleBindSetting.GetMatchData(Of String)(BindData))) _
            .Replace("%FONT_WEIGHT%", fontWeightValue) _
            .Replace("%FONT_SIZE%", ViewContents.FontSizeBindSetting.GetMatchData(Of Double)(BindData) * Math.Max(XRatio, YRatio)) _
            .Replace("%FONT_COLOR%", ViewContents.ForegroundBindSetting.GetMatchData(Of System.Windows.Media.Color)(BindData).GetJSRGBA()) _
            .Replace("%ALPHA%", ViewContents.ForegroundBindSetting.GetMatchData(Of System.Windows.Media.Color)(BindData).GetOpacity()) _
            .Replace("%LINE_WIDTH%", If(ViewContents.IsTextWrap(BindData), Width.ToString(), "null")) _
            .Replace("%TEXT_ALIGN%", ToJSStringContent(textAlign)) _
            .Replace("%POSITION_X%", positionX) _
            .Replace("%POSITION_Y%", positionY) _
            .Replace("%ANIMATION%", GetAnimationJs("text"))
    End Function

End Class
