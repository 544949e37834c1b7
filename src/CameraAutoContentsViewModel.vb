' Produces the browser script that shows a network camera in the page, or an empty string when the
' bound data marks the camera as not networked. GetCreateJS picks one of two templates by the
' control panel setting and fills the %LEFT%, %TOP%, %WIDTH%, %HEIGHT% and %URL% placeholders. The
' URL comes from BuildURL, which keeps only the scheme, host and port of the configured URL. With
' the control panel the camera's own page sits in an iframe; without it, single frames are fetched
' and drawn on the canvas.
Imports Models

Public Class CameraAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    Private Shared ReadOnly DefaultResolution As String = "960x540"
    ''' <summary>
    ''' In both templates {0} is the scheme and {1} is host:port.
    ''' </summary>
    Private Shared ReadOnly TemplateURLWithControlPanel As String = "{0}://{1}"
    Private Shared ReadOnly TemplateURLWithoutControlPanel As String = "{0}://{1}/Streaming/Channels/1/picture"

    Public ReadOnly Property IsNetworkCamera As Boolean
        Get
            Return ViewContents.GetIsNetwork(BindData)
        End Get
    End Property

    ''' <summary>
    ''' The configured URL taken from the binding's default value, not from the bound data.
    ''' </summary>
    Public ReadOnly Property URL As String
        Get
            Return Me.ViewContents.UrlBindSetting.DefaultValue
        End Get
    End Property

    Public ReadOnly Property IsDisplayControlPanel As Boolean
        Get
            Return Me.ViewContents.IsDisplayControlPanel(Me.BindData)
        End Get
    End Property

    Public Sub New(viewContents As ViewContents, viewParts As ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim js As String

        If Not Me.IsNetworkCamera Then
            js = String.Empty
        Else
            js = Me.GetTemplateJS()
            ' Every occurrence of each placeholder is replaced with the part's geometry or the
            ' rebuilt URL.
            js = js.Replace("%LEFT%", Me.Left).
                     Replace("%TOP%", Me.Top).
                     Replace("%WIDTH%", Me.Width).
                     Replace("%HEIGHT%", Me.Height).
                     Replace("%URL%", Me.BuildURL(URL))
        End If

        Return js
    End Function


    Private Function GetTemplateJS() As String
        If Me.IsDisplayControlPanel Then
            Return Me.GetViewerTemplateJSWithControlPanel()
        Else
            Return Me.GetViewerTemplateJSWithoutControlPanel()
        End If
    End Function

    ''' <summary>
    ''' Adds an absolutely positioned div to the page's cameraDiv, holding an iframe of the camera
    ''' page sized to the part. The dataset entries keep the geometry as plain numbers.
    ''' </summary>
    Private Function GetViewerTemplateJSWithControlPanel() As String
        Return <![CDATA[
        (function() {
            var container            = document.createElement('div');
            container.className      = 'cameraPart';
            container.style.position = 'absolute';
            container.style.left     = '%LEFT%px';
            container.style.top      = '%TOP%px';
            container.style.width    = '%WIDTH%px';
            container.style.height   = '%HEIGHT%px';
            container.dataset.left   = %LEFT%;
            container.dataset.top    = %TOP%;
            container.dataset.width  = %WIDTH%;
            container.dataset.height = %HEIGHT%;
            var iframe = document.createElement('iframe');
            iframe.setAttribute('src', '%URL%');
            iframe.setAttribute('scrolling', 'no');
            iframe.style.width = '%WIDTH%px';
            iframe.style.height = '%HEIGHT%px';
            container.appendChild(iframe);
            document.getElementById('cameraDiv').appendChild(container);
        })();]]>.Value()
    End Function

    ''' <summary>
    ''' The loader runs once at once and then on every CreateJS Ticker tick. It draws on a canvas
    ''' variable that must already exist in the page's script scope.
    ''' </summary>
    Private Function GetViewerTemplateJSWithoutControlPanel() As String
        ' isLoading allows only one request in flight at a time; a failed request ends it too, so
        ' the next tick tries again. The timestamp query makes each
        ' request distinct, so the browser fetches a fresh frame, which is drawn on the page
        ' canvas at the part rectangle.
        Return <![CDATA[
        (function () {
            var isLoading = false;
            var displayImageFunc = function(stage) {
                if (isLoading) {
                    return;
                }
                var img = new Image();
                img.src = '%URL%' + '?t=' + new Date().getTime();
                isLoading = true;
                img.onload = function () {
                    canvas.getContext('2d').drawImage(img, %LEFT%, %TOP%, %WIDTH%, %HEIGHT%);
                    isLoading = false;
                }
                img.onerror = function () {
                    isLoading = false;
                }
            };
            displayImageFunc();
            createjs.Ticker.addEventListener('tick', displayImageFunc);
        })(canvas);
        ]]>.Value()

    End Function


    Private Function BuildURL(url As String) As String
        Dim uri = New Uri(url)
        Dim scheme = uri.Scheme
        Dim domain = String.Format("{0}:{1}", uri.Host, uri.Port)
        If Me.IsDisplayControlPanel Then
            Return String.Format(TemplateURLWithControlPanel, scheme, domain)
        Else
            Return String.Format(TemplateURLWithoutControlPanel, scheme, domain, DefaultResolution)
        End If
    End Function
End Class
