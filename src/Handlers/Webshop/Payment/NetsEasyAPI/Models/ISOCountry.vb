Namespace Handlers.Webshop.Payment.NetsEasyAPI.Models

    ''' <summary>
    ''' Contains all countries from the https://www.iso.org/obp/ui/#search list.
    ''' </summary>
    Public Class ISOCountry

        ''' <summary>
        ''' All countries from the https://www.iso.org/obp/ui/#search list.
        ''' </summary>
        Public Shared ReadOnly List As New List(Of ISOCountry)(New ISOCountry() {
            New ISOCountry("Afghanistan", "AF", "AFG", "004"),
            New ISOCountry("Albania", "AL", "ALB", "008"),
            New ISOCountry("Algeria", "DZ", "DZA", "012"),
            New ISOCountry("American Samoa", "AS", "ASM", "016"),
            New ISOCountry("Andorra", "AD", "AND", "020"),
            New ISOCountry("Angola", "AO", "AGO", "024"),
            New ISOCountry("Anguilla", "AI", "AIA", "660"),
            New ISOCountry("Antarctica", "AQ", "ATA", "010"),
            New ISOCountry("Antigua and Barbuda", "AG", "ATG", "028"),
            New ISOCountry("Argentina", "AR", "ARG", "032"),
            New ISOCountry("Armenia", "AM", "ARM", "051"),
            New ISOCountry("Aruba", "AW", "ABW", "533"),
            New ISOCountry("Australia", "AU", "AUS", "036"),
            New ISOCountry("Austria", "AT", "AUT", "040"),
            New ISOCountry("Azerbaijan", "AZ", "AZE", "031"),
            New ISOCountry("Bahamas", "BS", "BHS", "044"),
            New ISOCountry("Bahrain", "BH", "BHR", "048"),
            New ISOCountry("Bangladesh", "BD", "BGD", "050"),
            New ISOCountry("Barbados", "BB", "BRB", "052"),
            New ISOCountry("Belarus", "BY", "BLR", "112"),
            New ISOCountry("Belgium", "BE", "BEL", "056"),
            New ISOCountry("Belize", "BZ", "BLZ", "084"),
            New ISOCountry("Benin", "BJ", "BEN", "204"),
            New ISOCountry("Bermuda", "BM", "BMU", "060"),
            New ISOCountry("Bhutan", "BT", "BTN", "064"),
            New ISOCountry("Bolivia, Plurinational State of", "BO", "BOL", "068"),
            New ISOCountry("Bonaire, Sint Eustatius and Saba", "BQ", "BES", "535"),
            New ISOCountry("Bosnia and Herzegovina", "BA", "BIH", "070"),
            New ISOCountry("Botswana", "BW", "BWA", "072"),
            New ISOCountry("Bouvet Island", "BV", "BVT", "074"),
            New ISOCountry("Brazil", "BR", "BRA", "076"),
            New ISOCountry("British Indian Ocean Territory", "IO", "IOT", "086"),
            New ISOCountry("Brunei Darussalam", "BN", "BRN", "096"),
            New ISOCountry("Bulgaria", "BG", "BGR", "100"),
            New ISOCountry("Burkina Faso", "BF", "BFA", "854"),
            New ISOCountry("Burundi", "BI", "BDI", "108"),
            New ISOCountry("Cabo Verde", "CV", "CPV", "132"),
            New ISOCountry("Cambodia", "KH", "KHM", "116"),
            New ISOCountry("Cameroon", "CM", "CMR", "120"),
            New ISOCountry("Canada", "CA", "CAN", "124"),
            New ISOCountry("Cayman Islands", "KY", "CYM", "136"),
            New ISOCountry("Central African Republic", "CF", "CAF", "140"),
            New ISOCountry("Chad", "TD", "TCD", "148"),
            New ISOCountry("Chile", "CL", "CHL", "152"),
            New ISOCountry("China", "CN", "CHN", "156"),
            New ISOCountry("Christmas Island", "CX", "CXR", "162"),
            New ISOCountry("Cocos (Keeling) Islands", "CC", "CCK", "166"),
            New ISOCountry("Colombia", "CO", "COL", "170"),
            New ISOCountry("Comoros", "KM", "COM", "174"),
            New ISOCountry("Congo", "CG", "COG", "178"),
            New ISOCountry("Congo, the Democratic Republic of the", "CD", "COD", "180"),
            New ISOCountry("Cook Islands", "CK", "COK", "184"),
            New ISOCountry("Costa Rica", "CR", "CRI", "188"),
            New ISOCountry("Côte d'Ivoire", "CI", "CIV", "384"),
            New ISOCountry("Croatia", "HR", "HRV", "191"),
            New ISOCountry("Cuba", "CU", "CUB", "192"),
            New ISOCountry("Curaçao", "CW", "CUW", "531"),
            New ISOCountry("Cyprus", "CY", "CYP", "196"),
            New ISOCountry("Czechia", "CZ", "CZE", "203"),
            New ISOCountry("Denmark", "DK", "DNK", "208"),
            New ISOCountry("Djibouti", "DJ", "DJI", "262"),
            New ISOCountry("Dominica", "DM", "DMA", "212"),
            New ISOCountry("Dominican Republic", "DO", "DOM", "214"),
            New ISOCountry("Ecuador", "EC", "ECU", "218"),
            New ISOCountry("Egypt", "EG", "EGY", "818"),
            New ISOCountry("El Salvador", "SV", "SLV", "222"),
            New ISOCountry("Equatorial Guinea", "GQ", "GNQ", "226"),
            New ISOCountry("Eritrea", "ER", "ERI", "232"),
            New ISOCountry("Estonia", "EE", "EST", "233"),
            New ISOCountry("Eswatini", "SZ", "SWZ", "748"),
            New ISOCountry("Ethiopia", "ET", "ETH", "231"),
            New ISOCountry("Falkland Islands (Malvinas)", "FK", "FLK", "238"),
            New ISOCountry("Faroe Islands", "FO", "FRO", "234"),
            New ISOCountry("Fiji", "FJ", "FJI", "242"),
            New ISOCountry("Finland", "FI", "FIN", "246"),
            New ISOCountry("France", "FR", "FRA", "250"),
            New ISOCountry("French Guiana", "GF", "GUF", "254"),
            New ISOCountry("French Polynesia", "PF", "PYF", "258"),
            New ISOCountry("French Southern Territories", "TF", "ATF", "260"),
            New ISOCountry("Gabon", "GA", "GAB", "266"),
            New ISOCountry("Gambia", "GM", "GMB", "270"),
            New ISOCountry("Georgia", "GE", "GEO", "268"),
            New ISOCountry("Germany", "DE", "DEU", "276"),
            New ISOCountry("Ghana", "GH", "GHA", "288"),
            New ISOCountry("Gibraltar", "GI", "GIB", "292"),
            New ISOCountry("Greece", "GR", "GRC", "300"),
            New ISOCountry("Greenland", "GL", "GRL", "304"),
            New ISOCountry("Grenada", "GD", "GRD", "308"),
            New ISOCountry("Guadeloupe", "GP", "GLP", "312"),
            New ISOCountry("Guam", "GU", "GUM", "316"),
            New ISOCountry("Guatemala", "GT", "GTM", "320"),
            New ISOCountry("Guernsey", "GG", "GGY", "831"),
            New ISOCountry("Guinea", "GN", "GIN", "324"),
            New ISOCountry("Guinea-Bissau", "GW", "GNB", "624"),
            New ISOCountry("Guyana", "GY", "GUY", "328"),
            New ISOCountry("Haiti", "HT", "HTI", "332"),
            New ISOCountry("Heard Island and McDonald Islands", "HM", "HMD", "334"),
            New ISOCountry("Holy See", "VA", "VAT", "336"),
            New ISOCountry("Honduras", "HN", "HND", "340"),
            New ISOCountry("Hong Kong", "HK", "HKG", "344"),
            New ISOCountry("Hungary", "HU", "HUN", "348"),
            New ISOCountry("Iceland", "IS", "ISL", "352"),
            New ISOCountry("India", "IN", "IND", "356"),
            New ISOCountry("Indonesia", "ID", "IDN", "360"),
            New ISOCountry("Iran, Islamic Republic of", "IR", "IRN", "364"),
            New ISOCountry("Iraq", "IQ", "IRQ", "368"),
            New ISOCountry("Ireland", "IE", "IRL", "372"),
            New ISOCountry("Isle of Man", "IM", "IMN", "833"),
            New ISOCountry("Israel", "IL", "ISR", "376"),
            New ISOCountry("Italy", "IT", "ITA", "380"),
            New ISOCountry("Jamaica", "JM", "JAM", "388"),
            New ISOCountry("Japan", "JP", "JPN", "392"),
            New ISOCountry("Jersey", "JE", "JEY", "832"),
            New ISOCountry("Jordan", "JO", "JOR", "400"),
            New ISOCountry("Kazakhstan", "KZ", "KAZ", "398"),
            New ISOCountry("Kenya", "KE", "KEN", "404"),
            New ISOCountry("Kiribati", "KI", "KIR", "296"),
            New ISOCountry("Korea, Democratic People's Republic of", "KP", "PRK", "408"),
            New ISOCountry("Korea, Republic of", "KR", "KOR", "410"),
            New ISOCountry("Kuwait", "KW", "KWT", "414"),
            New ISOCountry("Kyrgyzstan", "KG", "KGZ", "417"),
            New ISOCountry("Lao People's Democratic Republic", "LA", "LAO", "418"),
            New ISOCountry("Latvia", "LV", "LVA", "428"),
            New ISOCountry("Lebanon", "LB", "LBN", "422"),
            New ISOCountry("Lesotho", "LS", "LSO", "426"),
            New ISOCountry("Liberia", "LR", "LBR", "430"),
            New ISOCountry("Libya", "LY", "LBY", "434"),
            New ISOCountry("Liechtenstein", "LI", "LIE", "438"),
            New ISOCountry("Lithuania", "LT", "LTU", "440"),
            New ISOCountry("Luxembourg", "LU", "LUX", "442"),
            New ISOCountry("Macao", "MO", "MAC", "446"),
            New ISOCountry("Madagascar", "MG", "MDG", "450"),
            New ISOCountry("Malawi", "MW", "MWI", "454"),
            New ISOCountry("Malaysia", "MY", "MYS", "458"),
            New ISOCountry("Maldives", "MV", "MDV", "462"),
            New ISOCountry("Mali", "ML", "MLI", "466"),
            New ISOCountry("Malta", "MT", "MLT", "470"),
            New ISOCountry("Marshall Islands", "MH", "MHL", "584"),
            New ISOCountry("Martinique", "MQ", "MTQ", "474"),
            New ISOCountry("Mauritania", "MR", "MRT", "478"),
            New ISOCountry("Mauritius", "MU", "MUS", "480"),
            New ISOCountry("Mayotte", "YT", "MYT", "175"),
            New ISOCountry("Mexico", "MX", "MEX", "484"),
            New ISOCountry("Micronesia, Federated States of", "FM", "FSM", "583"),
            New ISOCountry("Moldova, Republic of", "MD", "MDA", "498"),
            New ISOCountry("Monaco", "MC", "MCO", "492"),
            New ISOCountry("Mongolia", "MN", "MNG", "496"),
            New ISOCountry("Montenegro", "ME", "MNE", "499"),
            New ISOCountry("Montserrat", "MS", "MSR", "500"),
            New ISOCountry("Morocco", "MA", "MAR", "504"),
            New ISOCountry("Mozambique", "MZ", "MOZ", "508"),
            New ISOCountry("Myanmar", "MM", "MMR", "104"),
            New ISOCountry("Namibia", "NA", "NAM", "516"),
            New ISOCountry("Nauru", "NR", "NRU", "520"),
            New ISOCountry("Nepal", "NP", "NPL", "524"),
            New ISOCountry("Netherlands", "NL", "NLD", "528"),
            New ISOCountry("New Caledonia", "NC", "NCL", "540"),
            New ISOCountry("New Zealand", "NZ", "NZL", "554"),
            New ISOCountry("Nicaragua", "NI", "NIC", "558"),
            New ISOCountry("Niger", "NE", "NER", "562"),
            New ISOCountry("Nigeria", "NG", "NGA", "566"),
            New ISOCountry("Niue", "NU", "NIU", "570"),
            New ISOCountry("Norfolk Island", "NF", "NFK", "574"),
            New ISOCountry("Northern Mariana Islands", "MP", "MNP", "580"),
            New ISOCountry("North Macedonia", "MK", "MKD", "807"),
            New ISOCountry("Norway", "NO", "NOR", "578"),
            New ISOCountry("Oman", "OM", "OMN", "512"),
            New ISOCountry("Pakistan", "PK", "PAK", "586"),
            New ISOCountry("Palau", "PW", "PLW", "585"),
            New ISOCountry("Palestine, State of", "PS", "PSE", "275"),
            New ISOCountry("Panama", "PA", "PAN", "591"),
            New ISOCountry("Papua New Guinea", "PG", "PNG", "598"),
            New ISOCountry("Paraguay", "PY", "PRY", "600"),
            New ISOCountry("Peru", "PE", "PER", "604"),
            New ISOCountry("Philippines", "PH", "PHL", "608"),
            New ISOCountry("Pitcairn", "PN", "PCN", "612"),
            New ISOCountry("Poland", "PL", "POL", "616"),
            New ISOCountry("Portugal", "PT", "PRT", "620"),
            New ISOCountry("Puerto Rico", "PR", "PRI", "630"),
            New ISOCountry("Qatar", "QA", "QAT", "634"),
            New ISOCountry("Réunion", "RE", "REU", "638"),
            New ISOCountry("Romania", "RO", "ROU", "642"),
            New ISOCountry("Russian Federation", "RU", "RUS", "643"),
            New ISOCountry("Rwanda", "RW", "RWA", "646"),
            New ISOCountry("Saint Barthélemy", "BL", "BLM", "652"),
            New ISOCountry("Saint Helena, Ascension and Tristan da Cunha", "SH", "SHN", "654"),
            New ISOCountry("Saint Kitts and Nevis", "KN", "KNA", "659"),
            New ISOCountry("Saint Lucia", "LC", "LCA", "662"),
            New ISOCountry("Saint Martin (French part)", "MF", "MAF", "663"),
            New ISOCountry("Saint Pierre and Miquelon", "PM", "SPM", "666"),
            New ISOCountry("Saint Vincent and the Grenadines", "VC", "VCT", "670"),
            New ISOCountry("Samoa", "WS", "WSM", "882"),
            New ISOCountry("San Marino", "SM", "SMR", "674"),
            New ISOCountry("Sao Tome and Principe", "ST", "STP", "678"),
            New ISOCountry("Saudi Arabia", "SA", "SAU", "682"),
            New ISOCountry("Senegal", "SN", "SEN", "686"),
            New ISOCountry("Serbia", "RS", "SRB", "688"),
            New ISOCountry("Seychelles", "SC", "SYC", "690"),
            New ISOCountry("Sierra Leone", "SL", "SLE", "694"),
            New ISOCountry("Singapore", "SG", "SGP", "702"),
            New ISOCountry("Sint Maarten (Dutch part)", "SX", "SXM", "534"),
            New ISOCountry("Slovakia", "SK", "SVK", "703"),
            New ISOCountry("Slovenia", "SI", "SVN", "705"),
            New ISOCountry("Solomon Islands", "SB", "SLB", "090"),
            New ISOCountry("Somalia", "SO", "SOM", "706"),
            New ISOCountry("South Africa", "ZA", "ZAF", "710"),
            New ISOCountry("South Georgia and the South Sandwich Islands", "GS", "SGS", "239"),
            New ISOCountry("South Sudan", "SS", "SSD", "728"),
            New ISOCountry("Spain", "ES", "ESP", "724"),
            New ISOCountry("Sri Lanka", "LK", "LKA", "144"),
            New ISOCountry("Sudan", "SD", "SDN", "729"),
            New ISOCountry("Suriname", "SR", "SUR", "740"),
            New ISOCountry("Svalbard and Jan Mayen", "SJ", "SJM", "744"),
            New ISOCountry("Sweden", "SE", "SWE", "752"),
            New ISOCountry("Switzerland", "CH", "CHE", "756"),
            New ISOCountry("Syrian Arab Republic", "SY", "SYR", "760"),
            New ISOCountry("Taiwan, Province of China", "TW", "TWN", "158"),
            New ISOCountry("Tajikistan", "TJ", "TJK", "762"),
            New ISOCountry("Tanzania, United Republic of", "TZ", "TZA", "834"),
            New ISOCountry("Thailand", "TH", "THA", "764"),
            New ISOCountry("Timor-Leste", "TL", "TLS", "626"),
            New ISOCountry("Togo", "TG", "TGO", "768"),
            New ISOCountry("Tokelau", "TK", "TKL", "772"),
            New ISOCountry("Tonga", "TO", "TON", "776"),
            New ISOCountry("Trinidad and Tobago", "TT", "TTO", "780"),
            New ISOCountry("Tunisia", "TN", "TUN", "788"),
            New ISOCountry("Turkey", "TR", "TUR", "792"),
            New ISOCountry("Turkmenistan", "TM", "TKM", "795"),
            New ISOCountry("Turks and Caicos Islands", "TC", "TCA", "796"),
            New ISOCountry("Tuvalu", "TV", "TUV", "798"),
            New ISOCountry("Uganda", "UG", "UGA", "800"),
            New ISOCountry("Ukraine", "UA", "UKR", "804"),
            New ISOCountry("United Arab Emirates", "AE", "ARE", "784"),
            New ISOCountry("United Kingdom of Great Britain and Northern Ireland", "GB", "GBR", "826"),
            New ISOCountry("United States of America", "US", "USA", "840"),
            New ISOCountry("United States Minor Outlying Islands", "UM", "UMI", "581"),
            New ISOCountry("Uruguay", "UY", "URY", "858"),
            New ISOCountry("Uzbekistan", "UZ", "UZB", "860"),
            New ISOCountry("Vanuatu", "VU", "VUT", "548"),
            New ISOCountry("Venezuela, Bolivarian Republic of", "VE", "VEN", "862"),
            New ISOCountry("Viet Nam", "VN", "VNM", "704"),
            New ISOCountry("Virgin Islands, British", "VG", "VGB", "092"),
            New ISOCountry("Virgin Islands, U.S.", "VI", "VIR", "850"),
            New ISOCountry("Wallis and Futuna", "WF", "WLF", "876"),
            New ISOCountry("Western Sahara", "EH", "ESH", "732"),
            New ISOCountry("Yemen", "YE", "YEM", "887"),
            New ISOCountry("Zambia", "ZM", "ZMB", "894"),
            New ISOCountry("Zimbabwe", "ZW", "ZWE", "716"),
            New ISOCountry("Åland Islands", "AX", "ALA", "248")
        })

        ''' <summary>
        ''' Official country name
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Two letter country code - ISO-3166 alpha-2 (ISO 3166-1)
        ''' </summary>
        Public Property TwoLetterCode As String

        ''' <summary>
        ''' Three letter country code - ISO-3166 alpha-3 (ISO 3166-1)
        ''' </summary>
        Public Property ThreeLetterCode As String

        ''' <summary>
        ''' Numeric country code - ISO-3166-numeric (ISO 3166-1)
        ''' </summary>
        Public Property NumericCode As String

        ''' <summary>
        ''' The constructor is private, so entries are created only in the List initializer above.
        ''' The four values are stored exactly as given, with no trimming, case change or
        ''' validation.
        ''' </summary>
        Private Sub New(name As String, twoLetterCode As String, threeLetterCode As String, numericCode As String)
            ' List holds one shared instance per country and the properties have public setters,
            ' so a change made through any caller is seen by every later reader of List and by
            ' GetThreeLetterCode. ReadOnly fixes only the List field itself; the list's contents
            ' can still be added to or removed.
            Me.Name = name
            ' TwoLetterCode is the only field GetThreeLetterCode compares against, and it calls
            ' Equals on this stored value. Every entry the scan reaches before a match must
            ' therefore have a non-Nothing value here, or the lookup throws a
            ' NullReferenceException instead of returning Nothing. Each entry in List holds two
            ' uppercase letters. For example, GetThreeLetterCode("DK") walks the entries in name
            ' order, stops at Denmark and returns "DNK". Reassigning this property on a shared
            ' entry changes which input finds that entry for every later lookup.
            Me.TwoLetterCode = twoLetterCode
            ' ThreeLetterCode is the value GetThreeLetterCode returns, exactly as stored, with no
            ' conversion. It cannot be built from the two letter code or from the name, so it has
            ' to be stored for each entry. For example, "DE" maps to "DEU", "CH" to "CHE" and "KP"
            ' to "PRK", where even the first letter differs. If this value were Nothing, the
            ' lookup would still run without error, but the caller would get Nothing, the same
            ' result as for an unknown code.
            Me.ThreeLetterCode = threeLetterCode
            ' The numeric code stays a string so its leading zeros are kept, for example "004" for
            ' Afghanistan and "090" for the Solomon Islands. Converting it to a number would turn
            ' these into 4 and 90.
            Me.NumericCode = numericCode
        End Sub

        ''' <summary>
        ''' Returns the three letter code for a given two letter code.
        ''' </summary>
        ''' <param name="twoLetterCode">Two letter code that you want the ISO 3166 alpha-3 (three letter) code for.</param>
        ''' <returns>The ISO 3166 alpha-3 (three letter) country code.</returns>
        Public Shared Function GetThreeLetterCode(twoLetterCode As String) As String
            ' The comparison is ordinal and case sensitive, so "SE" gives "SWE" but "se" gives
            ' Nothing. An unknown code, or Nothing, also gives Nothing rather than an exception:
            ' FirstOrDefault returns Nothing and the ?. operator then skips reading
            ' ThreeLetterCode. The first match in list order wins, and every call scans List from
            ' the start.
            Return List.FirstOrDefault(Function(c) c.TwoLetterCode.Equals(twoLetterCode))?.ThreeLetterCode
        End Function
    End Class

End Namespace
