// The page's helpers that the created view scripts call.
var IB_SKIN = (function () {
    var area = function (id) { return document.getElementById(id); };
    var stage = null;
    var tables = [];
    var scrollTimers = [];

    // One createjs.Bitmap per id; complete(bitmap) runs once its image is loaded. The bitmap is
    // also the global image<ID> that the image animation targets.
    var ImageContainer = {
        bitmaps: {},
        getBitmap: function (id, src, complete) {
            var bitmap = this.bitmaps[id];
            if (!bitmap) {
                var image = new Image();
                bitmap = this.bitmaps[id] = new createjs.Bitmap(image);
                image.onload = function () { bitmap.loaded = true; };
                image.src = src;
                window['image' + id] = bitmap;
            }
            (function wait() {
                if (!bitmap.loaded) { setTimeout(wait, 50); return; }
                complete(bitmap);
                if (bitmap.stage) bitmap.stage.update();
            })();
            return bitmap;
        }
    };

    function updateQueryStringParameter(url, key, value) {
        var re = new RegExp('([?&])' + key + '=.*?(&|$)', 'i');
        if (re.test(url)) return url.replace(re, '$1' + key + '=' + value + '$2');
        return url + (url.indexOf('?') < 0 ? '?' : '&') + key + '=' + value;
    }

    // A sound played repeatCount times, or in a loop.
    function Audio(src, options) {
        this.src = src;
        this.options = options || {};
    }

    var audioPlayer = {
        element: null,
        play: function (audio) {
            this.stop();
            var element = this.element = new window.Audio(audio.src);
            var left = audio.options.repeatCount || 1;
            element.loop = 'loop' in audio.options;
            element.onended = function () {
                if (--left > 0) { element.currentTime = 0; element.play(); }
            };
            element.play().catch(function () { });
        },
        stop: function () {
            if (this.element) { this.element.pause(); this.element = null; }
        }
    };

    function scrollBody(tableId) {
        return $('#' + tableId).closest('.dataTables_scrollBody');
    }

    // Scrolls a data grid so that the row at rowIndex is at its top.
    function scrollTable(tableId, rowIndex) {
        var row = $('#' + tableId + ' tbody tr').eq(rowIndex);
        if (row.length) scrollBody(tableId).scrollTop(row.position().top);
    }

    // Every interval seconds, scrolls a data grid down by rowCount rows, starting over at the end.
    function autoScrollTable(tableId, interval, rowCount) {
        var index = 0;
        scrollTimers.push(setInterval(function () {
            var rows = $('#' + tableId + ' tbody tr').length;
            index = index + rowCount >= rows ? 0 : index + rowCount;
            scrollTable(tableId, index);
        }, interval * 1000));
    }

    function clear() {
        createjs.Ticker.removeAllEventListeners('tick');
        createjs.Tween.removeAllTweens();
        scrollTimers.forEach(clearInterval);
        scrollTimers = [];
        tables.forEach(function (t) { t.api().destroy(); });
        tables = [];
        ['cDiv', 'tDiv', 'cameraDiv', 'childCanvasDiv', 'linkDiv'].forEach(function (id) { area(id).innerHTML = ''; });
        if (stage) stage.removeAllChildren();
        area('chartCanvas').onmousemove = area('chartCanvas').onmouseleave = null;
    }

    // Called by each view script: draws the view with the created script, then places the
    // table wrappers it left behind and ticks the stage when something moves.
    function showView(width, height, draw) {
        clear();
        var canvas = area('canvas');
        [canvas, area('chartCanvas')].forEach(function (c) {
            c.width = width;
            c.height = height;
            c.getContext('2d').clearRect(0, 0, width, height);
        });
        area('viewArea').style.width = width + 'px';
        area('viewArea').style.height = height + 'px';
        stage = stage || new createjs.Stage(canvas);
        var isAnimation = false;
        try {
            isAnimation = draw(stage, canvas, area('cDiv'), area('tDiv'), tables, audioPlayer);
        } catch (e) {
            console.error(e);
        }
        $('#tDiv .dataTables_wrapper').each(function () {
            this.style.left = this.left + 'px';
            this.style.top = this.top + 'px';
            this.style.width = this.width + 'px';
            this.style.height = this.height + 'px';
        });
        if (isAnimation) {
            createjs.Ticker.setFPS(60);
            createjs.Ticker.addEventListener('tick', stage);
        }
        stage.update();
    }

    return {
        ImageContainer: ImageContainer,
        updateQueryStringParameter: updateQueryStringParameter,
        Audio: Audio,
        scrollTable: scrollTable,
        autoScrollTable: autoScrollTable,
        showView: showView
    };
})();

