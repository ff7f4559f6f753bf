' Offers shared dialog and popup helpers for the application UI: some open forms through openForm
' with a parent window and copy the user's choices back through ByRef parameters, while others
' build WPF popups in code. For the log popup, showProtokollPopup builds the log control, gets its
' screen position and size limits from getPopupKoordinaten, wraps it in a bordered frame with a
' drop shadow, shows it and focuses its first row. Errors inside the Try blocks go to showError,
' and the caller gets a default result. Option Compare Text makes the Select Case on file endings
' in getBildindexVonDateiEndung case-insensitive, so "PDF" matches "pdf".
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Controls.Primitives
Imports dalteVio
Imports elteTra
Imports dalteVio.ModulGlobalsAB
Imports elteTra.ModulDialoge
Imports elteTra.ModulMeldung
Imports elteTra.ModulGlobalsEventImp
Imports dalteVio.ModulWindow

''' <summary>
''' Funktionspool für universelle Dialoge, die eine UI brauchen. 
''' Für das Anzeigen von Meldungen siehe ModulMeldung
''' </summary>
Public Module ModulDialoge

    ''' <summary>
    ''' Opens the log form with the application's current window as parent; any failure while
    ''' building or opening the form goes to showError.
    ''' </summary>
    Public Sub showProtokoll(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord,
                             ByVal abDatum As Object, ByVal selectGebundenAn As String)
        Try
            openForm(New FormularProtokoll(applikationUI, zeile, abDatum, selectGebundenAn), applikationUI.actWindow)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the shown popup so the caller can manage it, or Nothing if anything fails before the
    ''' popup is created.
    ''' </summary>
    Public Function showProtokollPopup(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord,
                                       ByVal abDatum As Object, ByVal textelement As ClassTextelement) As FormularPopup
        Dim popupFenster As FormularPopup = Nothing
        Try

            ''==========================
            ''Formular
            Dim protokoll As New ClassProtokoll(applikationUI, zeile, abDatum, textelement.actFormatierung.actGebundenAn)
            ' Needed popup height is one row more than the log's rows, times the row height; for
            ' example 5 rows at 20 units give 120.
            Dim höhe = (protokoll.actZeilen.Count + 1) * protokoll.actZeileDy
            Dim x, y As Double
            Dim maxBreite, maxHöhe As Double
            Dim schattenMargin As Thickness
            Dim schattenRichtung As Double
            Dim schattenGröße As Integer

            ' Placement values come back through ByRef parameters; the scroll bar height is passed
            ' as the extra spacing used when the popup opens upward.
            getPopupKoordinaten(textelement, höhe, protokoll.getBreite, x, y, maxBreite, maxHöhe, schattenMargin, schattenRichtung, schattenGröße, SystemParameters.ScrollHeight)

            ''Rahmen
            Dim schatten As New DropShadowEffect
            ' Blur radius and direction come from getPopupKoordinaten, so the shadow falls on the
            ' side that matches the opening direction.
            schatten.Color = Colors.Gray
            schatten.BlurRadius = schattenGröße
            schatten.Direction = schattenRichtung

            Dim rahmen As New Border
            rahmen.Effect = schatten
            rahmen.Margin = schattenMargin
            rahmen.BorderThickness = New Thickness(1)
            rahmen.BorderBrush = Brushes.Gray

            If Not protokoll Is Nothing Then
                rahmen.Child = protokoll
            Else
                rahmen.Background = Brushes.White
            End If

            setZoom(rahmen, 0)
            ''Popup
            popupFenster = New FormularPopup(rahmen, applikationUI.actWindow, x, y, 100, applikationUI.actStyleset.actHöhe, maxBreite, maxHöhe)
            popupFenster.Show()

            ''Fokus
            Dim tabellenZeile As ClassTabellenZeile = protokoll.getFirstZeile
            If Not tabellenZeile Is Nothing Then
                tabellenZeile.focus()
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return popupFenster
    End Function

    ''' <summary>
    ''' Works out where a list of the given height should appear next to ctl, in device-independent
    ''' screen units, with a width and height limit and a matching shadow. Results are returned only
    ''' through the ByRef parameters; if an exception occurs, the ones not yet assigned keep the
    ''' caller's values.
    ''' </summary>
    Public Sub getPopupKoordinaten(ByVal ctl As FrameworkElement, ByVal listenHöhe As Double, ByVal listenbreite As Double,
                                   ByRef x As Double, ByRef y As Double, ByRef maxBreite As Double, ByRef maxHöhe As Double,
                                   ByRef schattenMargin As Thickness, ByRef schattenRichtung As Double, ByRef schattenOffset As Integer,
                                   ByVal offsetUnten As Double)
        Try
            ' The same offset serves as the shadow blur and as the margin kept free for the
            ' shadow.
            schattenOffset = 12

            ''Position des Popups relativ zum Bildschirm berechnen
            Dim abstand_Window_zu_Bildschirm As Point
            ' FromVisual yields Nothing when ctl is not shown in a window; the following call then
            ' throws and the error goes to showError.
            Dim quelle = PresentationSource.FromVisual(ctl)
            ' PointToScreen gives the bottom-left corner of ctl in device pixels;
            ' TransformFromDevice turns it into the units SystemParameters uses, for example
            ' device 300 at 150% scaling becomes 200.
            abstand_Window_zu_Bildschirm = ctl.PointToScreen(New Point(0, ctl.ActualHeight))
            abstand_Window_zu_Bildschirm = quelle.CompositionTarget.TransformFromDevice.Transform(abstand_Window_zu_Bildschirm)

            ''X
            x = abstand_Window_zu_Bildschirm.X

            Dim bildschirmbreite As Double
            ' If the control's right edge lies within the primary screen, only that screen's width
            ' counts; otherwise the width of the whole virtual desktop does.
            If x + ctl.ActualWidth < SystemParameters.PrimaryScreenWidth Then
                '1. Bildschirm
                bildschirmbreite = SystemParameters.FullPrimaryScreenWidth
            Else
                '2. Bildschirm
                bildschirmbreite = SystemParameters.VirtualScreenWidth
            End If

            ' Width limit is half the screen, cut to the room right of x, but never below control
            ' width plus shadow. Example: screen 1920, x 1600, control 400 wide: 960, then 320,
            ' then 412.
            maxBreite = bildschirmbreite / 2
            Dim platzRechts As Double = bildschirmbreite - x
            If platzRechts < maxBreite Then
                maxBreite = platzRechts
            End If
            If maxBreite - schattenOffset < ctl.ActualWidth Then
                maxBreite = ctl.ActualWidth + schattenOffset
            End If

            ''Y
            Dim bildschirmhöhe As Double = SystemParameters.FullPrimaryScreenHeight
            ''Prüfen ob Platz vorhanden, wenn nicht: nach oben aufklappen
            If abstand_Window_zu_Bildschirm.Y + listenHöhe > bildschirmhöhe Then
                ' List does not fit below; if the anchor is in the upper half it still opens
                ' downward, with its height capped to the space left below.
                If abstand_Window_zu_Bildschirm.Y < bildschirmhöhe / 2 Then
                    'oben
                    y = abstand_Window_zu_Bildschirm.Y
                    maxHöhe = bildschirmhöhe - y
                    schattenMargin = New Thickness(0, 0, schattenOffset, schattenOffset)
                    schattenRichtung = 315
                Else
                    'unten
                    maxHöhe = abstand_Window_zu_Bildschirm.Y - ctl.ActualHeight
                    If listenHöhe < maxHöhe Then
                        maxHöhe = listenHöhe + offsetUnten
                    End If
                    y = abstand_Window_zu_Bildschirm.Y - ctl.ActualHeight - maxHöhe - offsetUnten
                    schattenMargin = New Thickness(0, schattenOffset, schattenOffset, 0)
                    schattenRichtung = 45
                End If
            Else
                ''Standardfall unten
                y = abstand_Window_zu_Bildschirm.Y
                ' Infinite limit means the popup height is not capped when the list fits below.
                maxHöhe = Double.PositiveInfinity
                schattenMargin = New Thickness(0, 0, schattenOffset, schattenOffset)
                schattenRichtung = 315
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows inhalt in a WPF popup to the right of target and returns it opened, so the caller can
    ''' close it later; returns Nothing on failure.
    ''' </summary>
    Public Function doShowPopup(ByVal inhalt As UIElement, ByVal target As UIElement) As Popup
        Dim formular As Popup = Nothing
        Try
            ''Popup
            Dim neuesPopup As New Popup

            ''Rahmen mit Schatten
            Dim schatten As New DropShadowEffect
            schatten.Color = Colors.Gray
            schatten.BlurRadius = 12

            Dim rahmen As New Windows.Controls.Border
            rahmen.Background = Brushes.White
            rahmen.BorderThickness = New Thickness(2)
            rahmen.BorderBrush = Brushes.Gray
            rahmen.CornerRadius = New CornerRadius(4)
            rahmen.Effect = schatten
            ' Right and bottom margin leave room for the shadow; AllowsTransparency below makes
            ' that margin area transparent rather than filled.
            rahmen.Margin = New Thickness(0, 0, 15, 15)

            rahmen.Child = inhalt
            setZoom(rahmen, 0)
            neuesPopup.Child = rahmen

            ''Ort
            neuesPopup.PlacementTarget = target
            neuesPopup.Placement = PlacementMode.Right

            ' Popup height is limited to a third of the virtual desktop height.
            neuesPopup.MaxHeight = SystemParameters.VirtualScreenHeight / 3

            ''Anzeigen
            neuesPopup.AllowsTransparency = True
            neuesPopup.IsOpen = True
            formular = neuesPopup
        Catch ex As Exception
            showError(ex)
        End Try
        Return formular
    End Function

    ''' <summary>
    ''' Returns the export type chosen in the dialog; the ByRef options and the file path are set
    ''' only when a type other than kein was chosen, otherwise they stay unchanged.
    ''' </summary>
    Public Function dialogExport(ByVal vaterFrm As Window, ByVal applikation As ClassApplikation,
                                        ByRef datei As String, ByRef flagÜberschriften As Boolean,
                                        ByRef flagKeineDatensatzAuswahl As Boolean) As ModulExport.exportTyp
        Dim dialog As New FormularExport(applikation)
        Dim erg As ModulExport.exportTyp = exportTyp.kein
        Try
            openForm(dialog, vaterFrm)
            erg = dialog.actTyp
            If erg <> exportTyp.kein Then
                flagÜberschriften = dialog.actOptionÜberschrift
                flagKeineDatensatzAuswahl = dialog.actOptionKeineDatensatzAuswahl
                ' Target file is Export in the application's temp folder, with the extension of
                ' the chosen type, for example Export.htm for HTML.
                datei = applikation.getTempApplOrdner & "\Export."
                Select Case dialog.actTyp
                    Case exportTyp.HTML
                        datei &= "htm"
                    Case exportTyp.txt
                        datei &= "txt"
                    Case exportTyp.xls
                        datei &= "xls"
                End Select
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Zeigt das übergebene Control als Baum an.
    ''' </summary>
    Public Sub showBaum(ByVal vaterFrm As Window, ByVal ctl As FrameworkElement, ByVal title As String,
                        ByVal helpTheme As String, ByVal applikationUI As ClassApplikationUI, ByVal bildIndex As String,
                        ByVal inclScrollViewer As Boolean)
        ' The form is created before the Try block, so an exception in its constructor reaches the
        ' caller instead of showError.
        Dim formular As New FormularControl(title, applikationUI, helpTheme, ctl, bildIndex, inclScrollViewer, title, True, "")
        Try
            openForm(formular, vaterFrm)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function openTextEditor(ByVal vaterFrm As Window, ByVal applikationEx As ClassApplikationUI,
                                   ByRef text As String, ByVal info As String, ByVal schreibschutz As Boolean,
                                   ByVal feldlänge As Integer, ByVal rtfFormat As Boolean) As Boolean
        ' RTF editing is used only when requested and there is no field length limit; with a limit
        ' of, say, 50 the editor works as plain text. text is replaced only when the user
        ' confirms, and then the result is True.
        Dim formular As New FormularTexteditor(applikationEx, text, info, feldlänge, schreibschutz, rtfFormat And (feldlänge = 0))
        Dim erg As Boolean = False
        Try
            openForm(formular, vaterFrm)
            If formular.actOk Then
                text = formular.actText
                erg = True
            End If
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function

    Public Function editSqlAnmeldung(ByVal parentForm As Window, ByVal anmeldung As ClassAnmeldung,
                                     ByVal hilfeDatei As String, Optional ByVal isEntwickler As Boolean = False,
                                     Optional ByVal inklAuthentifizierung As Boolean = False,
                                     Optional ByVal deactivateBackup As Boolean = False) As Boolean
        Dim erg As Boolean = False
        Try
            ' openForm returns a nullable Boolean; GetValueOrDefault(True) treats a missing result
            ' as confirmed, so only an explicit False yields False.
            If openForm(New FormularSqlAnmeldung(anmeldung, inklAuthentifizierung,
                                                 deactivateBackup, hilfeDatei, isEntwickler),
                        parentForm).GetValueOrDefault(True) Then
                erg = True
            End If
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function


    ''' <summary>
    ''' Maps a file ending, given without the dot, to an icon key; unknown endings, or ones with a
    ''' leading dot, keep the default document.ico, and all listed image endings share one index
    ''' value.
    ''' </summary>
    Public Function getBildindexVonDateiEndung(ByVal endung As String) As String
        Dim bildIndex As String = "document.ico"
        Try
            Select Case endung
                Case "msg", "oft"
                    bildIndex = "Outlook_2007.ico"
                Case "doc", "docx", "docm"
                    bildIndex = "Word_2007.ico"
                Case "xls", "xlsx", "xlsm"
                    bildIndex = "Excel_2007.ico"
                Case "pdf"
                    bildIndex = "acrobatX.ico"
                Case "png", "jpg", "jpeg", "jpe", "bmp", "tif", "tiff", "gif", "ico"
                    bildIndex = "130"
            End Select
        Catch ex As Exception
            showError(ex)
        End Try
        Return bildIndex
    End Function

End Module
