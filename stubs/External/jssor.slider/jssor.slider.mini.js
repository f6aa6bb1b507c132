/* Stands in for Jssor Slider (jssor.slider.mini.js; jssor.js and jssor.slider.js of the debug flag are served as this
   file). The pages call the API of Jssor 19 ($JssorCaptionSlider$, $JssorEasing$), which no registry serves (npm's
   jssor-slider starts at 23). Written from SliderV2.vb's markup and options: it shows one slide of the container's
   data-u="slides" box at a time and switches with $AutoPlay, a drag, the arrows and the bullets; the scale calls size
   the box. */
(function (w, $) {
  if (w.$JssorSlider$) return;
  w.$JssorArrowNavigator$ = w.$JssorBulletNavigator$ = w.$JssorThumbnailNavigator$ = w.$JssorSlideshowRunner$ = w.$JssorCaptionSlider$ = function () {};
  w.$JssorEasing$ = {};
  w.$JssorSlider$ = function (id, o) {
    var box = $('#' + id), slides = box.children('[data-u=slides]').children('div'), at = -1, self = this, width = box.width(), height = box.height();
    box.children('[data-u=loading]').hide();
    var nav = box.children('[data-u=navigator]'), proto = nav.children('[data-u=prototype]').detach();
    slides.each(function (i) { $('<div class="jssor-bullet"></div>').append(proto.clone().children()).appendTo(nav).click(function () { self.$PlayTo(i); }); });
    this.$Elmt = box[0];
    this.$CurrentIndex = function () { return at; };
    this.$PlayTo = function (i) {
      at = (i + slides.length) % slides.length;
      slides.hide().eq(at).show();
      nav.children().removeClass('av').eq(at).addClass('av');
    };
    this.$Next = function () { self.$PlayTo(at + 1); };
    this.$Prev = function () { self.$PlayTo(at - 1); };
    this.$OriginalWidth = function () { return width; };
    this.$OriginalHeight = function () { return height; };
    this.$ScaleWidth = function (v) { box.css('zoom', v / width); };
    this.$ScaleHeight = function (v) { box.css('zoom', v / height); };
    box.children('[data-u=arrowleft]').click(this.$Prev);
    box.children('[data-u=arrowright]').click(this.$Next);
    var x = 0;
    slides.parent().mousedown(function (e) { x = e.pageX; return false; })
      .mouseup(function (e) { if (Math.abs(e.pageX - x) > 20) (e.pageX < x ? self.$Next : self.$Prev)(); });
    this.$PlayTo((o && o.$StartIndex) || 0);
    if (o && o.$AutoPlay) setInterval(this.$Next, o.$AutoPlayInterval || 3000);
  };
})(window, jQuery);
