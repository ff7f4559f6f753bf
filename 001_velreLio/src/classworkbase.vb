' Keeps a snapshot of the user's current working context (a table, form, record, statistic or
' query) together with derived counts, flags and rights. Each update overload first clears all
' state through init, copies what its source offers and then calls updateDetails, which computes
' the derived values and raises changed. The update overload for a form list picks the most
' specific source available and delegates to the matching overload. Changes reported by the held
' record are forwarded through recordChanged, and its edit status changes refresh actIsEdit and
' actIsNew and raise changed again.
Option Compare Text

Imports dalteVio
Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDialoge

Public Class ClassWorkbase

    REM Allgemein
    Public Event changed()
    ''' <summary>
    ''' Raised when the held record reports a change; changed instead signals that the context or
    ''' its derived values were refreshed.
    ''' </summary>
    Public Event recordChanged()
    ''' <summary>
    ''' WithEvents hooks this record's events to the handlers below; setting it to Nothing in init
    ''' drops those handlers for the previous record.
    ''' </summary>
    Public WithEvents actRecord As ClassObjektRecord = Nothing
    Public actApplikationUI As ClassApplikationUI = Nothing
    Public actTextelement As ClassTextelement = Nothing
    Public actEingabeFeld As ClassEingabeFeld = Nothing
    Public actRichTextBox As System.Windows.Controls.RichTextBox = Nothing
    Public actIsNew As Boolean = False
    REM Codewindow
    Public actAbfrage As ClassAbfrage = Nothing
    ''' <summary>
    ''' Number of rows in scope: 1 for a single record, the table's database count for a table, the
    ''' total for a statistic, 0 otherwise.
    ''' </summary>
    Public actAnzahl As Integer = 0
    Public actFlagHatUserFilter As Boolean = False
    Public actFlagGruppierung As Boolean = False
    Public actRechtEinfügen As Boolean = False
    Public actRechtLöschen As Boolean = False
    Public actRechtÄndern As Boolean = False
    Public actRechtÖffnen As Boolean = False
    Public actIsEdit As Boolean = False
    Public actDefinition As ClassObjektDefinition = Nothing
    Public actHatDokumente As Boolean = False
    Public actIDAdresse As Object = Nothing
    Public actFormularListe As ClassFormularListe = Nothing
    Public actTabelleDb As ClassTabelleDb = Nothing
    Public actObersteEbene As Boolean = False
    ''' <summary>
    ''' Copied from the current user; getObjektRecordset reads the user's limit directly rather than
    ''' this field.
    ''' </summary>
    Public actExportLimit As Integer = 0
    Public actIsMemo As Boolean = False
    REM Cloud
    Public actIsRemote As Boolean = False
    REM Statistik
    Public actStatistik As ClassStatistik

    Public Sub update(ByVal formularListe As ClassFormularListe)

        Try

            ' Without a form list the context is only cleared.
            If formularListe Is Nothing Then Me.init() : Exit Sub

            Dim tabelle As ClassTabelleDb = formularListe.getActTabelle()
            Dim formular As ClassFormular = formularListe.getActFormular()
            Dim zeile As ClassObjektRecord = formularListe.getActZeile()
            Dim def As ClassObjektDefinition = formularListe.getActDefinition()

            ' Priority is table, then form, then row, then definition, then the bare application
            ' UI; a list that has both a table and a form is treated as a table.
            If Not tabelle Is Nothing Then

                Me.update(tabelle)

            ElseIf Not formular Is Nothing Then

                Me.update(formular)

            ElseIf Not zeile Is Nothing Then

                Me.update(formularListe.actApplikationUI, zeile)

            ElseIf Not def Is Nothing Then

                Me.update(formularListe.actApplikationUI, def)

            Else

                Me.update(formularListe.actApplikationUI)

            End If

            ' Set after delegating because every overload starts with init, which clears
            ' actFormularListe.
            Me.actFormularListe = formularListe

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition)

        Try

            ' init runs before the null check, so passing Nothing leaves the context fully
            ' cleared.
            Me.init()

            If def Is Nothing Then Exit Sub

            Me.actApplikationUI = applikationUI
            Me.actDefinition = def

            Me.updateDetails()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal applikationUI As ClassApplikationUI, ByVal abfrage As ClassAbfrage)

        Try

            Me.init()

            If abfrage Is Nothing Then Exit Sub

            Me.actApplikationUI = applikationUI
            Me.actDefinition = getAbfrageDef(applikationUI.actApplikation, abfrage)
            Me.actAbfrage = abfrage
            Me.updateDetails()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord)

        Try

            Me.init()

            If zeile Is Nothing Then Exit Sub

            Me.actRecord = zeile
            Me.actApplikationUI = applikationUI
            Me.actDefinition = Me.actRecord.actDefinition

            Me.updateDetails()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal formular As ClassFormular)

        Try

            Me.init()
            If formular Is Nothing Then Exit Sub

            Me.actRecord = formular.actRecord
            Me.actApplikationUI = formular.actApplikationUI
            Me.actDefinition = Me.actRecord.actDefinition

            Me.actEingabeFeld = formular.actFormularFeld

            ' The text element is taken from the form's current field only when the form has one.
            If Not Me.actEingabeFeld Is Nothing Then Me.actTextelement = Me.actEingabeFeld.actTextelement

            ' The form's write protection is passed on so insert, delete and change rights are
            ' withheld.
            Me.updateDetails(formular.actSchreibschutz)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal tabelle As ClassTabelleDb)

        Try

            Me.init()
            If tabelle Is Nothing Then Exit Sub

            Me.actApplikationUI = tabelle.actApplikationUI
            Me.actRecord = tabelle.getActZeile
            Me.actTextelement = tabelle.actZelle
            Me.actTabelleDb = tabelle

            ' Without a current row the table's own definition is used instead of the row's.
            If Me.actRecord Is Nothing Then
                Me.actDefinition = tabelle.actDef
            Else
                Me.actDefinition = Me.actRecord.actDefinition
            End If

            Me.updateDetails(tabelle.actSchreibschutz)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal statistik As ClassStatistik)

        Try

            Me.init()
            If statistik Is Nothing Then Exit Sub

            Me.actApplikationUI = statistik.actApplikationUI
            Me.actDefinition = getAbfrageDef(Me.actApplikationUI.actApplikation, statistik.actAbfrage)
            Me.actStatistik = statistik
            ' A statistic is always treated as write-protected: insert, delete and change rights
            ' stay False, while the open right is still evaluated.
            Me.updateDetails(True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update(ByVal applikationUI As ClassApplikationUI)
        Try

            Me.init()

            Me.actApplikationUI = applikationUI
            Me.updateDetails()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub update()
        Try

            Me.init()
            Me.updateDetails()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Derives counts, flags and rights from whatever fields the caller set after init. The blocks
    ''' run in a fixed order so later sources override earlier ones: a table's or statistic's count
    ''' replaces the 1 set for a record, and a statistic's query replaces a table's.
    ''' </summary>
    Private Sub updateDetails(Optional ByVal schreibschutz As Boolean = False)
        Try

            REM Exportlimit ermitteln
            If Not Me.actApplikationUI Is Nothing AndAlso Not Me.actApplikationUI.actApplikation Is Nothing Then

                Me.actExportLimit = Me.actApplikationUI.actApplikation.actBenutzer.actExportLimit
                Me.actIsRemote = Me.actApplikationUI.actApplikation.actDatenordnerPfad.isRemote

            End If

            If Not Me.actRecord Is Nothing Then

                Me.actIDAdresse = Me.actRecord.getAdresse
                Me.actIsNew = Me.actRecord.isNew
                Me.actAnzahl = 1
                Me.actIsEdit = Me.actRecord.getEditStatus = ModulObjTypConst.typEditStatus.Edit

            End If

            If Not Me.actTabelleDb Is Nothing Then

                Me.actAnzahl = Me.actTabelleDb.actAnzahlDb
                Me.actFlagHatUserFilter = Me.actTabelleDb.hatUserFilter
                Me.actAbfrage = Me.actTabelleDb.actAbfrage
                ' Grouping counts as active whenever the query's group text is not empty.
                Me.actFlagGruppierung = Me.actAbfrage.actGruppe <> ""

            End If

            If Not Me.actStatistik Is Nothing Then

                Me.actAnzahl = Me.actStatistik.actGesamtAnzahl
                Me.actAbfrage = Me.actStatistik.actAbfrage

            End If

            If Not Me.actDefinition Is Nothing Then

                REM stellt sicher daß Einfügen an neuen Records möglich ist.
                REM Das Einfügerecht ist gegeben wenn Einfügerecht am Zielfeld oder Übertragungsrecht oder Insertrecht am Table gegeben ist
                REM new ist keine Bedingung, weil man beim Einfügen in Mehrfachfelder auch in vorhandene Felder Daten einfügen kann
                Me.actRechtEinfügen = Me.actApplikationUI.actApplikation.getRechtEinfügen(Me.actDefinition) And Not schreibschutz
                ' Opening is not masked by write protection.
                Me.actRechtÖffnen = Me.actApplikationUI.actApplikation.getRechtÖffnen(Me.actDefinition)
                Me.actRechtLöschen = Me.actApplikationUI.actApplikation.getRechtLöschen(Me.actDefinition) And Not schreibschutz
                ' A new record may be changed even without the change right unless
                ' write-protected: new record, no right, schreibschutz False gives True; the same
                ' with schreibschutz True gives False.
                Me.actRechtÄndern = (Me.actApplikationUI.actApplikation.getRechtÄndern(Me.actDefinition) Or Me.actIsNew) And Not schreibschutz
                Me.actHatDokumente = hatRelation(Me.actDefinition, ModulObjTypConst.IDObjektDokumente)

            End If

            If Not Me.actTextelement Is Nothing Then

                Me.actIsMemo = (Me.actTextelement.actFormatierung.actDatentyp = ModulDatentypen.dbFeldTyp.typMemo)
                ' Exact type check: the content is kept only when its runtime type is
                ' ClassRichTextBox itself, not a derived type.
                If Me.actTextelement.Content.GetType Is GetType(ClassRichTextBox) Then Me.actRichTextBox = Me.actTextelement.Content
                ' True only when the text element belongs to the same record instance held here.
                Me.actObersteEbene = (Me.actTextelement.actRecord Is Me.actRecord)

            End If

            ' Raised even when no source was set, so listeners also see a cleared context.
            RaiseEvent changed()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    REM muss im essentials laufen
    Public Function getObjektRecordset(ByRef spalten As ClassObjektSpalten, ByVal alleFelder As Boolean, Optional ByVal auswahlTitel As String = "", Optional ByVal auswahlBildIndex As String = "", Optional ByVal flagKeineDatensatzAuswahl As Boolean = False, Optional ByVal serienbriefAusschlußBerücksichtigen As Boolean = False, Optional ByVal useExportLimit As Boolean = True, Optional ByVal alleZeilen As Boolean = False) As ClassObjektRecordset ' fx nicht einbinden   

        ' Returns Nothing when there is neither a table nor a record, or when the selection form
        ' yields no records; in those cases spalten is left unchanged. After an exception the
        ' value already assigned is still returned.
        getObjektRecordset = Nothing

        Try

            REM fx nicht einbinden

            If Not Me.actTabelleDb Is Nothing Then

                Dim auswahlMaske As FormularZeilenAuswahl, exportlimit As Integer

                REM  von benutzer abfragen sonst -1 setzen
                If useExportLimit Then exportlimit = Me.actApplikationUI.actApplikation.actBenutzer.actExportLimit Else exportlimit = -1

                ' With flagKeineDatensatzAuswahl the table supplies its rows directly, given
                ' exportlimit and alleZeilen; otherwise the user picks rows in the selection form.
                If flagKeineDatensatzAuswahl = True Then

                    getObjektRecordset = Me.actTabelleDb.getObjektInstanz(exportlimit, alleZeilen)

                Else

                    auswahlMaske = New FormularZeilenAuswahl(auswahlTitel, auswahlBildIndex, Me.actApplikationUI, Me.actTabelleDb.actAbfrage, False, serienbriefAusschlußBerücksichtigen, exportlimit, True, Me.actTabelleDb.actFilterAktiviert, False, Nothing, True, False)

                    openForm(auswahlMaske, Me.actApplikationUI.actWindow, True)
                    ' The form's result is read after openForm returns; without records GoTo ende
                    ' skips building spalten.
                    If Not auswahlMaske.actRecords Is Nothing Then getObjektRecordset = auswahlMaske.actRecords Else GoTo ende

                End If

                ' alleFelder chooses between all fields of the table's definition and only the
                ' columns of its current query.
                If alleFelder Then
                    spalten = New ClassObjektSpalten(Me.actTabelleDb.actApplikationUI.actApplikation, Me.actTabelleDb.actDef, Me.actTabelleDb.actShowAbleitungInfo)
                Else
                    spalten = New ClassObjektSpalten(Me.actTabelleDb.actApplikationUI.actApplikation, Me.actTabelleDb.actAbfrage, Me.actTabelleDb.actShowAbleitungInfo)
                End If

            ElseIf Not Me.actRecord Is Nothing Then

                ' Without a table the held record alone is wrapped in a one-element recordset,
                ' with columns from its definition.
                getObjektRecordset = New dalteVio.ClassObjektRecordset(Me.actRecord.actApplikation, Me.actRecord.actDefinition, Nothing)

                getObjektRecordset.Add(Me.actRecord)
                spalten = New ClassObjektSpalten(Me.actRecord.actApplikation, Me.actRecord.actDefinition, False)

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

ende:

    End Function

    ''' <summary>
    ''' flagDeleteRestore is dropped; listeners only learn that the record changed.
    ''' </summary>
    Private Sub actRecord_recordChanged(ByVal flagDeleteRestore As Boolean) Handles actRecord.recordChanged
        RaiseEvent recordChanged()
    End Sub

    Private Sub actZeile_recordNewEditStatus() Handles actRecord.recordNewEditStatus

        Try

            Me.actIsEdit = Me.actRecord.getEditStatus = ModulObjTypConst.typEditStatus.Edit
            Me.actIsNew = Me.actRecord.isNew
            RaiseEvent changed()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Resets every context field to its empty value; each update overload calls it first so
    ''' nothing from the previous context survives. Clearing actRecord also detaches its WithEvents
    ''' handlers.
    ''' </summary>
    Private Sub init()

        Me.actApplikationUI = Nothing
        Me.actTextelement = Nothing
        Me.actEingabeFeld = Nothing
        Me.actRichTextBox = Nothing
        Me.actIsNew = False
        Me.actAbfrage = Nothing
        Me.actAnzahl = 0
        Me.actFlagHatUserFilter = False
        Me.actFlagGruppierung = False
        Me.actRechtEinfügen = False
        Me.actRechtLöschen = False
        Me.actRechtÄndern = False
        Me.actRechtÖffnen = False
        Me.actIsEdit = False
        Me.actDefinition = Nothing
        Me.actHatDokumente = False
        Me.actIDAdresse = Nothing
        Me.actTabelleDb = Nothing
        Me.actFormularListe = Nothing
        Me.actObersteEbene = False
        Me.actExportLimit = 0
        Me.actIsMemo = False
        Me.actIsRemote = False
        Me.actRecord = Nothing
        Me.actStatistik = Nothing

    End Sub

End Class
