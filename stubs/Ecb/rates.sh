#!/bin/sh
# Stands in for the ECB daily reference rates (eurofxref-daily.xml), written from the project's caller
# DataTypes/Webshop/Currency.vb (CurrencyRate.Rates): writes today's ECB rates document, built from the
# rates in rates.txt ("CODE rate-per-euro" a line), to the file that appSettings Currency.EcbRatesUrl names.
out=${1:-/tmp/quasadex-run/ecb/eurofxref-daily.xml}
mkdir -p "$(dirname "$out")"
{
  echo '<?xml version="1.0" encoding="UTF-8"?>'
  echo '<gesmes:Envelope xmlns:gesmes="http://www.gesmes.org/xml/2002-08-01" xmlns="http://www.ecb.int/vocabulary/2002-08-01/eurofxref">'
  echo "<gesmes:subject>Reference rates</gesmes:subject><Cube><Cube time=\"$(date +%F)\">"
  while read -r code rate; do [ -n "$code" ] && echo "<Cube currency=\"$code\" rate=\"$rate\"/>"; done < "$(dirname "$0")/rates.txt"
  echo '</Cube></Cube></gesmes:Envelope>'
} > "$out"
