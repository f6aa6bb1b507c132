/* Stands in for PikaChoose ($('#pikameN').PikaChoose(options)), which no registry serves. Written from ImageViewer.vb's
   markup and options (a list of li > [a >] img + span caption): a stage above the list shows one image with its link
   and caption (showCaption); the list becomes the thumbnails that switch it; autoPlay steps every speed ms;
   buildFinished gets {anchor: the stage's link}, as the fancyBox hook expects. */
(function ($) {
  $.fn.PikaChoose = function (o) {
    o = $.extend({ showCaption: true, autoPlay: true, speed: 5000 }, o);
    return this.each(function () {
      var list = $(this).addClass('pika-thumbs').show(), items = list.children('li'), at = 0;
      var stage = $('<div class="pika-stage"></div>').insertBefore(list), self = {};
      function show(i) {
        at = (i + items.length) % items.length;
        var li = items.removeClass('active').eq(at).addClass('active'), img = li.find('img').first();
        var link = li.children('a').first(), pic = $('<img alt="" />').attr('src', img.attr('src'));
        stage.empty().append(link.length ? link.clone().empty().append(pic) : $('<a></a>').append(pic));
        if (o.showCaption) stage.append($('<div class="pika-caption"></div>').html(li.children('span').html()));
        self.anchor = stage.children('a');
        if (o.buildFinished) o.buildFinished(self);
      }
      items.click(function () { show(items.index(this)); return false; });
      show(0);
      if (o.autoPlay && items.length > 1) setInterval(function () { show(at + 1); }, o.speed);
    });
  };
})(jQuery);
