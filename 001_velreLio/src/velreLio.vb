' Matches Outlook items against brimeVex records and hosts plug-in modules loaded from assembly
' files. ModulStrictOFF decides for each item and record pair which side to update, and reads or
' writes Outlook properties late-bound; Option Strict Off lets calls such as LastModificationTime
' and Save resolve on Object at run time, and Option Compare Text makes string tests such as the
' MailItem type check case-insensitive. ClassAssemplyProzess loads a module's assembly and creates
' its ClassModulSchnittstelle subclass. ModulSchnittstelle keeps these in actAssemblies keyed by
' module path, runs each module's aBMain on its own STA thread, and drops the entry when the
' module raises eventFree. Each shown method body catches exceptions, reports them through
' showError and does not rethrow.
Option Compare Text
Option Explicit On
Option Strict Off

Imports elteTra

Public Module ModulStrictOFF


#Region "Abgleich Outlook - brimeVex"

    ''' <summary>
    ''' The order of checks sets priority. No Outlook item gives no action for a deleted record and
    ''' an insert into Outlook otherwise. No record gives an insert into brimeVex. A MailItem is
    ''' never synced. A deleted record with an item updates Outlook. Only then are change times
    ''' compared. If anything throws, the result stays unbekannt.
    ''' </summary>
    Public Function getAbgleichStatus(zeile As dalteVio.ClassObjektRecord, outlookItem As Object) As ModulOutlookAbgleich.abgleichStatusx
        ' When both arguments are Nothing, no branch assigns a status, so the result stays
        ' unbekannt.
        Dim akt_status As ModulOutlookAbgleich.abgleichStatusx = ModulOutlookAbgleich.abgleichStatusx.unbekannt
        Try
            If outlookItem Is Nothing Then
                If Not zeile Is Nothing Then
                    If zeile.getDeleted() Then
                        akt_status = ModulOutlookAbgleich.abgleichStatusx.keineAktion
                    Else
                        akt_status = ModulOutlookAbgleich.abgleichStatusx.neuEinfügenOutlook
                    End If
                End If
            ElseIf zeile Is Nothing Then
                akt_status = ModulOutlookAbgleich.abgleichStatusx.neuEinfügenbrimeVex
            ElseIf TypeName(outlookItem) = "MailItem" Then
                akt_status = ModulOutlookAbgleich.abgleichStatusx.keineAktion
            ElseIf zeile.getDeleted() Then
                akt_status = ModulOutlookAbgleich.abgleichStatusx.aktualisierenOutlook
            Else
                ' Late-bound read, so any Outlook item type that exposes LastModificationTime
                ' works here.
                Dim outlook_datum As DateTime = outlookItem.LastModificationTime
                ' Values equal to this one fixed tick value are treated as no date and become
                ' MinValue, so they compare as earlier than the record's change time.
                If outlook_datum = New DateTime(1420062624000000000) Then
                    outlook_datum = DateTime.MinValue
                End If
                ' The getValue result is converted implicitly to DateTime; if the conversion
                ' throws, the catch leaves the status at unbekannt because nothing was assigned
                ' yet in this branch.
                Dim dorbenex_datum As DateTime = zeile.getValue("system_last_change_at")

                ' A positive result means the Outlook time is later, so brimeVex gets updated.
                ' Equal times, with seconds ignored, need no action.
                If elteTra.compareDatumOhneSekunden(outlook_datum, dorbenex_datum) > 0 Then
                    akt_status = ModulOutlookAbgleich.abgleichStatusx.aktualisierenbrimeVex
                ElseIf elteTra.compareDatumOhneSekunden(outlook_datum, dorbenex_datum) < 0 Then
                    akt_status = ModulOutlookAbgleich.abgleichStatusx.aktualisierenOutlook
                Else
                    akt_status = ModulOutlookAbgleich.abgleichStatusx.keineAktion
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try
        getAbgleichStatus = akt_status
    End Function

    ''' <summary>
    ''' Returns Nothing when the property is missing, when an error occurs, or when the value is the
    ''' same fixed tick date that getAbgleichStatus checks for.
    ''' </summary>
    Public Function getOutlookValue(outlookItem As Object, feld As String) As Object
        Dim wert As Object = Nothing
        Try
            Dim prop As Outlook.ItemProperty = getProperty(outlookItem, feld)
            If prop Is Nothing Then Exit Function
            Dim propWert As Object = prop.Value
            ' The type test comes first, so CDate is applied only to actual DateTime values and
            ' all other values pass through unchanged.
            If Not propWert Is Nothing AndAlso propWert.GetType() Is GetType(DateTime) _
           AndAlso CDate(propWert) = New DateTime(1420062624000000000) Then
                propWert = Nothing
            End If
            wert = propWert

        Catch ex As Exception
            showError(ex)
        End Try
        getOutlookValue = wert
    End Function

    ''' <summary>
    ''' Writes through the ItemProperty only and does not save the item, which is why setIDAndSave
    ''' calls Save afterwards; a missing property makes this a silent no-op.
    ''' </summary>
    Public Sub setOutlookValue(outlookItem As Object, feld As String, wert As Object)
        Try
            Dim prop As Outlook.ItemProperty = getProperty(outlookItem, feld)
            If prop Is Nothing Then Exit Sub
            prop.Value = wert
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the name up in the item's ItemProperties collection; a failed lookup yields Nothing
    ''' and is also reported through showError.
    ''' </summary>
    Public Function getProperty(outlookItem As Object, bezeichnung As String) As Outlook.ItemProperty
        Dim prop As Outlook.ItemProperty = Nothing
        Try
            Dim propN As Outlook.ItemProperty = CType(outlookItem.ItemProperties, Outlook.ItemProperties)(bezeichnung)
            If propN Is Nothing Then Exit Function
            prop = propN
        Catch ex As Exception
            showError(ex)
        End Try
        getProperty = prop
    End Function

    ''' <summary>
    ''' Find with True as its second argument searches the item's custom user properties; Nothing
    ''' means this item has no such property.
    ''' </summary>
    Public Function getUserProperty(outlookItem As Object, bezeichnung As String) As Outlook.UserProperty
        Dim prop As Outlook.UserProperty = Nothing
        Try
            Dim propN As Outlook.UserProperty = outlookItem.userProperties.Find(bezeichnung, True)
            If propN Is Nothing Then Exit Function
            prop = propN
        Catch ex As Exception
            showError(ex)
        End Try
        getUserProperty = prop
    End Function

    ''' <summary>
    ''' gibt die DorbenexID zurück
    ''' </summary>
    Public Function getDorbenexID(applikation As dalteVio.ClassApplikation, outlookItem As Object, def As elteTra.ClassObjektDefinition) As String
        ' Returns an empty string when no ID is found, when dlookup reports False, or when the
        ' lookup value is empty; in that last case the stale ID is also removed from
        ' BillingInformation and the item is saved.
        Dim dorbenexID As String = ""
        Dim userProp As Outlook.UserProperty
        Dim useUserProp As Boolean = False
        Dim wertAbgleich As Object = Nothing
        getDorbenexID = ""
        Try
            ' BillingInformation holds the ID. The user property "brimeVexID" is only a fallback,
            ' and it is cleared as soon as it is read.
            dorbenexID = nzStr(getOutlookValue(outlookItem, "BillingInformation"))
            If dorbenexID = "" Then
                userProp = getUserProperty(outlookItem, "brimeVexID")
                If Not userProp Is Nothing Then
                    useUserProp = True
                    dorbenexID = nzStr(userProp.Value)
                    userProp.Value = Nothing
                End If
            End If
            If dorbenexID <> "" Then
                ' wertAbgleich is read afterwards as the lookup result; a False return gives an
                ' empty string without saving, so a user property cleared above is not persisted
                ' on this path.
                If applikation.dlookup(def, "system_ID", dorbenexID, wertAbgleich, Nothing) = False Then
                    Exit Function
                End If
                If nzStr(wertAbgleich) = "" Then
                    setIDAndSave(outlookItem, "")
                    Exit Function
                ElseIf useUserProp Then
                    setIDAndSave(outlookItem, dorbenexID)
                End If
            End If
            getDorbenexID = dorbenexID
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' updated die dorbenex-ID im Outlook und speichert das Item
    ''' </summary>
    Public Function setIDAndSave(outlookItem As Object, dorbenexID As String) As Boolean
        ' Returns True only when Save ran without throwing; setOutlookValue handles its own
        ' errors, so a failed write does not stop the save.
        setIDAndSave = False
        Try
            setOutlookValue(outlookItem, "BillingInformation", dorbenexID)
            outlookItem.Save()
            setIDAndSave = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' schließt ein Outlookfenster
    ''' </summary>
    Public Sub closeOutlookItem(item As Object, SaveMode As Outlook.OlInspectorClose)
        Try
            If item Is Nothing Then Exit Sub
            ' SaveMode is passed through to Close and decides whether pending changes are saved,
            ' discarded or prompted for.
            item.Close(SaveMode)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' löscht ein Outlookfenster
    ''' </summary>
    Public Sub deleteOutlookItem(item As Object)
        Try
            If item Is Nothing Then Exit Sub
            ' Closing with olDiscard first drops any unsaved edits before the item is deleted.
            item.Close(Outlook.OlInspectorClose.olDiscard)
            item.Delete()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub saveOutlookItem(item As Object, datei As String, saveAsType As Outlook.OlSaveAsType)
        Try
            If item Is Nothing Then Exit Sub
            ' datei is the target file path and saveAsType selects the format Outlook writes.
            item.SaveAs(datei, saveAsType)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function getOutlookParent(item As Object) As Object
        getOutlookParent = Nothing
        Try
            If item Is Nothing Then Exit Function
            ' Late-bound Parent; the result is Nothing for a Nothing item or on error.
            getOutlookParent = item.Parent
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

