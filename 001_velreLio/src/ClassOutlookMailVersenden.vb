' Sends a prepared Outlook mail and, when an archive master row is given, files the sent copy into
' document management. The constructor writes a new GUID into the mail's BillingInformation
' property. Before sending, mailVersenden subscribes to ItemAdd of the folder where that mail's
' sent copy is saved. The ItemAdd handler compares the GUID to pick this mail out of everything
' arriving there. After filing, the handler unsubscribes and raises mailAbgelegtVerworfen; the
' close handler raises the same event.
Option Compare Text
Public Class ClassOutlookMailVersenden
    ''' <summary>
    ''' Raised after the sent mail was filed, or from the close handler; listeners cannot tell which
    ''' of the two happened.
    ''' </summary>
    Public Event mailAbgelegtVerworfen()
    ''' <summary>
    ''' GUID that marks the mail; it is emptied once the sent copy is filed, so later ItemAdd calls
    ''' do nothing.
    ''' </summary>
    Public actOutlookID As String = ""
    Private actApplikation As dalteVio.ClassApplikation
    Protected actDatei As String
    Private actBezugZeile As dalteVio.ClassObjektRecord
    Private actArchivMasterZeile As dalteVio.ClassObjektRecord
    Private actDokuInfo As String
    Private actEmpfänger As String
    Private actOutlookMail As Outlook.MailItem
    ''' <summary>
    ''' Assigned only when an archive master row exists; setting it to Nothing detaches the ItemAdd
    ''' handler.
    ''' </summary>
    Private WithEvents actOutlookSentItems As Outlook.Items
    Private WithEvents actOutlookMailAblage As Outlook.MailItem

    Public Sub New(ByVal applikation As dalteVio.ClassApplikation, ByVal datei As String, ByVal bezugZeile As dalteVio.ClassObjektRecord, ByVal archivMasterZeile As dalteVio.ClassObjektRecord, ByVal outlookMail As Outlook.MailItem, ByVal dokuInfo As String)
        Try
            actApplikation = applikation
            actDatei = datei
            actBezugZeile = bezugZeile
            actArchivMasterZeile = archivMasterZeile
            ' Without a description, the document entry gets the name that ModulDatei.getName
            ' takes from the target path.
            If dokuInfo = "" Then
                actDokuInfo = elteTra.ModulDatei.getName(actDatei, "\")
            Else
                actDokuInfo = dokuInfo
            End If
            actOutlookMail = outlookMail
            actOutlookID = elteTra.ModulSystem.newGUID()
            ' ItemAdd compares this value to recognise the sent copy among other items in the
            ' folder.
            actOutlookMail.ItemProperties("BillingInformation").Value = actOutlookID
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actOutlookSentItems_ItemAdd(ByVal Item As Object) Handles actOutlookSentItems.ItemAdd
        Try
            ' Option Compare Text makes the type name check case-insensitive; an empty
            ' actOutlookID means this mail was already filed.
            If TypeName(Item) <> "MailItem" Or actOutlookID = "" Then Exit Sub
            Dim mitem As Outlook.MailItem = Item
            If elteTra.ModulDatentypenSystem.nzStr(mitem.ItemProperties("BillingInformation").Value) <> actOutlookID Then Exit Sub
            ' The subscription and the ID are cleared before filing, so a second matching ItemAdd
            ' cannot file the same mail twice.
            actOutlookSentItems = Nothing
            actOutlookID = ""
            ' The sent item is written to actDatei, passed to the document management, and the
            ' file is then deleted again.
            mitem.SaveAs(actDatei)

            actApplikation.actDokumentenVerwaltung.insertDokument(actDatei, actBezugZeile, actDokuInfo, False, Nothing, "", Nothing, actArchivMasterZeile, "", "", "", Nothing)

            elteTra.ModulDatei.deleteFile(actDatei, True, False)

            RaiseEvent mailAbgelegtVerworfen()
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Drops both subscriptions so nothing is filed after the mail is closed, then notifies
    ''' listeners.
    ''' </summary>
    Private Sub actOutlookMail_Close(ByRef Cancel As Boolean)
        Try
            actOutlookSentItems = Nothing
            actOutlookMailAblage = Nothing

            RaiseEvent mailAbgelegtVerworfen()
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Private Sub actOutlookMail_Send(ByRef Cancel As Boolean)
        Try
            actOutlookMailAblage = Nothing
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
    Public Function mailVersenden() As Boolean
        Dim erg As Boolean = False
        Try
            ' Only mails that go to the archive subscribe to the folder where Outlook stores the
            ' sent copy.
            If actArchivMasterZeile IsNot Nothing Then
                actOutlookMailAblage = actOutlookMail
                actOutlookSentItems = actOutlookMail.SaveSentMessageFolder.Items
            End If
            ' With no recipient in To, CC or BCC, the draft is discarded and the function returns
            ' False.
            If actOutlookMail.To = "" And actOutlookMail.CC = "" And actOutlookMail.BCC = "" Then
                CType(actOutlookMail, Outlook._MailItem).Close(Outlook.OlInspectorClose.olDiscard)
                Exit Function
            End If
            ' Each recipient is resolved against the address book before sending.
            For Each recipient As Outlook.Recipient In actOutlookMail.Recipients
                recipient.Resolve()
            Next
            ' The cast to _MailItem selects the Send method rather than the Send event of the same
            ' name on the interop type.
            CType(actOutlookMail, Outlook._MailItem).Send()
            erg = True
        Catch ex As Exception
            ' On failure the subscriptions are dropped, so a later sent item is not filed.
            actOutlookSentItems = Nothing
            actOutlookMailAblage = Nothing
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return erg
    End Function
End Class
