/* Stand-in for the newsTicker jQuery plugin that the page calls as
   $(element).newsTicker({ base: { time: ms } }): it scrolls the element's content from right to
   left across the element in `time` ms, over and over. A second call on a running ticker leaves it
   running. */
(function ($) {
    $.fn.newsTicker = function (options) {
        var time = (options && options.base && options.base.time) || 40000;
        return this.each(function () {
            var box = $(this).css({ overflow: 'hidden', whiteSpace: 'nowrap' });
            var inner = box.children('.newsTickerInner');
            if (inner.is(':animated')) return;
            if (!inner.length) {
                inner = $('<div class="newsTickerInner" style="display:inline-block"></div>').append(box.contents()).appendTo(box);
            }
            (function run() {
                inner.css('margin-left', box.width() + 'px')
                    .animate({ 'margin-left': -inner.outerWidth() + 'px' }, time, 'linear', run);
            })();
        });
    };
})(jQuery);
