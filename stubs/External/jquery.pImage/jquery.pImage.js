/* Stands in for the site maker's pImage plug-in ($('#productGallery').pImage(), called again after the images change),
   which no registry serves. Written from the markup of ProductHandler_Images.vb and
   ProductHandler_AttributesAndAlternatives.vb (one div with an img per image, the img's data-thumb its thumbnail): it
   shows the first image and, under it, the thumbnails that switch the image. */
(function ($) {
  $.fn.pImage = function () {
    return this.each(function () {
      var box = $(this), slides = box.children('div'), thumbs = $('<div class="pImage-thumbs"></div>');
      box.children('.pImage-thumbs').remove();
      slides.hide().first().show();
      if (slides.length > 1) slides.each(function (i) {
        $('<img alt="" />').attr('src', $(this).find('img').attr('data-thumb')).click(function () { slides.hide().eq(i).show(); }).appendTo(thumbs);
      });
      box.append(thumbs);
    });
  };
})(jQuery);
