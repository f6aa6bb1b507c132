/* Stands in for the site maker's Payson Checkout 2.0 page script (payson-co2.js, also served as payson-co2.min.js).
   Written from the page CheckOutHandler_PaysonCheckout2Control.vb builds (.checkout > .checkout-p1 with the cart, the
   campaign input, the bonus and country selects and the empty .checkout-freight-list) and the payson-* feeds of
   SystemXML.vb: it lists the deliveries (payson-deliverytypes) and saves the one picked (payson-deliverytype-set),
   shows the prices (payson-price) in .checkout-price, puts the checkout's snippet (payson-co2) into .checkout-p2 and,
   when the checkout is updated, asks its iframe to reload ("updatePage"); the campaign code, bonus, country and the
   address the buyer types in the checkout (Payson's PaysonEmbeddedAddressChanged event) go to their feeds the same
   way. */
(function ($) {
  function feed(name, data, type) {
    return $.ajax({ url: '/payson-' + name + '.system.xml', data: data, type: type || 'GET', dataType: 'xml', cache: false });
  }
  function deliveries(country) {
    return feed('deliverytypes', country ? { c: country } : {}).done(function (x) {
      var list = $('.checkout-freight-list').empty(), selected = $(x).find('delivery').attr('selected');
      $(x).find('type').each(function () {
        var id = $(this).find('DeliveryId').text(), image = $(this).find('Image').text();
        $('<div class="checkout-freight-item"></div>').append($('<label></label>')
          .append($('<input type="radio" name="checkout-freight" />').val(id).prop('checked', id == selected))
          .append(image ? $('<img alt="" />').attr('src', image) : null)
          .append($('<span class="checkout-freight-name"></span>').text($(this).find('Name').text() + ' '))
          .append($('<span class="checkout-freight-price"></span>').html($(this).find('PriceShow').text())))
          .append($('<div class="checkout-freight-info"></div>').html($(this).find('ExtraInfo').text())).appendTo(list);
      });
    });
  }
  function prices() {
    return feed('price').done(function (x) {
      var p = $(x).find('price'), box = $('.checkout-price').empty();
      $.each(['Freight', 'Payment', 'Discount', 'PriceTotal'], function (i, n) {
        if (p.find(n + 'Name').text()) $('<div class="checkout-price-row checkout-price-' + n.toLowerCase() + '"></div>')
          .append($('<span class="checkout-price-name"></span>').text(p.find(n + 'Name').text() + ' '))
          .append($('<span class="checkout-price-amount"></span>').html(p.find(n + 'Amount').text())).appendTo(box);
      });
      if (p.find('UntilFreeFreight').text()) $('<div class="checkout-price-untilfree"></div>').html(p.find('UntilFreeFreight').text()).appendTo(box);
    });
  }
  function checkout() {
    return feed('co2').done(function (x) {
      var frame = $('.checkout-p2 iframe')[0];
      if ($(x).find('pco2').attr('p') == 'update' && frame) frame.contentWindow.postMessage('updatePage', '*');
      else $('.checkout-p2').html($(x).find('snippet').text());
    });
  }
  function refresh() { return prices().then(checkout); }
  $(function () {
    if (!$('.checkout .checkout-freight-list').length) return;
    $('.checkout-freight').after('<div class="checkout-price"></div>');
    $('.checkout-p1').after('<div class="checkout-p2"></div>');
    deliveries().then(refresh);
    $('.checkout-freight-list').on('change', 'input', function () { feed('deliverytype-set', { d: this.value }).then(refresh); });
    $('.checkout-shopingcart-discount-campain-input input').change(function () {
      var input = $(this);
      feed('campain-set', { c: input.val() }).done(function (x) { input.toggleClass('checkout-error', $(x).find('result').text() != 'ok'); }).then(refresh);
    });
    $('.checkout-shopingcart-discount-bonus-input select').change(function () { feed('bonus-set', { c: $(this).val() }).then(refresh); });
    $('.checkout-country select').change(function () { deliveries($(this).val()).then(refresh); });
    document.addEventListener('PaysonEmbeddedAddressChanged', function (e) {
      feed('address-changed', e.detail, 'POST').done(function (x) {
        if ($(x).find('result').text() == 'fault') {
          $('.checkout-country select').val($(x).find('c').text());
          deliveries($(x).find('c').text()).then(refresh);
        }
      });
    });
  });
})(jQuery);
