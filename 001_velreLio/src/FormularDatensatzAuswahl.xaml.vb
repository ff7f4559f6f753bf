' A WPF dialog that lets the user pick one record of the object definition passed to the
' constructor. The constructor only stores its arguments and calls checkWindowSize; the record
' list is built once the content has rendered, by updateListe, which runs a selection query and
' hosts the resulting list control in actGridDaten. OK accepts the highlighted row only if its
' definition derives from actDef, and the caller then reads actSelectZeile and actErg. Cancel
' clears both. On close the list is freed and checkWindowSize is called again, with False and the
' same window name.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports elteTra.ModulMeldung
Imports dalteVio.ModulWindow
Imports dalteVio.ModulIcons

Partial Public Class FormularDatensatzAuswahl
    Private actApplikationUI As ClassApplikationUI
    Private actFormularListe As ClassFormularListe
    Private actDef As ClassObjektDefinition
    Private actSelektion As String
    Private actHilfeThema As String
    Private actWindowRegName As String
    ''' <summary>
    ''' When True, updateListe adds a condition on system_idObject to every query it builds.
    ''' </summary>
    Private actInklObjektFeld As Boolean

    ''' <summary>
    ''' Results the caller reads after the dialog closes: a row and True only after OK accepted one,
    ''' otherwise Nothing and False.
    ''' </summary>
    Public actSelectZeile As ClassObjektRecord
    Public actErg As Boolean

    Public Sub New(ByVal fensterTitel As String, ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition, ByVal selektion As String, ByVal hilfeThema As String, ByVal windowRegName As String,
                   Optional ByVal inklObjektFeld As Boolean = False, Optional ByVal imageIndex As String = "")
        Try
            InitializeComponent()
            checkWindowSize(Me, windowRegName, True, True, 0)
            Me.Title = fensterTitel
            ' Kept on top only until ContentRendered has loaded the list, which then resets it.
            Me.Topmost = True

            ' The icon is only replaced when an image index is given; the path from checkIconDatei
            ' is appended to the application pack URI.
            If imageIndex <> "" Then
                Me.Icon = Windows.Media.Imaging.BitmapFrame.Create(New Uri("pack://application:,,," & checkIconDatei(imageIndex), UriKind.RelativeOrAbsolute))
            End If

            Me.actApplikationUI = applikationUI
            Me.actWindowRegName = windowRegName
            Me.actDef = def
            Me.actSelektion = selektion
            Me.actHilfeThema = hilfeThema
            Me.actInklObjektFeld = inklObjektFeld
        Catch e As Exception
            showError(e, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The list is loaded here rather than in the constructor, so the window is already showing
    ''' while the query runs.
    ''' </summary>
    Private Sub FormularDatensatzAuswahl_ContentRendered(sender As Object, e As System.EventArgs) Handles Me.ContentRendered
        Try
            Call updateListe()
            Me.Topmost = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularDatensatzAuswahl_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' The list is freed before checkWindowSize is called with the name given to the
            ' constructor.
            If Not IsNothing(Me.actFormularListe) Then Me.actFormularListe.free()
            checkWindowSize(Me, Me.actWindowRegName, False, True, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Safe to call repeatedly: each call frees the old list and clears the grid first, so the grid
    ''' never holds more than one list.
    ''' </summary>
    Public Sub updateListe()
        Try
            If Not IsNothing(Me.actFormularListe) Then Me.actFormularListe.free()
            Me.actGridDaten.Children.Clear()
            ' A selection query over all records, filtered by actSelektion and limited to active
            ' entries (deleteAuswahl.nurAktive).
            Dim abfrage As ClassAbfrage = Me.actApplikationUI.actApplikation.newAbfrage(Me.actDef, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.Alle, Nothing, Me.actSelektion, ModulObjTypConst.deleteAuswahl.nurAktive)
            ' Only when inklObjektFeld was passed as True, a condition on system_idObject is put
            ' first in the selection, unless the selection already has one.
            If Me.actInklObjektFeld Then abfrage.actSelektion.actBedingungen.addBedingung("system_idObject", 1)
            Me.actFormularListe = New ClassFormularListe(Me.actApplikationUI, Nothing, abfrage, False, Nothing, True, 0, 0, True, 0, False, False)
            Me.actGridDaten.Children.Add(Me.actFormularListe)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try
            openHelp(Me.actApplikationUI.actApplikation.actApplHilfeDatei, Me.actHilfeThema)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnAbbruch_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnAbbruch.Click
        Try
            Me.actSelectZeile = Nothing
            Me.actErg = False
            ' Setting DialogResult closes the dialog and makes ShowDialog return False.
            Me.DialogResult = False
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            Dim zeile = Me.actFormularListe.getActZeile()
            ' An empty selection or a row of a definition not derived from actDef is rejected with
            ' a message, and the dialog stays open.
            If IsNothing(zeile) OrElse zeile.actDefinition.istAbleitung(Me.actDef) = False Then
                aBMsgBox("Bitte wählen Sie einen korrekten {Info1}-Datensatz aus!", Me.actDef.actBezeichnung, "", "", False, Windows.MessageBoxImage.None, False)
                Exit Sub
            End If
            Me.actSelectZeile = zeile
            Me.actErg = True
            ' Closes the dialog so that ShowDialog returns True.
            Me.DialogResult = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
