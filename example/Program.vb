''' <summary>
''' Reads lines from standard input and writes each one in Arabic script, as a caller of
''' Translitration.Arabic would. Usage: Example.exe marc8|utf8 [tashkil]
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim Converter As New Translitration.Arabic()
        Dim use_tashkil As Boolean = args.Length > 1 AndAlso args(1) = "tashkil"

        ' Both streams are UTF-8 whatever the locale's code page, and the output has no byte order
        ' mark.
        Dim Input As New System.IO.StreamReader(Console.OpenStandardInput(), New System.Text.UTF8Encoding(False))
        Dim Output As New System.IO.StreamWriter(Console.OpenStandardOutput(), New System.Text.UTF8Encoding(False))

        Dim Line As String = Input.ReadLine()
        Do While Line IsNot Nothing
            If args(0) = "marc8" Then
                Output.WriteLine(Converter.MARC8(Line, use_tashkil))
            Else
                Output.WriteLine(Converter.UTF8(Line, use_tashkil))
            End If
            Line = Input.ReadLine()
        Loop
        Output.Flush()
    End Sub
End Module
