/* Stands in for FancyBox 1.3.4 (jquery.fancybox-1.3.4.pack.js): npm serves FancyBox 2 and 3 only, whose calls differ.
   Written from the calls in MainHandler.vb (StartFancybox), ImageViewer.vb and the links they bind: a click on a bound
   link opens its target, an element ("#id", moved in and put back on close) or an image, in a box over the page with
   the link's title; the close button, the overlay or Esc closes it. */
(function ($) {
  var back = null;
  function close() {
    if (back) { back.replaceWith($('#fancybox-content').children()); back = null; }
    $('#fancybox-overlay, #fancybox-wrap').remove();
  }
  $.fancybox = function (link) {
    close();
    var href = $(link).attr('href') || '', title = $(link).attr('title'), content;
    if (href.charAt(0) == '#') { content = $(href); back = $('<span></span>').insertBefore(content); }
    else content = $('<img alt="" />').attr('src', href);
    $('<div id="fancybox-overlay"></div>').click(close).appendTo('body');
    $('<div id="fancybox-wrap"></div>').append($('<a id="fancybox-close" href="#">&times;</a>').click(function () { close(); return false; }))
      .append($('<div id="fancybox-content"></div>').append(content))
      .append(title ? $('<div id="fancybox-title"></div>').text(title) : null).appendTo('body');
  };
  $.fancybox.close = close;
  $(document).keyup(function (e) { if (e.keyCode == 27) close(); });
  $.fn.fancybox = function () {
    return this.unbind('click.fb').bind('click.fb', function (e) { e.preventDefault(); $.fancybox(this); });
  };
})(jQuery);
