' Shows the telephony lines found by TapiApp that offer interactive voice in a list, so the user
' can pick one. The caller passes the current line name, which is preselected, and a help file.
' After the window closes, the caller reads actIDTapi back. The accept button and a double-click
' both go through selectItem, which stores the selected name and closes the window. Cancel closes
' the window without touching actIDTapi.
Option Compare Text
Imports Traysoft.AddTapi
Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class FormularTAPITreiber
    ''' <summary>
    ''' Holds the preselected line name on entry and the chosen one on exit; it keeps the passed
    ''' value if the user cancels or nothing is selected.
    ''' </summary>
    Public actIDTapi As String 'Output : ausgewählter Treiber
    Dim actHelpFile As String

    Public Sub New(helpFile As String, IDTapi As String)
        Try
            InitializeComponent()
            checkWindowSize(Me, "TAPITreiber", True, True)
            actIDTapi = IDTapi
            actHelpFile = helpFile
            btnHilfe.IsEnabled = (helpFile <> "")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularTAPITreiber_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            terminalsFüllen(actIDTapi, listDriver)
        Catch ex As Exception
            showError(ex)
            Close()
        End Try
    End Sub
    Private Sub FormularTAPITreiber_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, "TAPITreiber", False, True)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnÜbernehmen_Click() Handles btnÜbernehmen.Click
        Try
            selectItem()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actHelpFile, "TAPIDriverSelection")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub listDriver_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles listDriver.MouseDoubleClick
        Try
            selectItem()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub selectItem()
        Try
            ' Assigned only when an entry is selected; otherwise the preselection is kept.
            If listDriver.SelectedItem IsNot Nothing Then
                actIDTapi = nzStr(listDriver.SelectedItem)
            End If
            Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

#Region "Funktionen"
    ''' <summary>
    ''' The ByRef parameter hides the form's field of the same name; the only caller passes that
    ''' field itself.
    ''' </summary>
    Private Sub terminalsFüllen(bezeichnung As String, ByRef listDriver As Controls.ListBox)
        Try
            ' Shutting down before Initialize restarts the TapiApp session each time the list is
            ' filled, so TapiApp.Lines is read anew.
            TapiApp.Shutdown()
            TapiApp.Initialize(prgTitle)
            For Each lin As TapiLine In TapiApp.Lines
                ' A bitwise test on the flags: a line passes if InteractiveVoice is among its
                ' media modes, whatever other mode bits are also set.
                If (lin.AvailableMediaModes And MediaModes.InteractiveVoice) = MediaModes.InteractiveVoice Then 'TAPI3_ONLY nur analoge Treiber anzeigen
                    listDriver.Items.Add(lin.Name)
                End If
            Next
            If bezeichnung <> "" Then
                ' The string selects an entry only if a listed line has the same name; otherwise
                ' nothing is selected and selectItem keeps actIDTapi as passed.
                listDriver.SelectedItem = bezeichnung
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
#End Region
End Class
