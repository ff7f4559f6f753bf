' Per-window UI context that ties a WPF window to an application, a document-editing helper, the
' active style set and a list of scan processes. The constructor stores the window and
' application, then builds the document helper and loads the style set. The style set comes from a
' server file, with a local file as fallback when that file is missing. Other code uses this
' object to create new records, confirm closing, insert documents through a dialog, and raise its
' events. Option Compare Text makes every string comparison here case-insensitive.
Option Compare Text

Imports System.Windows
Imports dalteVio
Imports elteTra

Public Class ClassApplikationUI
    Public actWindow As Window
    Public actApplikation As ClassApplikation
    Public actDokumentenBearbeitung As ClassDokumentenBearbeitung
    Public actStandardTextelementMenu As New ClassTextelementMenu
    ''' <summary>
    ''' Holds ClassScanning objects; existScanProzesseApplikation counts only entries whose
    ''' actApplikationUI is this instance.
    ''' </summary>
    Public actScanProzesse As New Collection
    Public actSupportDatensatzAnzeigen As Boolean = False
    Public actSupportAufgabeTerminAnlegen As Boolean = False
    Public actStyleset As ClassStyleSet

    Public Event insertRelationRecord(ByVal def As ClassObjektDefinition, ByVal relEigenschaft As ClassObjektEigenschaft, ByVal IDInstanz As String, ByVal sohnZeile As ClassObjektRecord)
    Public Event datensatzAnzeigen(ByVal bezeichnung As String, ByVal zeile As ClassObjektRecord)
    Public Event aufgabeTerminAnlegen(ByVal aktion As typAktion, ByVal dokuZeile As ClassObjektRecord)
    Public Event recordReload(ByVal record As ClassObjektRecord, ByVal inklRelationen As Boolean)
    Public Event neueSchnittstellenParameter(ByVal parameter As ClassNeueSchnittstellenParameter)

    Public Sub New(ByVal applikation As ClassApplikation, ByVal frm As Window)
        Try
            actWindow = frm
            actApplikation = applikation
            ' The document helper receives Me, so it exists before the style set loads; close()
            ' frees it again.
            actDokumentenBearbeitung = New ClassDokumentenBearbeitung(Me)
            ' The Boolean result is ignored, so a failed load leaves actStyleset as Nothing and
            ' the constructor still finishes.
            initStyleSet()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function initStyleSet() As Boolean
        Dim stylePfad As String
        Dim stylePfadDefault As String
        Dim success As Boolean = False
        Try
            stylePfadDefault = InstallPfad(False) & "\StylesetWPF.sty"
            ' Without an application only the local default in the install folder is read;
            ' otherwise the server path from the options is used, and the local default serves
            ' only when that server file does not exist.
            If actApplikation Is Nothing Then
                stylePfad = stylePfadDefault
                actStyleset = ModulStyle.loadStyleSet(stylePfad)
            Else
                stylePfad = ModulApplikatiuonUI.getStyleDateiServer(actApplikation)
                actStyleset = loadStyleSetServer(stylePfad, stylePfadDefault, True)
            End If
            ' A missing style set returns False before initUI, so the UI is not initialised with
            ' Nothing.
            If actStyleset Is Nothing Then Exit Function
            actStyleset.initUI()
            success = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return success
    End Function

    Public Sub close()
        Try
            actDokumentenBearbeitung.free()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    ''' <summary>
    ''' Returns Nothing when the server text is empty or cannot be parsed, or when the file is
    ''' missing and no local default is given. The local default covers only a missing file, not an
    ''' empty or unreadable one. actApplikation must be set; otherwise the exception goes to
    ''' showError and Nothing is returned.
    ''' </summary>
    Public Function loadStyleSetServer(ByVal datei As String, Optional ByVal defaultDateiLokal As String = "", Optional inklMeldung As Boolean = True) As ClassStyleSet
        Dim styleset As New ClassStyleSet
        Dim text As String

        Try
            If Not actApplikation.existDateiServer(datei) Then
                ' inklMeldung False lets callers such as getPrintStyleSet show their own message
                ' instead.
                If inklMeldung Then
                    aBMsgBoxX("Design-Datei {Info1} nicht gefunden.", MessageBoxButton.OK, MessageBoxResult.OK, "", datei, "", "", False, MessageBoxImage.None, False)
                End If
                If defaultDateiLokal <> "" Then
                    loadStyleSetServer = ModulStyle.loadStyleSet(defaultDateiLokal)
                End If
                Exit Function
            End If

            text = actApplikation.loadTextServer(datei, False)
            ' An empty file counts as a failure, and the local default is not tried here.
            If text = "" Then Exit Function
            If Not ModulStyle.loadDesignx(styleset, text) Then Exit Function
            loadStyleSetServer = styleset

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns False when the style set cannot be written into para; otherwise returns whatever the
    ''' server write reports.
    ''' </summary>
    Public Function saveStyleSetServer(ByVal styleSet As ClassStyleSet, ByVal datei As String) As Boolean
        Dim para As ClassParameter = Nothing

        Try
            saveStyleSetServer = False
            If Not ModulStyle.saveDesignx(styleSet, para) Then Exit Function
            saveStyleSetServer = actApplikation.saveTextServer(datei, para.getParaString, False)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Loads the report style Bericht.sty from the style folder of the current data folder. When
    ''' that file cannot be loaded, it shows one message and returns Nothing, without falling back
    ''' to actStyleset. If building the path throws, the function returns actStyleset, the value
    ''' assigned first.
    ''' </summary>
    Public Function getPrintStyleSet() As ClassStyleSet
        Dim datei As String

        Try
            getPrintStyleSet = actStyleset

            datei = ModulStyle.getStyleOrdner(actApplikation.actDatenordnerPfad.actPfad) & "\" & "Bericht.sty"
            getPrintStyleSet = loadStyleSetServer(datei, "", False)
            If getPrintStyleSet Is Nothing Then
                aBMsgBox("Design-Datei '{Info1}' für Druck-Ausgabe nicht gefunden", datei, "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            ' The print style set is initialised separately from actStyleset, which stays
            ' unchanged.
            getPrintStyleSet.initUI()
            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Chooses between the highlighted label style and the plain field-label style of the active
    ''' style set; if actStyleset is Nothing, the exception is reported and Nothing is returned.
    ''' </summary>
    Public Function getTextStyleBezeichnung(ByVal hervorgehoben As Boolean) As ClassTextStyle
        Dim typTextStyle As ClassStyleSet.typTextStyles

        Try

            If hervorgehoben Then
                typTextStyle = ClassStyleSet.typTextStyles.styleBezeichnungHervorgehoben
            Else
                typTextStyle = ClassStyleSet.typTextStyles.styleFeldBezeichnung
            End If
            Return actStyleset.getTextStylex(typTextStyle)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' Creates a new, unsaved record for def, initialised with the parent field, the parent
    ''' instance ID and the default values from abfrageStandardwerte. It returns Nothing when the
    ''' user cancels the choice, a right is missing, the insert limit is reached or creation fails.
    ''' </summary>
    Public Function getNewZeile(ByVal ctl As FrameworkElement, ByVal def As ClassObjektDefinition, ByVal abfrageStandardwerte As ClassAbfrage, Optional ByVal vaterFeld As String = "", Optional ByVal IDVaterInstanz As String = "") As ClassObjektRecord

        Try
            getNewZeile = Nothing

            ' A group definition cannot be instantiated directly, so the user first picks a
            ' concrete definition from it; cancelling returns Nothing.
            If def.actIsGroup Then
                def = ModulObjektAuswahl.objektAuswahl(Me, def.actBezeichnung & " einfügen", def, False, def, True, True, False, False, "", False, False, Nothing)
                If def Is Nothing Then Exit Function
            End If

            ' Both the open right and the insert right are required; Or evaluates both calls even
            ' when the first already fails.
            If Not actApplikation.getRechtÖffnen(def) Or Not actApplikation.getRechtEinfügen(def) Then
                aBMsgBox("Öffen bzw. Einfügen für '{Info1}' nicht erlaubt!", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If
            If Not actApplikation.checkLimitInsert(def) Then Exit Function

            getNewZeile = ModulObjektRecordset.newObjektRecord(actApplikation, def, "", , "*", True, True)
            If getNewZeile Is Nothing Then Exit Function
            ModulObjektRecordset.initNeueZeile(getNewZeile, vaterFeld, IDVaterInstanz, abfrageStandardwerte)
            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when nothing is pending or the user confirms each warning. Pending scans
    ''' are checked before open documents, each dialog defaults to No, and the first No returns
    ''' False.
    ''' </summary>
    Public Function checkClose() As Boolean
        Dim dokumentMeldung As String
        Dim ret As MessageBoxResult



        Try
            dokumentMeldung = ""
            checkClose = False

            If existScanProzesseApplikation() Then
                ' The two line breaks are passed as the Info1 text, so they fill the placeholder
                ' between the two sentences.
                ret = aBMsgBoxX("Es sind noch nicht alle Scan-Vorgänge abgeschlossen.{Info1}" & _
                             "Wollen Sie das Programm dennoch schließen? Alle offenen Scan-Vorgänge gehen dann verloren!", _
                             MessageBoxButton.YesNo, MessageBoxResult.No, "", vbCrLf & vbCrLf, "", "", False, MessageBoxImage.None, False)
                If ret = MessageBoxResult.No Then Exit Function

            End If


            dokumentMeldung = actDokumentenBearbeitung.getOpenDocuments
            If dokumentMeldung <> "" Then
                ' The list of open documents, framed by line breaks, fills the Info1 placeholder.
                ret = aBMsgBoxX("Folgende Dokumente sind noch geöffnet:{Info1}" & _
                                "Wollen Sie das Programm dennoch schließen? Alle Änderungen an geöffneten Dokumenten gehen dann verloren!", _
                                MessageBoxButton.YesNo, MessageBoxResult.No, "", vbCrLf & dokumentMeldung & vbCrLf & vbCrLf, "", "", False, MessageBoxImage.None, False)

                If ret = MessageBoxResult.No Then Exit Function
            End If

            checkClose = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as one scan process belongs to this instance; an empty collection gives
    ''' False.
    ''' </summary>
    Public Function existScanProzesseApplikation() As Boolean
        Dim cScanning As ClassScanning

        Try

            existScanProzesseApplikation = False

            For Each cScanning In actScanProzesse
                If cScanning.actApplikationUI Is Me Then
                    existScanProzesseApplikation = True
                    Exit Function
                End If
            Next
            Exit Function
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Order: build the record, apply extra values, show the edit dialog, create the document,
    ''' upload the file, register it, then raise insert events. Any failed step returns Nothing, and
    ''' the insert events are raised only after the document has been stored and registered.
    ''' </summary>
    Public Function insertDokumentInclDialog(ByVal frm As Window, _
                                             ByVal lokaleDatei As String, _
                                             ByVal bezugRecord As ClassObjektRecord, _
                                             Optional ByVal info As String = "", _
                                             Optional ByVal entwurf As Boolean = False, _
                                             Optional ByVal erstellungsDatum As Date? = Nothing, _
                                             Optional ByVal protokollInfo As String = "", _
                                             Optional ByVal besitzerBestimmen As Boolean = False, _
                                             Optional ByVal fortschritt As ClassFortschritt = Nothing, _
                                             Optional ByVal masterZeile As ClassObjektRecord = Nothing, _
                                             Optional ByVal typ As String = "", _
                                             Optional ByVal status As String = "", _
                                             Optional ByVal zusatzWerte As Dictionary(Of String, Object) = Nothing) As ClassDokument

        Dim docuZeile As ClassObjektRecord
        Dim dokument As ClassDokument
        Dim wert As Object

        Try


            ' Without info, the text is derived from lokaleDatei via getName and cutExtension.
            If info = "" Then info = cutExtension(getName(lokaleDatei, "\"))
            docuZeile = getDokumentRecord(actApplikation, lokaleDatei, bezugRecord, info, entwurf, erstellungsDatum, masterZeile, typ, status, "", protokollInfo, "")
            If docuZeile Is Nothing Then Exit Function

            If Not zusatzWerte Is Nothing Then
                For Each actFeldBez As String In zusatzWerte.Keys
                    wert = zusatzWerte(actFeldBez)

                    ' Extra field values are set before the dialog, so the user sees them and can
                    ' still change them.
                    docuZeile.setValue(actFeldBez, wert, True)
                Next
            End If

            ' A cancelled or failed dialog stops here, before any document object exists.
            If Not ModulArchiv.editDokument(Me, docuZeile) Then Exit Function


            dokument = actApplikation.actDokumentenVerwaltung.newDokument(docuZeile)
            If dokument Is Nothing Then Exit Function

            If Not dokument.updateDokument(lokaleDatei, fortschritt, protokollInfo, "") Then
                Exit Function
            End If

            ' The collection key is the record's instance ID; a key that already exists makes
            ' Collection.Add throw, which is reported and leaves the result Nothing.
            actApplikation.actDokumentenVerwaltung.actDokumente.Add(dokument, docuZeile.actIDInstanz)
            Call ModulAppSonstiges.raiseInsertEvents(Me, docuZeile)
            insertDokumentInclDialog = dokument
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' These raise methods exist because RaiseEvent works only inside the declaring class; other
    ''' code calls them to notify this instance's listeners.
    ''' </summary>
    Public Sub raiseInsertRelationRecord(ByVal def As ClassObjektDefinition, ByVal relEigenschaft As ClassObjektEigenschaft, ByVal IDInstanz As String, ByVal sohnZeile As ClassObjektRecord)
        Try
            RaiseEvent insertRelationRecord(def, relEigenschaft, IDInstanz, sohnZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub raiseDatensatzAnzeigen(ByVal bezeichnung As String, ByVal zeile As ClassObjektRecord)
        Try
            ' A Nothing record is ignored, so handlers never receive an empty row.
            If zeile Is Nothing Then Exit Sub
            RaiseEvent datensatzAnzeigen(bezeichnung, zeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub raiseAufgabeTerminAnlegen(ByVal aktion As typAktion, ByVal dokuZeile As ClassObjektRecord)
        Try
            RaiseEvent aufgabeTerminAnlegen(aktion, dokuZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub raiseRecordReload(ByVal record As ClassObjektRecord, ByVal inklRelationen As Boolean)
        Try
            RaiseEvent recordReload(record, inklRelationen)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub raiseNeueSchnittstellenParameter(ByVal parameter As ClassNeueSchnittstellenParameter)
        Try
            RaiseEvent neueSchnittstellenParameter(parameter)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
