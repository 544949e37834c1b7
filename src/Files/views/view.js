IB_SKIN.showView('ViewWidth', 'ViewHeight', function (stage, canvas, cDiv, tDiv, tables, audioPlayer) {
    var isAnimation = false;
    'ViewScript'
    return isAnimation;
});
