''' <summary>
''' Maps free-text place names, such as a Twitter profile location, to a country name, and also
''' holds two pipe-delimited country lists. s_FindCountryInTwitterLocationField is the entry point:
''' it cuts out the last part of the location and passes it in turn to
''' s_MatchTwoLetterCodeToCountry, s_MatchCountryName, s_MatchStateOrRegionName and s_MatchCityName,
''' stopping at the first non-empty result. Each matcher keeps its word lists as Static strings,
''' splits them into arrays on first use and looks names up with i_FindStringPositionInSortedArray,
''' so each list must stay in the sorted order that search is given. Every matcher returns "" for no
''' match, and the names they return use short forms such as "USA" and "UK".
''' </summary>
Module Countries
    ' Contains lists of the top 200 countries in Scopus (priority for internet searches) plus all countries

    Public sgCountriesAllInScopus2001to2021 As String = "United States|China|Japan|United Kingdom|Germany|India|France|Italy|Canada|Spain|South Korea|Brazil|Australia|Russian Federation|Iran|Turkey|Netherlands|Taiwan|Poland|Sweden|Switzerland|Belgium|Mexico|Israel|Malaysia|Denmark|Czech Republic|South Africa|Austria|Finland|Portugal|Greece|Norway|Egypt|Hong Kong|Argentina|Singapore|New Zealand|Pakistan|Thailand|Ukraine|Saudi Arabia|Romania|Indonesia|Ireland|Hungary|Chile|Nigeria|Colombia|Serbia|Croatia|Slovakia|Slovenia|Tunisia|Iraq|Algeria|Morocco|Bulgaria|Viet Nam|Lithuania|Jordan|Bangladesh|United Arab Emirates|Cuba|Ethiopia|Estonia|Venezuela|Kazakhstan|Philippines|Belarus|Kenya|Peru|Lebanon|Ghana|Kuwait|Cyprus|Ecuador|Qatar|Sri Lanka|Latvia|Cameroon|Uruguay|Oman|Uganda|Iceland|Azerbaijan|Tanzania|Puerto Rico|Macao|Uzbekistan|Nepal|Armenia|Luxembourg|Georgia|Bosnia and Herzegovina|Costa Rica|Zimbabwe|Syrian Arab Republic|Palestine|North Macedonia|Senegal|Sudan|Jamaica|Botswana|Cote d'Ivoire|Bahrain|Malta|Trinidad and Tobago|Malawi|Moldova|Burkina Faso|Benin|Zambia|Albania|Montenegro|Brunei Darussalam|Libyan Arab Jamahiriya|Yemen|Fiji|Mauritius|Madagascar|Bolivia|Russia|Mongolia|Cambodia|Mozambique|Namibia|Rwanda|Mali|Congo|Panama|Kyrgyzstan|Guatemala|Myanmar|Democratic Republic Congo|Togo|Papua New Guinea|New Caledonia|Gabon|Paraguay|Laos|Tajikistan|Niger|Gambia|North Korea|Monaco|Afghanistan|Dominican Republic|Swaziland|Guam|Nicaragua|Honduras|Yugoslavia|Liechtenstein|Bhutan|French Guiana|Macedonia|El Salvador|Greenland|Grenada|Sierra Leone|Guadeloupe|Martinique|French Polynesia|Lesotho|Guinea|Angola|Haiti|Eritrea|Barbados|Faroe Islands|Saint Kitts and Nevis|Guyana|Central African Republic|Bermuda|Mauritania|Guinea-Bissau|Reunion|Bahamas|Burundi|Seychelles|Falkland Islands (Malvinas)|Suriname|Virgin Islands (U.S.)|Chad|Liberia|Samoa|Vanuatu|Somalia|Solomon Islands|Belize|Cape Verde|Maldives|San Marino|Cayman Islands|Djibouti|Timor-Leste|Palau|South Sudan|Federated States of Micronesia|Gibraltar|Turkmenistan|Dominica|Andorra|Equatorial Guinea|Netherlands Antilles|Antigua and Barbuda|American Samoa|Tonga|Saint Lucia|Mayotte|Curaçao|Aruba|Comoros|Marshall Islands|Northern Mariana Islands|Anguilla|Montserrat|Saint Vincent and the Grenadines|Turks and Caicos Islands|Cook Islands|Kiribati|Virgin Islands (British)|Sao Tome and Principe|Vatican City State|Saint Helena|Tuvalu|Antarctica|South Georgia and the South Sandwich Islands|British Indian Ocean Territory|Western Sahara|Wallis and Futuna|Zaire|Svalbard and Jan Mayen|Nauru|Bouvet Island|Norfolk Island|United States Minor Outlying Islands|Niue|Tokelau|Saint Martin (Dutch Part)|European Union|Czechoslovakia|Bonaire, Saint Eustatius and Saba|Heard Island and McDonald Islands|Germany (Democratic Republic, DDR)|Cocos (Keeling) Islands|Christmas Island|Saint Martin (French Part)"
    ''' <summary>
    ''' Same pipe-delimited entries, in the same order, as the leading part of
    ''' sgCountriesAllInScopus2001to2021, ending at Federated States of Micronesia; the order
    ''' carries the ranking, so entries should not be re-sorted. Spellings here, such as "United
    ''' States" and "United Kingdom", differ from the "USA" and "UK" returned by the matchers below.
    ''' </summary>
    Public sgCountriesTop200InScopus2001to2021 As String = "United States|China|Japan|United Kingdom|Germany|India|France|Italy|Canada|Spain|South Korea|Brazil|Australia|Russian Federation|Iran|Turkey|Netherlands|Taiwan|Poland|Sweden|Switzerland|Belgium|Mexico|Israel|Malaysia|Denmark|Czech Republic|South Africa|Austria|Finland|Portugal|Greece|Norway|Egypt|Hong Kong|Argentina|Singapore|New Zealand|Pakistan|Thailand|Ukraine|Saudi Arabia|Romania|Indonesia|Ireland|Hungary|Chile|Nigeria|Colombia|Serbia|Croatia|Slovakia|Slovenia|Tunisia|Iraq|Algeria|Morocco|Bulgaria|Viet Nam|Lithuania|Jordan|Bangladesh|United Arab Emirates|Cuba|Ethiopia|Estonia|Venezuela|Kazakhstan|Philippines|Belarus|Kenya|Peru|Lebanon|Ghana|Kuwait|Cyprus|Ecuador|Qatar|Sri Lanka|Latvia|Cameroon|Uruguay|Oman|Uganda|Iceland|Azerbaijan|Tanzania|Puerto Rico|Macao|Uzbekistan|Nepal|Armenia|Luxembourg|Georgia|Bosnia and Herzegovina|Costa Rica|Zimbabwe|Syrian Arab Republic|Palestine|North Macedonia|Senegal|Sudan|Jamaica|Botswana|Cote d'Ivoire|Bahrain|Malta|Trinidad and Tobago|Malawi|Moldova|Burkina Faso|Benin|Zambia|Albania|Montenegro|Brunei Darussalam|Libyan Arab Jamahiriya|Yemen|Fiji|Mauritius|Madagascar|Bolivia|Russia|Mongolia|Cambodia|Mozambique|Namibia|Rwanda|Mali|Congo|Panama|Kyrgyzstan|Guatemala|Myanmar|Democratic Republic Congo|Togo|Papua New Guinea|New Caledonia|Gabon|Paraguay|Laos|Tajikistan|Niger|Gambia|North Korea|Monaco|Afghanistan|Dominican Republic|Swaziland|Guam|Nicaragua|Honduras|Yugoslavia|Liechtenstein|Bhutan|French Guiana|Macedonia|El Salvador|Greenland|Grenada|Sierra Leone|Guadeloupe|Martinique|French Polynesia|Lesotho|Guinea|Angola|Haiti|Eritrea|Barbados|Faroe Islands|Saint Kitts and Nevis|Guyana|Central African Republic|Bermuda|Mauritania|Guinea-Bissau|Reunion|Bahamas|Burundi|Seychelles|Falkland Islands (Malvinas)|Suriname|Virgin Islands (U.S.)|Chad|Liberia|Samoa|Vanuatu|Somalia|Solomon Islands|Belize|Cape Verde|Maldives|San Marino|Cayman Islands|Djibouti|Timor-Leste|Palau|South Sudan|Federated States of Micronesia"

    ''' <summary>
    ''' Checks a two-letter code against US state codes first, then Canadian province codes, then
    ''' the two extra codes UK and NZ. The parameter is ByRef and is upper-cased in place, so the
    ''' caller's variable comes back upper-case. Example: "tx" becomes "TX", is found in the state
    ''' list and gives "USA"; "on" becomes "ON", misses the state list, is found in the Canadian
    ''' list and gives "Canada"; "fr" misses all three and gives "".
    ''' </summary>
    Public Function s_MatchTwoLetterCodeToCountry(ByRef sTwoLetters As String) As String
        ' This matches two letter US state and Canadian province codes to countries
        ' This returns a string value of the match or "" if no 2 letter match
        '   Find state (this list includes all US states plus DC)
        'http://www.sba.gov/local/statecodes.html
        Static sStateCodes As String = "AK|AL|AR|AZ|CA|CO|CT|DC|DE|FL|GA|HI|IA|ID|IL|IN|KS|KY|LA|MA|MD|ME|MI|MN|MO|MS|MT|NC|ND|NE|NH|NJ|NM|NV|NY|OH|OK|OR|PA|RI|SC|SD|TN|TX|UT|VA|VT|WA|WI|WV|WY"
        ' Static locals keep their value between calls, so this array and sCanadaStates are filled
        ' once, on the first call that gets past the length check, and reused after that.
        Static sStates() As String
        Static sCanadaCodes As String = "AB|BC|MB|NB|NS|NT|NU|ON|PE|QC|SK|YT"
        Static sCanadaStates() As String

        ' Nothing or any length other than 2 returns "" at once, which also keeps ToUpper from
        ' being called on Nothing.
        If IsNothing(sTwoLetters) = True OrElse sTwoLetters.Length <> 2 Then Return ""
        sTwoLetters = sTwoLetters.ToUpper()
        If sStates Is Nothing Then
            sStates = sStateCodes.Split("|"c)
        End If
        ' The search is given the whole array, index 0 to UBound; any index of 0 or more means
        ' found. The input is upper-case here, like the list, so the lookup is in effect
        ' case-insensitive.
        If i_FindStringPositionInSortedArray(sTwoLetters, sStates, 0, UBound(sStates)) >= 0 Then
            Return "USA"
        End If
        '   Canadian codes (all classified as Canada)
        If sCanadaStates Is Nothing Then
            sCanadaStates = sCanadaCodes.Split("|"c)
        End If
        ' Canadian codes are searched only after the US list misses; the two lists share no codes,
        ' so this order does not change any result.
        If i_FindStringPositionInSortedArray(sTwoLetters, sCanadaStates, 0, UBound(sCanadaStates)) >= 0 Then
            Return "Canada"
        End If
        ' Only reached when neither code list matched; any other two-letter code, including other
        ' country codes, gives "".
        Select Case sTwoLetters
            Case "UK"
                Return "UK"
            Case "NZ"
                Return "New Zealand"
            Case Else
                Return ""
        End Select

    End Function
    ''' <summary>
    ''' Looks up a full country name case-insensitively in sCountries and, failing that, in a short
    ''' list of alternative and native-language names. The name returned comes from the
    ''' original-case list, so "GERMANY" gives "Germany"; aliases map to the same short forms, e.g.
    ''' "united states of america" gives "USA" and "scotland" gives "UK".
    ''' </summary>
    Public Function s_MatchCountryName(sName As String) As String
        ' This returns the name of the country, matching case insensitively.
        ' Return "" if no match or else country name

        Static sCountries As String = "Afghanistan|Albania|Algeria|American Samoa|Andorra|Angola|Anguilla|Antigua and Barbuda|Argentina|Armenia|Aruba|Australia|Austria|Azerbaijan|Bahamas|Bahrain|Bangladesh|Barbados|Belarus|Belgium|Belize|Benin|Bermuda|Bhutan|Bolivia|Bosnia and Herzegovina|Botswana|Brazil|British Virgin Islands|Brunei|Bulgaria|Burkina Faso|Burundi|Cambodia|Cameroon|Canada|Cape Verde|Caribbean Netherlands|Cayman Islands|Central African Republic|Chad|Channel Islands|Chile|China|Colombia|Comoros|Congo|Cook Islands|Costa Rica|Croatia|Cuba|Curaçao|Cyprus|Czech Republic|Denmark|Djibouti|Dominica|Dominican Republic|DR Congo|East Timor|Ecuador|Egypt|El Salvador|Equatorial Guinea|Eritrea|Estonia|Eswatini|Ethiopia|F.S. Micronesia|Falkland Islands|Faroe Islands|Fiji|Finland|France|French Guiana|French Polynesia|Gabon|Gambia|Georgia|Germany|Ghana|Gibraltar|Greece|Greenland|Grenada|Guadeloupe|Guam|Guatemala|Guinea|Guinea-Bissau|Guyana|Haiti|Honduras|Hong Kong|Hungary|Iceland|India|Indonesia|Iran|Iraq|Ireland|Isle of Man|Israel|Italy|Ivory Coast|Jamaica|Japan|Jordan|Kazakhstan|Kenya|Kiribati|Kuwait|Kyrgyzstan|Laos|Latvia|Lebanon|Lesotho|Liberia|Libya|Liechtenstein|Lithuania|Luxembourg|Macau|Madagascar|Malawi|Malaysia|Maldives|Mali|Malta|Marshall Islands|Martinique|Mauritania|Mauritius|Mayotte|Mexico|Moldova|Monaco|Mongolia|Montenegro|Montserrat|Morocco|Mozambique|Myanmar|Namibia|Nauru|Nepal|Netherlands|New Caledonia|New Zealand|Nicaragua|Niger|Nigeria|Niue|North Korea|North Macedonia|Northern Mariana Islands|Norway|Oman|Pakistan|Palau|Palestine|Panama|Papua New Guinea|Paraguay|Peru|Philippines|Poland|Portugal|Puerto Rico|Qatar|Romania|Russia|Rwanda|Réunion|Saint Helena|Saint Kitts and Nevis|Saint Lucia|Saint Pierre and Miquelon|Saint Vincent and the Grenadines|San Marino|Saudi Arabia|Senegal|Serbia|Seychelles|Sierra Leone|Singapore|Sint Maarten|Slovakia|Slovenia|Solomon Islands|Somalia|South Africa|South Korea|South Sudan|Spain|Sri Lanka|Sudan|Suriname|Sweden|Switzerland|Syria|São Tomé and Príncipe|Taiwan|Tajikistan|Tanzania|Thailand|Togo|Tokelau|Tonga|Trinidad and Tobago|Tunisia|Turkey|Turkmenistan|Turks and Caicos Islands|Tuvalu|U.S. Virgin Islands|Uganda|UK|Ukraine|United Arab Emirates|Uruguay|USA|Uzbekistan|Vanuatu|Vatican City|Venezuela|Vietnam|Wallis and Futuna|Western Sahara|Western Samoa|Yemen|Zambia|Zimbabwe"
        Static sSplitCountries() As String
        Static sSplitCountriesLC() As String
        Dim i As Integer

        ' Names shorter than 3 characters return "", so "UK" is not matched here even though it is
        ' in the list; two-letter input goes through s_MatchTwoLetterCodeToCountry instead, while
        ' "USA", at length 3, still passes.
        If IsNothing(sName) = True OrElse sName.Length < 3 Then Return ""
        sName = sName.ToLower()

        ' Both arrays are split from the same string, one after lower-casing, so entry i in each
        ' is the same country. The search runs on the lower-case array and the index found reads
        ' the original spelling from sSplitCountries. Both arrays are built only once per process,
        ' on the first call that passes the length check.
        If sSplitCountries Is Nothing Then
            sSplitCountries = sCountries.Split("|"c)
            sSplitCountriesLC = sCountries.ToLower().Split("|"c)
        End If
        i = i_FindStringPositionInSortedArray(sName, sSplitCountriesLC, 0, UBound(sSplitCountriesLC))
        If i >= 0 Then Return sSplitCountries(i)

        ' Special cases
        Select Case sName
            ' Case labels are lower-case because sName was lower-cased above; these aliases are
            ' tried only after the list search misses.
            Case "u.s.a."
                Return "USA"
            Case "united states"
                Return "USA"
            Case "united states of america"
                Return "USA"
            Case "the us of a"
                Return "USA"
            Case "new england"
                Return "USA"
            Case "united kingdom"
                Return "UK"
            Case "england"
                Return "UK"
            Case "wales"
                Return "UK"
            Case "scotland"
                Return "UK"
            Case "northern ireland"
                Return "UK"
            Case "nederland"
                Return "Netherlands"
            Case "the netherlands"
                Return "Netherlands"
            Case "danmark"
                Return "Denmark"
            Case "deutschland"
                Return "Germany"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Maps a sub-national name to its country, checking US states, Canadian provinces and
    ''' territories, English counties, Scottish, Welsh and Northern Irish counties, then Australian
    ''' states, and returning at the first hit. A name in more than one list resolves to the earlier
    ''' check. From s_FindCountryInTwitterLocationField, s_MatchCountryName runs first, so "Georgia"
    ''' becomes the country Georgia there, not a US state.
    ''' </summary>
    Public Function s_MatchStateOrRegionName(sName As String) As String
        ' This returns the name of the country for a state, region or county if known, matching case insensitively.
        ' Return "" if no match or else country name

        Static sStates As String = "Alabama|Alaska|Arizona|Arkansas|California|Colorado|Connecticut|Delaware|District of Columbia|Florida|Georgia|Hawaii|Idaho|Illinois|Indiana|Iowa|Kansas|Kentucky|Louisiana|Maine|Maryland|Massachusetts|Michigan|Minnesota|Mississippi|Missouri|Montana|Nebraska|Nevada|New Hampshire|New Jersey|New Mexico|New York|North Carolina|North Dakota|Ohio|Oklahoma|Oregon|Pennsylvania|Rhode Island|South Carolina|South Dakota|Tennessee|Texas|Utah|Vermont|Virginia|Washington|West Virginia|Wisconsin|Wyoming"
        Static sSplitStates() As String
        Static sCanadaStates As String = "Alberta|British Columbia|Manitoba|New Brunswick|Newfoundland and Labrador|Northwest Territories|Nova Scotia|Nunavut|Ontario|Prince Edward Island|Quebec|Saskatchewan|Yukon"
        Static sSplitCanadaStates() As String
        Static sUKCounties As String = "Avon|Bedfordshire|Berkshire|Buckinghamshire|Cambridgeshire|Cambridgeshire and Isle of Ely|Cheshire|City of Brighton and Hove|City of Bristol|City of London|Cleveland|Cornwall|County Durham|Cumberland|Cumbria|Derbyshire|Devon|Dorset|Durham|East Suffolk|East Sussex|Essex|Gloucestershire|Greater London|Greater Manchester|Hampshire|Hereford and Worcester|Herefordshire|Hertfordshire|Humberside|Huntingdon and Peterborough|Huntingdonshire|Isle of Ely|Isle of Wight|Kent|Lancashire|Leicestershire|Lincolnshire|London|Merseyside|Middlesex|Norfolk|North Humberside|North Yorkshire|Northamptonshire|Northumberland|Nottinghamshire|Oxfordshire|Peterborough|Rutland|Shropshire|Somerset|South Humberside|South Yorkshire|Staffordshire|Suffolk|Surrey|Sussex|Tyne and Wear|Warwickshire|West Midlands|West Suffolk|West Sussex|West Yorkshire|Westmorland|Wiltshire|Worcestershire|Yorkshire"
        Static sSplitUKCounties() As String
        ' Scottish, Welsh and Northern Irish counties
        Static sScotlandCounties As String = "Aberdeenshire|Anglesey|Angus" & ChrW(160) & "(Forfarshire)|Antrim|Argyll|Armagh|Ayrshire|Banffshire|Berwickshire|Brecknockshire|Bute|Caernarfonshire|Caithness|Cardiganshire|Carmarthenshire|City of" & ChrW(160) & "Aberdeen|City of" & ChrW(160) & "Belfast|City of" & ChrW(160) & "Derry|City of" & ChrW(160) & "Dundee|City of" & ChrW(160) & "Edinburgh|City of" & ChrW(160) & "Glasgow|Clackmannanshire|Clwyd|Cromartyshire|Denbighshire|Down|Dumfriesshire|Dunbartonshire" & ChrW(160) & "(Dumbarton)|Dyfed|East Lothian" & ChrW(160) & "(Haddingtonshire)|Fermanagh|Fife|Flintshire|Glamorgan|Gwent|Gwynedd|Inverness-shire|Kincardineshire|Kinross-shire|Kirkcudbrightshire|Lanarkshire|Londonderry|Merionethshire|Mid Glamorgan|Midlothian" & ChrW(160) & "(County of Edinburgh)|Monmouthshire|Montgomeryshire|Moray (Elginshire)|Nairnshire|Orkney|Peeblesshire|Pembrokeshire|Perthshire|Powys|Radnorshire|Renfrewshire|Ross and Cromarty|Ross-shire|Roxburghshire|Selkirkshire|Shetland" & ChrW(160) & "(Zetland)|South Glamorgan|Stirlingshire|Sutherland|Tyrone|West Glamorgan|West Lothian|Wigtownshire|Wrexham"
        ' Several entries in sScotlandCounties use ChrW(160), the non-breaking space, between
        ' words, e.g. between "City of" and "Edinburgh"; lower-casing keeps that character, so
        ' those entries match only input that contains the same character rather than an ordinary
        ' space.
        Static sSplitScotlandCounties() As String
        Static sAusStates As String = "New South Wales|Queensland|South Australia|Tasmania|Victoria|Western Australia"
        Static sSplitAusStates() As String

        ' Nothing or fewer than 3 characters returns "" before any list is built.
        If IsNothing(sName) = True OrElse sName.Length < 3 Then Return ""

        ' sName is ByVal here, so lower-casing it does not change the caller's string.
        sName = sName.ToLower()
        ' Each list is lower-cased before splitting so it compares with the lower-cased sName;
        ' each array is built lazily and kept in a Static local.
        If sSplitStates Is Nothing Then
            sSplitStates = sStates.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitStates, 0, UBound(sSplitStates)) >= 0 Then
            Return "USA"
        End If
        If sSplitCanadaStates Is Nothing Then
            sSplitCanadaStates = sCanadaStates.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitCanadaStates, 0, UBound(sSplitCanadaStates)) >= 0 Then
            Return "Canada"
        End If

        If sSplitUKCounties Is Nothing Then
            sSplitUKCounties = sUKCounties.ToLower().Split("|"c)
        End If
        ' English counties and the Scottish, Welsh and Northern Irish list both give "UK", e.g.
        ' "Kent" is found by this search and "Fife" by the next.
        If i_FindStringPositionInSortedArray(sName, sSplitUKCounties, 0, UBound(sSplitUKCounties)) >= 0 Then
            Return "UK"
        End If

        If sSplitScotlandCounties Is Nothing Then
            sSplitScotlandCounties = sScotlandCounties.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitScotlandCounties, 0, UBound(sSplitScotlandCounties)) >= 0 Then
            Return "UK"
        End If

        '   Australian states
        If sSplitAusStates Is Nothing Then
            sSplitAusStates = sAusStates.ToLower().Split("|"c)
        End If
        ' Australian states are searched last; "victoria" gives "Australia".
        If i_FindStringPositionInSortedArray(sName, sSplitAusStates, 0, UBound(sSplitAusStates)) >= 0 Then
            Return "Australia"
        End If

        ' No list matched; "" tells the caller to try the next kind of match.
        Return ""
    End Function

    ''' <summary>
    ''' Maps a city name to its country: lists for the US, Canada, the UK and Australia are searched
    ''' in that order, then a Select Case of other cities. A name in more than one list takes the
    ''' country of the first list searched, so "london", in both the Canadian and UK lists, returns
    ''' "Canada" here. s_FindCountryInTwitterLocationField still returns "UK" for "London", because
    ''' s_MatchStateOrRegionName, tried earlier, finds it among the English counties.
    ''' </summary>
    Public Function s_MatchCityName(sName As String) As String
        ' This returns the name of the country for a large city, matching case insensitively.
        ' Return "" if no match or else country name

        Static sUSCities As String = "Albuquerque|Anaheim|Anchorage|Arlington|Atlanta|Aurora|Austin|Bakersfield|Baltimore|Boston|Buffalo|Chandler|Charlotte|Chicago|Chula Vista|Cincinnati|Cleveland|Colorado Springs|Columbus|Corpus Christi|Dallas|Denver|Detroit|Durham|El Paso|Fort Wayne|Fort Worth|Fresno|Gilbert|Glendale|Greensboro|Henderson|Honolulu|Houston|Indianapolis|Irvine|Jacksonville|Jersey City|Kansas City|Laredo|Las Vegas|Lexington|Lincoln|Long Beach|Los Angeles|Louisville|Lubbock|Madison|Memphis|Mesa|Miami|Milwaukee|Minneapolis|Nashville|New Orleans|New York|New York City|Newark|North Las Vegas|NYC|Oakland|Oklahoma City|Omaha|Orlando|Philadelphia|Phoenix|Pittsburgh|Plano|Portland|Raleigh|Reno|Riverside|Sacramento|Saint Paul|San Antonio|San Diego|San Francisco|San Jose|Santa Ana|Scottsdale|Seattle|St. Louis|St. Petersburg|Stockton|Tampa|Toledo|Tucson|Tulsa|Virginia Beach|Washington|Wichita"
        Static sSplitUSCities() As String
        Static sCanadaCities As String = "Brampton|Calgary|Edmonton|Halifax|Hamilton|Laval|London|Markham|Mississauga|Montreal|Ottawa|Quebec City|Surrey|Toronto|Vancouver|Winnipeg"
        Static sSplitCanadaCities() As String
        Static sUKCities As String = "Belfast|Birkenhead|Birmingham|Bradford|Bristol|Cardiff|Coventry|Derby|Edinburgh|Glasgow|Hull|Islington|Kingston upon Hull|Leeds|Leicester|Liverpool|London|Luton|Manchester|Newport|Nottingham|Plymouth|Preston|Reading|Sheffield|Southend-on-Sea|Stoke-on-Trent|Sunderland|Swansea|Wolverhampton"
        Static sSplitUKCities() As String
        Static sAusCities As String = "Adelaide|Brisbane|Canberra|Canberra–Queanbeyan|Geelong|Gold Coast|Melbourne|Newcastle–Maitland|Perth|Sunshine Coast|Sydney|Wollongong"
        Static sSplitAusCities() As String

        ' Nothing or fewer than 3 characters returns "" without building any list.
        If IsNothing(sName) = True OrElse sName.Length < 3 Then Return ""
        sName = sName.ToLower()

        ' Check for a match in the USA
        If sSplitUSCities Is Nothing Then
            sSplitUSCities = sUSCities.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitUSCities, 0, UBound(sSplitUSCities)) >= 0 Then
            Return "USA"
        End If
        If sSplitCanadaCities Is Nothing Then
            sSplitCanadaCities = sCanadaCities.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitCanadaCities, 0, UBound(sSplitCanadaCities)) >= 0 Then
            Return "Canada"
        End If
        If sSplitUKCities Is Nothing Then
            sSplitUKCities = sUKCities.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitUKCities, 0, UBound(sSplitUKCities)) >= 0 Then
            Return "UK"
        End If
        If sSplitAusCities Is Nothing Then
            sSplitAusCities = sAusCities.ToLower().Split("|"c)
        End If
        If i_FindStringPositionInSortedArray(sName, sSplitAusCities, 0, UBound(sSplitAusCities)) >= 0 Then
            Return "Australia"
        End If

        ' Reached only after all four list searches miss; labels are lower-case to match sName,
        ' and both "sao paulo" and "são paulo" are listed so either spelling gives Brazil.
        ' Returned names follow sCountries spellings, such as "DR Congo" and "Vietnam". "hong
        ' kong" gives "China" here, but from s_FindCountryInTwitterLocationField the earlier
        ' s_MatchCountryName call returns "Hong Kong" first.
        Select Case sName
            Case "tokyo"
                Return "Japan"
            Case "osaka"
                Return "Japan"
            Case "nagoya"
                Return "Japan"
            Case "fukuoka"
                Return "Japan"
            Case "delhi"
                Return "India"
            Case "mumbai"
                Return "India"
            Case "kolkata"
                Return "India"
            Case "chennai"
                Return "India"
            Case "hyderabad"
                Return "India"
            Case "ahmedabad"
                Return "India"
            Case "surat"
                Return "India"
            Case "pune"
                Return "India"
            Case "shanghai"
                Return "China"
            Case "beijing"
                Return "China"
            Case "chongqing"
                Return "China"
            Case "tianjin"
                Return "China"
            Case "guangzhou"
                Return "China"
            Case "shenzhen"
                Return "China"
            Case "chengdu"
                Return "China"
            Case "nanjing"
                Return "China"
            Case "wuhan"
                Return "China"
            Case "xi'an"
                Return "China"
            Case "hong kong"
                Return "China"
            Case "dongguan"
                Return "China"
            Case "hangzhou"
                Return "China"
            Case "foshan"
                Return "China"
            Case "shenyang"
                Return "China"
            Case "suzhou"
                Return "China"
            Case "harbin"
                Return "China"
            Case "qingdao"
                Return "China"
            Case "dalian"
                Return "China"
            Case "jinan"
                Return "China"
            Case "sao paulo"
                Return "Brazil"
            Case "são paulo"
                Return "Brazil"
            Case "rio de janeiro"
                Return "Brazil"
            Case "belo horizonte"
                Return "Brazil"
            Case "mexico city"
                Return "Mexico"
            Case "guadalajara"
                Return "Mexico"
            Case "cairo"
                Return "Egypt"
            Case "alexandria"
                Return "Egypt"
            Case "dhaka"
                Return "Bangladesh"
            Case "karachi"
                Return "Pakistan"
            Case "lahore"
                Return "Pakistan"
            Case "buenos aires"
                Return "Argentina"
            Case "istanbul"
                Return "Turkey"
            Case "manila"
                Return "Philippines"
            Case "lagos"
                Return "Nigeria"
            Case "kinshasa"
                Return "DR Congo"
            Case "moscow"
                Return "Russia"
            Case "saint petersburg"
                Return "Russia"
            Case "paris"
                Return "France"
            Case "bogota"
                Return "Colombia"
            Case "jakarta"
                Return "Indonesia"
            Case "lima"
                Return "Peru"
            Case "bangkok"
                Return "Thailand"
            Case "seoul"
                Return "South Korea"
            Case "tehran"
                Return "Iran"
            Case "ho chi minh city"
                Return "Vietnam"
            Case "luanda"
                Return "Angola"
            Case "kuala lumpur"
                Return "Malaysia"
            Case "riyadh"
                Return "Saudi Arabia"
            Case "baghdad"
                Return "Iraq"
            Case "santiago"
                Return "Chile"
            Case "madrid"
                Return "Spain"
            Case "barcelona"
                Return "Spain"
            Case "dar es salaam"
                Return "Tanzania"
            Case "khartoum"
                Return "Sudan"
            Case "johannesburg"
                Return "South Africa"
            Case "yangon"
                Return "Myanmar"
        End Select
        ' Reached when no Case label matched, since this Select Case has no Case Else.
        Return ""
    End Function

    ''' <summary>
    ''' Guesses the country from a free-text location by trying looser readings in turn. First the
    ''' text after the last comma, or the last slash or dash, is matched as a code, country, region
    ''' or city; then the last space-separated word of that part; finally the whole lower-cased text
    ''' is searched for a few common place names. Returns the first country found, or "". Example:
    ''' "London, UK" takes "UK" after the comma and gives "UK" from the two-letter check.
    ''' </summary>
    Public Function s_FindCountryInTwitterLocationField(ByRef sTwitterLocation As String) As String
        Dim iStart As String
        Dim sTwoOrThreeLetterCode As String
        Dim sMatchingCountryName As String
        Dim sLocationLC As String

        ' Nothing or a single character returns "" at once.
        If IsNothing(sTwitterLocation) = True OrElse sTwitterLocation.Length < 2 Then Return ""
        ' Cases with "," e.g. London, UK
        '   Find final part and put final string in sTwoOrThreeLetterCode
        iStart = sTwitterLocation.LastIndexOf(",")
        ' Only one kind of separator is used: a slash is looked for only when there is no comma,
        ' and a dash only when there is neither, so "Paris-Nord, France" splits at the comma.
        If iStart < 0 Then iStart = sTwitterLocation.LastIndexOf("/")
        If iStart < 0 Then iStart = sTwitterLocation.LastIndexOf("-")

        ' With a separator, the part after it is taken and trimmed, e.g. "Boston - MA" splits at
        ' the dash at index 7 to give "MA"; with none, the whole trimmed text is used.
        If iStart >= 0 Then
            sTwoOrThreeLetterCode = sTwitterLocation.Substring(iStart + 1).Trim()
        Else
            sTwoOrThreeLetterCode = sTwitterLocation.Trim()
        End If
        ' A two-letter part is tried only as a US, Canadian, UK or NZ code; the call is ByRef, so
        ' sTwoOrThreeLetterCode is upper-case afterwards. Despite the variable name, the part can
        ' be of any length.
        If sTwoOrThreeLetterCode.Length = 2 Then
            sMatchingCountryName = s_MatchTwoLetterCodeToCountry(sTwoOrThreeLetterCode)
            If sMatchingCountryName <> "" Then Return sMatchingCountryName
        End If
        ' Longer parts go through the matchers from country to state or region to city, and the
        ' first hit wins, so "Georgia" gives the country Georgia before the US state list is
        ' reached.
        If sTwoOrThreeLetterCode.Length > 2 Then
            ' Try to match with the country name
            sMatchingCountryName = s_MatchCountryName(sTwoOrThreeLetterCode)
            If sMatchingCountryName <> "" Then Return sMatchingCountryName

            ' Try to match with a state or region
            sMatchingCountryName = s_MatchStateOrRegionName(sTwoOrThreeLetterCode)
            If sMatchingCountryName <> "" Then Return sMatchingCountryName

            ' Try to match with a city
            sMatchingCountryName = s_MatchCityName(sTwoOrThreeLetterCode)
            If sMatchingCountryName <> "" Then Return sMatchingCountryName
        End If

        ' Cases with a space
        '   Find final part and put final string in sTwoOrThreeLetterCode
        iStart = sTwoOrThreeLetterCode.LastIndexOf(" ")
        ' Second pass on the last word of the part: "Austin TX" has no separator and fails every
        ' match as a whole, then the space at index 6 gives "TX" and so "USA". The part is already
        ' trimmed, so a space found at index 0 is impossible and iStart must be above 0.
        If iStart > 0 Then
            ' Substring from iStart keeps the leading space, which Trim then removes.
            sTwoOrThreeLetterCode = sTwoOrThreeLetterCode.Substring(iStart).Trim()

            ' Check a two letter state in Canada or the USA
            If sTwoOrThreeLetterCode.Length = 2 Then
                sMatchingCountryName = s_MatchTwoLetterCodeToCountry(sTwoOrThreeLetterCode)
                If sMatchingCountryName <> "" Then Return sMatchingCountryName
            End If

            If sTwoOrThreeLetterCode.Length > 2 Then
                ' Try to match with the country name
                sMatchingCountryName = s_MatchCountryName(sTwoOrThreeLetterCode)
                If sMatchingCountryName <> "" Then Return sMatchingCountryName

                ' Try to match with a state or region
                sMatchingCountryName = s_MatchStateOrRegionName(sTwoOrThreeLetterCode)
                If sMatchingCountryName <> "" Then Return sMatchingCountryName

                ' Try to match with a city
                sMatchingCountryName = s_MatchCityName(sTwoOrThreeLetterCode)
                If sMatchingCountryName <> "" Then Return sMatchingCountryName
            End If
        End If

        ' Look for common places anywhere in the text
        sLocationLC = sTwitterLocation.ToLower().Trim()
        If sLocationLC.Length < 4 Then Return ""
        ' Checks run in order and the first found wins; "london" comes first, so text naming both
        ' London and one of the US places gives "UK".
        If sLocationLC.IndexOf("london") >= 0 Then Return "UK"
        If sLocationLC.IndexOf("new york") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("california") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("san francisco") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("texas") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("florida") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("illiniois") >= 0 Then Return "USA"
        If sLocationLC.IndexOf("ohio") >= 0 Then Return "USA"
        ' No pass found a country.
        Return ""
    End Function

End Module
