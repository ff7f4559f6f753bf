' Shows the protocol of one record in a WPF window. The constructor always builds the current
' protocol grid. If the data folder is local, a Protokol.mdb file exists and the record's instance
' ID is a whole number, it also opens that database and builds a second protocol from it. When
' that second protocol has rows, both appear as tabs; otherwise only the grid is shown. The legacy
' database stays open until the window closes, printing depends on the selected tab, and after
' rendering the row matching selectGebundenAn is focused. Option Compare Text makes the string
' comparison in that search case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra

''' <summary>
''' Die Klasse stellt ein Formular zur Anzeige des Protokolls zur Verfügung.
''' </summary>
Partial Public Class FormularProtokoll

    ' Beteiligte Objekte
    Private actZeile As ClassObjektRecord

    ' Gesamte Daten
    Private actReg As TabControl = Nothing
    Private actProtokoll As ClassProtokoll
    ''' <summary>
    ''' An empty string means no row is focused after rendering.
    ''' </summary>
    Private actSelectGebundenAn As String
    ''' <summary>
    ''' Stays Nothing unless the legacy database was opened. It then stays open for the window's
    ''' lifetime and is closed only in FormularProtokoll_Closed.
    ''' </summary>
    Private actProtokollDb12 As ClassDatenbank = Nothing

    Sub New(applikationUI As ClassApplikationUI, zeile As ClassObjektRecord, abDatum As Object, selectGebundenAn As String)
        Dim itmReg As TabItem
        Dim idInstanz As String
        Dim protokoll12 As ClassProtokoll12 = Nothing

        Try

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
            ' Standardgröße Fenster prüfen
            Call checkWindowSize(Me, "Protocol", True, True, 0)

            ' Daten merken
            actZeile = zeile
            actSelectGebundenAn = selectGebundenAn
            Title = "Protokoll für: " & zeile.getKurzinfo()

            ' Grid erzeugen und Formular erstellen
            actProtokoll = New ClassProtokoll(applikationUI, zeile, abDatum, "")

            ' testen, ob eine 12.0-Datenbank mit gleichnamiger ID-Instanz vorliegt
            If Not applikationUI.actApplikation.actDatenordnerPfad.isRemote() AndAlso existDatei(applikationUI.actApplikation.actDatenordnerPfad.actPfad & "\Protokol.mdb") Then
                idInstanz = zeile.actIDInstanz
                ' Non-integer instance IDs skip the legacy lookup entirely.
                If istGanzeZahl(idInstanz, False) Then
                    ' Datenbank noch nicht geöffnet?
                    If actProtokollDb12 Is Nothing Then actProtokollDb12 = openProtokollDatenbank12(applikationUI)
                    ' Datenbank erfolgreich geöffnet?
                    If actProtokollDb12 IsNot Nothing Then
                        ' Protokoll erstellen
                        protokoll12 = New ClassProtokoll12(applikationUI, zeile.actDefinition, idInstanz, actProtokollDb12)
                        ' An empty legacy protocol is dropped, so the window falls back to the
                        ' single grid view.
                        If protokoll12.actZeilen.Count = 0 Then protokoll12 = Nothing
                    End If
                End If
            End If

            ' Ein oder 2 Register?
            If protokoll12 IsNot Nothing Then
                ' actReg is created only in the two-tab case. Printing treats Nothing as "print
                ' the current protocol".
                actReg = New TabControl()
                itmReg = New ClassTabItem(applikationUI.actStyleset, "Aktuelles Protokoll", "55", actProtokoll)
                actReg.Items.Add(itmReg)
                itmReg = New ClassTabItem(applikationUI.actStyleset, "Protokoll aus Version 12.0", "55", protokoll12)
                itmReg.Name = "Protokoll12"
                actReg.Items.Add(itmReg)
                actGrid.Children.Add(actReg)
            Else
                actGrid.Children.Add(actProtokoll)
            End If


        Catch ex As Exception
            ' An exception here leaves the window with whatever parts were already added to
            ' actGrid.
            Call showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Closes the legacy database if one was opened, then records the window size with False as the
    ''' flag, where the constructor passes True.
    ''' </summary>
    Private Sub FormularProtokoll_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Try

            ' Datenbank geöffnet?
            If actProtokollDb12 IsNot Nothing Then Call actProtokollDb12.close()
            ' Speichern, dass Fenster geschlossen wurde
            Call checkWindowSize(Me, "Protocol", False, True, 0)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Es wurde auf den Abbruch-Kopf geklickt.
    ''' </summary>
    Private Sub btnAbbruch_aBButtonClick() Handles btnAbbruch.Click
        Try

            Call Close()

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' Es wurde auf den Hilfe-Kopf geklickt.
    ''' </summary>
    Private Sub btnHilfe_aBButtonClick() Handles btnHilfe.Click
        Try
            Call openHelp(actZeile.actApplikation.actApplHilfeDatei(), "protocol")
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub


    Private Sub btnDrucken_aBButtonClick() Handles btnDrucken.Click

        Try
            ' Ausdruck des aktuellen Protokolls
            If actReg Is Nothing OrElse actReg.SelectedIndex = 0 Then
                Call actProtokoll.print(Me.Title, Nothing, actProtokoll.actApplikationUI.actStyleset.actHöhe * 4)
            Else
                ' Ausdruck des alten Protokolls
                Call dokumentDrucken(CType(CType(actReg.SelectedItem, TabItem).Content, FrameworkElement))
            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Runs once the content has been rendered, so the rows to focus already exist.
    ''' </summary>
    Private Sub FormularProtokoll_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered

        Try
            ' Spezielles Protokoll rausuchen
            If actSelectGebundenAn = "" Then Exit Sub
            For Each zeileAct As ClassTabellenZeile In actProtokoll.actZeilen
                ' Only rows of type zeile are compared, cast to ClassProtokollZeile. Only the
                ' first row whose gebundenAn value matches is focused.
                If zeileAct.actTyp = ClassTabellenZeileBasis.typZeile.zeile AndAlso
                    nzStr(CType(zeileAct, ClassProtokollZeile).actRecord.getValue("gebundenAn", True)) = actSelectGebundenAn Then
                    zeileAct.focus("")
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Sub

End Class
