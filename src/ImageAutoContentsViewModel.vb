''' <summary>
''' Builds the canvas script that loads one image and places it in the part's box, with the fit
''' chosen by the bound stretch mode. GetCreateJS first builds a stretch snippet and then puts it
''' into JsTemplate's load callback. That callback scales and positions the bitmap, crops it to the
''' box with sourceRect, and sets alpha and visibility. While the bitmap has no bounds yet, the
''' snippet calls the named loader again after 500 ms, so it retries until the image has a size.
''' </summary>
Public Class ImageAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    ''' <summary>
    ''' Placeholders: {0} is a per-call id, {1} is the contents ID used as the image key and file
    ''' name, {4} is the stretch snippet, {5} and {6} are the box size, {7} is opacity and {8} is
    ''' visibility. sourceRect is in the bitmap's own pixels, so the box size is divided by the
    ''' scale: a 200-pixel box at scaleX 0.5 keeps 400 source pixels.
    ''' </summary>
    Private ReadOnly JsTemplate As String = "
        function load_image_{0}() {{ 
            function complete_{0}(image) {{
                {4}
                image.sourceRect = {{
                    x: 0,
                    y: 0,
                    width: {5} / image.scaleX,
                    height: {6} / image.scaleY
                }};
                image.alpha = {7};
                image.visible = {8};
            }}

            var image = IB_SKIN.ImageContainer.getBitmap(""{1}"", ""views/images/{1}.png"", complete_{0})
            stage.addChild(image);
        }}
        load_image_{0}();"

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim stretchCreateJs As String = String.Empty
        ' Dashes are stripped so the id can end the names load_image_ and complete_ as a JS
        ' identifier, and a fresh id per call keeps the functions of two images apart.
        Dim imageGuid As String = Guid.NewGuid.ToString.Replace("-", "")
        Select Case ViewContents.GetImageStretch(BindData)
            Case Windows.Media.Stretch.None
                ' None keeps the natural size and centres the image. The offset is clamped at 0,
                ' so a larger image starts at the box corner and sourceRect cuts off the rest: a
                ' box 200 wide with an image 120 wide gives x = Left + 40.
                stretchCreateJs = String.Format("var bound = image.getBounds(); if (bound == null) {{ setTimeout(load_image_{0}, 500); return; }}" &
                                                "image.x = {4} + Math.max(0,(({2} - bound.width)/2));" &
                                                "image.y = {5} + Math.max(0,(({3} - bound.height)/2));" &
                                                "image.scaleX = 1;" &
                                                "image.scaleY = 1;", imageGuid, ViewContents.ID, Width, Height, Left, Top)
            Case Windows.Media.Stretch.Fill
                stretchCreateJs = String.Format("var bound = image.getBounds(); if (bound == null) {{ setTimeout(load_image_{0}, 500); return; }}" &
                                                "image.x = {4};" &
                                                "image.y = {5};" &
                                                "image.scaleX = {2} / bound.width;" &
                                                "image.scaleY = {3} / bound.height;", imageGuid, ViewContents.ID, Width, Height, Left, Top)
            Case Windows.Media.Stretch.Uniform
                ' Uniform uses the smaller ratio so the whole image fits, then centres what is
                ' left over: a 200x100 box with a 400x400 image gives scale 0.25, drawn at
                ' 100x100, with x = Left + 50 and y = Top.
                stretchCreateJs = String.Format("var bound = image.getBounds(); if (bound == null) {{ setTimeout(load_image_{0}, 500); return; }}" &
                                                "image.scaleX = Math.min({2} / bound.width,{3} / bound.height);" &
                                                "image.scaleY = Math.min({2} / bound.width,{3} / bound.height);" &
                                                "image.x = {4} + Math.max(0,(({2} - bound.width * image.scaleX)/2));" &
                                                "image.y = {5} + Math.max(0,(({3} - bound.height * image.scaleY)/2));", imageGuid, ViewContents.ID, Width, Height, Left, Top)
            ' UniformToFill uses the larger ratio so the box is covered, keeps the image's corner
            ' at the box's corner and lets sourceRect crop the overflow.
            Case Windows.Media.Stretch.UniformToFill
                stretchCreateJs = String.Format("var bound = image.getBounds(); if (bound == null) {{ setTimeout(load_image_{0}, 500); return; }}" &
                                                "image.x = {4};" &
                                                "image.y = {5};" &
                                                "image.scaleX = Math.max({2} / bound.width,{3} / bound.height);" &
                                                "image.scaleY = Math.max({2} / bound.width,{3} / bound.height);", imageGuid, ViewContents.ID, Width, Height, Left, Top)
        End Select
        ' Visibility is lowercased so it lands as the JS literal true or false, and a stretch
        ' value with no case above leaves {4} empty.
        Return String.Format(JsTemplate, imageGuid, ViewContents.ID.ToString, Left.ToString, Top.ToString, stretchCreateJs,
                             Width, Height, ViewContents.GetOpacity(BindData), ViewContents.GetVisibility(BindData).ToString.ToLower) & GetAnimationJs($"image{ViewContents.ID}")
    End Function

End Class
