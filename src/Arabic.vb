''' <summary>
''' Converts romanized Arabic text into Arabic script by running the string through a long, fixed
''' chain of String.Replace calls, where each call sees the output of all earlier ones. MARC8
''' expects text in which each diacritic is a single marker character (the private fields) placed
''' before the letter it marks. UTF8 first re-reads its input through utf8_decode, maps that text's
''' forms of the same marks onto those markers, then runs a parallel chain in which the macron and
''' underdot follow their letter. Within each chain the order of calls is the contract: whole words
''' and long clusters come first, then doubled consonants, digraphs and single letters. Both methods
''' finish with Tashkil, which turns any leftover Latin a, u, i into Arabic short-vowel marks or
''' drops them, depending on use_tashkil.
''' </summary>
Public Class Arabic
    ''' <summary>
    ''' These are the forms the six marks take in text returned by utf8_decode; UTF8 maps each one
    ''' onto the matching marker field below before any rule runs.
    ''' </summary>
    Private Const uAlif As String = "Ê¼"
    Private Const uAyn As String = "Ê»"
    Private Const uAcute As String = "Ì" & ChrW(&H81)
    Private Const uMacron As String = "Ì„"
    Private Const uDotB As String = "Ì£"
    Private Const uSoftSign As String = "Ê¹"

    ''' <summary>
    ''' Marker characters used by both chains as the six diacritics. None of them is an uppercase
    ''' letter, so the ToLower calls in the chains leave them unchanged.
    ''' </summary>
    Private Alif As String = "®"
    Private Ayn As String = "°"
    Private Acute As String = "â"
    Private Macron As String = "å"
    Private DotB As String = "ò"
    Private SoftSign As String = "§"

    ''' <summary>
    ''' Transliterates text whose marks precede their letter. For example, "al-kit" &amp; Macron
    ''' &amp; "ab" without tashkil: the bare article rule gives "الkit" &amp; Macron &amp; "ab",
    ''' Macron &amp; "a" becomes ا, then b, t and k become ب, ت and ك, and Tashkil drops the i,
    ''' giving "الكتاب".
    ''' </summary>
    Public Function MARC8(ByVal Str As String, ByVal use_tashkil As Boolean) As String
        ' Whole words and fixed phrases are replaced first, while capitals still count and before
        ' any general rule can split them into letters.
        Str = Str.Replace("All" & Macron & "ah", "الله")
        Str = Str.Replace("Azhar", "ازهر")

        Str = Str.Replace("bill" & Macron & "ah", "بالله")
        Str = Str.Replace("lill" & Macron & "ah", "لله")

        Str = Str.Replace("Ra" & DotB & "hm" & Macron & "an", "رحمن")

        Str = Str.Replace("h" & Macron & "adh" & Macron & "a", "هذا")
        Str = Str.Replace("h" & Macron & "adhihi", "هذه")
        Str = Str.Replace("dh" & Macron & "alika", "ذلك")

        Str = Str.Replace(Ayn & "amr", "عمرو")

        Str = Str.Replace(DotB & "T" & Macron & "ah" & Macron & "a", "طه")
        Str = Str.Replace("Y" & Macron & "as" & Macron & "in", "يس")


        ' The form followed by the article is tried first, because it ends in ة, while a bare
        ' "iyat " becomes "يت ".
        Str = Str.Replace("iyat al-", "ية ال")
        Str = Str.Replace("iyat ", "يت ")

        Str = Str.Replace("ab" & Macron & "u", "ابو")

        ' Case decides the result here: "Ibn" keeps a leading alif and "ibn" does not. After the
        ' ToLower below, the two can no longer be told apart.
        Str = Str.Replace("Ibn", "ابن")
        Str = Str.Replace("ibn", "بن")

        ' ToLower does not affect Arabic letters already produced, so only the remaining Latin
        ' text is lowercased.
        Str = Str.ToLower

        ' After the article, a short vowel starting the next word is written as a bare alif. For
        ' example, "al-ukht" becomes "الاkht" here and ends as "الاخت".
        Str = Str.Replace("al-i", "الا")
        Str = Str.Replace("al-a", "الا")
        Str = Str.Replace("al-u", "الا")

        ' Hamza clusters that hold Alif are matched before the general vowel and Alif rules, which
        ' would otherwise take them apart, so "mi" & Alif & "ah" yields "مائة".
        Str = Str.Replace("mi" & Alif & "ah", "مائة")
        Str = Str.Replace("mi" & Alif & "at ", "مائة ")
        Str = Str.Replace("mi" & Alif & "at ", "مائة ")
        Str = Str.Replace(Alif & Macron & "iyah", "ئية")
        Str = Str.Replace(Alif & Macron & "iyat ", "ئية ")
        Str = Str.Replace(Macron & "iyah", "ية ")
        Str = Str.Replace(Macron & "iyat ", "ية  ")
        ' The bare article comes after the three article-plus-vowel rules, so that those rules
        ' still see the hyphen.
        Str = Str.Replace("al-", "ال")

        ' Ayn followed by a short vowel is written as ع alone, since short vowels are handled
        ' later by Tashkil.
        Str = Str.Replace(Ayn & "a", "ع")
        Str = Str.Replace(Ayn & "u", "ع")
        Str = Str.Replace(Ayn & "i", "ع")

        Str = Str.Replace(Ayn & Macron & "a", "عا")
        Str = Str.Replace(Ayn & Macron & "u", "عو")
        Str = Str.Replace(Ayn & Macron & "i", "عي")

        ' Long i with hamza: sequences are ordered longest first. Hamza next to i sits on a ya
        ' seat (ئ). At the start of a word, after a space or hyphen, a leading ا is added.
        Str = Str.Replace(Macron & "i" & Alif & "u", "يئ")
        Str = Str.Replace(Macron & "i" & Alif & "ah", "يئة")
        Str = Str.Replace(Macron & "i" & Alif & "at ", "يئة ")
        Str = Str.Replace(Macron & "i" & Alif & "a", "يئ")
        Str = Str.Replace(Alif & Macron & "iy", "ئي")
        Str = Str.Replace(Macron & "i" & Alif & Macron & "i", "يئي")
        Str = Str.Replace(Alif & Macron & "i", "ئي")
        Str = Str.Replace(" i" & Alif, " ائ")
        Str = Str.Replace("-i" & Alif, "ائ")
        Str = Str.Replace("I" & Alif, "ائ")
        ' A long i at the start of a word gains a leading alif; anywhere else it becomes ي.
        Str = Str.Replace(" " & Macron & "i", " اي")
        Str = Str.Replace("-" & Macron & "i", "اي")
        Str = Str.Replace(Macron & "I ", "اي")
        Str = Str.Replace(Macron & "iy", "ي")
        Str = Str.Replace(Macron & "i", "ي")
        Str = Str.Replace("i" & Alif, "ئ")
        Str = Str.Replace(Alif & "i", "ئ")
        ' A short i left at the start of a word becomes a bare alif. Inside a word it is left for
        ' Tashkil.
        Str = Str.Replace("-i", "ا")
        Str = Str.Replace(" i", " ا")
        Str = Str.Replace("I", "ا")

        ' Same scheme for u: hamza beside u takes a waw seat (ؤ), and a long u at the start of a
        ' word is written او.
        Str = Str.Replace(Macron & "uw", "و")
        Str = Str.Replace(Macron & "u" & Alif & "a", "وء")
        Str = Str.Replace(Alif & Macron & "u", "ؤو")

        Str = Str.Replace(" u" & Alif, " اؤ")
        Str = Str.Replace("-u" & Alif, "اؤ")
        Str = Str.Replace("U" & Alif, "اؤ")

        Str = Str.Replace(" " & Macron & "u", " او")
        Str = Str.Replace("-" & Macron & "u", "او")
        Str = Str.Replace(Macron & "U", "او")
        Str = Str.Replace(Macron & "u", "و")
        Str = Str.Replace("u" & Alif, "ؤ")
        Str = Str.Replace(Alif & "u", "ؤ")
        Str = Str.Replace("-u", "ا")
        Str = Str.Replace(" u", " ا")
        Str = Str.Replace("U", "ا")

        ' For a: hamza after a long a stands on the line (اء), Alif before a long a becomes madda
        ' آ, a long a at the start of a word also becomes آ, and any other long a becomes ا.
        Str = Str.Replace(Macron & "a" & Alif & "a", "اء")
        Str = Str.Replace(Macron & "a" & Alif & Macron & "a", "اءا")
        Str = Str.Replace("y" & Alif & Macron & "a", "يئا")
        Str = Str.Replace("y" & Alif & "a", "يئ")
        Str = Str.Replace("w" & Alif & Macron & "a", "وؤا")
        Str = Str.Replace("w" & Alif & "a", "وؤ")
        Str = Str.Replace(Alif & Macron & "a", "آ")
        Str = Str.Replace(" " & Macron & "a", " آ")
        Str = Str.Replace("-" & Macron & "a", "آ")
        Str = Str.Replace(Macron & "A", "آ")
        Str = Str.Replace(Macron & "a", "ا")

        ' A trailing ah or at becomes ta marbuta only when a space follows it, so the last word of
        ' the string is not caught by these two rules.
        Str = Str.Replace("ah ", "ة ")
        Str = Str.Replace("at ", "ة ")

        ' Alif beside a short a becomes أ, and Acute before a becomes alif maqsura ى. Any Alif
        ' still left after these rules is written as a standalone hamza ء.
        Str = Str.Replace("a" & Alif, "أ")
        Str = Str.Replace(Alif & "a", "أ")
        Str = Str.Replace("-a", "ا")
        Str = Str.Replace(" a", " ا")
        Str = Str.Replace("A", "ا")
        Str = Str.Replace(Alif & Acute & "a", "أى")
        Str = Str.Replace(Acute & "a", "ى")
        Str = Str.Replace(Alif, "ء")

        ' A digraph followed by h is split first. Otherwise the "hh" doubling rule below would
        ' take the digraph's h: "shh" must give ش then ه, not s then a doubled ه.
        Str = Str.Replace("dhh", "ذه")
        Str = Str.Replace("ghh", "غه")
        Str = Str.Replace("khh", "خه")
        Str = Str.Replace("shh", "شه")
        Str = Str.Replace("thh", "ثه")

        ' With tashkil, a doubled consonant becomes one letter plus shadda. Doubled digraphs such
        ' as "thth" or "shsh" hold no two equal adjacent Latin letters, so the single-letter pair
        ' rules cannot break them up.
        If use_tashkil Then
            Str = Str.Replace(Ayn & Ayn, "عّ")
            Str = Str.Replace("ghgh", "غّ")
            Str = Str.Replace("ff", "فّ")
            Str = Str.Replace("qq", "قّ")
            Str = Str.Replace("kk", "كّ")
            Str = Str.Replace("ll", "لّ")
            Str = Str.Replace("mm", "مّ")
            Str = Str.Replace("nn", "نّ")
            Str = Str.Replace("hh", "هّ")
            Str = Str.Replace("ww", "وّ")
            Str = Str.Replace("yy", "يّ")

            Str = Str.Replace("bb", "بّ")
            Str = Str.Replace("tt", "تّ")
            Str = Str.Replace("thth", "ثّ")
            Str = Str.Replace("jj", "جّ")
            Str = Str.Replace(DotB & "h" & DotB & "h", "حّ")
            Str = Str.Replace("khkh", "خّ")
            Str = Str.Replace("dd", "دّ")
            Str = Str.Replace("dhdh", "ذّ")
            Str = Str.Replace("rr", "رّ")
            Str = Str.Replace("zz", "زّ")
            Str = Str.Replace("ss", "سّ")
            Str = Str.Replace("shsh", "شّ")
            Str = Str.Replace(DotB & "s" & DotB & "s", "صّ")
            Str = Str.Replace(DotB & "d" & DotB & "d", "ضّ")
            Str = Str.Replace(DotB & "t" & DotB & "t", "طّ")
            Str = Str.Replace(DotB & "z" & DotB & "z", "ظّ")

        Else
            ' Without tashkil, a doubled consonant is written once, with no shadda.
            Str = Str.Replace("bb", "ب")
            Str = Str.Replace("tt", "ت")
            Str = Str.Replace("thth", "ث")
            Str = Str.Replace("jj", "ج")
            Str = Str.Replace(DotB & "h" & DotB & "h", "ح")
            Str = Str.Replace("khkh", "خ")
            Str = Str.Replace("dd", "د")
            Str = Str.Replace("dhdh", "ذ")
            Str = Str.Replace("rr", "ر")
            Str = Str.Replace("zz", "ز")
            Str = Str.Replace("ss", "س")
            Str = Str.Replace("shsh", "ش")
            Str = Str.Replace(DotB & "s" & DotB & "s", "ص")
            Str = Str.Replace(DotB & "d" & DotB & "d", "ض")
            Str = Str.Replace(DotB & "t" & DotB & "t", "ط")
            Str = Str.Replace(DotB & "z" & DotB & "z", "ظ")
            Str = Str.Replace(Ayn & Ayn, "ع")
            Str = Str.Replace("ghgh", "غ")
            Str = Str.Replace("ff", "ف")
            Str = Str.Replace("qq", "ق")
            Str = Str.Replace("kk", "ك")
            Str = Str.Replace("ll", "ل")
            Str = Str.Replace("mm", "م")
            Str = Str.Replace("nn", "ن")
            Str = Str.Replace("hh", "ه")
            Str = Str.Replace("ww", "و")
            Str = Str.Replace("yy", "ي")
        End If


        ' An underdot may appear on either side of its letter, so both orders are accepted. The
        ' MARC-8 order, with the marker first, is tried first, so that a plain letter before an
        ' underdotted one is left alone.
        Str = Str.Replace(DotB & "d", "ض")
        Str = Str.Replace(DotB & "h", "ح")
        Str = Str.Replace(DotB & "s", "ص")
        Str = Str.Replace(DotB & "t", "ط")
        Str = Str.Replace(DotB & "z", "ظ")

        Str = Str.Replace("d" & DotB, "ض")
        Str = Str.Replace("h" & DotB, "ح")
        Str = Str.Replace("s" & DotB, "ص")
        Str = Str.Replace("t" & DotB, "ط")
        Str = Str.Replace("z" & DotB, "ظ")

        ' Digraphs are replaced before the single letters they contain, or "sh" would end up as س
        ' plus ه.
        Str = Str.Replace("dh", "ذ")
        Str = Str.Replace("gh", "غ")
        Str = Str.Replace("kh", "خ")
        Str = Str.Replace("sh", "ش")
        Str = Str.Replace("th", "ث")

        Str = Str.Replace("b", "ب")
        Str = Str.Replace("t", "ت")
        Str = Str.Replace("j", "ج")
        Str = Str.Replace("d", "د")
        Str = Str.Replace("r", "ر")
        Str = Str.Replace("z", "ز")
        Str = Str.Replace("s", "س")

        ' Ayn followed by a vowel was handled earlier; any Ayn still present here becomes ع.
        Str = Str.Replace(Ayn, "ع")

        Str = Str.Replace("f", "ف")
        Str = Str.Replace("q", "ق")
        Str = Str.Replace("k", "ك")
        ' "l-" is matched before "l" so the hyphen after a leftover l is consumed along with it.
        Str = Str.Replace("l-", "ل")
        Str = Str.Replace("l", "ل")
        Str = Str.Replace("m", "م")
        Str = Str.Replace("n", "ن")

        ' Ta marbuta is checked again now that the consonants before it are Arabic, and it must
        ' run before the bare "h" rule, which would consume its h.
        Str = Str.Replace("ah ", "ة ")
        Str = Str.Replace("h", "ه")

        Str = Str.Replace("w", "و")
        Str = Str.Replace("y", "ي")

        ' A short vowel before a hyphen is dropped together with the hyphen, and the soft sign is
        ' removed outright.
        Str = Str.Replace("a-", "")
        Str = Str.Replace("i-", "")
        Str = Str.Replace(SoftSign, "")
        ' Tashkil takes Str ByRef and rewrites it in place. By this point the only Latin letters
        ' that can remain are the vowels a, u and i.
        Tashkil(Str, use_tashkil)

        ' Latin comma, semicolon and question mark become their Arabic forms. These rules never
        ' touch a, u or i, so running them after Tashkil gives the same result as running them
        ' before.
        Str = Str.Replace(",", "،")
        Str = Str.Replace(";", "؛")
        Str = Str.Replace("?", "؟")

        Return Str

    End Function

    ''' <summary>
    ''' Transliterates text whose macron and underdot follow their letter. For example, "al-kita"
    ''' &amp; Macron &amp; "b" becomes "الkita" &amp; Macron &amp; "b" at the bare article rule, "a"
    ''' &amp; Macron becomes ا, and the consonant rules and Tashkil then give "الكتاب", as in MARC8.
    ''' </summary>
    Public Function UTF8(ByVal str As String, ByVal use_tashkil As Boolean) As String

        ' Every mark pattern below is written for text in the form this round trip produces, so
        ' the result depends on the system default encoding that utf8_decode uses.
        str = utf8_decode(str)

        ' Two different input forms both map to Alif, so from here on they are treated as one
        ' mark.
        str = str.Replace(uAlif, Alif)
        str = str.Replace("Ê¾", Alif)
        str = str.Replace(uAyn, Ayn)
        str = str.Replace(uAcute, Acute)
        str = str.Replace(uMacron, Macron)
        str = str.Replace(uDotB, DotB)
        str = str.Replace(uSoftSign, SoftSign)
        ' From here on, the marks are MARC-8 markers, as in MARC8.

        str = str.Replace("Alla" & Macron & "h", "الله")
        str = str.Replace("Azhar", "ازهر")

        str = str.Replace("T" & DotB & "a" & Macron & "ha" & Macron, "طه")
        str = str.Replace("Ya" & Macron & "si" & Macron & "n", "يس")

        str = str.Replace("iyat al-", "ية ال")
        str = str.Replace("iyat ", "يت ")

        str = str.Replace("billa" & Macron & "h", "بالله")
        str = str.Replace("lilla" & Macron & "h", "لله")
        str = str.Replace("Rah" & DotB & "ma" & Macron & "n", "رحمن")

        str = str.Replace("ha" & Macron & "dha" & Macron, "هذا")
        str = str.Replace("ha" & Macron & "dhihi", "هذه")
        str = str.Replace("dha" & Macron & "lika", "ذلك")

        str = str.Replace(Ayn & "amr", "عمرو")

        str = str.Replace("abu" & Macron, "ابو")

        str = str.Replace("Ibn", "ابن")
        str = str.Replace("ibn", "بن")

        str = str.ToLower

        ' A long vowel after the article is left to the rules below, as in MARC8, where its mark
        ' comes first and the three rules that follow cannot take it.
        str = str.Replace("al-a" & Macron, "ال" & "a" & Macron)
        str = str.Replace("al-i" & Macron, "ال" & "i" & Macron)
        str = str.Replace("al-u" & Macron, "ال" & "u" & Macron)
        ' The forms rewritten just above no longer contain "al-", so these three rules and the
        ' bare-article rule below pass over them.
        str = str.Replace("al-i", "الا")
        str = str.Replace("al-a", "الا")
        str = str.Replace("al-u", "الا")

        str = str.Replace("mi" & Alif & "ah", "مائة")
        str = str.Replace("mi" & Alif & "at ", "مائة ")
        str = str.Replace("mi" & Alif & "at ", "مائة ")
        str = str.Replace(Alif & "i" & Macron & "yah", "ئية")
        str = str.Replace(Alif & "i" & Macron & "yat ", "ئية ")
        str = str.Replace("i" & Macron & "yah", "ية ")
        str = str.Replace("i" & Macron & "yat ", "ية  ")
        str = str.Replace("al-", "ال")

        str = str.Replace(Ayn & "A", "ع")
        str = str.Replace(Ayn & "U", "ع")
        str = str.Replace(Ayn & "I", "ع")

        str = str.Replace(Ayn & "a" & Macron, "عا")
        str = str.Replace(Ayn & "u" & Macron, "عو")
        str = str.Replace(Ayn & "i" & Macron, "عي")

        ' This mirrors the long-i hamza rules of MARC8, with "i" & Macron in place of Macron &
        ' "i", ordered longest first.
        str = str.Replace("i" & Macron & Alif & "u", "يئ")
        str = str.Replace("i" & Macron & Alif & "ah", "يئة")
        str = str.Replace("i" & Macron & Alif & "at ", "يئة ")
        str = str.Replace("i" & Macron & Alif & "a", "يئ")
        str = str.Replace(Alif & "i" & Macron & "y", "ئي")
        str = str.Replace("i" & Macron & Alif & "i" & Macron, "يئي")
        str = str.Replace(Alif & "i" & Macron, "ئي")
        str = str.Replace(" i" & Alif, " ائ")
        str = str.Replace("-i" & Alif, "ائ")
        str = str.Replace("I" & Alif, "ائ")
        str = str.Replace(" i" & Macron, " اي")
        str = str.Replace("-i" & Macron, "اي")
        str = str.Replace("I" & Macron & " ", "اي")
        str = str.Replace("i" & Macron & "y", "ي")
        str = str.Replace("i" & Macron, "ي")
        str = str.Replace("i" & Alif, "ئ")
        str = str.Replace(Alif & "i", "ئ")
        str = str.Replace("-i", "ا")
        str = str.Replace(" i", " ا")
        str = str.Replace("I", "ا")

        ' The u rules likewise mirror MARC8, with the macron placed after u.
        str = str.Replace("u" & Macron & "w", "و")
        str = str.Replace("u" & Macron & Alif & "a", "وء")
        str = str.Replace(Alif & "u" & Macron, "ؤو")
        str = str.Replace(" u" & Alif, " اؤ")
        str = str.Replace("-u" & Alif, "اؤ")
        str = str.Replace("U" & Alif, "اؤ")
        str = str.Replace(" u" & Macron, " او")
        str = str.Replace("-u" & Macron, "او")
        str = str.Replace("U" & Macron, "او")
        str = str.Replace("u" & Macron, "و")
        str = str.Replace("u" & Alif, "ؤ")
        str = str.Replace(Alif & "u", "ؤ")
        str = str.Replace("-u", "ا")
        str = str.Replace(" u", " ا")
        str = str.Replace("U", "ا")

        ' The longer pattern must run first, because "a" & Macron & Alif & "a" is a prefix of it.
        ' Run in the other order, "a" & Macron & Alif & "a" & Macron would give "اء" plus a stray
        ' Macron instead of "اءا".
        str = str.Replace("a" & Macron & Alif & "a" & Macron, "اءا")
        str = str.Replace("a" & Macron & Alif & "a", "اء")
        str = str.Replace("y" & Alif & "a" & Macron, "يئا")
        str = str.Replace("y" & Alif & "a", "يئ")
        str = str.Replace("w" & Alif & "a" & Macron, "وؤا")
        str = str.Replace("w" & Alif & "a", "وؤ")
        str = str.Replace(Alif & "a" & Macron, "آ")
        str = str.Replace(" a" & Macron, " آ")
        str = str.Replace("-a" & Macron, "آ")
        str = str.Replace("A" & Macron, "آ")
        str = str.Replace("a" & Macron, "ا")

        str = str.Replace("ah ", "ة ")
        str = str.Replace("at ", "ة ")

        str = str.Replace("a" & Alif, "أ")
        str = str.Replace(Alif & "a", "أ")
        str = str.Replace("-a", "ا")
        str = str.Replace(" a", " ا")
        str = str.Replace("A", "ا")
        str = str.Replace(Alif & "┤a", "أى")
        ' Acute after a becomes alif maqsura, matching MARC8's Acute & "a" rule with the mark in
        ' its UTF8 position.
        str = str.Replace("a" & Acute, "ى")
        str = str.Replace(Alif, "ء")

        str = str.Replace("dhh", "ذه")
        str = str.Replace("ghh", "غه")
        str = str.Replace("khh", "خه")
        str = str.Replace("shh", "شه")
        str = str.Replace("thh", "ثه")

        ' Ayn with a short vowel is collapsed only after the long-vowel rules have run. If it ran
        ' earlier, Ayn & "a" would match the start of Ayn & "a" & Macron and lose the long vowel.
        str = str.ToLower
        str = str.Replace(Ayn & "a", "ع")
        str = str.Replace(Ayn & "u", "ع")
        str = str.Replace(Ayn & "i", "ع")

        ' Doubling works as in MARC8, except that the underdot pairs are written
        ' letter-then-marker, such as "h" & DotB & "h" & DotB.
        If use_tashkil Then
            str = str.Replace(Ayn & Ayn, "عّ")
            str = str.Replace("ghgh", "غّ")
            str = str.Replace("ff", "فّ")
            str = str.Replace("qq", "قّ")
            str = str.Replace("kk", "كّ")
            str = str.Replace("ll", "لّ")
            str = str.Replace("mm", "مّ")
            str = str.Replace("nn", "نّ")
            str = str.Replace("hh", "هّ")
            str = str.Replace("ww", "وّ")
            str = str.Replace("yy", "يّ")

            str = str.Replace("bb", "بّ")
            str = str.Replace("tt", "تّ")
            str = str.Replace("thth", "ثّ")
            str = str.Replace("jj", "جّ")
            str = str.Replace("h" & DotB & "h" & DotB, "حّ")
            str = str.Replace("khkh", "خّ")
            str = str.Replace("dd", "دّ")
            str = str.Replace("dhdh", "ذّ")
            str = str.Replace("rr", "رّ")
            str = str.Replace("zz", "زّ")
            str = str.Replace("ss", "سّ")
            str = str.Replace("shsh", "شّ")
            str = str.Replace("s" & DotB & "s" & DotB, "صّ")
            str = str.Replace("d" & DotB & "d" & DotB, "ضّ")
            str = str.Replace("t" & DotB & "t" & DotB, "طّ")
            str = str.Replace("z" & DotB & "z" & DotB, "ظّ")
        Else
            str = str.Replace("bb", "ب")
            str = str.Replace("tt", "ت")
            str = str.Replace("thth", "ث")
            str = str.Replace("jj", "ج")
            str = str.Replace("h" & DotB & "h" & DotB, "ح")
            str = str.Replace("khkh", "خ")
            str = str.Replace("dd", "د")
            str = str.Replace("dhdh", "ذ")
            str = str.Replace("rr", "ر")
            str = str.Replace("zz", "ز")
            str = str.Replace("ss", "س")
            str = str.Replace("shsh", "ش")
            str = str.Replace("s" & DotB & "s" & DotB, "ص")
            str = str.Replace("d" & DotB & "d" & DotB, "ض")
            str = str.Replace("t" & DotB & "t" & DotB, "ط")
            str = str.Replace("z" & DotB & "z" & DotB, "ظ")
            str = str.Replace(Ayn & Ayn, "ع")
            str = str.Replace("ghgh", "غ")
            str = str.Replace("ff", "ف")
            str = str.Replace("qq", "ق")
            str = str.Replace("kk", "ك")
            str = str.Replace("ll", "ل")
            str = str.Replace("mm", "م")
            str = str.Replace("nn", "ن")
            str = str.Replace("hh", "ه")
            str = str.Replace("ww", "و")
            str = str.Replace("yy", "ي")
        End If

        ' Only the letter-then-marker order is matched in this chain.
        str = str.Replace("d" & DotB, "ض")
        str = str.Replace("h" & DotB, "ح")
        str = str.Replace("s" & DotB, "ص")
        str = str.Replace("t" & DotB, "ط")
        str = str.Replace("z" & DotB, "ظ")

        str = str.Replace("dh", "ذ")
        str = str.Replace("gh", "غ")
        str = str.Replace("kh", "خ")
        str = str.Replace("sh", "ش")
        str = str.Replace("th", "ث")

        str = str.Replace("b", "ب")
        str = str.Replace("t", "ت")
        str = str.Replace("j", "ج")
        str = str.Replace("d", "د")
        str = str.Replace("r", "ر")
        str = str.Replace("z", "ز")
        str = str.Replace("s", "س")

        str = str.Replace(Ayn, "ع")

        str = str.Replace("f", "ف")
        str = str.Replace("q", "ق")
        str = str.Replace("k", "ك")
        str = str.Replace("l-", "ل")
        str = str.Replace("l", "ل")
        str = str.Replace("m", "م")
        str = str.Replace("n", "ن")

        str = str.Replace("ah ", "ة ")
        str = str.Replace("h", "ه")

        str = str.Replace("w", "و")
        str = str.Replace("y", "ي")

        str = str.Replace("a-", "")
        str = str.Replace("i-", "")
        str = str.Replace(SoftSign, "")

        str = str.Replace(",", "،")
        str = str.Replace(";", "؛")
        str = str.Replace("?", "؟")

        ' Here Tashkil runs after the punctuation rules. The two steps touch different characters,
        ' so the result matches MARC8's order.
        Tashkil(str, use_tashkil)

        Return str
    End Function


    ''' <summary>
    ''' Encodes the string as UTF-8 bytes and reads those bytes back with Encoding.Default, so the
    ''' outcome depends on the machine's default encoding.
    ''' </summary>
    Private Function utf8_decode(ByVal indata As String) As String
        Dim inBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(indata)
        Return System.Text.Encoding.Default.GetString(inBytes)
    End Function

    ''' <summary>
    ''' Performs the opposite round trip: bytes from Encoding.Default are read back as UTF-8.
    ''' </summary>
    Private Function utf8_encode(ByVal indata As String) As String

        Dim inBytes() As Byte = System.Text.Encoding.Default.GetBytes(indata)
        Return System.Text.Encoding.UTF8.GetString(inBytes)

    End Function

    ''' <summary>
    ''' Called last in each chain, when every consonant is already Arabic, so the lowercase a, u and
    ''' i still present are short vowels. With use_tashkil they become fatha, damma and kasra;
    ''' without it they are deleted.
    ''' </summary>
    Private Sub Tashkil(ByRef str As String, ByVal use_tashkil As Boolean)
        If use_tashkil = True Then
            str = str.Replace("a", "َ")
            str = str.Replace("u", "ُ")
            str = str.Replace("i", "ِ")
        Else
            str = str.Replace("a", "")
            str = str.Replace("u", "")
            str = str.Replace("i", "")
        End If
    End Sub

End Class
