// The page: shows the auto view of ?autoViewId= (else the first), loading each of its views in
// turn for its interval; ?viewId= shows that one view alone, reloading it each interval.
(function () {
    var autoViews = 'ReplaceViewSettings';
    var isDisplayMenu = 'IsDisplayMenu';

    function query(name) {
        var match = new RegExp('[?&]' + name + '=([^&#]*)').exec(location.search);
        return match ? decodeURIComponent(match[1]) : null;
    }

    function loadView(view) {
        var script = document.createElement('script');
        script.src = 'views/' + encodeURIComponent(view.name) + '.js?t=' + new Date().getTime();
        script.onload = script.onerror = function () { script.parentNode.removeChild(script); };
        document.body.appendChild(script);
    }

    function showMenu() {
        var html = '<ul>';
        autoViews.forEach(function (autoView) {
            html += '<li><a href="?autoViewId=' + autoView.id + '">' + $('<span>').text(autoView.name).html() + '</a><ul>';
            autoView.views.forEach(function (view) {
                html += '<li><a href="?viewId=' + view.viewId + '">' + $('<span>').text(view.name).html() + '</a></li>';
            });
            html += '</ul></li>';
        });
        var menu = document.getElementById('menu');
        menu.innerHTML = html + '</ul>';
        menu.style.display = 'block';
    }

    if (isDisplayMenu) showMenu();

    var viewId = query('viewId');
    if (viewId) {
        var all = [].concat.apply([], autoViews.map(function (a) { return a.views; }));
        var single = all.filter(function (v) { return String(v.viewId) === viewId; })[0];
        if (!single) return;
        (function reload() {
            loadView(single);
            setTimeout(reload, single.interval);
        })();
        return;
    }

    var autoViewId = query('autoViewId');
    var current = autoViews.filter(function (a) { return String(a.id) === autoViewId; })[0] || autoViews[0];
    if (!current || !current.views.length) return;
    var cycle = current.views.filter(function (v) { return v.isCycleDisplay; });
    if (!cycle.length) cycle = [current.views[0]];
    var index = 0;
    (function next() {
        var view = cycle[index % cycle.length];
        index++;
        loadView(view);
        setTimeout(next, view.interval);
    })();
})();
