Imports Xunit

''' <summary>
''' Calls Translitration.Arabic as a caller does. The UTF8 tests need the Windows-1252 locale
''' (LANG=en_US.WINDOWS-1252), since UTF8 reads its marks through Encoding.Default.
''' </summary>
Public Class ArabicTests
    ' Combining and modifier marks as UTF8 receives them, each after its letter.
    Private Const Macron As String = ChrW(&H304)
    Private Const Ayn As String = ChrW(&H2BB)

    Private ReadOnly Converter As New Translitration.Arabic()

    <Fact>
    Public Sub MARC8_ConvertsAPhrase()
        Assert.Equal("كتاب العربي", Converter.MARC8("kitåab al-°arabåi", False))
    End Sub

    <Fact>
    Public Sub UTF8_ConvertsAPhraseWithCombiningMarks()
        Assert.Equal("كتاب العربي", Converter.UTF8("kita" & Macron & "b al-" & Ayn & "arabi" & Macron, False))
    End Sub

    <Fact>
    Public Sub Tashkil_AddsHarakatAndShaddaOnlyWhenAsked()
        Assert.Equal("مُحَمَّد", Converter.MARC8("muòhammad", True))
        Assert.Equal("محمد", Converter.MARC8("muòhammad", False))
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
