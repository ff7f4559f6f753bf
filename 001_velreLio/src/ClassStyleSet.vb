' Holds a design's look as a set of text styles, each with a fill, a border, a font colour and
' font flags, plus shared sizes and brushes. ClassTextStyle instances are filled from a parameter
' section by load or written back by save. Their initUI then turns them into WPF brushes and font
' settings. ClassStyleSet.initUI runs that conversion for every style, then overrides the register
' style and derives the menu and section brushes, so it must run after the styles are loaded.
' Styles are found by position in actTextStyles, using the typTextStyles value as a 1-based index.
' String comparisons in the file ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Textstylesatz
''' </summary>
Public Class ClassStyleSet

    ''' <summary>
    ''' Number of styles in a set; the loader and saver in ModulStyle each handle 27 sections,
    ''' Style1 to Style27.
    ''' </summary>
    Public Const maxStyle As Integer = 27
    Public Const standFontName As String = "Arial"

    Public actMainMenu As Brush
    Public actMainMenuHintergrund As Brush
    Public actAbschnittHintergrund As Brush
    Public actHintergrundFarbe As Color

    ''' <summary>
    ''' Defaults for row height and for label and data field widths; loading the "Allgemein" section
    ''' falls back to these same values.
    ''' </summary>
    Public actHöhe As Integer = 16
    Public actBreiteBezeichnung As Integer = 120
    Public actBreiteDatenfeld As Integer = 120
    Public actDefaultFontSize As Single = 8

    ''' <summary>
    ''' Loaded ClassTextStyle objects in section order, so position i holds the style read from
    ''' section Style i; filled by loadDesignx.
    ''' </summary>
    Public actTextStyles As Collection

    ''' <summary>
    ''' Stellt einen Textstyle bereit
    ''' </summary>
    ''' <param name="typ">Welcher typ soll bereitgestellt werden</param>
    ''' <returns>Der Textstyle</returns>
    Public Function getTextStylex(ByVal typ As typTextStyles) As ClassTextStyle
        ' Returns Nothing for styleLeer, when no styles are loaded, or when the lookup throws, in
        ' which case the error is shown.
        getTextStylex = Nothing
        Try
            ' styleLeer is 0, which is not a valid position in the 1-based collection, so it is
            ' treated as no style.
            If (typ = typTextStyles.styleLeer) Or (actTextStyles Is Nothing) Then
                Exit Try
            End If
            ' The enum value is used as the position: styleFeldBezeichnung (6) returns the sixth
            ' style, which was loaded from section Style6.
            getTextStylex = actTextStyles.Item(typ)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Bereitet ein StyleSet initial für ein UI auf
    ''' </summary>
    Public Sub initUI()
        Try
            ' Each style must build its brushes first, because the steps below read them.
            For Each styleX As ClassTextStyle In actTextStyles
                Call styleX.initUI()
            Next
            Dim textStyleX As ClassTextStyle
            ' The register style is forced to black, normal-weight text whatever the design says,
            ' overriding what its own initUI produced.
            textStyleX = getTextStylex(ClassStyleSet.typTextStyles.styleRegister)
            textStyleX.actSchrift = Colors.Black
            textStyleX.actSchriftBrush = New SolidColorBrush(Colors.Black)
            textStyleX.actFontWeight = FontWeights.Normal
            actMainMenu = Brushes.White
            actMainMenuHintergrund = Brushes.LightGray

            ' Runs last because it reads the label style's background brush, which only exists
            ' after the loop above.
            Call Me.initAbschnittHintergrund()
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the field-label style's background brush as the section background; if that style's
    ''' fill is keiner, the section background becomes Nothing.
    ''' </summary>
    Public Sub initAbschnittHintergrund()
        Try
            Dim textStyleX As ClassTextStyle
            textStyleX = getTextStylex(ClassStyleSet.typTextStyles.styleFeldBezeichnung)
            actAbschnittHintergrund = textStyleX.actBackgroundBrush
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Styletypen
    ''' </summary>
    Public Enum typTextStyles
        ''' <summary>
        ''' Values are positions in actTextStyles, not declaration order; positions that are not
        ''' named here, such as 1, 9 or 16, are still loaded but have no name.
        ''' </summary>
        styleLeer = 0
        styleRegister = 2
        styleStandardExpander = 17
        styleTextHervorgehoben = 18
        styleText = 23
        styleAbschnittTitel = 4
        styleFeldBezeichnung = 6
        styleBezeichnungHervorgehoben = 5
        styleDatenfeld = 7
        styleDatenfeldHervorgehoben = 8
        styleSpaltenÜberschrift = 12
        styleNummerierung = 3
        styleGeradeZeile = 13
        styleUngeradeZeile = 14
        styleSpaltenFuß = 15
        styleGruppeTitel = 26
        styleSelectedAktiv = 10
        styleSelectedInaktiv = 11
    End Enum

