' Provides a text editing context menu with cut, copy and two paste items. The menu keeps no
' reference to a text element. Each click handler looks up the target through getActTextelement,
' which takes the element holding keyboard focus in the menu's window and hands it to
' ModulControl.getTextelement. The handler then delegates the work to that ClassTextelement.
' Because the lookup happens at click time, one menu instance can serve whichever text element has
' focus.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports elteTra

Public Class ClassTextelementMenu
    Inherits ContextMenu

    Private WithEvents actMenuCut As ClassMenuItem
    Private WithEvents actMenuCopy As ClassMenuItem
    Private WithEvents actMenuPaste As ClassMenuItem
    Private WithEvents actMenuPasteZielformatierung As ClassMenuItem

    Public Sub New()
        Try
            actMenuCut = New ClassMenuItem("Ausschneiden", "cut.ico", "Ausgewählten Text ausschneiden und in die Zwischenablage legen")
            Me.Items.Add(actMenuCut)
            actMenuCopy = New ClassMenuItem("Kopieren", "copy.ico", "Ausgewählten Text in die Zwischenablage kopieren")
            Me.Items.Add(actMenuCopy)
            actMenuPaste = New ClassMenuItem("Einfügen (Ursprüngliche Formatierung übernehmen)", "paste.ico", "Text aus der Zwischenablage einfügen")
            Me.Items.Add(actMenuPaste)
            actMenuPasteZielformatierung = New ClassMenuItem("Einfügen (Nur Text übernehmen)", "paste.ico", "Text aus der Zwischenablage einfügen")
            ' The plain-text paste item is added but collapsed, so it stays hidden unless other
            ' code sets it to Visible.
            actMenuPasteZielformatierung.Visibility = Windows.Visibility.Collapsed
            Me.Items.Add(actMenuPasteZielformatierung)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' If the lookup throws, the error is shown and Nothing is returned, which every handler treats
    ''' as having no target.
    ''' </summary>
    Public Function getActTextelement() As ClassTextelement
        Dim actTextelement As ClassTextelement = Nothing
        Try
            'Textelement holen
            actTextelement = ModulControl.getTextelement(FocusManager.GetFocusedElement(Window.GetWindow(Me)))
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
        Return actTextelement
    End Function

    ''' <summary>
    ''' Copy, cut and both paste handlers follow the same pattern: resolve the target, return
    ''' silently when there is none, then call one ClassTextelement method.
    ''' </summary>
    Public Sub actMenuCopy_ClickX() Handles actMenuCopy.ClickX
        Try
            Dim actTextelement As ClassTextelement = getActTextelement()
            'Check
            If actTextelement Is Nothing Then Return
            'Kopieren (-> ClassTextelement)
            actTextelement.copy()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuCut_ClickX() Handles actMenuCut.ClickX
        Try
            Dim actTextelement As ClassTextelement = getActTextelement()
            'Check
            If actTextelement Is Nothing Then Return
            actTextelement.cut()
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuPaste_ClickX() Handles actMenuPaste.ClickX
        Try
            Dim actTextelement As ClassTextelement = getActTextelement()
            'Check
            If actTextelement Is Nothing Then Return
            ' False goes with the item labelled as keeping the original formatting.
            actTextelement.paste(False)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub actMenuPasteZielformatierung_ClickX() Handles actMenuPasteZielformatierung.ClickX
        Try
            Dim actTextelement As ClassTextelement = getActTextelement()
            'Check
            If actTextelement Is Nothing Then Return
            ' True goes with the item labelled as pasting text only.
            actTextelement.paste(True)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class
