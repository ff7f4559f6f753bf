' Shows one mail attachment as a list entry with an icon and its name, and lets the user open it
' by double-click or drag it out as a file. Both gestures go through getAnhangDateiPfad. It opens
' the stored mail through Outlook, saves the matching attachment into a fresh folder under the
' application's temp folder and caches that path, so later gestures reuse the exported file.
' Option Compare Text makes every string comparison here case-insensitive, including the
' attachment name match.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports dalteVio
Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem
Imports elteTra.ModulVerzeichnis

Public Class ClassMailAnhang

    Inherits Controls.ListBoxItem

    Private actMailDatei As String
    Private actAnhangDatei As String
    Private actApplikation As ClassApplikation
    Private actAnhangVorschauDatei As String

    ''' <summary>
    ''' The name passed as anhangDatei is shown in the label and is later compared with each Outlook
    ''' attachment's FileName, so it must equal that name apart from letter case.
    ''' </summary>
    Public Sub New(ByVal applikation As ClassApplikation, ByVal mailDatei As String, ByVal anhangDatei As String)

        Try

            actApplikation = applikation
            actMailDatei = mailDatei
            actAnhangDatei = anhangDatei

            Dim dockpanel As New Windows.Controls.DockPanel

            Dim bild As New ClassImage(ModulDialoge.getBildindexVonDateiEndung(elteTra.ModulDatei.getExtension(anhangDatei)), 16, 16, False)
            Controls.DockPanel.SetDock(bild, Controls.Dock.Left)
            dockpanel.Children.Add(bild)

            Dim label As New Controls.Label
            label.Padding = New Thickness(2, 0, 2, 0)
            label.VerticalContentAlignment = VerticalAlignment.Center
            label.Content = anhangDatei
            dockpanel.Children.Add(label)

            Me.Height = 20
            Me.Content = dockpanel

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Private Sub ClassMailAnhang_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
        Try

            Dim datei = getAnhangDateiPfad()
            ' An empty path means the mail or attachment could not be found or exported, so
            ' nothing is opened.
            If datei = "" Then Exit Sub
            ModulArchiv.openDokument(datei)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub ClassMailAnhang_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove
        Dim datei As String, files() As String, dragdata As System.Windows.DataObject

        Try

            ' Every mouse move with the left button down starts a drag, and DoDragDrop runs until
            ' the drop ends; only the first drag exports the file, later ones reuse the cached
            ' path.
            If e.LeftButton = MouseButtonState.Pressed Then

                datei = getAnhangDateiPfad()
                If datei = "" Then Exit Sub
                ReDim files(0)
                files(0) = datei
                dragdata = New DataObject(DataFormats.FileDrop, files)
                DragDrop.DoDragDrop(Me, dragdata, DragDropEffects.Copy)

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Function getAnhangDateiPfad() As String
        Dim mail As Object, addMail As Boolean = False, itm1 As Outlook.MailItem = Nothing, itm2 As Outlook.MeetingItem = Nothing
        Dim itm3 As Outlook.AppointmentItem = Nothing, ap As Outlook.Application = Nothing, att As Outlook.Attachments = Nothing
        Dim anh As Outlook.Attachment = Nothing, s1 As String, typ As String

        getAnhangDateiPfad = ""

        Try

            ' A cached export is returned without opening the mail in Outlook again.
            If actAnhangVorschauDatei <> "" Then getAnhangDateiPfad = actAnhangVorschauDatei : Exit Function

            ' addMail is checked in Finally: when it is True after this call, the Outlook
            ' application is quit there.
            mail = openOutlookMail(Nothing, actMailDatei, False, addMail)
            If mail Is Nothing Then Exit Function

            ' Mails, meeting requests and appointments expose Attachments and Application through
            ' separate interfaces, hence the dispatch by type name; any other type leaves att as
            ' Nothing and an empty path is returned.
            typ = TypeName(mail)
            If typ = "MailItem" Then

                itm1 = CType(mail, Outlook.MailItem)
                att = itm1.Attachments
                ap = itm1.Application

            ElseIf typ = "MeetingItem" Then

                itm2 = CType(mail, Outlook.MeetingItem)
                att = itm2.Attachments
                ap = itm2.Application

            ElseIf typ = "AppointmentItem" Then

                itm3 = CType(mail, Outlook.AppointmentItem)
                att = itm3.Attachments
                ap = itm3.Application

            End If
            If att Is Nothing Then Exit Function

            REM Anlegen Ordner
            REM Bsp pfad = "c:\temp\fx\232323424324\test.dat"
            REM Datei exportieren

            Dim anhangName As String = System.IO.Path.GetFileName(actAnhangDatei)
            ' GetFileName keeps only the last path segment, so "sub\test.dat" becomes "test.dat";
            ' names that cannot form a file name end the export here.
            If anhangName = "" OrElse anhangName = "." OrElse anhangName = ".." Then Exit Function

            ' A new GUID folder per export keeps equally named attachments from different mails
            ' apart, e.g. tempfolder\<guid>\test.dat.
            s1 = actApplikation.getTempApplOrdner & "\" & newGUID() & "\" & anhangName
            If Not existOrdner(elteTra.ModulDatei.cutName(s1, "\")) Then createOrdner(elteTra.ModulDatei.cutName(s1, "\"), True)

            For Each anh In att

                ' The first attachment whose FileName equals the stored name is saved; if none
                ' matches, the empty path is returned.
                If anh.FileName = actAnhangDatei Then

                    anh.SaveAsFile(s1)
                    actAnhangVorschauDatei = s1
                    getAnhangDateiPfad = s1
                    Exit Function

                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        Finally

            ' Items are closed with olDiscard so nothing is saved back; the mail is closed through
            ' _MailItem because on MailItem the name Close also denotes an event.
            If Not itm1 Is Nothing Then CType(itm1, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard) : itm1 = Nothing
            If Not itm2 Is Nothing Then itm2.Close(Outlook.OlInspectorClose.olDiscard) : itm2 = Nothing
            If Not itm3 Is Nothing Then itm3.Close(Outlook.OlInspectorClose.olDiscard) : itm3 = Nothing

            If addMail = True And Not ap Is Nothing Then ap.Quit()
            ap = Nothing

        End Try

    End Function

End Class