var CreateJSHelper = {
    // Wraps a createjs.Text to its lineWidth, also text without spaces.
    setWrapText: function (text) {
        if (!text.lineWidth) return;
        var measure = text.clone();
        measure.lineWidth = null;
        var lines = [];
        String(text.text).split('\n').forEach(function (paragraph) {
            var line = '';
            for (var i = 0; i < paragraph.length; i++) {
                measure.text = line + paragraph[i];
                if (line && measure.getMeasuredWidth() > text.lineWidth) {
                    lines.push(line);
                    line = paragraph[i];
                } else {
                    line += paragraph[i];
                }
            }
            lines.push(line);
        });
        text.text = lines.join('\n');
    }
};

// Draws a span per data unit between config.time start and end, in its colour, inside the
// padding, with its label when showLabel; config.tooltip(unit) shows beside the pointer over a span.
function TimelineChart(canvas, settings) {
    this.canvas = canvas;
    this.config = settings.config;
    this.data = settings.data;
}

TimelineChart.prototype.draw = function () {
    var config = this.config, padding = config.layout.padding;
    var ctx = this.canvas.getContext('2d');
    var left = parseFloat(padding.left), top = parseFloat(padding.top);
    var width = this.canvas.width - left - parseFloat(padding.right);
    var height = this.canvas.height - top - parseFloat(padding.bottom);
    var start = new Date(config.time.start).getTime(), end = new Date(config.time.end).getTime();
    var x = function (time) {
        var ratio = (new Date(time).getTime() - start) / (end - start);
        return left + width * Math.min(1, Math.max(0, ratio));
    };
    // The labels are HTML: the canvas draws the text they stand for.
    var text = function (html) {
        var element = document.createElement('textarea');
        element.innerHTML = html;
        return element.value;
    };
    var spans = [];
    ctx.fillStyle = config.backgroundColor;
    ctx.fillRect(left, top, width, height);
    this.data.forEach(function (unit) {
        var from = x(unit.startTime), to = x(unit.endTime);
        unit.startTimeText = new Date(unit.startTime).toLocaleString();
        unit.endTimeText = new Date(unit.endTime).toLocaleString();
        spans.unshift({ unit: unit, from: from, to: to });
        ctx.fillStyle = unit.color;
        ctx.fillRect(from, top, to - from, height);
        if (config.label.showLabel && unit.label) {
            ctx.fillStyle = '#000';
            ctx.font = config.label.fontSize + ' ' + config.label.fontFamily;
            ctx.textBaseline = 'middle';
            ctx.fillText(text(unit.label), from + 2, top + height / 2, Math.max(0, to - from - 4));
        }
    });
    // One tooltip in cDiv, which each view load empties; the handlers replace the last load's.
    var tip = document.createElement('div');
    tip.style.cssText = 'position: absolute; display: none; z-index: 1000; background: #fff; border: 1px solid #888; padding: 4px; font: 12px sans-serif; white-space: nowrap;';
    document.getElementById('cDiv').appendChild(tip);
    this.canvas.onmousemove = function (e) {
        var span = e.offsetY >= top && e.offsetY <= top + height && spans.filter(function (s) {
            return e.offsetX >= s.from && e.offsetX <= s.to;
        })[0];
        tip.style.display = span ? 'block' : 'none';
        if (!span) return;
        tip.innerHTML = config.tooltip(span.unit);
        tip.style.left = (e.offsetX + 12) + 'px';
        tip.style.top = (e.offsetY + 12) + 'px';
    };
    this.canvas.onmouseleave = function () { tip.style.display = 'none'; };
    ctx.strokeStyle = config.borderColor;
    ctx.lineWidth = parseFloat(config.borderWidth);
    ctx.strokeRect(left, top, width, height);
};
