' Turns free-text country or address strings into a normalized country name. s_CleanCountryPmc
' strips digits and punctuation from the ends of the input, then tries several checks in order and
' returns the first hit: three-letter codes through s_CountryFromThreeLetterAlphaCode, then a
' chain of substring checks, then trailing US state codes, two-letter codes, a <state> tag, and
' finally city and region lookups. The three-letter lookup builds its sorted static tables on the
' first call and reuses them on every later call. Text that nothing matches comes back cleaned but
' otherwise unchanged, except for a few marker phrases, which yield an empty string.
Partial Module WoSandScopus
    ''' <summary>
    ''' Looks up a three-letter code and returns the name paired with it in the table, or an empty
    ''' string when the search reports a position below 1.
    ''' </summary>
    Public Function s_CountryFromThreeLetterAlphaCode(ByRef sCodeToFind As String) As String
        ' Codes and names alternate in this string, so splitting on "|" puts each code at an even
        ' index and its name at the next odd index. The table must therefore keep an even number
        ' of entries, and no name may contain "|". Some codes map to short names such as "UK" and
        ' "USA", which match the names the cleaner returns elsewhere.
        Static cCodes As String() = "ABW|Aruba|AFG|Afghanistan|AGO|Angola|AIA|Anguilla|ALA|Åland Islands|ALB|Albania|AND|Andorra|ARE|United Arab Emirates|ARG|Argentina|ARM|Armenia|ASM|American Samoa|ATA|Antarctica|ATF|French Southern Territories|ATG|Antigua and Barbuda|AUS|Australia|AUT|Austria|AZE|Azerbaijan|BDI|Burundi|BEL|Belgium|BEN|Benin|BES|Bonaire, Sint Eustatius and Saba|BFA|Burkina Faso|BGD|Bangladesh|BGR|Bulgaria|BHR|Bahrain|BHS|Bahamas|BIH|Bosnia and Herzegovina|BLM|Saint Barthélemy|BLR|Belarus|BLZ|Belize|BMU|Bermuda|BOL|Bolivia|BRA|Brazil|BRB|Barbados|BRN|Brunei Darussalam|BTN|Bhutan|BVT|Bouvet Island|BWA|Botswana|CAF|Central African Republic|CAN|Canada|CCK|Cocos (Keeling) Islands|CHE|Switzerland|CHL|Chile|CHN|China|CIV|Côte d'Ivoire|CMR|Cameroon|COD|Congo, Democratic Republic of the|COG|Congo|COK|Cook Islands|COL|Colombia|COM|Comoros|CPV|Cabo Verde|CRI|Costa Rica|CUB|Cuba|CUW|Curaçao|CXR|Christmas Island|CYM|Cayman Islands|CYP|Cyprus|CZE|Czechia|DEU|Germany|DJI|Djibouti|DMA|Dominica|DNK|Denmark|DOM|Dominican Republic|DZA|Algeria|ECU|Ecuador|EGY|Egypt|ERI|Eritrea|ESH|Western Sahara|ESP|Spain|EST|Estonia|ETH|Ethiopia|FIN|Finland|FJI|Fiji|FLK|UK|FRA|France|FRO|Faroe Islands|FSM|Micronesia (Federated States of)|GAB|Gabon|GBR|UK|GEO|Georgia|GGY|Guernsey|GHA|Ghana|GIB|Gibraltar|GIN|Guinea|GLP|Guadeloupe|GMB|Gambia|GNB|Guinea-Bissau|GNQ|Equatorial Guinea|GRC|Greece|GRD|Grenada|GRL|Greenland|GTM|Guatemala|GUF|French Guiana|GUM|Guam|GUY|Guyana|HKG|Hong Kong|HMD|Heard Island and McDonald Islands|HND|Honduras|HRV|Croatia|HTI|Haiti|HUN|Hungary|IDN|Indonesia|IMN|Isle of Man|IND|India|IOT|British Indian Ocean Territory|IRL|Ireland|IRN|Iran|IRQ|Iraq|ISL|Iceland|ISR|Israel|ITA|Italy|JAM|Jamaica|JEY|Jersey|JOR|Jordan|JPN|Japan|KAZ|Kazakhstan|KEN|Kenya|KGZ|Kyrgyzstan|KHM|Cambodia|KIR|Kiribati|KNA|Saint Kitts and Nevis|KOR|South Korea|KWT|Kuwait|LAO|Lao People's Democratic Republic|LBN|Lebanon|LBR|Liberia|LBY|Libya|LCA|Saint Lucia|LIE|Liechtenstein|LKA|Sri Lanka|LSO|Lesotho|LTU|Lithuania|LUX|Luxembourg|LVA|Latvia|MAC|Macao|MAF|Saint Martin (French part)|MAR|Morocco|MCO|Monaco|MDA|Moldova|MDG|Madagascar|MDV|Maldives|MEX|Mexico|MHL|Marshall Islands|MKD|North Macedonia|MLI|Mali|MLT|Malta|MMR|Myanmar|MNE|Montenegro|MNG|Mongolia|MNP|Northern Mariana Islands|MOZ|Mozambique|MRT|Mauritania|MSR|Montserrat|MTQ|Martinique|MUS|Mauritius|MWI|Malawi|MYS|Malaysia|MYT|Mayotte|NAM|Namibia|NCL|New Caledonia|NER|Niger|NFK|Norfolk Island|NGA|Nigeria|NIC|Nicaragua|NIU|Niue|NLD|Netherlands|NOR|Norway|NPL|Nepal|NRU|Nauru|NZL|New Zealand|OMN|Oman|PAK|Pakistan|PAN|Panama|PCN|Pitcairn|PER|Peru|PHL|Philippines|PLW|Palau|PNG|Papua New Guinea|POL|Poland|PRI|Puerto Rico|PRK|Democratic People's Republic of Korea|PRT|Portugal|PRY|Paraguay|PSE|Palestine, State of|PYF|French Polynesia|QAT|Qatar|REU|Réunion|ROU|Romania|RUS|Russian Federation|RWA|Rwanda|SAU|Saudi Arabia|SDN|Sudan|SEN|Senegal|SGP|Singapore|SGS|South Georgia and the South Sandwich Islands|SHN|Saint Helena, Ascension and Tristan da Cunha|SJM|Svalbard and Jan Mayen|SLB|Solomon Islands|SLE|Sierra Leone|SLV|El Salvador|SMR|San Marino|SOM|Somalia|SPM|Saint Pierre and Miquelon|SRB|Serbia|SSD|South Sudan|STP|Sao Tome and Principe|SUR|Suriname|SVK|Slovakia|SVN|Slovenia|SWE|Sweden|SWZ|Eswatini|SXM|Sint Maarten (Dutch part)|SYC|Seychelles|SYR|Syrian Arab Republic|TCA|Turks and Caicos Islands|TCD|Chad|TGO|Togo|THA|Thailand|TJK|Tajikistan|TKL|Tokelau|TKM|Turkmenistan|TLS|Timor-Leste|TON|Tonga|TTO|Trinidad and Tobago|TUN|Tunisia|TUR|Turkey|TUV|Tuvalu|TWN|Taiwan|TZA|Tanzania|UGA|Uganda|UKR|Ukraine|UMI|United States Minor Outlying Islands|URY|Uruguay|USA|USA|UZB|Uzbekistan|VAT|Holy See|VCT|Saint Vincent and the Grenadines|VEN|Venezuela|VGB|Virgin Islands (British)|VIR|Virgin Islands (U.S.)|VNM|Viet Nam|VUT|Vanuatu|WLF|Wallis and Futuna|WSM|Samoa|YEM|Yemen|ZAF|South Africa|ZMB|Zambia|ZWE|Zimbabwe".Split("|"c)
        ' These static arrays have 251 slots (0 to 250) and keep their contents across calls, so
        ' the number of pairs in cCodes must not exceed that.
        Static cCodesFromCrystalWeaver As String() = New String(250) {}
        Static cCodeNames As String() = New String(250) {}
        ' iCodesFromCI starts as the identity mapping. After the sort, it maps each sorted
        ' position back to the original pair index used for cCodeNames.
        Static iCodesFromCI(250) As Integer
        ' Counts the filled pairs; it is incremented only during the one-time fill guarded by
        ' bSorted.
        Static iCodesFromCW As Integer
        Static bSorted As Boolean

        Dim i As Integer
        ' Builds the tables once, on the first call; every later call skips straight to the
        ' search.
        If Not bSorted Then
            ' UBound is one less than the entry count, so for k pairs it is 2k-1 and n becomes
            ' k-1, the last pair index; for example, 3 pairs give UBound 5 and n = 2.
            Dim n As Integer = CInt((UBound(cCodes) - 1) / 2)
            i = 0
            Do While i <= n
                cCodesFromCrystalWeaver(i) = cCodes(2 * i)
                cCodeNames(i) = cCodes(2 * i + 1)
                iCodesFromCI(i) = i
                iCodesFromCW += 1
                i += 1
            Loop
            ' Sorts the codes together with the index array, so cCodeNames can stay in its
            ' original order and still be reached through the index.
            Sort.QuickSortStringsViaIndex(cCodesFromCrystalWeaver, iCodesFromCI, 1, iCodesFromCW)
            bSorted = True
        End If
        ' The search uses the same bounds and index array as the sort, so the two calls must be
        ' kept in step.
        i = Sort.i_FastFindStringInIndexSortedList(sCodeToFind, cCodesFromCrystalWeaver, iCodesFromCI, 1, iCodesFromCW)
        If i < 1 Then
            Return ""
        End If
        ' Maps the found sorted position to the original pair index, then reads the name at that
        ' index.
        Return cCodeNames(iCodesFromCI(i))
    End Function
    ''' <summary>
    ''' Normalizes a free-text country or address fragment. Branches are tried in order and the
    ''' first match wins, so moving a check can change results.
    ''' </summary>
    Public Function s_CleanCountryPmc(sCountry As String) As String
        ' These characters are trimmed from both ends only; for example, "12345 Germany;" becomes
        ' "Germany".
        Dim c_cCharsToNuke As Char() = {" "c, "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, ";"c, ","c, "-"c}
        Dim iTemp As Integer
        Dim sTemp As String
        ' A single Replace pass halves runs of spaces rather than collapsing them fully: four
        ' spaces become two.
        If sCountry.IndexOf("  ") >= 0 Then
            sCountry = sCountry.Replace("  ", " ")
        End If
        sCountry = sCountry.Trim(c_cCharsToNuke)
        ' Exact three-letter input is tried as a table code first. UAE and ROC are not codes in
        ' that table, so they are handled here.
        If sCountry.Length = 3 Then
            sTemp = s_CountryFromThreeLetterAlphaCode(sCountry)
            If sTemp <> "" Then
                Return sTemp
            End If
            If sCountry = "UAE" Then
                Return "United Arab Emirates"
            End If
            If sCountry = "ROC" Then
                Return "Taiwan"
            End If
        End If
        ' IndexOf with a string argument is case-sensitive, which is why upper-case spellings get
        ' their own branches below. This first check uses a curly apostrophe and the next one a
        ' straight apostrophe. The mainland phrasings come before the Taiwan checks, and "Taiwan"
        ' comes before plain "China", so "Taipei, Taiwan, China" yields Taiwan.
        If sCountry.IndexOf("People’s Republic of China") >= 0 Then
            Return "China"
        ElseIf sCountry.IndexOf("People's Republic of China") >= 0 Then
            Return "China"
        ElseIf sCountry.IndexOf("Peoples Republic of China") >= 0 Then
            Return "China"
        ElseIf sCountry.IndexOf("P.R. China") >= 0 Then
            Return "China"
        ElseIf sCountry.IndexOf("PR China") >= 0 Then
            Return "China"
        ElseIf sCountry = "Republic of China" Then
            Return "Taiwan"
        ElseIf sCountry.IndexOf("R.O.C") >= 0 Then
            Return "Taiwan"
        ElseIf sCountry.IndexOf("Taiwan") >= 0 Then
            Return "Taiwan"
        ElseIf sCountry.IndexOf("China") >= 0 Then
            Return "China"
        ElseIf sCountry.IndexOf("CHINA") >= 0 Then
            Return "China"
        ElseIf sCountry = "US" Then
            Return "USA"
        End If
        ' iTemp holds where "United State" starts. Position 3 covers a two-letter prefix plus a
        ' space, as in "NY United States". Other positions without "of America" fall through to
        ' the checks below.
        iTemp = sCountry.IndexOf("United State")
        If iTemp >= 0 Then
            If sCountry.IndexOf("United States of America") >= 0 Then
                Return "USA"
            ElseIf sCountry = "United States" Then
                Return "USA"
            ElseIf sCountry = "United State of America" Then
                Return "USA"
            ElseIf iTemp = 3 Then
                Return "USA"
            End If
        End If

        If sCountry = "UnitedStates" Then
            Return "USA"
        ElseIf sCountry = "UNITED STATES" Then
            Return "USA"
        ElseIf sCountry = "Estados Unidos" Then
            Return "USA"
        ElseIf b_AddressIsUsStateCode(sCountry) Then
            Return "USA"
        ElseIf b_AddressMentionsUsState(sCountry) Then
            Return "USA"
        ElseIf b_AddressIsUsStateAbbreviation(sCountry) Then
            Return "USA"
        ElseIf sCountry.IndexOf("U.S.A") >= 0 Then
            Return "USA"
        ElseIf sCountry.IndexOf("USA") >= 0 Then
            Return "USA"
        ElseIf sCountry.IndexOf("Estados Unidos de Am") >= 0 Then
            Return "USA"


        ElseIf sCountry.IndexOf("Alg&#xE9;rie") >= 0 Then
            Return "Algeria"
        ElseIf sCountry.IndexOf("Algerie") >= 0 Then
            Return "Algeria"
        ElseIf sCountry.IndexOf("Argentina") >= 0 Then
            Return "Argentina"
        ElseIf sCountry.IndexOf("Australia") >= 0 Then
            Return "Australia"
        ElseIf sCountry.IndexOf("AUSTRALIA") >= 0 Then
            Return "Australia"
        ElseIf sCountry.IndexOf("Austria") >= 0 Then
            Return "Austria"
        ElseIf sCountry.IndexOf("Bangladesh") >= 0 Then
            Return "Bangladesh"
        ElseIf sCountry.IndexOf("Belgium") >= 0 Then
            Return "Belgium"
        ElseIf sCountry.IndexOf("Brazil") >= 0 Then
            Return "Brazil"
        ElseIf sCountry.IndexOf("BRAZIL") >= 0 Then
            Return "Brazil"
        ElseIf sCountry.IndexOf("Czech") >= 0 Then
            Return "Czech Republic"
        ElseIf sCountry.IndexOf("Canada") >= 0 Then
            Return "Canada"
        ElseIf sCountry.IndexOf("Egypt") >= 0 Then
            Return "Egypt"
        ElseIf sCountry.IndexOf("Ethiopia") >= 0 Then
            Return "Ethiopia"
        ElseIf sCountry.IndexOf("France") >= 0 Then
            Return "France"
        ElseIf sCountry.IndexOf("Germany") >= 0 Then
            Return "Germany"
        ElseIf sCountry.IndexOf("GERMANY") >= 0 Then
            Return "Germany"
        ElseIf sCountry.IndexOf("Deutschland") >= 0 Then
            Return "Germany"

        ElseIf sCountry.IndexOf("Greece") >= 0 Then
            Return "Greece"
        ElseIf sCountry.IndexOf("Hong Kong") >= 0 Then
            Return "Hong Kong"
        ElseIf sCountry.IndexOf("India ") >= 0 Then
            Return "India"
        ElseIf sCountry.IndexOf("India") >= 0 AndAlso sCountry.IndexOf("India") >= sCountry.Length - 6 Then

            Return "India"
        ElseIf sCountry.IndexOf("INDIA") >= 0 AndAlso sCountry.IndexOf("INDIA") >= sCountry.Length - 6 Then
            Return "India"
        ElseIf sCountry.IndexOf("Indonesia") >= 0 Then
            Return "Indonesia"
        ElseIf sCountry.IndexOf("Republic of Ireland") >= 0 Then
            Return "Ireland"
        ElseIf sCountry.IndexOf("Israel") >= 0 Then
            Return "Israel"
        ElseIf sCountry.IndexOf("ITALY") >= 0 Then
            Return "Italy"
        ElseIf sCountry.IndexOf("Italy") >= 0 Then
            Return "Italy"
        ElseIf sCountry.IndexOf("Iran") >= 0 Then
            Return "Iran"
        ElseIf sCountry.IndexOf("Japan") >= 0 Then
            Return "Japan"

        ElseIf sCountry.IndexOf("Malaysia") >= 0 Then
            Return "Malaysia"
        ElseIf sCountry.IndexOf("M&#xE9;xico") >= 0 Then
            Return "Mexico"
        ElseIf sCountry.IndexOf("Mexico") >= 0 Then
            Return "Mexico"
        ElseIf sCountry.IndexOf("Netherlands") >= 0 Then
            Return "The Netherlands"
        ElseIf sCountry.IndexOf("Nederland") >= 0 Then
            Return "The Netherlands"
        ElseIf sCountry.IndexOf("Nigeria") >= 0 Then
            Return "Nigeria"
        ElseIf sCountry.IndexOf("Norway") >= 0 Then
            Return "Norway"
        ElseIf sCountry.IndexOf("Austria") >= 0 Then
            Return "Austria"
        ElseIf sCountry.IndexOf("&#xD6;sterreich") >= 0 Then
            Return "Austria"
        ElseIf sCountry.IndexOf("Oman") >= 0 Then
            Return "Oman"
        ElseIf sCountry.IndexOf("Pakistan") >= 0 Then
            Return "Pakistan"
        ElseIf sCountry.IndexOf("Palestine") >= 0 Then
            Return "Palestine"
        ElseIf sCountry.IndexOf("Per&#xFA") >= 0 Then
            Return "Peru"
        ElseIf sCountry.IndexOf("Philippines") >= 0 Then
            Return "Philippines"
        ElseIf sCountry.IndexOf("Poland") >= 0 Then
            Return "Poland"
        ElseIf sCountry.IndexOf("Russia") >= 0 Then
            Return "Russia"
        ElseIf sCountry.IndexOf("Serbia") >= 0 Then
            Return "Serbia"
        ElseIf sCountry.IndexOf("S&#xE9;n&#xE9;gal") >= 0 Then
            Return "Senegal"
        ElseIf sCountry.IndexOf("Singapore") >= 0 Then
            Return "Singapore"
        ElseIf sCountry.IndexOf("South Africa") >= 0 Then
            Return "South Africa"
        ElseIf sCountry.IndexOf("Korea") >= 0 Then
            If sCountry.IndexOf("North Korea") >= 0 Then
                Return "North Korea"
            ElseIf sCountry.IndexOf("Democratic People") >= 0 Then
                Return "North Korea"
            Else
                Return "South Korea"
            End If

        ElseIf sCountry.IndexOf("Espa&#xF1;a") >= 0 Then
            Return "Spain"
        ElseIf sCountry.IndexOf("España") >= 0 Then
            Return "Spain"
        ElseIf sCountry.IndexOf("Spain") >= 0 Then
            Return "Spain"
        ElseIf sCountry.IndexOf("SPAIN") >= 0 Then
            Return "Spain"
        ElseIf sCountry.IndexOf("Sweden") >= 0 Then
            Return "Sweden"
        ElseIf sCountry.IndexOf("Switzerland") >= 0 Then
            Return "Switzerland"
        ElseIf sCountry.IndexOf("Schweiz") >= 0 Then
            Return "Switzerland"
        ElseIf sCountry.IndexOf("Saudi Arabia") >= 0 Then
            Return "Saudi Arabia"
        ElseIf sCountry.IndexOf("Syria") >= 0 Then
            Return "Syria"
        ElseIf sCountry.IndexOf("Tanzania") >= 0 Then
            Return "Tanzania"
        ElseIf sCountry.IndexOf("Thailand") >= 0 Then
            Return "Thailand"
        ElseIf sCountry.IndexOf("Tunisi") >= 0 Then
            Return "Tunisia"
        ElseIf sCountry.IndexOf("Turkey") >= 0 Then
            Return "Turkey"

        ElseIf sCountry.IndexOf(" UK") >= 0 Then
            Return "UK"
        ElseIf sCountry.IndexOf("UK ") = 0 Then
            Return "UK"
        ElseIf sCountry = "U.K." Then
            Return "UK"
        ElseIf sCountry = "U.K" Then
            Return "UK"
        ElseIf sCountry.IndexOf("United Kingdom") >= 0 AndAlso sCountry.IndexOf("United Kingdom") >= sCountry.Length - 14 Then

            Return "UK"
        ElseIf sCountry.IndexOf("UnitedKingdom") >= 0 AndAlso sCountry.IndexOf("UnitedKingdom") >= sCountry.Length - 14 Then
            Return "UK"
        ElseIf sCountry.IndexOf("Wales") >= 0 Then
            Return "UK"
        ElseIf sCountry.IndexOf("Scotland") >= 0 Then
            Return "UK"
        ElseIf sCountry.IndexOf("Northern Ireland") >= 0 Then
            Return "UK"
        ElseIf sCountry.IndexOf("England") >= 0 AndAlso sCountry.IndexOf("New England") < 0 Then
            Return "UK"

        ElseIf sCountry.IndexOf("United Arab Emirates") >= 0 Then
            Return "United Arab Emirates"
        End If

        ' Handles a trailing two-letter upper-case token after the first space. For "Boston, MA"
        ' (length 10) the first space is at 7 = 10-3, giving "MA". "New York NY" fails because its
        ' first space is at 3.
        If sCountry.Length > 4 Then
            If (sCountry.IndexOf(" ") = sCountry.Length - 3) Then
                Dim sState As String = sCountry.Substring(sCountry.Length - 2)
                If (sState = sState.ToUpper) Then
                    If b_AddressIsUsStateCode(sState) Then
                        Return "USA"
                    ElseIf sState = "UK" Then
                        Return "UK"
                    End If
                End If
            End If
        End If

        Dim sCountryCode As String
        ' Two-letter input, and a two-letter prefix followed by a space, are uppercased and passed
        ' to the two-letter country lookup; an empty result lets the search continue.
        If sCountry.Length = 2 Then
            sCountryCode = sCountry.ToUpper
            sTemp = Countries.s_MatchTwoLetterCodeToCountry(sCountryCode)
            If Not sTemp = "" Then
                Return sTemp
            End If
        End If


        If sCountry.IndexOf(" ") = 2 Then
            sCountryCode = sCountry.Substring(0, 2).ToUpper
            sTemp = Countries.s_MatchTwoLetterCodeToCountry(sCountryCode)
            If Not sTemp = "" Then
                Return sTemp

            End If
        End If

        ' Text between <state> and </state> is trimmed, uppercased and tried as a two-letter code.
        Const cStateTag As String = "<state>"
        iTemp = sCountry.IndexOf(cStateTag)
        If iTemp >= 0 Then
            Dim sAbbrev As String = s_TextInMiddle(sCountry, cStateTag, "</state>").Trim
            If sAbbrev <> "" Then
                sCountryCode = sAbbrev.ToUpper
                sTemp = Countries.s_MatchTwoLetterCodeToCountry(sCountryCode)
            End If
            If sTemp <> "" Then
                Return sTemp

            End If
        End If
        ' City names, and then state or region names, are tried before giving up.
        sTemp = Countries.s_MatchCityName(sCountry)
        If sTemp <> "" Then
            Return sTemp

        End If
        sTemp = Countries.s_MatchStateOrRegionName(sCountry)
        If sTemp <> "" Then
            Return sTemp

        End If

        ' Author-note phrases yield an empty string; any other unmatched text is returned as
        ' cleaned, not blanked.
        If sCountry.IndexOf("Lead Contact") >= 0 Then
        ElseIf sCountry.IndexOf("Lead contact") >= 0 Then
        ElseIf sCountry.IndexOf("authors contributed") >= 0 Then
        Else
            Return sCountry
        End If
        Return ""
    End Function
End Module
