/* Stands in for the site maker's Klarna Checkout page script (klarna-co.js). Written from the page
   CheckOutHandler_KlarnaCheckout.vb builds (.checkout > .checkout-p1 with the cart, the campaign input and the bonus
   select; .checkout-p2 with Klarna's snippet) and the klarnaco-* / klarna-co-* feeds of SystemXML.vb: it lists the
   deliveries (klarnaco-deliverytypes) in a .checkout-freight block it adds, shows the prices (klarnaco-price) in
   .checkout-price; a delivery picked here or in Klarna's checkout (shipping_option_change), a campaign code or a bonus
   goes to its feed, the prices are asked (klarnaco-price stores the freight on the order), then klarna-co sends the
   new order lines to Klarna and the checkout reloads (Klarna's suspend/resume where the snippet offers its API, else
   the iframe); a changed billing address goes to klarna-co-addresschange. */
(function ($) {
  function feed(name, data) {
    return $.ajax({ url: '/' + name + '.system.xml', data: data, dataType: /^klarnaco-/.test(name) ? 'xml' : 'json', cache: false });
  }
  function klarna(fn) { if (window._klarnaCheckout) window._klarnaCheckout(fn); }
  function deliveries() {
    return feed('klarnaco-deliverytypes').done(function (x) {
      var list = $('.checkout-freight-list').empty(), selected = $(x).find('delivery').attr('selected');
      $(x).find('type').each(function () {
        var id = $(this).find('DeliveryId').text();
        $('<div class="checkout-freight-item"></div>').append($('<label></label>')
          .append($('<input type="radio" name="checkout-freight" />').val(id).prop('checked', id == selected))
          .append($('<span class="checkout-freight-name"></span>').text($(this).find('Name').text() + ' '))
          .append($('<span class="checkout-freight-price"></span>').html($(this).find('PriceShow').text()))).appendTo(list);
      });
    });
  }
  function prices() {
    return feed('klarnaco-price').done(function (x) {
      var p = $(x).find('price'), box = $('.checkout-price').empty();
      $.each(['Freight', 'Payment', 'Discount', 'PriceTotal'], function (i, n) {
        if (p.find(n + 'Name').text()) $('<div class="checkout-price-row checkout-price-' + n.toLowerCase() + '"></div>')
          .append($('<span class="checkout-price-name"></span>').text(p.find(n + 'Name').text() + ' '))
          .append($('<span class="checkout-price-amount"></span>').html(p.find(n + 'Amount').text())).appendTo(box);
      });
    });
  }
  function update(step) {
    klarna(function (api) { api.suspend(); });
    return step.then(prices).then(function () { return feed('klarna-co'); }).always(function () {
      var frame = $('.checkout-p2 iframe')[0];
      if (window._klarnaCheckout) klarna(function (api) { api.resume(); });
      else if (frame) frame.src = frame.src;
    });
  }
  $(function () {
    if (!$('.checkout .checkout-p2').length) return;
    $('.checkout-p1').append('<div class="checkout-freight"><div class="checkout-freight-list"></div></div><div class="checkout-price"></div>');
    deliveries().then(prices);
    $('.checkout-freight-list').on('change', 'input', function () { update(feed('klarnaco-deliverytype-set', { d: this.value })); });
    $('.checkout-shopingcart-discount-campain-input input').change(function () {
      var input = $(this);
      update(feed('klarnaco-campain-set', { c: input.val() }).done(function (x) { input.toggleClass('checkout-error', $(x).find('result').text() != 'ok'); }));
    });
    $('.checkout-shopingcart-discount-bonus-input select').change(function () { update(feed('klarnaco-bonus-set', { c: $(this).val() })); });
    klarna(function (api) {
      api.on({
        shipping_option_change: function (d) { update(feed('klarnaco-deliverytype-set', { d: d.id })).then(deliveries); },
        billing_address_change: function () { update(feed('klarna-co-addresschange')).then(deliveries); }
      });
    });
  });
})(jQuery);