End Class

''' <summary>
''' Text-Style
''' </summary>
Public Class ClassTextStyle

    ''' <summary>
    ''' Owning style set; may be Nothing, as for the default instance built inside load.
    ''' </summary>
    Public actStyleset As ClassStyleSet
    ''' <summary>
    ''' Selects the fill that initUI builds: none, solid, or a gradient between actHintergrund and
    ''' actZiel.
    ''' </summary>
    Public actFüllart As typFüllart
    Public actHintergrund As Color
    ''' <summary>
    ''' Second gradient colour; only used when the fill is a gradient.
    ''' </summary>
    Public actZiel As Color
    Public actRahmen As Color
    Public actSchrift As Color
    Public actFntBold As Boolean
    Public actFntUnderline As Boolean
    Public actFntItalic As Boolean
    Public actFntStrikeOut As Boolean
    ''' <summary>
    ''' The brush and font fields from here down are derived by initUI from the colour and flag
    ''' fields and are not written by save.
    ''' </summary>
    Public actBackgroundBrush As Brush
    Public actSchriftBrush As Brush
    Public actFontFamily As FontFamily
    Public actFontStyle As FontStyle
    Public actFontWeight As FontWeight
    Public actFontStretch As FontStretch

    ''' <summary>
    ''' Sets the defaults that load falls back to: a solid fill in the system control colour, black
    ''' text and no font flags.
    ''' </summary>
    Public Sub New(ByVal styleset As ClassStyleSet)

        Dim defaultColor As Color = System.Windows.SystemColors.ControlColor
        Try
            Me.actStyleset = styleset
            actFüllart = typFüllart.einfarbig
            actHintergrund = defaultColor
            actZiel = defaultColor
            actRahmen = defaultColor
            actSchrift = Colors.Black
            actFntBold = False
            actFntUnderline = False
            actFntItalic = False
            actFntStrikeOut = False
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lädt einen Textstyle
    ''' </summary>
    ''' <param name="stylePara">Textstyleparameters</param>
    ''' <param name="abschnitt">Abschnitt des Styles</param>
    Public Sub load(ByVal stylePara As elteTra.ClassParameter, ByVal abschnitt As String)
        Dim defaultColor As Color = System.Windows.SystemColors.ControlColor

        ' A fresh instance supplies the constructor defaults for values missing from the section.
        Dim defaultStyle As New ClassTextStyle(Nothing)
        Try
            ' The stored integer ColorTone maps onto typFüllart, so 3 gives vertikal.
            Me.actFüllart = stylePara.getPara(abschnitt, "ColorTone", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, defaultStyle.actFüllart)
            Me.actHintergrund = getColor(stylePara, abschnitt, "BackColor", defaultStyle.actHintergrund)
            Me.actZiel = getColor(stylePara, abschnitt, "DestColor", defaultStyle.actZiel)
            Me.actRahmen = getColor(stylePara, abschnitt, "FrameColor", defaultStyle.actRahmen)
            Me.actSchrift = getColor(stylePara, abschnitt, "FontColor", defaultStyle.actSchrift)
            Me.actFntBold = stylePara.getPara(abschnitt, "FontBold", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, False)
            Me.actFntUnderline = stylePara.getPara(abschnitt, "FontUnderline", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, False)
            Me.actFntItalic = stylePara.getPara(abschnitt, "FontItalic", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, False)
            Me.actFntStrikeOut = stylePara.getPara(abschnitt, "FontStrikeOut", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, False)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stellt eine Farbe bereit
    ''' </summary>
    ''' <param name="stylePara">Stylepara</param>
    ''' <param name="abschnitt">Abschnitt</param>
    ''' <param name="feld">Feld</param>
    ''' <param name="defaultColor">Defaultfarbe</param>
    ''' <returns>Falls gefunden, geladene Farbe, ansonsten Defaultfarbe</returns>
    Private Function getColor(ByVal stylePara As elteTra.ClassParameter, ByVal abschnitt As String, ByVal feld As String, ByVal defaultColor As Color) As Color
        ' Returns the default when the field is absent or empty; otherwise the stored text is
        ' converted to an integer and then to an ARGB colour, matching how save writes colours as
        ' integers.
        getColor = defaultColor
        Try
            Dim para As String = elteTra.ModulDatentypenSystem.nzStr(stylePara.getPara(abschnitt, feld, elteTra.ModulDatentypen.dbFeldTyp.typText, ""))
            If para = "" Then
                Exit Try
            End If
            getColor = elteTra.ModulColor.fromArgbInt(elteTra.ModulDatentypenSystem.nzInt(para))
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Sichert einen Textstyle
    ''' </summary>
    ''' <param name="stylePara">Textstyleparameters</param>
    ''' <param name="abschnitt">Abschnitt zur Sicherung</param>
    Public Sub save(ByRef stylePara As elteTra.ClassParameter, ByVal abschnitt As String)
        Try
            ' Field names and types mirror load so that a saved section can be read back; colours
            ' are stored as ARGB integers.
            Call stylePara.setPara(abschnitt, "ColorTone", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, actFüllart)
            Call stylePara.setPara(abschnitt, "BackColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(actHintergrund))
            Call stylePara.setPara(abschnitt, "DestColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(actZiel))
            Call stylePara.setPara(abschnitt, "FrameColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(actRahmen))
            Call stylePara.setPara(abschnitt, "FontColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(actSchrift))
            Call stylePara.setPara(abschnitt, "FontBold", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, actFntBold)
            Call stylePara.setPara(abschnitt, "FontUnderline", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, actFntUnderline)
            Call stylePara.setPara(abschnitt, "FontItalic", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, actFntItalic)
            Call stylePara.setPara(abschnitt, "FontStrikeOut", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, actFntStrikeOut)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Bereitet einen Textstyle für ein Userinterface auf
    ''' </summary>
    Public Sub initUI()
        Dim farbe1 As Color
        Dim farbe2 As Color
        Dim angle As Double
        Dim farbverlauf As New GradientStopCollection
        Dim stopX As GradientStop = New GradientStop
        Try
            ' Alpha is forced to 255, so any stored transparency is ignored for fills.
            farbe1 = Color.FromArgb(255, actHintergrund.R, actHintergrund.G, actHintergrund.B)
            farbe2 = Color.FromArgb(255, actZiel.R, actZiel.G, actZiel.B)
            Select Case actFüllart
                Case typFüllart.keiner
                    actBackgroundBrush = Nothing
                Case typFüllart.einfarbig
                    actBackgroundBrush = New SolidColorBrush(farbe1)
                ' Handles every gradient kind; an unrecognised value leaves angle at 0, which
                ' gives a horizontal gradient.
                Case Else
                    Select Case actFüllart
                        Case typFüllart.horizontal
                            angle = 0.0
                        Case typFüllart.vertikal
                            angle = 90.0
                        Case typFüllart.diagonalNachLinksUnten
                            angle = 45.0
                        Case typFüllart.diagonalNachRechtsUnten
                            angle = 135.0
                    End Select
                    ' Three stops put the destination colour at both ends and the background
                    ' colour at 30%. With BackColor blue and DestColor white, the fill runs white,
                    ' blue, white.
                    stopX = New GradientStop
                    stopX.Color = farbe2
                    stopX.Offset = 0
                    farbverlauf.Add(stopX)
                    stopX = New GradientStop
                    stopX.Color = farbe1
                    stopX.Offset = 0.3
                    farbverlauf.Add(stopX)
                    stopX = New GradientStop
                    stopX.Color = farbe2
                    stopX.Offset = 1.0
                    farbverlauf.Add(stopX)
                    ' The angle is given in degrees.
                    actBackgroundBrush = New LinearGradientBrush(farbverlauf, angle)
            End Select

            ' Black text reuses the shared predefined brush instead of creating a new one.
            If actSchrift = Colors.Black Then
                actSchriftBrush = Brushes.Black
            Else
                actSchriftBrush = New SolidColorBrush(actSchrift)
            End If

            ' The family is the default FontFamily and is not taken from the style.
            actFontFamily = New FontFamily()
            If actFntItalic Then
                actFontStyle = FontStyles.Italic
            Else
                actFontStyle = FontStyles.Normal
            End If

            If actFntBold Then
                actFontWeight = FontWeights.Bold
            Else
                actFontWeight = FontWeights.Normal
            End If
            actFontStretch = FontStretches.Normal

        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

End Class
