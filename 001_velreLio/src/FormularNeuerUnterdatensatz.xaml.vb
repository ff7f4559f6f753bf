Option Compare Text

Imports System.Windows.Media.Imaging
Imports dalteVio
Imports elteTra

''' <summary>
''' Standard-Formular, das bei Neuaufnahme-Wunsch aufgerufen wird, um einen Unter-Datensatz
''' für einen 1:N-Record anzulegen.
''' </summary>
Public Class FormularNeuerUnterdatensatz

    ''' <summary>
    ''' Ergebnis des Dialogs (True=gespeichert, False=abgebrochen)
    ''' </summary>
    Public actErg As Boolean

    ''' <summary>
    ''' Rückverweis auf Haupt-App-UI
    ''' </summary>
    Private actApplikationUI As ClassApplikationUI

    ''' <summary>
    ''' initialisiert das Formular für einen neuen Unter-Datensatz
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal record As ClassObjektRecord, ByVal info As String)

        'Call the System-Defined Windows Sub New method
        MyBase.New()

        ' Errors are only reported, so the window may open without the embedded form.
        Try

            'set the resource, style, and themes of the Window
            Call InitializeComponent()

            'Breite und Höhe festnageln, falls Monitor-Einstellungen inzwischen geändert
            checkWindowSize(Me, "FormularNeuerUnterdatensatz", True, True, 0)

            'Title
            Me.Icon = BitmapFrame.Create(New Uri("pack://application:,,," & checkIconDatei(If(record.actDefinition.actBildIndex = "", "table_add.ico", record.actDefinition.actBildIndex)), UriKind.RelativeOrAbsolute))
            ' With an empty info, the title from the XAML stays.
            If info <> "" Then Me.Title = "Neuer Unter-Datensatz '" & record.actDefinition.actBezeichnung & "' zu '" & info & "'"

            'Rückverweis auf MainApp-UI
            Me.actApplikationUI = applikationUI

            'dynamisches Formular einfügen
            Dim formularDaten As New ClassFormular(applikationUI, record, False, Nothing, False, True, Nothing, False, False, Nothing, True, True, True)
            ' The border is the only host for the dynamic form, and it fills the resizable upper
            ' row.
            Me.actBorderDaten.Child = formularDaten

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' bestätigt das Formular und schliesst es
    ''' </summary>
    ''' <param name="sender">Objekt, von dem das Event ausgeht</param>
    ''' <param name="e">Argumente des Events</param>
    Private Sub btnOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        Try

            ' Callers must read actErg rather than the ShowDialog result, because DialogResult is
            ' never set here. Closing via the title bar leaves actErg at its default of False.
            Me.actErg = True
            Me.Close()

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' verlässt das Formular
    ''' </summary>
    ''' <param name="sender">Objekt, von dem das Event ausgeht</param>
    ''' <param name="e">Argumente des Events</param>
    Private Sub btnAbbruch_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAbbruch.Click

        Try

            Me.actErg = False
            Me.Close()

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' öffnet die Hilfeseite
    ''' </summary>
    ''' <param name="sender">Objekt, von dem das event ausgeht</param>
    ''' <param name="e">Argumente des Events</param>
    Private Sub btnHilfe_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnHilfe.Click
        Try

            ' The help topic here is fixed, unlike the login dialog, which takes its topic from
            ' the caller.
            Call ModulWindow.openHelp(Me.actApplikationUI.actApplikation.actApplHilfeDatei, "UnterdatensätzeEinfügen")

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' schliesst diese Form
    ''' </summary>
    Private Sub FormularNeuerUnterdatensatz_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' The key must match the constructor's call so the saved size is restored next time.
        Try

            'Breite und höhe auf Registry updaten
            Call checkWindowSize(Me, "FormularNeuerUnterdatensatz", False, True, 0)

        Catch ex As Exception
            Call elteTra.showError(ex, 0, "")
        End Try

    End Sub
End Class
