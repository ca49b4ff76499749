Namespace Picture.ColorProfile
''' <summary>
''' List of color profile manufacturers.
''' </summary>
Public Class Manufacturer
    ''' <summary>
    ''' Entry is one row of the lookup table: a CMM key that is matched against the signature, plus
    ''' the numeric ID, display name and country returned for that key. It is Protected, so only
    ''' this class and classes derived from it can see the rows.
    ''' </summary>
    Protected Class Entry
        ''' <summary>
        ''' CMM is the key that Compare tests with String.Equals. A match needs the very same
        ''' characters in the same case and at the same length, since nothing trims or pads either
        ''' side.
        ''' </summary>
        Public CMM As String
        ''' <summary>
        ''' ID is passed out unchanged by the ID property for the matched row. Nothing in this class
        ''' derives it from CMM or checks the two against each other.
        ''' </summary>
        Public ID As UInt32
        ''' <summary>
        ''' Name is what Description returns when this row matches. It replaces the signature text
        ''' entirely rather than being added to it.
        ''' </summary>
        Public Name As String
        ''' <summary>
        ''' The Country property returns this value. A row whose initializer leaves Country out
        ''' keeps the enum's default value, which is not necessarily Country.Unknown.
        ''' </summary>
        Public Country As Country
    End Class

    ''' <summary>
    ''' _Items is Shared and built once, so every Manufacturer instance searches this same array.
    ''' The order of rows matters because the lookup takes the first row whose CMM matches: when one
    ''' CMM appears in several rows, only the earliest of them is ever returned. The rows are not
    ''' sorted and the search is linear, so a lookup costs one comparison per row until a match is
    ''' found or the end is reached.
    ''' </summary>
    Protected Shared _Items() As Entry =
                 {New Entry With {.CMM = "0ŧȰͱ", .ID = 878981744UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "Ełɏ̀", .ID = 1094798657UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Eŀɇ͓", .ID = 1094927698UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "EŀɎ͕", .ID = 1094929492UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Eŀɖ͈", .ID = 1094931529UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EŇɃ͓", .ID = 1094992210UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EŇɀ̈́", .ID = 1094992453UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EŇɋ̡", .ID = 1094994208UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EńɄ̀", .ID = 1095190081UI, .Name = "", .Country = Country.BEL},
                  New Entry With {.CMM = "Eŏɏͅ", .ID = 1095519556UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Eŏɒ͒", .ID = 1095520339UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Eŏɕ" & ChrW(&H34F), .ID = 1095522126UI, .Name = "", .Country = Country.FRA},
                  New Entry With {.CMM = "EŎɖ͈", .ID = 1095586889UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EŌɁ̡", .ID = 1095713568UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EœɃ͆", .ID = 1095778631UI, .Name = "DŴɢͥѮ", .Country = Country.USA},
                  New Entry With {.CMM = "Eœɒ͍", .ID = 1095782476UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "EŐɖ̡", .ID = 1095980064UI, .Name = "Bőɕ", .Country = Country.USA},
                  New Entry With {.CMM = "EŗȤ͕", .ID = 1096033876UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Fłɇ͍", .ID = 1111573836UI, .Name = "", .Country = Country.ITA},
                  New Entry With {.CMM = "fŦɰͦ", .ID = 1650815591UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "fŊɁ͂", .ID = 1648968515UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "FőɁ͎", .ID = 1112687439UI, .Name = "", .Country = Country.BEL},
                  New Entry With {.CMM = "Főɉ͑", .ID = 1112689488UI, .Name = "", .Country = Country.AUS},
                  New Entry With {.CMM = "Főɍ͕", .ID = 1112690516UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "FŖɎ͍", .ID = 1112886348UI, .Name = "FŶɮͭ", .Country = Country.USA},
                  New Entry With {.CMM = "FŖɑ̡", .ID = 1112888096UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GĮɋ͕", .ID = 1127041364UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Głɏ͓", .ID = 1128353106UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GłɌ͎", .ID = 1128353359UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Głɐ͓", .ID = 1128354386UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Głɑ͈", .ID = 1128354633UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "GŁɗ͒", .ID = 1128420691UI, .Name = "", .Country = Country.AUS},
                  New Entry With {.CMM = "GņɎ̡", .ID = 1128614944UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "", .ID = 1128615032UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "gŦɻͥ", .ID = 1667594596UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gńɑ̡", .ID = 1128747808UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "Gŋɏ̡", .ID = 1128811808UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŊɅ͍", .ID = 1128875852UI, .Name = "", .Country = Country.GBR},
                  New Entry With {.CMM = "GŊɖ͈", .ID = 1128879177UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŏȲ̱", .ID = 1129066544UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gŏɋ͐", .ID = 1129072977UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "gůɱͱ", .ID = 1668051824UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŎɁ͎", .ID = 1129136975UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŎɫ͙", .ID = 1129146712UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŌɎ͎", .ID = 1129270351UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŌɏ͑", .ID = 1129270608UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŌɏͱ", .ID = 1129270640UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŌɌ͓", .ID = 1129270866UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŌɐͅ", .ID = 1129271876UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gœɓ̡", .ID = 1129337120UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gœɐ͎", .ID = 1129337423UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "GőɌ̡", .ID = 1129467424UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gŗɚ̡", .ID = 1129601056UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Gŕɋ͒", .ID = 1129728339UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "GŔɁ̡", .ID = 1129792288UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "@łɐ͈", .ID = 1145131593UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@łɖ̀", .ID = 1145132097UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŀɒ̡", .ID = 1145262112UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŀɐ͂", .ID = 1145262659UI, .Name = "", .Country = Country.KOR},
                  New Entry With {.CMM = "@ņɎ͍", .ID = 1145392204UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŊɁ̡", .ID = 1145652000UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŊɁ͎", .ID = 1145652047UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŊɅ͈", .ID = 1145653065UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŏȤ͂", .ID = 1145841219UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@œɎ͆", .ID = 1146113095UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@ŐȢ̡", .ID = 1146298400UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "`ŰȢ̡", .ID = 1685266464UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "@Őɍ͍", .ID = 1146310476UI, .Name = "", .Country = Country.KOR},
                  New Entry With {.CMM = "@Ŗɒ" & ChrW(&H34F), .ID = 1146441806UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "`Ŷɲͯ", .ID = 1685418094UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "AŪɸͮ", .ID = 1164540527UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Aœɑ͎", .ID = 1162892111UI, .Name = "@Ŵɰͭѯ", .Country = Country.Unknown},
                  New Entry With {.CMM = "AŐɉ͎", .ID = 1163086671UI, .Name = "", .Country = Country.BEL},
                  New Entry With {.CMM = "Aŗɐ͈", .ID = 1163153993UI, .Name = "", .Country = Country.KOR},
                  New Entry With {.CMM = "Aŕɇ͓", .ID = 1163281746UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "BłɎ͂", .ID = 1178684483UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "BŅȢ̡", .ID = 1179000864UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "BŅɇ͈", .ID = 1179010377UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "bťɧͨ", .ID = 1717986665UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "", .ID = 1718383992UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Bōɐͅ", .ID = 1179537988UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "BŌɐ̀", .ID = 1179603521UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "BŌɐ̈́", .ID = 1179603525UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "BœȠ̣", .ID = 1179658794UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "BœɃ̡", .ID = 1179664672UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "BŖɈ͈", .ID = 1179994697UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "BśȢ̡", .ID = 1180180512UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "CŀɁ̡", .ID = 1195590432UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Cńɑ͍", .ID = 1195856716UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "CŎɀ̡", .ID = 1196245536UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "CŎɅ̡", .ID = 1196246816UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "CŌɎͅ", .ID = 1196379204UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Cŗɏ̓", .ID = 1196707138UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "CŕɁ̡", .ID = 1196835616UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "CŔȰ͊", .ID = 1196896843UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Lŀɋ̡", .ID = 1212369184UI, .Name = "KŁɈ", .Country = Country.USA},
                  New Entry With {.CMM = "LŇɏ̡", .ID = 1212435744UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "Lņɐ͌", .ID = 1212502605UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "LŊɖ̀", .ID = 1212765249UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "LŪɖͨ", .ID = 1214862441UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "LœȢ̡", .ID = 1213210656UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "LŗɁ̡", .ID = 1213481760UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "MŁɏ̡", .ID = 1229081888UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "MŇɌ͕", .ID = 1229213268UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "Mŧɬ͵", .ID = 1231318644UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "MņɁ̡", .ID = 1229275936UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "MŊɛ̀", .ID = 1229543745UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Mňɇ͆", .ID = 1229669703UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "MŎɃ͆", .ID = 1229799751UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "MŎɋ̡", .ID = 1229801760UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Mŭɡ͠", .ID = 1231971169UI, .Name = "", .Country = Country.GBR},
                  New Entry With {.CMM = "Mōɖ͂", .ID = 1229870147UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Mōɖ͓", .ID = 1229870162UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "MŌɁ͎", .ID = 1229931343UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Mœɑ̡", .ID = 1230000928UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Mőɋ͒", .ID = 1230129491UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "MűɫͲ", .ID = 1232234867UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "műɫͲ", .ID = 1769105779UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "MŐɎ̡", .ID = 1230195744UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Mŕɏ̡", .ID = 1230392608UI, .Name = "JŔɌ", .Country = Country.USA},
                  New Entry With {.CMM = "MŔɃ͕", .ID = 1230455124UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "NŐɄ͕", .ID = 1246971476UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "NŕɁ̡", .ID = 1247167264UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Ołɐ͕", .ID = 1262572116UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "OŢɰ͵", .ID = 1264677492UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "oŢɰ͵", .ID = 1801548404UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "OŅɁ̡", .ID = 1262895904UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "OŏɊ̡", .ID = 1263290400UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "OŎɊͅ", .ID = 1263355972UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "OōɁ̀", .ID = 1263420225UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "OŌɆ̀", .ID = 1263486017UI, .Name = "NūɧͣѪ", .Country = Country.USA},
                  New Entry With {.CMM = "OŚɍ͂", .ID = 1264144195UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "HŀɃ͆", .ID = 1279476039UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "HŀɁͅ", .ID = 1279476548UI, .Name = "", .Country = Country.GBR},
                  New Entry With {.CMM = "HŇɃ͊", .ID = 1279541579UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "HņɃͅ", .ID = 1279607108UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Hņɚ͌", .ID = 1279613005UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "HŊɌ͊", .ID = 1279872587UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "HŊɌ͎", .ID = 1279872591UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "HŊɖ̈́", .ID = 1279874117UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IłɅ͂", .ID = 1296123715UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IłɅ͈", .ID = 1296123721UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IłɌ" & ChrW(&H34F), .ID = 1296125518UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɁ" & ChrW(&H34F), .ID = 1296646990UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɁ͓", .ID = 1296646994UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɁ͗", .ID = 1296646998UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɌ͎", .ID = 1296649807UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɖ͒", .ID = 1296651347UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŊɖͲ", .ID = 1296651379UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŪɶͲ", .ID = 1298756723UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "IōɎ͕", .ID = 1296976980UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŌɆ͆", .ID = 1297040455UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŌɌ͈", .ID = 1297043017UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŌɌ͒", .ID = 1297043027UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŌɐ͒", .ID = 1297044051UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "IŌɖ͈", .ID = 1297044553UI, .Name = "", .Country = Country.FIN},
                  New Entry With {.CMM = "IŖɖ͎", .ID = 1297437775UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "JłɌ̀", .ID = 1312902721UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "JņɁ̡", .ID = 1313162016UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Jņɚ͑", .ID = 1313167440UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "JŊɑ͒", .ID = 1313428307UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Jňɍ" & ChrW(&H34F), .ID = 1313558350UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "kšȶͥ", .ID = 1868706916UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "kšɫ͢", .ID = 1868720483UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "Kŀɇ̡", .ID = 1329808672UI, .Name = "", .Country = Country.NLD},
                  New Entry With {.CMM = "Kŀɇ͂", .ID = 1329808707UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Kňɋ̡", .ID = 1330333984UI, .Name = "Lũɨ", .Country = Country.USA},
                  New Entry With {.CMM = "Kňɋͅ", .ID = 1330334020UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Kňɋ͑", .ID = 1330334032UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Kŏɋ͗", .ID = 1330399574UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Kŏɛ͌", .ID = 1330403661UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Kōɛ͙", .ID = 1330534744UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Kœɖ͈", .ID = 1330664521UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "TłɁ͊", .ID = 1346454347UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "TłɌ̀", .ID = 1346457153UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "TłɌ͕", .ID = 1346457172UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "TŁɌ̡", .ID = 1346522656UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "TŅɗ̡", .ID = 1346786592UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Tŋɋ͍", .ID = 1346914636UI, .Name = "", .Country = Country.NLD},
                  New Entry With {.CMM = "Tōɖ͙", .ID = 1347310680UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "TŌɬͤ", .ID = 1347382885UI, .Name = "", .Country = Country.DNK},
                  New Entry With {.CMM = "Tőɇ͌", .ID = 1347568973UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Tőɋ" & ChrW(&H34F), .ID = 1347569998UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Tőɋ͑", .ID = 1347570000UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Uŏɗ͙", .ID = 1363957080UI, .Name = "", .Country = Country.HKG},
                  New Entry With {.CMM = "UŎɑ̡", .ID = 1364022048UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "UœɁͅ", .ID = 1364214596UI, .Name = "", .Country = Country.SWE},
                  New Entry With {.CMM = "UŖɃͅ", .ID = 1364541764UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = ChrW(&H50C0) & "Ő189", .ID = 1903518329UI, .Name = "[żɪ;Ѿԥٗݢࡰ७", .Country = Country.FRA},
                  New Entry With {.CMM = "UŖɏ̈́", .ID = 1364544837UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "VłɆ͈", .ID = 1380009033UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "", .ID = 1380205688UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "VŇɅ̡", .ID = 1380206368UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "VņɆ͌", .ID = 1380271181UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "VņɎ͈", .ID = 1380273225UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Vńɏ͒", .ID = 1380404563UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "VŊɁ͎", .ID = 1380533071UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "VōɎͅ", .ID = 1380863044UI, .Name = "", .Country = Country.FRA},
                  New Entry With {.CMM = "VŌɛ̀", .ID = 1380931905UI, .Name = "Wūɺͣѭ", .Country = Country.USA},
                  New Entry With {.CMM = "VœɁ̡", .ID = 1380991776UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "VŗɎ̡", .ID = 1381256224UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "Włɏ͑", .ID = 1396788560UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Włɏ͒", .ID = 1396788563UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "WłɌ͕", .ID = 1396788820UI, .Name = "", .Country = Country.ESP},
                  New Entry With {.CMM = "Wŀɋ͕", .ID = 1396918612UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "WŠɫ͵", .ID = 1399023988UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "wŠɫ͵", .ID = 1935894900UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "Wŀɐ" & ChrW(&H34F), .ID = 1396920910UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "wŠɰͯ", .ID = 1935897198UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "WŇɒ̡", .ID = 1396985888UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "Wŧɲ̡", .ID = 1399091232UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "wŧɲ̡", .ID = 1935962144UI, .Name = "", .Country = Country.ISR},
                  New Entry With {.CMM = "WņɁ̡", .ID = 1397048096UI, .Name = "", .Country = Country.KOR},
                  New Entry With {.CMM = "Wņɋ͊", .ID = 1397049675UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Wņɋͪ", .ID = 1397049707UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Wńɗ͘", .ID = 1397183833UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "WŋɃ͓", .ID = 1397244242UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "WŊɁ͂", .ID = 1397310275UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "wŪɵͨ", .ID = 1936291689UI, .Name = "", .Country = Country.IDN},
                  New Entry With {.CMM = "WŌɌ͘", .ID = 1397706329UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "", .ID = 1399811705UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "WœɁ͍", .ID = 1397769036UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "WŗɃ͓", .ID = 1398030674UI, .Name = "Wŷɣͳ", .Country = Country.USA},
                  New Entry With {.CMM = "WŗɁ̡", .ID = 1398031136UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PłɎ͎", .ID = 1413565519UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PłɌͅ", .ID = 1413566020UI, .Name = "QťɭͦѸ", .Country = Country.USA},
                  New Entry With {.CMM = "Płɖ͔", .ID = 1413567573UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Płɚ̀", .ID = 1413568577UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŇɑ̡", .ID = 1413763872UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "PņɁ͎", .ID = 1413825359UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PņɅ͓", .ID = 1413826386UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Pņɉ͕", .ID = 1413827412UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŊȢ̡", .ID = 1414078496UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŎɉ͓", .ID = 1414351698UI, .Name = "", .Country = Country.GBR},
                  New Entry With {.CMM = "PŌɑ͉", .ID = 1414484808UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŌɑ͉", .ID = 88405304UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŌɖ͊", .ID = 1414485067UI, .Name = "", .Country = Country.JPN},
                  New Entry With {.CMM = "Pőɋ͔", .ID = 1414678869UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Pŗɚ̡", .ID = 1414813728UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Pŕɏ̡", .ID = 1414941984UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "PŔȢ̡", .ID = 1414996000UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Qŏɑ͙", .ID = 1431065432UI, .Name = "", .Country = Country.TWN},
                  New Entry With {.CMM = "Qōɋ͒", .ID = 1431193939UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "Qŗɘ͇", .ID = 1431591494UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "Rłɐ͈", .ID = 1447121481UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "RŊɇ͖", .ID = 1447642455UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "RŊɑ͍", .ID = 1447646028UI, .Name = "", .Country = Country.ITA},
                  New Entry With {.CMM = "SłɌ͆", .ID = 1463897671UI, .Name = "SŢɬͦ", .Country = Country.USA},
                  New Entry With {.CMM = "Sŏɀ͓", .ID = 1464615506UI, .Name = "", .Country = Country.GBR},
                  New Entry With {.CMM = "SŗɅ̳", .ID = 1465141042UI, .Name = "", .Country = Country.NLD},
                  New Entry With {.CMM = "SŚɑ̈́", .ID = 1465471813UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "\ņɐ͙", .ID = 1480938072UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "\őɋ͕", .ID = 1481787732UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "}Żɻͬ", .ID = 2037938541UI, .Name = "", .Country = Country.DEU},
                  New Entry With {.CMM = "^ĲȰ̲", .ID = 1513173555UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "^Ŧɠͳ", .ID = 1516593778UI, .Name = "", .Country = Country.FRA},
                  New Entry With {.CMM = "^őɃ" & ChrW(&H34F), .ID = 1515340110UI, .Name = "", .Country = Country.USA},
                  New Entry With {.CMM = "7ıɀ͕", .ID = 858931796UI, .Name = ""},
                  New Entry With {.CMM = "Eŀɏ͒", .ID = 1094992453UI, .Name = ""},
                  New Entry With {.CMM = "EŇɀ̈́", .ID = 1094992453UI, .Name = ""},
                  New Entry With {.CMM = "Eœɒ͍", .ID = 1095782476UI, .Name = ""},
                  New Entry With {.CMM = "Eųɲͭ", .ID = 1097887852UI, .Name = ""},
                  New Entry With {.CMM = "eųɲͭ", .ID = 1634758764UI, .Name = ""},
                  New Entry With {.CMM = "eűɥͭ", .ID = 1634887532UI, .Name = ""},
                  New Entry With {.CMM = "Gŀɏ͒", .ID = 1128484179UI, .Name = "Fťɭͭѯ"},
                  New Entry With {.CMM = "AŅɋ̡", .ID = 1162234144UI, .Name = "FńɈ"},
                  New Entry With {.CMM = "BŅȢ̡", .ID = 1179000864UI, .Name = ""},
                  New Entry With {.CMM = "Lŀɏ͌", .ID = 1212370253UI, .Name = ""},
                  New Entry With {.CMM = "LŇɏ̡", .ID = 1212435744UI, .Name = ""},
                  New Entry With {.CMM = "Oŀɏ͒", .ID = 1262701907UI, .Name = ""},
                  New Entry With {.CMM = "hŠɯͲ", .ID = 1818455411UI, .Name = ""},
                  New Entry With {.CMM = "HŪɬͮ", .ID = 1281977956UI, .Name = ""},
                  New Entry With {.CMM = "HŤɭ͒", .ID = 1147629395UI, .Name = ""},
                  New Entry With {.CMM = "Iŀɏ͍", .ID = 1296256324UI, .Name = ""},
                  New Entry With {.CMM = "IŐɄ͕", .ID = 1297303124UI, .Name = ""},
                  New Entry With {.CMM = "Vńɏ͒", .ID = 1380404563UI, .Name = ""},
                  New Entry With {.CMM = "WŊɁ͂", .ID = 1397310275UI, .Name = ""},
                  New Entry With {.CMM = "WŊɅ" & ChrW(&H34F), .ID = 1397311310UI, .Name = "Hűɷͭѩ"},
                  New Entry With {.CMM = "QŀɁ͌", .ID = 1430471501UI, .Name = "Fťɭͭѯ"},
                  New Entry With {.CMM = "~ŠȲ̱", .ID = 2053320752UI, .Name = ""}
                 }

    ''' <summary>
    ''' _Signature holds the CMM text exactly as it was assigned. Compare matches it against the
    ''' table, the CMM getter returns it, and Description falls back to it when no row matches.
    ''' </summary>
    Protected _Signature As String

#Region "Constructors"

    ''' <summary>
    ''' This constructor sets the signature without searching the table. lItemIndex keeps its
    ''' initial -1, so Description, ID and Country take their no-match branches until CMM is
    ''' assigned.
    ''' </summary>
    Public Sub New()
        ' Writing the field rather than the CMM property is what skips the Array.FindIndex call.
        _Signature = ""
    End Sub

    ''' <summary>
    ''' Assigning through the CMM property rather than the field makes this constructor search the
    ''' table at once, so Description, ID and Country are ready right after construction. The
    ''' lItemIndex field initializer runs before this body, so it does not overwrite the index the
    ''' setter stores.
    ''' </summary>
    Public Sub New(ByVal CMM As String)
        Me.CMM = CMM
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' lItemIndex is the position of the matched row in _Items, or -1 when no row matched or no
    ''' lookup has run yet. It belongs to each instance while _Items is shared. Only the CMM setter
    ''' changes it, so the read properties always reflect the signature assigned last.
    ''' </summary>
    Private lItemIndex As Int32 = -1
    ''' <summary>
    ''' Compare is the predicate that Array.FindIndex calls once for each row. It is an instance
    ''' method, so AddressOf Compare is bound to this object and reads this instance's _Signature.
    ''' </summary>
    Protected Function Compare(ByVal Item As Manufacturer.Entry) As Boolean
        ' String.Equals(String) makes an ordinal, case-sensitive comparison. It is called on
        ' _Signature, so a signature of Nothing raises a NullReferenceException here during the
        ' lookup; CMM must therefore be assigned a string, not Nothing.
        Return _Signature.Equals(Item.CMM)
    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets this CMM.
    ''' </summary>
    Public Property CMM() As String
        Get
            ' The getter returns the stored text unchanged, whether or not it matched a row.
            Return _Signature

        End Get
        Set(ByVal value As String)
            ' The field must be stored before the search because Compare reads it. If these two
            ' lines were swapped, the search would match the previous signature instead.
            _Signature = value
            ' Array.FindIndex scans from index 0 and returns the first matching index, or -1 when
            ' none matches. For example, if the new value equals the CMM of the third row,
            ' lItemIndex becomes 2 and the properties read _Items(2). Every assignment replaces
            ' the old index, so an instance reused with a new signature never keeps a stale match.
            lItemIndex = Array.FindIndex(_Items, AddressOf Compare)
        End Set
    End Property

    ''' <summary>
    ''' Gets the manufacturer name. If the manufacturer cannot be determined, it will return the CMM string.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            ' -1 is the no-match marker from FindIndex. Any larger value is a valid index into
            ' _Items, because only FindIndex sets this field.
            If lItemIndex > -1 Then
                ' The matched row's Name is returned as stored, with no fallback to the signature,
                ' so the result depends only on that row.
                Return _Items(lItemIndex).Name
            End If
            ' With no match, the raw signature serves as the description, so an unknown code stays
            ' visible to the caller.
            Return _Signature
        End Get
    End Property
    ''' <summary>
    ''' Return numerical version (ID)
    ''' </summary>
    Public ReadOnly Property ID() As UInt32
        Get
            ' The same -1 guard as in Description decides whether a table row can be read.
            If lItemIndex > -1 Then
                ' The ID comes from the matched row alone and is not computed from the signature
                ' text.
                Return _Items(lItemIndex).ID
            End If
            ' Nothing returned as a UInt32 is that type's default, so an unmatched or
            ' never-looked-up signature reports 0.
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Gets the country where the Manufacturer resides.
    ''' </summary>
    Public ReadOnly Property Country() As Country
        Get
            ' Country uses the same index guard, so all three properties agree on whether a row
            ' matched.
            If lItemIndex > -1 Then
                ' A matched row that did not set Country in its initializer yields the enum's
                ' default value here, not Country.Unknown.
                Return _Items(lItemIndex).Country
            End If
            ' Country.Unknown is returned only when no row matched.
            Return Country.Unknown
        End Get
    End Property

#End Region

End Class
End Namespace
