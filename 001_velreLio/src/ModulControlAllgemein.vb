' Shared WPF helpers for building and formatting controls: applying text styles, measuring text,
' creating grid rows, columns and splitters and placing children in them, reading the font of a
' RichTextBox selection, setting up tooltips and toolbar buttons, and loading and saving the
' colour dialog's custom colours through actOptionsAllgemein. Module-level state holds the tooltip
' duration and the shadow effect, and every button built by insertTbButton shares both. Option
' Compare Text makes the string comparisons here case-insensitive. Each helper catches its own
' exceptions and reports them through showError.
Option Compare Text

Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem

Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Interactivity
Imports Microsoft.Win32
Imports System.Windows.Media.Effects
Imports System.Globalization
Imports elteTra.ModulSonstiges
Imports elteTra.ModulTexte
Imports dalteVio
Imports dalteVio.ModulIcons

Imports System.Linq
Imports System.Windows.Forms.Integration
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Printing
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports System.Web
Imports dalteVio.ModulDatentypen.dbFeldTyp
Imports System.Transactions
Public Module ModulControlAllgemein
    ''' <summary>
    ''' -1 means not yet loaded, so setTooltipTime reads the option on first use and caches it here.
    ''' Later changes to the stored option are not picked up. A value of 0 disables tooltips.
    ''' </summary>
    Public actTooltipTime As Integer = -1 'Sekunden

    Public Const imageLabelOffset As Integer = 8
    Public Const standardRundung As Integer = 4
    Public Const containerInnererRand As Integer = 2
    Public Const splitterSize As Integer = 4
    Public Const textRand As Integer = 2
    Public Const scrollbarWidth As Integer = 16
    Public Const spaltenOffset As Double = 2.0

    Public Const iconSize As Integer = 16

    ''' <summary>
    ''' Shared by every toolbar button, so one change alters all of them. While it is Nothing,
    ''' buttons get no effect and initEffects does nothing.
    ''' </summary>
    Public shadowEffect As DropShadowEffect = Nothing

    ''' <summary>
    ''' Only style, weight, stretch, colour and horizontal alignment are applied here. Font family
    ''' and size stay as they were on the control. A non-Nothing farbe overrides the style's brush.
    ''' </summary>
    Public Sub setTextFormat(ctl As Control, ausrichtungX As HorizontalAlignment, style As ClassTextStyle, Optional ByVal farbe As Brush = Nothing)
        Try
            With ctl
                .HorizontalContentAlignment = ausrichtungX
                .FontStyle = style.actFontStyle
                .FontWeight = style.actFontWeight
                .FontStretch = style.actFontStretch

                If farbe Is Nothing Then
                    .Foreground = style.actSchriftBrush
                Else
                    .Foreground = farbe
                End If
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies only style, weight and foreground. Family, size and stretch are not copied.
    ''' </summary>
    Public Sub copyFontFormat(von As Control, nach As Control)
        Try
            With nach
                .FontStyle = von.FontStyle
                .FontWeight = von.FontWeight
                .Foreground = von.Foreground
            End With
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Measures with the control's own typeface and size under German culture. FormattedText.Width
    ''' excludes trailing whitespace. On failure the result is 0.
    ''' </summary>
    Public Function getTextWidth(ctl As Control, text As String) As Double
        Dim tfWert As Typeface = Nothing
        Dim bRueck As Double = 0.0
        Try
            tfWert = New Typeface(ctl.FontFamily, ctl.FontStyle, ctl.FontWeight, ctl.FontStretch)
            Dim ftext = New FormattedText(text, CultureInfo.GetCultureInfo("de"),
                                          FlowDirection.LeftToRight, tfWert,
                                          ctl.FontSize, ctl.Foreground)
            bRueck = ftext.Width
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return bRueck
    End Function

    ''' <summary>
    ''' Same measurement, but the typeface and brush come from the text style and the size is passed
    ''' in.
    ''' </summary>
    Public Function getTextWidth(textStyle As ClassTextStyle, fntSize As Double, text As String) As Double
        Dim tfWert As Typeface = Nothing
        Dim bRueck As Double = 0.0
        Try
            tfWert = New Typeface(textStyle.actFontFamily, textStyle.actFontStyle, textStyle.actFontWeight, textStyle.actFontStretch)
            Dim ftext = New FormattedText(text, CultureInfo.GetCultureInfo("de"),
                                          FlowDirection.LeftToRight, tfWert,
                                          fntSize, textStyle.actSchriftBrush)
            bRueck = ftext.Width
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return bRueck
    End Function

    ''' <summary>
    ''' Columns get a fixed width when spaltenBreite is 0 or more; otherwise they keep the default
    ''' star width. Rows must already exist, because the splitter row span uses the row count taken
    ''' at the start.
    ''' </summary>
    Public Sub gridSpaltenAnlegen(gitter As Grid, anzahlSpalten As Integer, inklSplitter As Boolean, Optional ByVal spaltenBreite As Double = -1)
        Dim spalteNeu As ColumnDefinition
        Dim splitter As GridSplitter

        Try
            Dim ctrMax As Integer = gitter.RowDefinitions.Count
            For i = 1 To anzahlSpalten
                'Spalte anlegen
                spalteNeu = New ColumnDefinition
                ' anzahlSpalten is at least 1 inside the loop, so only spaltenBreite decides the
                ' width.
                If anzahlSpalten >= 1 And spaltenBreite >= 0 Then
                    spalteNeu.Width = New GridLength(spaltenBreite)
                End If

                gitter.ColumnDefinitions.Add(spalteNeu)

                ' Each new column gets a 2-unit, transparent splitter placed at zero-based index
                ' i-1. For example, 3 columns with splitters give splitters in columns 0, 1 and 2.
                If inklSplitter Then
                    'Splitter anlegen 
                    splitter = New GridSplitter() With {.Width = 2, .Background = Brushes.Transparent}
                    Grid.SetColumn(splitter, i - 1)
                    If ctrMax > 0 Then Grid.SetRowSpan(splitter, ctrMax)


                    gitter.Children.Insert(gitter.Children.Count, splitter)
                End If
            Next

            ' An extra star column follows the splitter columns, so 3 requested columns end as 4
            ' definitions.
            If inklSplitter Then
                'spalte für den Rest
                gitter.ColumnDefinitions.Add(New ColumnDefinition)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' A height above 0 is set both as the fixed height and as the minimum height. A height of 0 or
    ''' less leaves the default star height.
    ''' </summary>
    Public Sub gridZeilenAnlegen(gitter As Grid, anzahlZeilen As Integer, Optional ByVal zeilenHöhe As Double = 0)
        Try
            Dim zeileNeu As RowDefinition

            For i = 1 To anzahlZeilen
                'zeile anlegen
                zeileNeu = New RowDefinition
                If zeilenHöhe > 0 Then
                    zeileNeu.MinHeight = zeilenHöhe
                    zeileNeu.Height = New GridLength(zeilenHöhe)
                End If

                gitter.RowDefinitions.Add(zeileNeu)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Row and column are 1-based and converted to Grid's 0-based indices, e.g. zeilenNr 1,
    ''' spaltenNr 2 gives row 0, column 1.
    ''' </summary>
    Public Sub insertGridItem(gitter As Grid, ctl As FrameworkElement,
                              zeilenNr As Integer, spaltenNr As Integer, Optional ByVal stretchSpalten As Integer = 1)
        Try
            Grid.SetRow(ctl, zeilenNr - 1)
            Grid.SetColumn(ctl, spaltenNr - 1)
            Grid.SetColumnSpan(ctl, stretchSpalten)

            gitter.Children.Add(ctl)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The size and the family are read in separate Try blocks, so a failure on one still lets the
    ''' other be returned. When the selection mixes values, the property read does not return a
    ''' usable value, the conversion fails silently and the defaults of 0 and "" remain.
    ''' </summary>
    Public Sub getFont(rtb As RichTextBox, ByRef schrift As String, ByRef size As Single)
        schrift = ""
        size = Nothing
        Try
            size = CSng(rtb.Selection.GetPropertyValue(TextElement.FontSizeProperty))
        Catch ex As Exception

        End Try

        Try
            Dim fam As FontFamily = rtb.Selection.GetPropertyValue(TextElement.FontFamilyProperty)
            If fam Is Nothing = False Then
                ' Takes the first entry of the family's localized name map.
                schrift = fam.FamilyNames.Values(0)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A WPF Label treats a single underscore as an access-key marker, so each underscore is
    ''' doubled to show it literally, e.g. "A_B" becomes "A__B". Nothing or "" returns "".
    ''' </summary>
    Function checkLabelText(text As String) As String
        Dim bRueck As String = ""
        Try
            If text = "" Then Exit Try
            bRueck = Replace(text, "_", "__", 1, -1, CompareMethod.Text)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return bRueck
    End Function

    Sub setTooltipTime(ctl As FrameworkElement)
        Try
            If actTooltipTime = -1 Then
                actTooltipTime = nzInt(actOptionsAllgemein.getOption("System", "TooltipTime", dbFeldTyp.typLong, 5))
            End If

            If actTooltipTime = 0 Then
                ToolTipService.SetIsEnabled(ctl, False)
            Else
                ' The option is in seconds and the service expects milliseconds, so the default of
                ' 5 becomes 5000.
                ToolTipService.SetShowDuration(ctl, actTooltipTime * 1000)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function getVisibility(flag As Boolean) As Visibility
        Try
            If flag Then
                Return Visibility.Visible
            Else
                ' Collapsed rather than Hidden, so a hidden element takes no layout space.
                Return Visibility.Collapsed
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Only adjusts depth and opacity, so shadowEffect must already be assigned before this is
    ''' called.
    ''' </summary>
    Public Sub initEffects()
        Try

            If shadowEffect Is Nothing = False Then
                shadowEffect.ShadowDepth = 6
                shadowEffect.Opacity = 0.4
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a square button of imageSize holding the icon from getImageCtl and appends it to the
    ''' panel. If setup fails part way, the partly configured button is still returned.
    ''' </summary>
    Function insertTbButton(tb As StackPanel, Info As String, bildIndex As String, imageSize As Integer) As Button
        Dim button As Button = New Button
        Try
            Dim tbImage As Image = getImageCtl(bildIndex)

            button.Content = tbImage
            button.Width = imageSize
            button.Height = imageSize
            button.HorizontalAlignment = HorizontalAlignment.Right
            button.VerticalAlignment = VerticalAlignment.Stretch
            button.Padding = New Thickness(0, 0, 0, 0)

            button.Effect = shadowEffect
            button.ToolTip = Info
            setTooltipTime(button)

            tb.Children.Add(button)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return button
    End Function

    ''' <summary>
    ''' Reads the semicolon-separated list stored by saveCustomColorsFarbDialog and converts each
    ''' entry with nzInt. An empty option gives a zero-length array. On an exception the function
    ''' ends without a Return and yields Nothing.
    ''' </summary>
    Function getCustomColorsFarbDialog() As Integer()
        Dim bRueck As Integer()
        Dim ctr As Integer = 0

        Dim aStr As String
        Dim wert As Integer

        bRueck = Nothing

        Try
            Dim col = listeToCollection(nzStr(actOptionsAllgemein.getOption("FarbDialog", "CustomColors", dbFeldTyp.typText, "")), ";", False, dbFeldTyp.typText, True)
            ReDim bRueck(col.Count - 1)

            For Each aStr In col
                wert = nzInt(aStr)
                bRueck(ctr) = wert
                ctr += 1
            Next

            Return bRueck
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Sub saveCustomColorsFarbDialog(customColors() As Integer)
        Dim ctr As Integer = 0

        Dim aStr As String = ""
        Dim wert As Integer

        Try
            For ctr = 0 To customColors.Count - 1
                wert = customColors(ctr)
                ' Entries equal to 16777215 are skipped, e.g. {255, 16777215, 65280} is stored as
                ' "255;65280". The array read back can therefore be shorter than the one saved.
                If wert <> 16777215 Then
                    If aStr <> "" Then aStr += ";"
                    aStr += nzStr(wert)
                End If
            Next

            actOptionsAllgemein.setOption("FarbDialog", "CustomColors", dbFeldTyp.typText, aStr)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Module
