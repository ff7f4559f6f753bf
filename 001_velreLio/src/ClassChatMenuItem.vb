' Builds a chat menu entry whose submenu is filled on first opening with chat partners and groups,
' and whose click hands a chat target to the application. An entry created with sub-entries gets a
' placeholder child so the submenu can open. The first SubmenuOpened replaces that placeholder
' with one child entry per loaded record, grouped by type. Each child shares the parent's record
' and application object but carries its own participant record. A click packs the participant and
' the record's object and instance IDs into a parameter object and raises it through the
' application UI.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

''' <summary>
''' Ein ClassMenüItem für Chat.
''' </summary>
Public Class ClassChatMenuItem
    Inherits ClassMenuItem

    ''' <summary>
    ''' Set once in the constructor; only True lets SubmenuOpened load children, and child entries
    ''' are always created with False.
    ''' </summary>
    Private actHatUntereinträge As Boolean
    Private actZeile As ClassObjektRecord
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Chat partner or group record sent as chatBenutzerRemote; it is Nothing on an entry built
    ''' without one.
    ''' </summary>
    Private actTeilnehmer As ClassObjektRecord

    Public Sub New(ByVal zeile As ClassObjektRecord, ByVal applikationUI As ClassApplikationUI, ByVal bildIndex As String, ByVal hatUntereinträge As Boolean, Optional ByVal tooltipText As String = "", Optional ByVal info As String = "", Optional ByVal teilnehmer As ClassObjektRecord = Nothing)
        MyBase.New(info, bildIndex, tooltipText)

        Try

            actHatUntereinträge = hatUntereinträge
            actApplikationUI = applikationUI
            actTeilnehmer = teilnehmer
            Call setZeile(zeile)

            ' An empty plain MenuItem acts as placeholder so the submenu can open; SubmenuOpened
            ' takes its exact type as the sign that the children are not loaded yet.
            If actHatUntereinträge = True Then Call Me.Items.Add(New MenuItem())

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Private Sub ClassChatMenuItem_ClickX() Handles MyBase.ClickX

        Try

            ' Without a record no parameter is raised, while the participant may still be Nothing.
            If actZeile Is Nothing = True Then Exit Sub
            Dim para As New ClassNeueSchnittstellenParameter(30, Nothing)
            Call para.parameterEinfügen("chatBenutzerRemote", actTeilnehmer)
            Call para.parameterEinfügen("chatIDobjekt", actZeile.actDefinition.actIDObjekt)
            Call para.parameterEinfügen("chatIDInstanz", actZeile.actIDInstanz)
            Call actApplikationUI.raiseNeueSchnittstellenParameter(para)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Dieses Ereignis wird ausgelöst, bevor ein Submenü geöffnet wird.
    ''' </summary>
    Private Sub ClassChatMenuItem_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles MyBase.SubmenuOpened
        Dim mnü As ClassChatMenuItem
        Dim objDef As ClassObjektDefinition
        Dim rst As ClassObjektRecordset
        Dim zeile As ClassObjektRecord

        Try

            If actHatUntereinträge = False Then Exit Sub
            If Me.Items.Count = 0 Then Exit Sub
            ' The GetType comparison is exact, so once ClassChatMenuItem or Separator children
            ' have replaced the placeholder, later openings leave them untouched.
            If Me.Items.Item(0).GetType Is GetType(MenuItem) = False Then Exit Sub

            ' The placeholder is removed before the lookups, so if any step below exits early the
            ' submenu stays empty and the count check above stops a retry.
            Call Me.Items.Clear()

            objDef = actApplikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektChatBenutzer)
            If objDef Is Nothing = True Then Exit Sub

            Dim aktBenutzerWert As Object = Nothing : actApplikationUI.actApplikation.dlookupSel(objDef, "system_ID", "mitglieder='" & Replace(actApplikationUI.actApplikation.actIDBenutzer, "'", "''") & "'", aktBenutzerWert)
            Dim aktBenutzer As String = ModulDatentypenSystem.nzStr(aktBenutzerWert)
            If aktBenutzer = "" Then Exit Sub
            Dim aktBenutzerSql As String = Replace(aktBenutzer, "'", "''")
            ' Excludes the current user's own record and keeps group records only where the user
            ' is a member: with mitglieder 'a;b' and user 'b' the test becomes ';a;b;' like
            ' '%;b;%', and the surrounding semicolons stop 'b' from matching inside 'ab'.
            Dim Where = "system_ID<>'" & aktBenutzerSql & "' AND (system_idObject<>'" & ModulObjTypConst.IDObjektChatBenutzerGruppen & "' OR ';' + mitglieder + ';' like '%;" & aktBenutzerSql & ";%')"

            rst = actApplikationUI.actApplikation.loadRecords(objDef, "name", Where, "system_idObject,name")
            If rst Is Nothing = True Then Exit Sub

            Dim objDef_ID_old As String = ""
            For Each zeile In rst
                ' Ordering by system_idObject keeps records of one type together, so a Separator
                ' goes in each time the type changes, never before the first entry.
                If objDef_ID_old <> "" And objDef_ID_old <> zeile.actDefinition.actIDObjekt Then Call Me.Items.Add(New Separator())
                objDef_ID_old = zeile.actDefinition.actIDObjekt
                ' Children get no sub-entries, the record's name as info text and the loaded
                ' record as participant, while sharing this entry's record.
                mnü = New ClassChatMenuItem(actZeile, actApplikationUI, zeile.actDefinition.actBildIndex, False, , ModulDatentypenSystem.nzStr(zeile.getValue("name")), zeile)
                Call Me.Items.Add(mnü)
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Sub setZeile(ByVal zeile As ClassObjektRecord)

        Try

            actZeile = zeile

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Class
