''' <summary>
''' Emits a script that lays a clickable div over a part's box and, on click, navigates to a URL or
''' to another view of the same page, with the bound parameters appended. GetCreateJS chooses
''' between the URL and the view id, encodes everything that goes into the quoted template slots,
''' and fills JsTemplate.
''' </summary>
Public Class LinkButtonAutoContentsViewModel
    Inherits AutoContentsViewModelBase

    ''' <summary>
    ''' An absolutely placed div with a high z-index lies over the drawing to catch clicks. A
    ''' non-empty viewId swaps the URL for the current page with a viewId parameter, and the
    ''' parameters follow after '?', or after '&amp;' when the URL already has a query.
    ''' </summary>
    Private ReadOnly JsTemplate As String = "(function() {{
    var elem = document.createElement('div');
    elem.className = 'linkButton';
    elem.style.position = 'absolute';
    elem.style.left = '{0}px';
    elem.style.top = '{1}px';
    elem.style.width = '{2}px';
    elem.style.height = '{3}px';
    elem.style.cursor = 'pointer';
    elem.style.zIndex = 99999;
    elem.dataset.left = {0};
    elem.dataset.top = {1};
    elem.dataset.width = {2};
    elem.dataset.height = {3};
    document.getElementById('linkDiv').appendChild(elem);
    elem.addEventListener('click', function() {{
        var url = '{5}';
        var viewId = '{4}';
        if (viewId) {{
            url = IB_SKIN.updateQueryStringParameter(location.href.split('?')[0], 'viewId', viewId);
        }}
        var parameterString = '{6}';
        var shouldOpenNewWindow = {7};
        if (shouldOpenNewWindow) {{
            window.open(url + (parameterString ? (url.indexOf('?') < 0 ? '?' : '&') + parameterString : ''));
        }} else {{
             location.href = url + (parameterString ? (url.indexOf('?') < 0 ? '?' : '&') + parameterString : '');
        }}
    }});
}})();"

    Public Sub New(viewContents As Models.ViewContents, viewParts As Models.ViewParts)
        MyBase.New(viewContents, viewParts)
    End Sub

    ''' <summary>
    ''' Written into the template as lowercase true or false, and picks window.open over setting
    ''' location.href.
    ''' </summary>
    Public ReadOnly Property ShouldOpenNewWindow As Boolean
        Get
            Return ViewContents.GetLinkOpenBehavior(Me.BindData) = Models.LinkOpenBehavior.NewWindow
        End Get
    End Property

    Public Overrides Function GetCreateJS(viewWidth As Integer, viewHeight As Integer) As String
        Dim url As System.Uri = Nothing
        Dim viewId As Integer? = Nothing
        ' Only an absolute http or https URL leaves viewId as Nothing, which String.Format writes
        ' as an empty string, so the click script keeps the URL; any other value fills in the view
        ' id.
        If Not System.Uri.TryCreate(ViewContents.GetUrl(Me.BindData), UriKind.RelativeOrAbsolute, url) OrElse
            Not url.IsAbsoluteUri OrElse
            (url.Scheme <> Uri.UriSchemeHttp AndAlso url.Scheme <> Uri.UriSchemeHttps) Then
            viewId = If(ViewContents.GetViewId(BindData) > 0, ViewContents.GetViewId(BindData), 0)
        End If

        ' Each parameter name and value is URL-encoded before joining, so Name "q" with Value "a
        ' b" gives q=a+b. The joined list and the URL are then escaped to sit inside single
        ' quotes.
        Return String.Format(JsTemplate, Left, Top, Width, Height, viewId, EncodeJsString(url?.ToString), EncodeJsString(String.Join("&", ViewContents.GetParameters.Select(Function(p) $"{Net.WebUtility.UrlEncode(p.Name)}={Net.WebUtility.UrlEncode(p.Value)}"))), ShouldOpenNewWindow.ToString.ToLower)
    End Function

    Private Shared Function EncodeJsString(value As String) As String
        If String.IsNullOrEmpty(value) Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(value.Length)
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

End Class
