' Provides the right-click menu of a form. Its items are built once in the constructor, and each
' ClickX handler forwards to the matching menu method on actFormular. enableMenu recomputes which
' items are usable from the form's current field (actFormularFeld) and the user's export limit.
' The chat entry exists only if the chat module was open at construction. The macro and chat items
' get the form's actRecord when they are created and have no click handler in this class. Every
' handler catches its own exceptions and shows them through ModulMeldung.showError.
Imports elteTra
Imports dalteVio
Imports System.Windows.Controls
Imports System.Windows

Public Class ClassContextMenuFormular
    Inherits System.Windows.Controls.ContextMenu

    ''' <summary>
    ''' Every click handler and enableMenu read the form's state through this reference.
    ''' </summary>
    Public actFormular As ClassFormular

    ''' <summary>
    ''' The items are declared WithEvents so that the Handles clauses below can bind their ClickX
    ''' events.
    ''' </summary>
    Private WithEvents actMenuProtokoll As ClassMenuItem
    Private WithEvents actMenuCopyZeile As ClassMenuItem
    Private WithEvents actMenuExport As ClassMenuItem
    Private WithEvents actMenuPrint As ClassMenuItem
    Private WithEvents actMenuFeldHistorie As ClassMenuItem
    Private WithEvents actMenuCut As ClassMenuItem
    Private WithEvents actMenuCopy As ClassMenuItem
    Private WithEvents actMenuPaste As ClassMenuItem
    Private WithEvents actMenuPasteZielformatierung As ClassMenuItem
    Private WithEvents actMenuMakros As ClassMenuItem
    Private WithEvents actMenuChat As ClassMenuItem


    Public Sub New(ByVal formular As ClassFormular)
        Try
            actFormular = formular

            Me.Focusable = False

            actMenuProtokoll = New ClassMenuItem("Protokoll", "history.ico", "Protokoll anzeigen")
            Me.Items.Add(actMenuProtokoll)

            actMenuCopyZeile = New ClassMenuItem("Datensatz in Zwischenablage kopieren", "row_add.ico", "Datensatz im Text-Format in die Zwischenablage kopieren")
            Me.Items.Add(actMenuCopyZeile)

            actMenuExport = New ClassMenuItem("Export", "export1.ico", "Tabelle exportieren")
            ' An export limit of 0 disables the item, and any other value, including a negative
            ' one, enables it. enableMenu applies the same test again later.
            actMenuExport.IsEnabled = (formular.actApplikationUI.actApplikation.actBenutzer.actExportLimit <> 0)
            Me.Items.Add(actMenuExport)

            actMenuPrint = New ClassMenuItem("Drucken", "printer.ico", "Formular ausdrucken")
            Me.Items.Add(actMenuPrint)

            ' The separator splits the record-level commands above from the field-level commands
            ' below, which enableMenu ties to a current field.
            Me.Items.Add(New Separator)
            actMenuFeldHistorie = New ClassMenuItem("Feld-Historie", "history.ico", "Protokoll für dieses Feld anzeigen")
            Me.Items.Add(actMenuFeldHistorie)

            actMenuCut = New ClassMenuItem("Ausschneiden", "cut.ico", "Ausgewählten Text ausschneiden und in die Zwischenablage legen")
            Me.Items.Add(actMenuCut)

            actMenuCopy = New ClassMenuItem("Kopieren", "copy.ico", "Ausgewählten Text in die Zwischenablage kopieren")
            Me.Items.Add(actMenuCopy)

            actMenuPaste = New ClassMenuItem("Einfügen (Ursprüngliche Formatierung übernehmen)", "paste.ico", "Text aus der Zwischenablage einfügen")
            Me.Items.Add(actMenuPaste)

            actMenuPasteZielformatierung = New ClassMenuItem("Einfügen (Nur Text übernehmen)", "paste.ico", "Text aus der Zwischenablage einfügen")
            Me.Items.Add(actMenuPasteZielformatierung)

            Me.Items.Add(New Separator)


            ' The field is typed ClassMenuItem but holds a ClassMakroMenuItem, built with the
            ' record that is current at construction.
            actMenuMakros = New ClassMakroMenuItem(formular.actRecord, "", "magic-wand.ico", True, "Makros zum aktuellen Datensatz", "Makros")
            Me.Items.Add(actMenuMakros)

            ' Unless the chat module is open at this moment, neither the separator nor the item is
            ' added, and actMenuChat stays Nothing.
            If ModulSchnittstelle.modulGeöffnet(actFormular.actApplikationUI.actApplikation, ModulObjTypConst.IDModulChat) Then
                Me.Items.Add(New Separator)

                actMenuChat = New ClassChatMenuItem(formular.actRecord, formular.actApplikationUI, "46", True, "Datensatz an ausgewählten Chat-Teilnehmer senden", "An Chat-Teilnehmer senden", Nothing)
                Me.Items.Add(actMenuChat)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each handler only delegates. A failure is shown to the user and the menu remains usable.
    ''' </summary>
    Private Sub actMenuCopy_ClickX() Handles actMenuCopy.ClickX
        Try
            actFormular.menuCopy()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuCopyZeile_ClickX() Handles actMenuCopyZeile.ClickX
        Try
            actFormular.menuCopyZeile()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuCut_ClickX() Handles actMenuCut.ClickX
        Try
            actFormular.menuCut()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuExport_ClickX() Handles actMenuExport.ClickX
        Try
            actFormular.menuExport()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuFeldHistorie_ClickX() Handles actMenuFeldHistorie.ClickX
        Try
            actFormular.menuFeldHistorie()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The two paste entries differ only in the flag: False for this item, and True for the
    ''' plain-text one below.
    ''' </summary>
    Private Sub actMenuPaste_ClickX() Handles actMenuPaste.ClickX
        Try
            actFormular.menuPaste(False)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuPasteZielformatierung_ClickX() Handles actMenuPasteZielformatierung.ClickX
        Try
            actFormular.menuPaste(True)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuPrint_ClickX() Handles actMenuPrint.ClickX
        Try
            actFormular.menuPrint()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub actMenuProtokoll_ClickX() Handles actMenuProtokoll.ClickX
        Try
            actFormular.menuProtokoll()
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copy, Cut, Paste and Feld-Historie all require a current field. For example, with no field
    ''' and an export limit of 0, these four plus CopyZeile and Export are disabled and the
    ''' plain-text paste collapses. Protokoll and Drucken are not touched here.
    ''' </summary>
    Public Sub enableMenu()
        Try
            Dim istMarkiert As Boolean = Not actFormular.actFormularFeld Is Nothing
            Dim exportAllowed As Boolean = (actFormular.actApplikationUI.actApplikation.actBenutzer.actExportLimit <> 0)
            actMenuCopy.IsEnabled = istMarkiert
            actMenuCut.IsEnabled = istMarkiert
            actMenuPaste.IsEnabled = istMarkiert

            ' AndAlso stops the formatting lookup when there is no current field. The plain-text
            ' paste is offered only for RTF memo fields.
            If Not actFormular.actFormularFeld Is Nothing AndAlso actFormular.actFormularFeld.actTextelement.actFormatierung.actIsRtfMemo Then
                actMenuPasteZielformatierung.Visibility = Visibility.Visible
            Else
                actMenuPasteZielformatierung.Visibility = Visibility.Collapsed
            End If
            actMenuFeldHistorie.IsEnabled = istMarkiert
            ' The constructor leaves CopyZeile enabled, so the export limit only gates it once
            ' enableMenu has run.
            actMenuCopyZeile.IsEnabled = exportAllowed
            actMenuExport.IsEnabled = exportAllowed

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

End Class
