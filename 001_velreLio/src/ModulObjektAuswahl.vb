' Lets the user pick an object definition from a tree. objektAuswahl opens a selection form and
' returns the definition it ends with. insertObjekteBaum fills one tree level, either with
' top-level definitions read from the database or with the derivations of a given definition, and
' filters them by the settings held in ClassObjektAuswahlMain. insertObjAuswahl checks rights,
' picks an icon and attaches each node to either the tree root or a parent node. getObjektKnoten
' finds the node for a definition by walking down its derivation chain. Option Compare Text makes
' the = and <> string comparisons here case-insensitive, including the ID match in
' getObjektKnoten.
Option Compare Text

Imports elteTra

Public Module ModulObjektAuswahl
    Public Function objektAuswahl(ByVal applikationUI As ClassApplikationUI, ByVal title As String, ByVal def As ClassObjektDefinition, ByVal alleAbleitungen As Boolean,
                                  ByVal auswahlDef As ClassObjektDefinition, ByVal checkOpen As Boolean, ByVal checkInsert As Boolean,
                                  ByVal gruppenAuswählbar As Boolean, ByVal inclHidden As Boolean,
                                  Optional ByVal zusatzSelektion As String = "", Optional ByVal expandAll As Boolean = False,
                                  Optional ByVal nurHauptgruppen As Boolean = False, Optional ByVal vaterFrm As Window = Nothing) As ClassObjektDefinition

        ' Stays Nothing when the form cannot be built or opened, and the error is reported through
        ' showError.
        Dim erg As ClassObjektDefinition = Nothing

        Try
            ' Without an explicit parent window, the application's main window is used.
            If vaterFrm Is Nothing Then vaterFrm = applikationUI.actWindow
            Dim frmObjAuswahl As FormularObjektauswahl = New FormularObjektauswahl(def, alleAbleitungen, title, applikationUI, auswahlDef, checkOpen, checkInsert,
                                                                                   gruppenAuswählbar, inclHidden, zusatzSelektion, expandAll, nurHauptgruppen)
            openForm(frmObjAuswahl, vaterFrm, True)
            ' The result is read from the form after openForm returns.
            erg = frmObjAuswahl.actObjektDefinition
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Returns True once the level is filled. If loadRecords returns Nothing or an exception is
    ''' caught, the function ends without a Return and yields the Boolean default False.
    ''' </summary>
    Public Function insertObjekteBaum(ByVal auswahlMain As ClassObjektAuswahlMain, ByVal knoten As ClassObjektAuswahl, ByVal def As ClassObjektDefinition,
                                      Optional ByVal tw As ClassTreeview = Nothing) As Boolean
        Dim selektion As String = ""

        Try
            Dim applikationUI As ClassApplikationUI = auswahlMain.actApplikationUI

            Dim style As ClassTextStyle = applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

            ' A def of Nothing means the root level, which is read from the database rather than
            ' from a definition's derivations.
            If def Is Nothing Then
                Dim ix As String
                selektion = "system_delete_at IS NULL AND basicIDobject is null AND deactivated=0 AND internal_object=0 AND " & getVersionsSelektion("")
                selektion &= " AND IDApplication IN (" & applikationUI.actApplikation.actApplListe & ")"
                ' Developers skip the hidden, userHidden, extra-selection and main-group filters,
                ' so they see every record that matches the base conditions.
                If Not applikationUI.actApplikation.actBenutzerIsEntwickler Then
                    If Not auswahlMain.actInklUserHidden Then selektion &= " AND userHidden=0"
                    If Not auswahlMain.actInclHidden Then selektion &= " AND hidden=0"
                    If auswahlMain.actZusatzSelektion <> "" Then selektion &= " AND " & auswahlMain.actZusatzSelektion
                    ' Keeps records that have no main group or are their own main group.
                    If auswahlMain.actNurHauptgruppen Then selektion &= " AND (IDmain_group IS NULL OR IDmain_group=system_ID)"
                End If

                ' Rows come sorted by name and limited to active records. Each system_ID is then
                ' resolved to a full definition below, reusing def as the loop variable.
                Dim daten As ClassDbRecordList = applikationUI.actApplikation.loadRecords(ModulObjTypConst.IDObjektObjekte, "system_ID", selektion, "name", 0, False, ModulObjTypConst.deleteAuswahl.nurAktive)
                If daten Is Nothing Then Exit Function
                For Each rec As ClassDbRecord In daten
                    ix = nzStr(rec.getValue("system_ID", True))
                    def = applikationUI.actApplikation.getObjektDefinition(ix, True)
                    insertObjAuswahl(auswahlMain, tw, knoten, style, def, auswahlMain.actUserHiddenKennzeichnen, auswahlMain.actNeueAbleitungErlaubtKennzeichnen)
                Next rec
            Else
                Dim abl As Collection = def.getAbleitungen
                If abl IsNot Nothing Then
                    ' def is reused as the loop variable, so the definition passed in is not
                    ' available after this loop.
                    For Each def In abl
                        ' A derivation is shown only if all three hold. It is either not marked
                        ' hideDerivation or actAlleAbleitungen is set. It is either not
                        ' user-hidden or actInclHidden is set. It is either its own main group or
                        ' actNurHauptgruppen is off. For example, a user-hidden derivation is
                        ' skipped unless actInclHidden is True.
                        If (auswahlMain.actAlleAbleitungen Or Not def.actHideDerivation) And (Not def.actUserHidden Or auswahlMain.actInclHidden) And
                            (def.actIDHauptGruppe = def.actIDObjekt Or Not auswahlMain.actNurHauptgruppen) Then
                            insertObjAuswahl(auswahlMain, tw, knoten, style, def, auswahlMain.actUserHiddenKennzeichnen, auswahlMain.actNeueAbleitungErlaubtKennzeichnen)
                        End If
                    Next def
                End If
            End If
            Return True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the new node, or Nothing when the rights check rejects the definition or an error is
    ''' caught.
    ''' </summary>
    Public Function insertObjAuswahl(ByVal auswahlMain As ClassObjektAuswahlMain, ByVal tw As ClassTreeview, ByVal knoten As ClassObjektAuswahl,
                                     ByVal style As ClassTextStyle, ByVal def As ClassObjektDefinition, ByVal userHiddenKennzeichnen As Boolean,
                                     ByVal neueAbleitungErlaubtKennzeichnen As Boolean) As ClassObjektAuswahl

        Dim tooltip As Object = Nothing
        Dim icon As String
        Dim item As ClassObjektAuswahl = Nothing
        Try
            Dim insert As Boolean

            ' Groups bypass the rights checks. Other definitions need the open right when
            ' actCheckOpen is set and the insert right when actCheckInsert is set.
            If def.actIsGroup Then
                insert = True
            Else
                insert = (Not auswahlMain.actCheckOpen Or auswahlMain.actApplikationUI.actApplikation.getRechtÖffnen(def)) _
                                                     And (Not auswahlMain.actCheckInsert Or auswahlMain.actApplikationUI.actApplikation.getRechtEinfügen(def))
            End If
            If insert Then
                ' Icon precedence: the user-hidden marker wins, then the new-derivations marker,
                ' then the group icon, then the standard icon. A group that allows new derivations
                ' therefore gets 216, not 122, when that marking is on.
                If def.actUserHidden And userHiddenKennzeichnen Then
                    icon = "129"
                ElseIf def.actNewDerivationsAllowed And neueAbleitungErlaubtKennzeichnen Then
                    icon = "216"
                    tooltip = "Neue Ableitungen erlaubt"
                ElseIf def.actIsGroup Then
                    icon = "122"
                Else
                    icon = "133"
                End If
                item = New ClassObjektAuswahl(auswahlMain, def, icon)
                item.ToolTip = tooltip
                ' When a tree view is passed, the node goes to its root level; otherwise it
                ' becomes a child of knoten.
                If tw IsNot Nothing Then
                    tw.add(item)
                Else
                    knoten.add(item)
                End If
                If auswahlMain.actExpandAll Then item.IsExpanded = True
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return item
    End Function

    ''' <summary>
    ''' Searches one level of items and descends only into the first node whose definition def
    ''' derives from, expanding it on the way. Returns Nothing if no node at a level matches.
    ''' </summary>
    Public Function getObjektKnoten(ByVal items As System.Windows.Controls.UIElementCollection, ByVal def As ClassObjektDefinition) As ClassObjektAuswahl
        Dim erg As ClassObjektAuswahl = Nothing

        Try
            For Each knoten As ClassObjektAuswahl In items
                ' IDs are compared by value, so equal IDs held in different String instances
                ' match here.
                If knoten.actDef.actIDObjekt = def.actIDObjekt Then
                    erg = knoten
                    Exit Try
                End If
                ' Example: for C derived from B derived from A, the root node A does not match C,
                ' but C derives from A, so A is expanded and its items are searched, then B's,
                ' until C is found.
                If def.istAbleitung(knoten.actDef) Then
                    knoten.IsExpanded = True
                    erg = getObjektKnoten(knoten.items, def)
                    Exit Try
                End If
            Next knoten
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function
End Module
