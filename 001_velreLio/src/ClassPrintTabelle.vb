' Builds a printable fixed document from a table and sends it to the printer. The constructor
' stores the table, an optional fixed row height and the application's print style set.
' dokumentErzeugen must run before drucken, because drucken does nothing while actFixedDokument is
' Nothing. dokumentErzeugen turns each table row into a bordered element through createPrintZeile
' and inserts it into the document. Whenever the document raises createKopf to ask for a column
' header, the handler answers with createPrintKopf for the same table.
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

Public Class ClassPrintTabelle

    Private actTabelle As ClassTabelle
    Private actStyleSet As ClassStyleSet
    ''' <summary>
    ''' Passed on to createPrintZeile for every row; 0.0 makes it use the style set's height times
    ''' the document zoom instead.
    ''' </summary>
    Private actZeilenHöhe As Double
    ''' <summary>
    ''' Declared WithEvents so that actFixedDokument_createKopf receives the document's header
    ''' requests; it stays Nothing until dokumentErzeugen succeeds.
    ''' </summary>
    Public WithEvents actFixedDokument As ClassFixedDokument = Nothing

    Public Sub New(ByVal tabelle As ClassTabelle, Optional ByVal zeilenHöhe As Double = 0.0)

        Dim styleset As ClassStyleSet

        Try

            actTabelle = tabelle
            actZeilenHöhe = zeilenHöhe

            'Styleset erstellen (soll nur einmal erfolgen)
            actStyleSet = tabelle.actApplikationUI.getPrintStyleSet()
            styleset = actStyleSet

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Function dokumentErzeugen(ByVal info As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim result As Boolean = False
        Dim pagePara As ClassPrintPara
        Dim druckInfo As String
        Dim dx As Double
        Dim faktor As Double = 1.0
        Dim count As Integer = 0
        Dim anzahl As Integer
        Dim zeile As ClassTabellenZeileBasis
        Dim zeilenElement As Border

        Try

            ' Unscaled table width; it is used both to choose the shrink factor and as each row's
            ' maximum width before zooming.
            dx = actTabelle.getBreite
            ' A percentage on the print ticket takes precedence, e.g. 80 becomes 0.8, and is then
            ' cleared from the ticket so that only faktor carries it. Otherwise a table wider than
            ' the printable width shrinks by their ratio, e.g. 800 / 1000 = 0.8. A printable width
            ' of 0 leaves 1.0.
            pagePara = getPrintPara(dx)
            'Verkleinerungs-Faktor bei Seitenbreite > Standard: Nutzt nur bei neuen Druckertickets...

            If Not pagePara.actDruckTicket.PageScalingFactor Is Nothing Then
                faktor = pagePara.actDruckTicket.PageScalingFactor / 100
                pagePara.actDruckTicket.PageScalingFactor = Nothing
            ElseIf dx > pagePara.actDruckDx And Not pagePara.actDruckDx = 0 Then
                faktor = pagePara.actDruckDx / dx
            End If
            druckInfo = info & " (" & Today.ToShortDateString & ")"

            'FixedDocument erstellen
            actFixedDokument = New ClassFixedDokument(druckInfo, pagePara, actStyleSet, faktor)

            'Zeile erstellen
            anzahl = actTabelle.actZeilen.Count
            If fortschritt IsNot Nothing Then fortschritt.setCount(anzahl)
            For Each zeile In actTabelle.actZeilen

                count += 1
                'Fortschritt bestimmen
                If fortschritt IsNot Nothing Then
                    ' A False from update ends the loop early and the method returns False.
                    If Not fortschritt.update(count, "Druck-Zeilen erzeugen: " & count & "/" & anzahl, 0) Then
                        Exit Try
                    End If
                End If

                zeilenElement = createPrintZeile(actTabelle, zeile, dx, actFixedDokument, actZeilenHöhe)

                ' createPrintZeile returns Nothing after an exception or a column-index mismatch;
                ' the whole document is then dropped, so drucken prints nothing.
                If zeilenElement Is Nothing Then
                    actFixedDokument = Nothing
                    Exit Try
                End If

                actFixedDokument.insertZeile(zeilenElement, 0.0)

            Next

            'akt. Zeile noch abschliessen:
            actFixedDokument.seiteAbschließen()

            If fortschritt IsNot Nothing Then fortschritt.reset()
            ' Only reached when every row was inserted and the last page closed.
            result = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return result

    End Function

    Public Sub drucken(ByVal warteschlangenInfo As String)

        Try

            If actFixedDokument Is Nothing Then Exit Try

            actFixedDokument.print(warteschlangenInfo)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Private Sub actFixedDokument_createKopf(ByRef ctl As System.Windows.FrameworkElement) Handles actFixedDokument.createKopf

        Try

            ' The header is built from the table's columns and the document's current zoom, so its
            ' widths match the rows.
            ctl = createPrintKopf(actTabelle, actFixedDokument)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

End Class
