' Shows the favourites the current user can see (shared ones without a user plus the user's own),
' lets the user add the passed record as a favourite, delete or restore a favourite, and pick one.
' The constructor builds the query and embeds a ClassTabelleDb grid. When the grid reports loaded
' data, the passed record is looked up among the favourites and preselected, and adding is enabled
' only if no match exists. Picking a favourite with OK or by opening a row loads its target into
' actErgZeile and closes the window, so the caller reads actErgZeile afterwards; it stays Nothing
' when the dialog is cancelled. Selection changes call enableButtons, which keeps the
' delete/restore and OK buttons in step with the current row.
Option Compare Text
Imports dalteVio
Imports elteTra
Imports System.ComponentModel

Partial Public Class FormularFavoriten
    ''' <summary>
    ''' Starts as the record passed in, but btnEinfügen_Click replaces it with the grid's selected
    ''' row, so any later dataLoaded lookup works from that row.
    ''' </summary>
    Private actZeile As ClassObjektRecord
    ''' <summary>
    ''' Result for the caller, set only by selectKnoten just before the window closes.
    ''' </summary>
    Public actErgZeile As ClassObjektRecord = Nothing
    Private WithEvents actListe As ClassTabelleDb
    Private WithEvents actApplikationUI As ClassApplikationUI

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As ClassObjektRecord)
        Try

            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            checkWindowSize(Me, "Favorites", True, True, 0)
            actZeile = zeile
            actApplikationUI = applikationUI

            ' Apostrophes in the user ID are doubled so the ID stays a literal inside the SQL
            ' string, e.g. O'Neil becomes O''Neil.
            Dim whereClause As String = "IDuser is null OR IDuser='" & Replace(applikationUI.actApplikation.actIDBenutzer, "'", "''") & "'"

            Dim objektDef = applikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektFavoriten, True)
            Dim abfrage As ClassAbfrage = applikationUI.actApplikation.newAbfrage(objektDef, ClassAbfrage.abfrageTyp.Selektion, ClassAbfrage.abfrageAuswahl.Alle, Nothing, whereClause, ModulObjTypConst.deleteAuswahl.nurAktive)

            ' Once created, the grid raises dataLoaded, which runs actListe_Loaded and finishes
            ' the button setup.
            actListe = New ClassTabelleDb(applikationUI, abfrage, False, True, 0, False, False, False, True, False, True, False)
            actFavoriten.Children.Add(actListe)
            ' Stays disabled until actListe_Loaded knows whether the record is already a
            ' favourite.
            btnEinfügen.IsEnabled = False
            enableButtons()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularFavoriten_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            ' Closing is cancelled when focus cannot move to the cancel button, so the window
            ' closes only once focus can leave the current control.
            If Not btnAbbruch.Focus Then e.Cancel = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub FormularFavoriten_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            ' The grid is freed before the window size is stored.
            If Not actListe Is Nothing Then actListe.free()
            checkWindowSize(Me, "Favorites", False, True, 0)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnEinfügen_Click() Handles btnEinfügen.Click
        Try
            Dim objDef As ClassObjektDefinition = actZeile.actDefinition
            Dim instanzID As String = actZeile.actIDInstanz
            Dim name As String = Strings.Left(actZeile.getKurzinfo(), 128)   ' bei Deflist darf im Feld name max 128 Zeichen sein.

            Dim favRec = newObjektRecord(actApplikationUI.actApplikation, actListe.actDef, "", ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, True)
            If favRec Is Nothing Then Exit Sub

            favRec.setValue("IDuser", actApplikationUI.actApplikation.actIDBenutzer, True)
            favRec.setValue("IDobject", objDef.actIDHauptGruppe, True)
            favRec.setValue("IDinstance", instanzID, True)
            favRec.setValue("name", name, True)
            ' The new favourite takes the group of the selected favourite, so it lands in the same
            ' group; with no selection, the group stays unset.
            actZeile = actListe.getActZeile()
            If Not actZeile Is Nothing Then
                Dim grp = nzStr(actZeile.getValue("group"))
                favRec.setValue("group", grp, True)
            End If
            ' The favourite is saved before it is inserted into the grid and selected.
            favRec.update("", True, False, False, False)
            actListe.insertZeile(favRec, True).selectZeile()
            ' Disabled again so the same record cannot be added twice.
            btnEinfügen.IsEnabled = False
            enableButtons()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click
        Try
            selectKnoten(actListe.getActZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actListe_Loaded() Handles actListe.dataLoaded
        Dim zeile As ClassTabellenZeileDb = Nothing
        Dim idZeile As String
        Dim instanzID = ""

        Try
            If Not actZeile Is Nothing Then
                instanzID = actZeile.actIDInstanz
                idZeile = findFavorit(actZeile.actDefinition.actIDHauptGruppe, instanzID)
                If idZeile <> "" Then
                    zeile = actListe.findZeile(idZeile, "")
                    If Not zeile Is Nothing Then zeile.selectZeile()
                End If
            End If
            ' Adding is allowed only when a record was passed in and no visible favourite row
            ' matched it.
            btnEinfügen.IsEnabled = (Not actZeile Is Nothing) And (zeile Is Nothing)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actListe_newSelectedRow() Handles actListe.newSelectedRow
        Try
            enableButtons()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actListe_openZeile(ByVal tabellenZeile As ClassTabellenZeile) Handles actListe.openTabellenZeile
        Try
            Dim zeileDb = CType(tabellenZeile, ClassTabellenZeileDb)
            selectKnoten(zeileDb.actZeile)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub selectKnoten(ByVal zeile As ClassObjektRecord)
        Try
            ' The dialog stays open if there is no row or the stored object ID has no definition.
            If zeile Is Nothing Then Exit Sub

            Dim IdObjekt = nzStr(zeile.getValue("IDobject"))
            Dim instanzID = nzStr(zeile.getValue("IDinstance"))
            Dim objDef As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(IdObjekt, True)
            If objDef Is Nothing Then Exit Sub

            ' Rebuilds the target record from the object definition and the instance ID stored in
            ' the favourite.
            Me.actErgZeile = newObjektRecord(actApplikationUI.actApplikation, objDef, instanzID, ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, True)
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnLöschen_Click() Handles btnLöschen.Click
        Try
            Dim zeile = actListe.getActZeile()
            If zeile Is Nothing Then Exit Sub

            ' Passes the row's current deleted flag, matching the delete/restore label chosen in
            ' enableButtons.
            zeile.deleteRestoreDatensatz(zeile.getDeleted(), True, "", Nothing)
            enableButtons()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub btnHilfe_Click() Handles btnHilfe.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, "favorites")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub enableButtons()
        Try
            Dim zeile = actListe.getActZeile()

            btnLöschen.IsEnabled = Not zeile Is Nothing

            If Not zeile Is Nothing Then
                ' An empty system_delete_at marks an active favourite, so the button offers
                ' delete; otherwise it offers restore.
                If zeile.getValue("system_delete_at") Is Nothing Then
                    btnLöschen.text = "Löschen"
                Else
                    btnLöschen.text = "Wiederherstellen"
                End If
            End If

            btnOk.IsEnabled = Not zeile Is Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the system_ID of an active favourite with this object and instance, owned by the
    ''' user or shared. Returns "" for an empty instance, a failed lookup or an error.
    ''' </summary>
    Private Function findFavorit(ByVal IDObjekt As String, ByVal IDInstanz As String) As String
        Dim whereClause As String
        Dim tmpValue As Object = Nothing
        findFavorit = ""

        Try
            If IDInstanz = "" Then Exit Function

            ' Unlike the grid query, this filter excludes deleted favourites, so a deleted
            ' favourite does not block adding the record again.
            whereClause = "IDobject='" & Replace(IDObjekt, "'", "''") & "' AND IDinstance='" & Replace(IDInstanz, "'", "''") & "' AND system_delete_at is null AND (IDuser IS NULL OR IDuser='" & Replace(actApplikationUI.actApplikation.actIDBenutzer, "'", "''") & "')"

            Dim objektDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektFavoriten, True)
            If actApplikationUI.actApplikation.dlookupSel(objektDef, "system_ID", whereClause, tmpValue, Nothing, "", ModulObjTypConst.deleteAuswahl.nurAktive) = False Then Exit Function

            findFavorit = nzStr(tmpValue)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Sub btnAbbruch_Click() Handles btnAbbruch.Click
        Try
            ' Closing still passes through FormularFavoriten_Closing, which can cancel it.
            Me.Close()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
