Imports Xunit

''' <summary>
''' Calls Translitration.Arabic as a caller does. The UTF8 tests need the Windows-1252 locale
''' (LANG=en_US.WINDOWS-1252), since UTF8 reads its marks through Encoding.Default.
''' </summary>
Public Class ArabicTests
    ' Combining and modifier marks as UTF8 receives them, each after its letter.
    Private Const Macron As String = ChrW(&H304)
    Private Const Ayn As String = ChrW(&H2BB)
    Private Const Alif As String = ChrW(&H2BC)
    Private Const DotBelow As String = ChrW(&H323)

    Private ReadOnly Converter As New Translitration.Arabic()

    <Fact>
    Public Sub MARC8_ConvertsAPhrase()
        Assert.Equal("كتاب العربي", Converter.MARC8("kitåab al-°arabåi", False))
        ' A long i after a hamza or starting a word, a plain letter before an underdotted one, and
        ' a construct state before the next word.
        Assert.Equal("رئيس", Converter.MARC8("ra®åis", False))
        Assert.Equal("كتاب ايمان", Converter.MARC8("kitåab åimåan", False))
        Assert.Equal("فتح", Converter.MARC8("fatòh", False))
        Assert.Equal("جمهوريت مصر", Converter.MARC8("jumhåuriyat miòsr", False))
        Assert.Equal("مائة سنه", Converter.MARC8("mi®at sanah", False))
    End Sub

    <Fact>
    Public Sub UTF8_ConvertsAPhraseWithCombiningMarks()
        Assert.Equal("كتاب العربي", Converter.UTF8("kita" & Macron & "b al-" & Ayn & "arabi" & Macron, False))
        ' A long i after a hamza or starting a word, a long a, hamza and long a, a construct state
        ' before the next word, and a long vowel after the article.
        Assert.Equal("رئيس", Converter.UTF8("ra" & Alif & "i" & Macron & "s", False))
        Assert.Equal("كتاب ايمان", Converter.UTF8("kita" & Macron & "b i" & Macron & "ma" & Macron & "n", False))
        Assert.Equal("قراءات", Converter.UTF8("qira" & Macron & Alif & "a" & Macron & "t", False))
        Assert.Equal("جمهوريت مصر", Converter.UTF8("jumhu" & Macron & "riyat mis" & DotBelow & "r", False))
        Assert.Equal("اليمان", Converter.UTF8("al-i" & Macron & "ma" & Macron & "n", False))
    End Sub

    <Fact>
    Public Sub Tashkil_AddsHarakatAndShaddaOnlyWhenAsked()
        Assert.Equal("مُحَمَّد", Converter.MARC8("muòhammad", True))
        Assert.Equal("محمد", Converter.MARC8("muòhammad", False))
        Assert.Equal("شَطّ", Converter.MARC8("shaòtòt", True))
    End Sub

    <Fact>
    Public Sub Digraph_IsReadBeforeItsSingleLetters()
        Assert.Equal("شمس", Converter.MARC8("shams", False))
    End Sub

    <Fact>
    Public Sub Ibn_KeepsItsAlifOnlyWhenCapitalised()
        Assert.Equal("ابن سعيد", Converter.MARC8("Ibn Sa°åid", False))
        Assert.Equal("بن سعيد", Converter.MARC8("ibn Sa°åid", False))
    End Sub

    <Fact>
    Public Sub TaaMarbuta_OnlyBeforeASpace()
        Assert.Equal("مدرسة كبيره", Converter.MARC8("madrasah kabåirah", False))
    End Sub

    <Fact>
    Public Sub Hamza_AfterUSitsOnWaw()
        Assert.Equal("مؤمن", Converter.MARC8("mu®min", False))
    End Sub

    <Fact>
    Public Sub UTF8_ReplacesAWholeNameWrittenWithMarks()
        Assert.Equal("يس", Converter.UTF8("Ya" & Macron & "si" & Macron & "n", False))
    End Sub
End Class
