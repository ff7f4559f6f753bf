' Builds and runs the right-click menu of a database table view, with every action carried out by
' the ClassTabelleDb passed to the constructor. The constructor creates all entries once, in a
' fixed order with separators, and adds a chat entry only when a module check passes. Each time
' the menu opens, the Opened handler reads the table's current condition, row and cell and passes
' them to enableMenu, which switches entries on or off and hands the current row to the macro and
' chat entries. Each click handler forwards to one table method and reports any exception through
' showError instead of letting it leave the event. With Option Compare Text, string comparisons in
' this file ignore case.
Option Compare Text
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra


Public Class ClassContextMenuTabelleDb
  Inherits ContextMenu
  ''' <summary>
  ''' The table whose state enableMenu reads and to which every click handler delegates; it is set
  ''' once in the constructor and never replaced.
  ''' </summary>
  Public actTabelle As ClassTabelleDb
    Public WithEvents actMenuAufsteigend As ClassMenuItem
    Public WithEvents actMenuAbsteigend As ClassMenuItem
    Public WithEvents actMenuGruppeAktivieren As ClassMenuItem
    Public WithEvents actMenuGruppeDeaktivieren As ClassMenuItem
  Public WithEvents actMenuGruppenSchließen As ClassMenuItem
  Public WithEvents actMenuGruppenÖffnen As ClassMenuItem
  Public WithEvents actMenuAbfrageAssistent As ClassMenuItem
  Public WithEvents actMenuSelektionDeaktivieren As ClassMenuItem
    Public WithEvents actMenuExport As ClassMenuItem
    Public WithEvents actMenuDrucken As ClassMenuItem
    Public WithEvents actMenuAbfrageSelEin As ClassMenuItem
    Public WithEvents actMenuAbfrageSelAus As ClassMenuItem
  Public WithEvents actMenuVolltextsuche As ClassMenuItem
    Public WithEvents actMenuCut As ClassMenuItem
    Public WithEvents actMenuCopy As ClassMenuItem
    Public WithEvents actMenuPaste As ClassMenuItem
  Public WithEvents actMenuSuche As ClassMenuItem
  Public WithEvents actMenuProtokoll As ClassMenuItem
    Public WithEvents actMenuFeldHistorie As ClassMenuItem
    Public WithEvents actMenuCopyZeile As ClassMenuItem
  ''' <summary>
  ''' Submenu of macros for the current record; its record is supplied later by enableMenu through
  ''' setZeile, not at construction.
  ''' </summary>
  Public WithEvents actMenuMakros As ClassMakroMenuItem
    ''' <summary>
    ''' Stays Nothing when the module check in the constructor fails, so every later use tests it
    ''' for Nothing first.
    ''' </summary>
    Public WithEvents actMenuChat As ClassChatMenuItem
    Public Sub New(ByVal tabelle As ClassTabelleDb)
    Try
      Me.actTabelle = tabelle
            ' The menu element itself is made non-focusable.
            Focusable = False
            '** Menüeinträge
            '**
            actMenuAbfrageAssistent = New ClassMenuItem("Abfrage-Assistent", "funnel_edit.ico", "Abfrage-Assistenten öffnen")
            ' The trailing numbers record each entry's position in Items, with separators counted;
            ' inserting an entry shifts the position of every entry after it.
            Me.Items.Add(actMenuAbfrageAssistent) '0
            actMenuSelektionDeaktivieren = New ClassMenuItem("Selektion deaktivieren", "funnel_delete.ico", "Selektion deaktivieren")
            Me.Items.Add(actMenuSelektionDeaktivieren) '1
            '**
            Me.Items.Add(New Separator)  '2
            '**
            actMenuAbfrageSelEin = New ClassMenuItem("Auswahlbasierte Selektion", "funnel_add.ico", "Alle Datensätze mit gleichem Wert selektieren")
            Me.Items.Add(actMenuAbfrageSelEin)  '3
            actMenuAbfrageSelAus = New ClassMenuItem("Auswahlausschließende Selektion", "funnel_minus.ico", "Alle Datensätze mit anderem Wert selektieren")
            Me.Items.Add(actMenuAbfrageSelAus)  '4
            '**
            Me.Items.Add(New Separator)     '5
            '**
            actMenuAufsteigend = New ClassMenuItem("Aufsteigende Sortierung", "140", "Datensätze aufsteigend sortieren")
            Me.Items.Add(actMenuAufsteigend)   '6
            actMenuAbsteigend = New ClassMenuItem("Absteigende Sortierung", "139", "Datensätze absteigend sortieren")
            Me.Items.Add(actMenuAbsteigend)   '7
            '**
            Me.Items.Add(New Separator)   '8
            '**
            actMenuGruppeAktivieren = New ClassMenuItem("Gruppierung", "141", "Liste nach der aktuellen Spalte gruppieren")
            Me.Items.Add(actMenuGruppeAktivieren)   '9
            actMenuGruppeDeaktivieren = New ClassMenuItem("Gruppierung aufheben", "folder_delete.ico", "Aktuelle Gruppierung aufheben")
            Me.Items.Add(actMenuGruppeDeaktivieren)   '10
            actMenuGruppenÖffnen = New ClassMenuItem("Alle Gruppen öffnen", "55", "Alle Gruppen werden geöffnet")
            Me.Items.Add(actMenuGruppenÖffnen)   '11
            actMenuGruppenSchließen = New ClassMenuItem("Alle Gruppen schließen", "122", "Alle Gruppen werden geschlossen")
            Me.Items.Add(actMenuGruppenSchließen)   '12
            '**
            Me.Items.Add(New Separator)  '13
            '**
            actMenuSuche = New ClassMenuItem("Suchen", "find.ico", "Datensatz suchen")
            Me.Items.Add(actMenuSuche)    '14
            actMenuVolltextsuche = New ClassMenuItem("Volltextsuche", "find_text.ico", "Alle Datensätze selektieren, die den gewünschten Wert enthalten")
            Me.Items.Add(actMenuVolltextsuche)  '15
            actMenuExport = New ClassMenuItem("Export", "export1.ico", "Tabelle exportieren")
            Me.Items.Add(actMenuExport)     '16
            actMenuDrucken = New ClassMenuItem("Drucken", "printer.ico", "Tabelle ausdrucken")
            Me.Items.Add(actMenuDrucken)    '17
      '**
            Me.Items.Add(New Separator)  '18
            '**
            actMenuProtokoll = New ClassMenuItem("Protokoll", "history.ico", "Protokoll anzeigen")
            Me.Items.Add(actMenuProtokoll)  '19
            actMenuCopyZeile = New ClassMenuItem("Datensatz in Zwischenablage kopieren", "row_add.ico", "Datensatz im Text-Format in die Zwischenablage kopieren")
            Me.Items.Add(actMenuCopyZeile)
            ' Created without a record (Nothing); enableMenu sets the record each time the menu
            ' opens on a row.
            actMenuMakros = New ClassMakroMenuItem(Nothing, "", "magic-wand.ico", True, "Makros zum aktuellen Datensatz", "Makros")
            ' A blank child makes WPF treat the entry as a submenu header, so it shows as
            ' expandable before any macros are filled in.
            actMenuMakros.Items.Add(New MenuItem)
            Me.Items.Add(actMenuMakros)
            Me.Items.Add(New Separator)
            '**
            actMenuFeldHistorie = New ClassMenuItem("Feld-Historie", "history.ico", "Protokoll für dieses Feld anzeigen")
            Me.Items.Add(actMenuFeldHistorie)
            actMenuCut = New ClassMenuItem("Ausschneiden", "cut.ico", "Ausgewählten Text ausschneiden und in die Zwischenablage legen")
            Me.Items.Add(actMenuCut)
            actMenuCopy = New ClassMenuItem("Kopieren", "copy.ico", "Ausgewählten Text in die Zwischenablage kopieren")
            Me.Items.Add(actMenuCopy)
            actMenuPaste = New ClassMenuItem("Einfügen", "paste.ico", "Text aus der Zwischenablage einfügen")
            Me.Items.Add(actMenuPaste)
            ' The separator and chat entry are added only when modulGeöffnet returns True for the
            ' application and 30; otherwise actMenuChat keeps its Nothing value.
            If modulSchnittstelle.modulGeöffnet(actTabelle.actApplikationUI.actApplikation, 30) Then
                Me.Items.Add(New Separator)
                ' The record passed here is the table's record at construction time; enableMenu
                ' later replaces it with the row under the cursor.
                actMenuChat = New ClassChatMenuItem(actTabelle.actRecord, actTabelle.actApplikationUI, "46", True, "Datensatz an ausgewählten Chat-Teilnehmer senden", "An Chat-Teilnehmer senden", Nothing)
                Me.Items.Add(actMenuChat)
            End If
        Catch ex As Exception
            ' Entries created before a failure stay in the menu, and fields not yet assigned
            ' remain Nothing.
            showError(ex, 0, "")
        End Try
  End Sub

    '** abrufen, welche Menüelemente aufgrund der aktuellen Bedingungen deaktiviert werden
    Private Sub ClassKontextMenu_Opened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Opened
        ' Runs on every opening, so the enabled states follow the row and cell that were current
        ' when the user right-clicked, not those of an earlier opening.
        Try
            Dim actTabellenZeile As ClassTabellenZeileDb = actTabelle.actTabellenZeile
            Dim actBedingung As ClassBedingung = actTabelle.getActBedingung

            ' A row counts as present when actTabellenZeile is set, and a text element when
            ' actZelle is set; either can be Nothing, for example after a click on empty space.
            enableMenu(actBedingung, actTabellenZeile IsNot Nothing, actTabelle.actZelle IsNot Nothing)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Public so the enabled states can also be refreshed from outside the Opened event. Grouping
    ''' requires the condition to belong directly to the query's top selection list. Sorting also
    ''' allows a condition whose parent condition belongs to that list. For example, a top-level
    ''' condition enables both, a condition nested one level enables only sorting, and a deeper or
    ''' missing condition enables neither.
    ''' </summary>
    Public Sub enableMenu(ByVal bedingung As ClassBedingung, ByVal flagZeile As Boolean, ByVal flagTextelement As Boolean)
        Try
            Dim flagGruppe, flagSortierung As Boolean
            Dim actTabellenZeile As ClassTabellenZeileDb

            If bedingung Is Nothing Then
                flagGruppe = False : flagSortierung = False
            Else
                Dim actSelektion As ClassBedingungen = actTabelle.actAbfrage.actSelektion.actBedingungen

                flagGruppe = bedingung.actSelektion Is actSelektion

                ' OrElse reads the parent chain only when the condition is not already in the top
                ' selection list.
                flagSortierung = bedingung.actSelektion Is actSelektion OrElse
                bedingung.actSelektion.actVaterBedingung.actSelektion Is actSelektion
            End If

            ' Turning the selection off makes sense only while the table reports a user filter.
            actMenuSelektionDeaktivieren.IsEnabled = actTabelle.hatUserFilter()
            ' Because the operator is And, both operands are always evaluated. Export needs at
            ' least one record and a user export limit other than 0, so a limit of 0 disables
            ' export whatever the record count.
            actMenuExport.IsEnabled = actTabelle.actAnzahlDb > 0 And actTabelle.actApplikationUI.actApplikation.actBenutzer.actExportLimit <> 0
            actMenuDrucken.IsEnabled = actTabelle.actAnzahlDb > 0

            actMenuAufsteigend.IsEnabled = flagSortierung
            actMenuAbsteigend.IsEnabled = flagSortierung

            actMenuGruppeAktivieren.IsEnabled = flagGruppe
            ' Under VB string rules, Nothing compares equal to "", so a group name of Nothing also
            ' disables the three group entries.
            actMenuGruppeDeaktivieren.IsEnabled = actTabelle.actAbfrage.actGruppe <> ""
            actMenuGruppenÖffnen.IsEnabled = actTabelle.actAbfrage.actGruppe <> ""
            actMenuGruppenSchließen.IsEnabled = actTabelle.actAbfrage.actGruppe <> ""

            ' Record-level entries depend only on whether a row is current.
            actMenuProtokoll.IsEnabled = flagZeile
            actMenuCopyZeile.IsEnabled = flagZeile
           actMenuMakros.IsEnabled = flagZeile
            If actMenuChat IsNot Nothing Then actMenuChat.IsEnabled = flagZeile

            ' Value-based selection, clipboard actions and field history all need a current cell.
            actMenuAbfrageSelEin.IsEnabled = flagTextelement
            actMenuAbfrageSelAus.IsEnabled = flagTextelement
            actMenuCut.IsEnabled = flagTextelement
            actMenuCopy.IsEnabled = flagTextelement
            actMenuPaste.IsEnabled = flagTextelement
            actMenuFeldHistorie.IsEnabled = flagTextelement
            ' flagZeile only reports that a row exists; the row handed to macros and chat is
            ' fetched again through getActTabellenZeile.
            If flagZeile Then
                actTabellenZeile = actTabelle.getActTabellenZeile
                actMenuMakros.setZeile(actTabellenZeile.actZeile)

                If actMenuChat IsNot Nothing Then actMenuChat.setZeile(actTabellenZeile.actZeile)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Like every handler below, it wraps a single table call so that an exception is shown through
    ''' showError rather than escaping the menu click.
    ''' </summary>
    Private Sub actMenuSuche_ClickX() Handles actMenuSuche.ClickX
        Try
            actTabelle.doSuche()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Drucken der Liste
    '**
    Private Sub actMenuDrucken_ClickX() Handles actMenuDrucken.ClickX
        Try
            ' The check in enableMenu keeps this entry disabled while the table has no records.
            actTabelle.menuDrucken()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Exportieren der  Liste
    '**
    Private Sub actMenuExport_ClickX() Handles actMenuExport.ClickX
        Try
            ' Reachable only when enableMenu found records and a non-zero export limit.
            actTabelle.menuExport()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Abfrage-Assistent
    '**
    Private Sub actMenuAbfrageAssistent_ClickX() Handles actMenuAbfrageAssistent.ClickX
        Try
            actTabelle.menuAbfrageAssistent()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actMenuSelektionDeaktivieren_ClickX() Handles actMenuSelektionDeaktivieren.ClickX
        Try
            actTabelle.menuSelektionDeaktivieren()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Gruppen schließen
    '**
    Private Sub actMenuGruppenSchließen_ClickX() Handles actMenuGruppenSchließen.ClickX
        Try
            ' The same table method serves both group entries; False closes all groups and True
            ' opens them.
            actTabelle.alleGruppenSchließenÖffnen(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Gruppen öffnen
    '**
    Private Sub actMenuGruppenÖffnen_ClickX() Handles actMenuGruppenÖffnen.ClickX
        Try
            ' True opens every group; the entry is enabled only while a group name is set.
            actTabelle.alleGruppenSchließenÖffnen(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Gruppe deaktivieren
    '**
    Private Sub actMenuGruppeDeaktivieren_ClickX() Handles actMenuGruppeDeaktivieren.ClickX
        Try
            actTabelle.menuGruppeDeaktivieren()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Gruppe aktivieren
    '**
    Private Sub actMenuGruppeAktivieren_ClickX() Handles actMenuGruppeAktivieren.ClickX
        Try
            ' Enabled only when the current condition belongs to the top selection list, as
            ' decided in enableMenu.
            actTabelle.menuGruppeAktivieren()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** Absteigend sortieren
    '**
    Private Sub actMenuAbsteigend_ClickX() Handles actMenuAbsteigend.ClickX
        Try
            actTabelle.menuAbsteigend()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    '**
    '** aufsteigend sortieren
    '**
    Private Sub actMenuAufsteigend_ClickX() Handles actMenuAufsteigend.ClickX
        Try
            ' The ascending and descending entries share the sort condition computed in
            ' enableMenu.
            actTabelle.menuAufsteigend()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Public, unlike most handlers, so other code can trigger the full-text search directly
    ''' without a menu click.
    ''' </summary>
    Public Sub actMenuVolltextsuche_ClickX() Handles actMenuVolltextsuche.ClickX
        Try
            actTabelle.menuVolltextsuche()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actMenuCopyZeile_ClickX() Handles actMenuCopyZeile.ClickX
        Try
            ' Enabled only when a row is current, so the table has a record to copy.
            actTabelle.menuCopyZeile()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actMenuProtokoll_ClickX() Handles actMenuProtokoll.ClickX
        Try
            actTabelle.menuProtokoll()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actMenufeldhistorie_clickx() Handles actMenuFeldHistorie.ClickX
        Try
            ' The handler name differs in case from the field, which Visual Basic ignores; it
            ' still handles actMenuFeldHistorie.ClickX.
            actTabelle.menuFeldHistorie()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuAbfrageSelEin_ClickX() Handles actMenuAbfrageSelEin.ClickX
        Try
            ' Selects records whose value matches the current cell; the SelAus handler below
            ' selects those whose value differs.
            actTabelle.menuAbfrageSelEin()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuAbfrageSelAus_ClickX() Handles actMenuAbfrageSelAus.ClickX
        Try
            actTabelle.menuAbfrageSelAus()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuCopy_ClickX() Handles actMenuCopy.ClickX
        Try
            ' The current cell is checked again at click time because actZelle may have changed
            ' since the menu opened; without a cell the click does nothing.
            If actTabelle.actZelle Is Nothing Then Exit Sub
            actTabelle.actZelle.copy()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuCut_ClickX() Handles actMenuCut.ClickX
        Try
            If actTabelle.actZelle Is Nothing Then Exit Sub
            ' Cut is delegated to the current cell, which owns the selected text.
            actTabelle.actZelle.cut()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuPaste_ClickX() Handles actMenuPaste.ClickX
        Try
            If actTabelle.actZelle Is Nothing Then Exit Sub
            ' The Boolean argument is passed to the cell's paste method unchanged; the menu always
            ' passes False.
            actTabelle.actZelle.paste(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