#End Region

End Module

''' <summary>
''' Base class that a loaded module must derive from. The host sets the act fields and then runs
''' aBMain on a separate thread; free raises eventFree, which ClassAssemplyProzess handles.
''' </summary>
Public MustInherit Class ClassModulSchnittstelle

    Public Event eventFree()

    Public actApplikation As dalteVio.ClassApplikation
    Public actRecord As dalteVio.ClassObjektRecord
    Public actAbfrage As dalteVio.ClassAbfrage
    Public actIDModul As Integer
    Public actOptionen As String
    ''' <summary>
    ''' WithEvents lets a subclass handle events of the application UI; openSchnittstelle sets it
    ''' only when eventApplikationBenötigt is True.
    ''' </summary>
    Public WithEvents actEventApplikationUI As ClassApplikationUI
    Public actWindow As System.Windows.Window = Nothing

    ''' <summary>
    ''' Module entry point, started by openSchnittstelle on a new STA thread after the act fields
    ''' are filled.
    ''' </summary>
    Public MustOverride Sub aBMain()

    Public Sub init(frm As System.Windows.Window)
        Try
            actWindow = frm
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' References are cleared before the event is raised, so handlers and later host checks see
    ''' this instance detached from its application and record.
    ''' </summary>
    Public Sub free()
        Try
            actRecord = Nothing
            actApplikation = Nothing
            actEventApplikationUI = Nothing
            If actWindow IsNot Nothing Then
                actWindow = Nothing
            End If
            RaiseEvent eventFree()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub bringToFront()
        Try
            If actWindow Is Nothing Then Exit Sub
            ' WPF windows can only be accessed from their owning thread, so activation is
            ' marshalled to the window's Dispatcher; Invoke blocks until doBringToFront has
            ' finished.
            actWindow.Dispatcher.Invoke(New Action(AddressOf doBringToFront))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overridable so a module can change how it comes to the front; it runs on the window's
    ''' dispatcher thread.
    ''' </summary>
    Public Overridable Sub doBringToFront()
        Try
            actWindow.Activate()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Wraps one loaded module: the interface instance created from its assembly, the thread running
