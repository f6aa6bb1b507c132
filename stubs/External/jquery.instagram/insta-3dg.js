/* Stands in for the site maker's Instagram widget ($('#instagram').instagram3dg(options)), which no registry serves.
   Written from Instagram.vb: it reads the profile feed the site relays (/instagram.system.htm?username=) and shows the
   latest mediacount posts as pictures linking to the post, with the caption, comment count and like count when those
   options are on; resolution (0-4) picks the feed's thumbnail of that size where it has one. */
(function ($) {
  $.fn.instagram3dg = function (o) {
    var box = this.addClass('instagram3dg');
    $.getJSON('/instagram.system.htm', { username: o.username }, function (d) {
      var media = (((d.graphql || {}).user || {}).edge_owner_to_timeline_media || {}).edges || [];
      box.empty();
      $.each(media.slice(0, o.mediacount || 12), function () {
        var n = this.node, thumb = (n.thumbnail_resources || [])[o.resolution], text = ((n.edge_media_to_caption || {}).edges || [])[0];
        var post = $('<div class="instagram3dg-post"></div>').appendTo(box);
        $('<a target="_blank"></a>').attr('href', n.shortcode ? 'https://www.instagram.com/p/' + n.shortcode + '/' : n.display_url)
          .append($('<img alt="" />').attr('src', thumb ? thumb.src : n.display_url)).appendTo(post);
        if (o.caption && text) $('<div class="instagram3dg-caption"></div>').text(text.node.text).appendTo(post);
        if (o.comments_count) $('<span class="instagram3dg-comments"></span>').text((n.edge_media_to_comment || {}).count || 0).appendTo(post);
        if (o.likes_count) $('<span class="instagram3dg-likes"></span>').text((n.edge_liked_by || {}).count || 0).appendTo(post);
      });
    });
    return this;
  };
})(jQuery);
