''' <summary>
''' Converts WPF colors to and from a packed 0xRRGGBB number, derives a lighter tint and an HSL
''' lightness value, and compares colors. The functions share no state, and those with a Try hand
''' any exception to showError and return their default result.
''' </summary>
Public Module ModulColor

    Public Function toArgbInt(farbe As System.Windows.Media.Color) As Long
        Dim ergebnis As Long = 0

        Try
            ' Alpha is dropped: R=1, G=2, B=3 gives 3 + 512 + 65536 = 66051, which fromArgbInt
            ' turns back into the same color, opaque.
            ergebnis = farbe.B + 256 * farbe.G + 65536 * farbe.R
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    Public Function fromArgbInt(nummer As Long) As System.Windows.Media.Color
        ' Umkehrung von toArgbInt: 0xRRGGBB, deckend
        Return System.Windows.Media.Color.FromRgb(CByte((nummer \ 65536) And 255), CByte((nummer \ 256) And 255), CByte(nummer And 255))
    End Function

    Public Function lightColor(c As System.Windows.Media.Color, faktor As Double) As System.Windows.Media.Color
        Dim neueFarbe As System.Windows.Media.Color = c

        Try
            ' faktor 1 keeps each channel and 0 turns it to 255; 0.5 with R=100 gives 255 −
            ' 155·0.5 = 177.5, which CByte rounds to 178. Alpha stays as in c because neueFarbe
            ' starts as a copy of it.
            neueFarbe.R = CByte(255 - (255 - c.R) * faktor)
            neueFarbe.G = CByte(255 - (255 - c.G) * faktor)
            neueFarbe.B = CByte(255 - (255 - c.B) * faktor)
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return neueFarbe
    End Function

    Public Function isEqualColor(c1 As System.Windows.Media.Color, c2 As System.Windows.Media.Color) As Boolean
        Dim ergebnis As Boolean = False

        Try
            ergebnis = (c1 = c2)
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

    Public Function getHelligkeit(farbe As System.Windows.Media.Color) As Double
        Dim ergebnis As Double = 0

        Try
            Dim fr As Double = farbe.R / 255
            Dim fg As Double = farbe.G / 255
            Dim fb As Double = farbe.B / 255
            Dim max As Double = Math.Max(Math.Max(fr, fg), fb)
            Dim min As Double = Math.Min(Math.Min(fr, fg), fb)
            ' Lightness as in HSL, from 0 to 1: pure red gives (1 + 0) / 2 = 0.5, white gives 1
            ' and black gives 0.
            ergebnis = (max + min) / 2
        Catch e As Exception
            showError(e, 0, "")
        End Try

        Return ergebnis
    End Function

End Module