''' it, and the path that keys it in actAssemblies.
''' </summary>
Public Class ClassAssemplyProzess
    Public actInfo As String
    Public WithEvents actSchnittstelle As ClassModulSchnittstelle = Nothing
    Public actProcess As System.Threading.Thread = Nothing
    Private actModulpfad As String
    ''' <summary>
    ''' When True, checkActiveModul frees a running module without asking the user.
    ''' </summary>
    Public actAutomatischSchließen As Boolean

    Public Sub New(modulPfad As String, info As String, IDModul As Integer, automatischSchließen As Boolean)
        Try
            Dim klass As Type
            Dim klassSchnittstelle As Type = Nothing
            actInfo = info
            actModulpfad = modulPfad
            actAutomatischSchließen = automatischSchließen
            Dim Ass As System.Reflection.Assembly
            ' If loading throws, the catch leaves actSchnittstelle as Nothing, and
            ' openSchnittstelle treats that as a failed start.
            Ass = System.Reflection.Assembly.UnsafeLoadFrom(modulPfad)
            If Ass Is Nothing Then
                aBMsgBox("Das Modul '{Info1}' kann nicht geladen werden!", modulPfad)
                Exit Sub
            End If
            ' Takes the first exported type that derives from ClassModulSchnittstelle;
            ' IsSubclassOf excludes the base type itself, and when there are several candidates,
            ' the order of GetExportedTypes decides.
            For Each klass In Ass.GetExportedTypes()
                If klass.IsSubclassOf(GetType(ClassModulSchnittstelle)) Then
                    klassSchnittstelle = klass
                    Exit For
                End If
            Next
            If klassSchnittstelle Is Nothing Then
                aBMsgBox("Das Modul '{Info1}' beinhaltet nicht die erforderliche Schnittstelle!", modulPfad)
                Exit Sub
            End If
            ' InvokeMember with CreateInstance and no arguments calls the parameterless
            ' constructor, which may be non-public.
            actSchnittstelle = DirectCast(klassSchnittstelle.InvokeMember("", System.Reflection.BindingFlags.DeclaredOnly Or System.Reflection.BindingFlags.Instance Or
                                                        System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or
                                                        System.Reflection.BindingFlags.CreateInstance,
                                                        Nothing, Nothing, Nothing), ClassModulSchnittstelle)

            actSchnittstelle.actIDModul = IDModul
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removing the modulPfad key makes the next openSchnittstelle call for the same path load a
    ''' new instance instead of reusing this one.
    ''' </summary>
    Private Sub actSchnittstelle_eventFree() Handles actSchnittstelle.eventFree
        Try
            actSchnittstelle = Nothing
            actProcess = Nothing
            If actAssemblies.Contains(actModulpfad) Then
                actAssemblies.Remove(actModulpfad)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class


Public Module ModulSchnittstelle

    ''' <summary>
    ''' Keyed by module path, so each path has at most one ClassAssemplyProzess entry.
    ''' </summary>
    Public actAssemblies As New Collection

    ''' <summary>
    ''' Returns True at the first running module that is not set to close automatically and belongs
    ''' to applikation, or to any application when it is Nothing. Modules that close automatically
    ''' are freed only after the loop, because free raises eventFree, which removes entries from
    ''' this collection during enumeration; an early True return skips freeing them.
    ''' </summary>
    Public Function checkActiveModul(Optional applikation As dalteVio.ClassApplikation = Nothing) As Boolean
        Dim akt_assemply As ClassAssemplyProzess
        Dim schließen As New Collection
        checkActiveModul = False
        Try
            For Each akt_assemply In actAssemblies
                ' Entries whose thread has ended or never started are skipped and stay in the
                ' collection.
                If akt_assemply.actProcess IsNot Nothing AndAlso akt_assemply.actProcess.IsAlive Then
                    If akt_assemply.actAutomatischSchließen Then
                        schließen.Add(akt_assemply)
                    ElseIf applikation Is Nothing OrElse akt_assemply.actSchnittstelle.actApplikation Is applikation Then
                        aBMsgBox("Das Modul '{Info1}' ist noch geöffnet!", akt_assemply.actInfo)
                        If akt_assemply.actSchnittstelle.actWindow IsNot Nothing Then
                            akt_assemply.actSchnittstelle.bringToFront()
                        End If
                        checkActiveModul = True
                        Exit Function
                    End If
                End If
            Next

            For Each akt_assemply In schließen
                akt_assemply.actSchnittstelle.free()
            Next

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' True when getOpenDocuments returns a non-empty list, which is shown between blank lines in
    ''' the message.
    ''' </summary>
    Public Function offeneDokumenteVorhanden(dokumentenBearbeitung As ClassDokumentenBearbeitung) As Boolean
        offeneDokumenteVorhanden = False
        Dim offeneDokumente As String
        Try
            offeneDokumente = dokumentenBearbeitung.getOpenDocuments
            If offeneDokumente <> "" Then
                offeneDokumenteVorhanden = True
                aBMsgBox("Folgende Dokumente sind noch geöffnet:{Info1}Das Modul kann nicht geschlossen werden!", vbCrLf & offeneDokumente & vbCrLf & vbCrLf)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' A running module for the path is only brought to the front, or reported when it has no
    ''' window, and Nothing is returned. An entry whose thread has ended is reused with fresh fields
    ''' and a new thread. Otherwise a new ClassAssemplyProzess is created and registered under
    ''' modulPfad.
    ''' </summary>
    Public Function openSchnittstelle(modulPfad As String,
                                      applikationUI As ClassApplikationUI,
                                      zeile As dalteVio.ClassObjektRecord,
                                      abfrage As dalteVio.ClassAbfrage,
                                      IDModul As Integer,
                                      optionen As String,
                                      info As String,
                                      automatischSchließen As Boolean,
                                      eventApplikationBenötigt As Boolean) As ClassModulSchnittstelle
        openSchnittstelle = Nothing
        Try
            Dim assemply As ClassAssemplyProzess = findAssemply(modulPfad)
            If assemply IsNot Nothing Then
                If assemply.actProcess IsNot Nothing AndAlso assemply.actProcess.IsAlive Then
                    If assemply.actSchnittstelle.actWindow Is Nothing Then
                        aBMsgBox("Das Modul wurde bereits gestartet")
                    Else
                        assemply.actSchnittstelle.bringToFront()
                    End If
                    Exit Function
                End If
            Else
                assemply = New ClassAssemplyProzess(modulPfad, info, IDModul, automatischSchließen)
                ' A load failure leaves actSchnittstelle as Nothing; returning here keeps the
                ' failed entry out of actAssemblies.
                If assemply.actSchnittstelle Is Nothing Then Exit Function
                actAssemblies.Add(assemply, modulPfad)
            End If
            ' The fields are set before Start, so aBMain sees them from its first line;
            ' applikationUI must not be Nothing here.
            assemply.actSchnittstelle.actApplikation = applikationUI.actApplikation
            assemply.actSchnittstelle.actRecord = zeile
            assemply.actSchnittstelle.actAbfrage = abfrage
            assemply.actSchnittstelle.actOptionen = optionen
            If eventApplikationBenötigt Then
                assemply.actSchnittstelle.actEventApplikationUI = applikationUI
            End If
            assemply.actProcess = New System.Threading.Thread(AddressOf assemply.actSchnittstelle.aBMain)
            ' The apartment state must be set before Start, because it cannot change once the
            ' thread runs, and WPF windows need an STA thread.
            assemply.actProcess.SetApartmentState(System.Threading.ApartmentState.STA)
            assemply.actProcess.Start()
            openSchnittstelle = assemply.actSchnittstelle
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when no entry is stored under modulPfad.
    ''' </summary>
    Private Function findAssemply(ByVal modulPfad As String) As ClassAssemplyProzess
        findAssemply = Nothing
        Try
            If Not actAssemblies.Contains(modulPfad) Then Exit Function
            findAssemply = DirectCast(actAssemblies.Item(modulPfad), ClassAssemplyProzess)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the thread state of the first entry whose IDModul and applikation both match, and
    ''' False when none matches.
    ''' </summary>
    Public Function modulGeöffnet(applikation As dalteVio.ClassApplikation, IDModul As Integer) As Boolean
        modulGeöffnet = False
        Try

            For Each akt_assemply As ClassAssemplyProzess In actAssemblies
                If akt_assemply.actSchnittstelle.actIDModul = IDModul AndAlso akt_assemply.actSchnittstelle.actApplikation Is applikation Then
                    modulGeöffnet = akt_assemply.actProcess.IsAlive
                    Exit Function
                End If
            Next

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Module

''' <summary>
''' Carries a module ID together with optional named parameters.
''' </summary>
Public Class ClassNeueSchnittstellenParameter
    Public actIDModul As Integer
    Public actParameter As Dictionary(Of String, Object)

    Public Sub New(IDModul As Integer, Optional parameter As Dictionary(Of String, Object) = Nothing)
        Try
            actIDModul = IDModul
            actParameter = parameter
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the dictionary on first use; a duplicate key makes Add throw, which is reported and
    ''' leaves the earlier value in place.
    ''' </summary>
    Public Sub parameterEinfügen(schlüssel As String, wert As Object)
        Try
            If actParameter Is Nothing Then actParameter = New Dictionary(Of String, Object)()
            actParameter.Add(schlüssel, wert)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
