' Reads and writes whole designs as parameter text with an "Allgemein" section for sizes and
' window colour, plus sections Style1 to Style27, one per text style. loadStyleSet reads a file's
' text and hands it to loadDesignx, which builds a fresh style collection in section order.
' saveStyleSet goes the other way through saveDesignx and the parameter object's text. Errors are
' shown through the shared message module and reported to callers as False or Nothing rather than
' thrown.
Option Compare Text

Imports System.Windows.Media

Public Module ModulStyle

    ''' <summary>
    ''' Stellt das Verzeichnis für Designstyles bereit
    ''' </summary>
    ''' <param name="datenOrdner">Datenverzeichnis</param>
    ''' <returns>Layoutverzeichnis</returns>
    Public Function getStyleOrdner(ByVal datenOrdner As String) As String
        getStyleOrdner = ""
        Try
            ' Appends the subfolder with a backslash, so "Daten" gives "Daten\Styles"; a trailing
            ' backslash in the input is not removed.
            getStyleOrdner = datenOrdner & "\Styles"
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lädt ein Design aus einem Parametertext
    ''' </summary>
    ''' <param name="styleSet"> Styleset</param>
    ''' <param name="para">Parametertext des Designs</param>
    ''' <returns>True, wenn das Laden erfolgreich war</returns>
    Public Function loadDesignx(ByVal styleSet As ClassStyleSet, ByVal para As String) As Boolean
        loadDesignx = False
        Try
            ' A new collection replaces any previous styles before parsing, so a failed load
            ' leaves the set with only the styles read so far.
            styleSet.actTextStyles = New Collection
            Dim stylePara As New elteTra.ClassParameter(para)
            ' Allgemeine Einstellungen
            Dim key As String = "Allgemein"
            styleSet.actHöhe = elteTra.ModulDatentypenSystem.nzInt(stylePara.getPara(key, "Height", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, 16))
            styleSet.actBreiteBezeichnung = elteTra.ModulDatentypenSystem.nzInt(stylePara.getPara(key, "WidthInfo", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, 120))
            styleSet.actBreiteDatenfeld = elteTra.ModulDatentypenSystem.nzInt(stylePara.getPara(key, "WidthData", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, 120))
            ' A missing window colour falls back to opaque light grey (224, 224, 224).
            styleSet.actHintergrundFarbe = elteTra.ModulColor.fromArgbInt(elteTra.ModulDatentypenSystem.nzInt(stylePara.getPara(key, "WindowColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(Color.FromArgb(255, 224, 224, 224)))))
            ' Style
            For i As Integer = 1 To 27
                ' Added in order, so collection position i holds section Style i, which
                ' getTextStylex relies on.
                Dim textStyle As New ClassTextStyle(styleSet)
                Call textStyle.load(stylePara, "Style" & i)
                styleSet.actTextStyles.Add(textStyle)
            Next
            loadDesignx = True
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Speichert ein Design in eine Parameterliste
    ''' </summary>
    ''' <param name="styleSet">Styleset</param>
    ''' <param name="stylePara"> Parameterliste</param>
    ''' <returns>True, wenn das Speichern erfolgreich war</returns>
    Public Function saveDesignx(ByVal styleSet As ClassStyleSet, ByRef stylePara As elteTra.ClassParameter) As Boolean
        saveDesignx = False
        Try
            ' The ByRef argument is replaced with a new empty parameter list, so anything passed
            ' in is discarded and the caller receives the filled one.
            stylePara = New elteTra.ClassParameter("")

            ' Allgemeine Einstellungen
            With styleSet
                Dim key As String = "Allgemein"
                Call stylePara.setPara(key, "Height", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, .actHöhe)
                Call stylePara.setPara(key, "WidthInfo", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, .actBreiteBezeichnung)
                Call stylePara.setPara(key, "WidthData", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, .actBreiteDatenfeld)
                Call stylePara.setPara(key, "WindowColor", elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl, elteTra.ModulColor.toArgbInt(.actHintergrundFarbe))
            End With

            ' Styles
            For i As Integer = 1 To 27
                ' Collection indexing is 1-based and matches the section numbers written; with
                ' fewer than 27 loaded styles this throws and the function returns False.
                Call CType(styleSet.actTextStyles(i), velreLio.ClassTextStyle).save(stylePara, "Style" & i)
            Next

            saveDesignx = True
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Lädt ein Design aus einer Datei
    ''' </summary>
    ''' <param name="datei">Datei</param>
    ''' <returns>Falls erfolgreich, stylset, ansonsten Nothing</returns>
    Public Function loadStyleSet(ByVal datei As String) As ClassStyleSet
        loadStyleSet = Nothing
        Dim styleSet As New ClassStyleSet
        Try
            ' A missing file shows a message and returns Nothing; empty file content or a failed
            ' parse also return Nothing.
            If elteTra.ModulDatei.existDatei(datei) = False Then
                Call elteTra.ModulMeldung.aBMsgBoxX("Design-Datei {Info1} nicht gefunden", MessageBoxButton.OK, MessageBoxResult.OK, , datei)
                Exit Try
            End If
            Dim para As String = elteTra.ModulDatei.loadText(datei)
            If para = "" Then
                Exit Try
            End If
            If loadDesignx(styleSet, para) = False Then
                Exit Try
            End If
            loadStyleSet = styleSet
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Speichert ein Design in eine Datei
    ''' </summary>
    ''' <param name="styleSet">Styleset</param>
    ''' <param name="datei">Datei</param>
    ''' <returns>True, wenn das Speichern erfolgreich war</returns>
    Public Function saveStyleSet(ByVal styleSet As ClassStyleSet, ByVal datei As String) As Boolean
        saveStyleSet = False
        Dim stylePara As elteTra.ClassParameter = Nothing
        Try
            If saveDesignx(styleSet, stylePara) = False Then
                Exit Try
            End If
            ' The result is whatever saveText reports.
            saveStyleSet = elteTra.ModulDatei.saveText(datei, stylePara.getParaString)
        Catch ex As Exception
            Call elteTra.ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Typ der Füllung
    ''' </summary>
    Public Enum typFüllart
        ''' <summary>
        ''' Stored as the integer ColorTone; ClassTextStyle.initUI maps values 2 to 5 to gradient
        ''' angles of 0, 90, 135 and 45 degrees.
        ''' </summary>
        keiner = 0
        einfarbig = 1
        horizontal = 2
        vertikal = 3
        diagonalNachRechtsUnten = 4
        diagonalNachLinksUnten = 5
    End Enum

End Module
