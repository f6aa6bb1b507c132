/* Stands in for the meanMenu plug-in ($(menu).meanmenu(options)), which no registry serves. Written from MainHandler.vb's
   call: on a narrow screen (meanScreenWidth, 480px) the menu gives way to a bar whose button opens a copy of it. */
(function ($) {
  $.fn.meanmenu = function (o) {
    var width = (o && o.meanScreenWidth) || 480;
    return this.each(function () {
      var menu = $(this), nav = $('<nav class="mean-nav"></nav>').append(menu.find('ul').first().clone()).hide();
      var bar = $('<div class="mean-bar"></div>').append($('<a href="#" class="meanmenu-reveal">&#9776;</a>').click(function () { nav.toggle(); return false; })).append(nav);
      menu.before(bar);
      function fit() { var narrow = $(window).width() <= width; bar.toggle(narrow); menu.toggle(!narrow); }
      $(window).resize(fit);
      fit();
    });
  };
})(jQuery);
