' Shows a window for running an external interface against one record. The window displays a
' title, an optional icon, the customer and the contract. The login button opens a credentials
' dialog. Export itself is not done here: the button, or autostart once the window has rendered,
' raises exportClicked so the owning window can carry it out. After an autostarted export the
' window closes itself. regAbschnitt is the key prefix for window size, login and help.
Option Compare Text
Imports System.Windows.Media.Imaging
Imports dalteVio
Imports elteTra

''' <summary>
''' Interaktionslogik für FormularSchnittstellenAufruf.xaml
''' </summary>
Public Class FormularSchnittstellenAufruf

    ' Deklaration des Events 

    Public Event exportClicked()


    Dim actRecord As ClassObjektRecord

    ''' <summary>
    ''' This section name is the prefix for the keys "_MainWindow", "_Login" and "_Main", and it is
    ''' also passed to the login dialog.
    ''' </summary>
    Dim actRegAbschnitt As String
    Dim actSchnittstellenInfo As String
    Dim actFeldzusatzdaten As String      'separierte Liste, um die Felder zu benennen, die aus der Schnittstelle heraus geändert werden können
    Dim actInfozusatzdaten As String      'separierte Liste, um die Felder zu benennen, die zusätzlich aus der Schnittstelle heraus geändert werden können
    Dim actAutostart As Boolean          'wenn True, die Schnittstelle wird sofort ausgeführt


    Public Sub New(record As ClassObjektRecord, regAbschnitt As String, schnittstellenInfo As String, bildIndex As String, Optional vertragAusblenden As Boolean = False, Optional infoZusatzdaten As String = "", Optional feldZusatzdaten As String = "", Optional autoStart As Boolean = False)
        Dim recPerson As ClassObjektRecord
        Dim dateiname As String

        Try
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()

            ' Initialisierungen
            actRegAbschnitt = regAbschnitt
            actSchnittstellenInfo = schnittstellenInfo
            checkWindowSize(Me, actRegAbschnitt & "_MainWindow", True, True)
            actRecord = record
            actFeldzusatzdaten = feldZusatzdaten
            actInfozusatzdaten = infoZusatzdaten

            ' Überschrift bauen
            Me.Title = "Schnittstelle zu " & schnittstellenInfo
            ' For example, with schnittstellenInfo "X" and an unlicensed copy, the title becomes
            ' "Schnittstelle zu X (Demo) - " followed by the data folder info.
            If actRecord.actApplikation.actLizenzOriginal() = False Then Me.Title = Me.Title & " (Demo)"
            Me.Title = Me.Title & " - " & actRecord.actApplikation.actDatenordnerPfad.getInfo

            ' Bild einlesen
            If bildIndex <> "" Then
                Dim bildQuelle As BitmapFrame
                dateiname = ModulIcons.checkIconDatei(bildIndex)
                ' The file name from checkIconDatei is appended to the application pack authority,
                ' so the icon is loaded as an application resource.
                bildQuelle = BitmapFrame.Create(New Uri("pack://application:,,," & dateiname, UriKind.RelativeOrAbsolute))
                Me.Icon = bildQuelle
            End If

            ' Kundennamen anzeigen
            If record.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektStandardAdressen Then
                recPerson = record
            Else
                ' Personenrecord ermitteln
                recPerson = record.getObjektZeile("IDAdresse")
            End If

            If Not recPerson Is Nothing Then
                'Kunden anzeigen
                Me.txtKunde.Content = recPerson.getKurzinfo
            End If

            ' Vertrag anzeigen
            If record.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektVerträge Then Me.txtVertrag.Content = record.getKurzinfo

            If vertragAusblenden = True Then
                ' Hidden rather than Collapsed keeps the space reserved, so the layout does not
                ' shift.
                Me.lblVertrag.Visibility = Windows.Visibility.Hidden
                Me.txtVertrag.Visibility = Windows.Visibility.Hidden
            End If

            ' This is assigned last, so if an exception occurs earlier in the constructor,
            ' actAutostart stays False and no automatic export runs.
            actAutostart = autoStart


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularMain_Closed(sender As System.Object, e As System.EventArgs) Handles MyBase.Closed
        Try
            checkWindowSize(Me, actRegAbschnitt & "_MainWindow", False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularSchnittstellenAufruf_ContentRendered(sender As System.Object, e As System.EventArgs) Handles MyBase.ContentRendered
        Try
            ' ContentRendered fires after the first render, so an automatic export starts with the
            ' window already visible.
            If actAutostart = True Then exportStarten()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnLogin_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnLogin.Click
        Dim logindaten As LoginFormular

        Try
            ' The login dialog uses the interface name in its title and the section-derived keys.
            ' It also receives both field lists, which name the fields the interface may change.
            logindaten = New LoginFormular(actRecord.actApplikation, actSchnittstellenInfo & " Anmeldedaten", actRegAbschnitt & "_Login", actRegAbschnitt, False, actInfozusatzdaten, actFeldzusatzdaten)
            openForm(logindaten, Me)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnHelp.Click
        Try
            openHelp(actRecord.actApplikation.actApplHilfeDatei, actRegAbschnitt & "_Main")
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnExport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExport.Click
        Try
            exportStarten()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub exportStarten()
        Try
            ' RaiseEvent calls the subscribed handlers synchronously, so the export finishes
            ' before the close below. With no subscriber, nothing happens.
            RaiseEvent exportClicked()  ' Hauptfenster informieren

            ' After a manual export the window stays open for further runs. Only autostart closes
            ' it.
            If actAutostart = True Then Me.Close()

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
