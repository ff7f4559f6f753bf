' Builds a lazily loaded tree of category records and offers a dialog to pick one.
' insertSpartenBaum reads the children of one parent ID using the condition from
' getSpartenSelektion. For each row it asks hatUntersparten whether grandchildren exist, which
' decides whether createSpartenAuswahl makes a folder node. Each ClassSpartenAuswahl node calls
' insertSpartenBaum again on its first expansion, so this module and that class form a recursive
' loop. brimeVexSpartenAuswahl opens the selection form and copies the chosen IDs back to the
' caller.
Option Compare Text

Imports elteTra

Public Module ModulSpartenAuswahl
    ''' <summary>
    ''' In createSpartenAuswahl the hide icon takes precedence over both the folder icon and the
    ''' standard icon.
    ''' </summary>
    Public Const ProductIconHide = "129"
    Public Const ProductIconOrdner = "122"
    Public Const ProductIconStandard = "133"

    ''' <summary>
    ''' Returns True only when the form ends with a non-empty category ID; both ByRef values are
    ''' then overwritten. Otherwise they keep what the caller passed, and IDSparte also seeds the
    ''' form.
    ''' </summary>
    Public Function brimeVexSpartenAuswahl(ByVal vaterFrm As Window, ByVal applikationUI As ClassApplikationUI, ByVal title As String, ByVal inclHidden As Boolean, ByRef IDSparte As String, ByRef IDHauptsparte As String) As Boolean
        Dim erg As Boolean = False

        Try
            Dim fSparten As FormularbrimeVexSparten = New FormularbrimeVexSparten(applikationUI, IDSparte, title, inclHidden)
            openForm(fSparten, vaterFrm, True)
            If fSparten.actIDSparte = "" Then Exit Try
            IDSparte = fSparten.actIDSparte
            IDHauptsparte = fSparten.actIDHauptsparte

            erg = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' An empty parent ID means the top level, shown in the highlighted style. Returns False when
    ''' loadRecords returns Nothing or an error is caught.
    ''' </summary>
    Public Function insertSpartenBaum(ByVal applikationUI As ClassApplikationUI, ByVal knoten As ClassSpartenAuswahl, ByVal IDVaterSparte As String,
                                      ByVal showHide As Boolean, Optional ByVal tw As ClassTreeview = Nothing) As Boolean
        Try
            Dim style As ClassStyleSet.typTextStyles

            If IDVaterSparte = "" Then
                style = ClassStyleSet.typTextStyles.styleTextHervorgehoben
            Else
                style = ClassStyleSet.typTextStyles.styleText
            End If
            Dim selFelder As String = "system_ID, idmain_product, name, hide, tax"
            Dim selektion As String = getSpartenSelektion(IDVaterSparte, applikationUI.actApplikation.actApplListe, showHide)
            Dim sparten As ClassDbRecordList = applikationUI.actApplikation.loadRecords("-274622228", selFelder, selektion, "name", 0, False, ModulObjTypConst.deleteAuswahl.nurAktive)
            If sparten Is Nothing Then Exit Function

            For Each spa As ClassDbRecord In sparten
                Dim IDSparte As String = nzStr(spa.getValue("system_ID", True))
                Dim IDHauptSparte As String = nzStr(spa.getValue("idmain_product", True))
                Dim bezeichnung As String = nzStr(spa.getValue("name", True))
                Dim hide As Boolean = CBool(spa.getValue("hide", True))
                Dim tax As Double = CDbl(spa.getValue("tax", True))
                ' One existence query per row, so a level of 20 rows costs 21 queries in total.
                Dim hasSubnodes As Boolean = hatUntersparten(applikationUI, IDSparte, showHide)
                Dim item As ClassSpartenAuswahl = createSpartenAuswahl(applikationUI, style, IDSparte, IDHauptSparte, bezeichnung, hide, hasSubnodes, showHide, tax)
                If tw IsNot Nothing Then
                    tw.add(item)
                Else
                    knoten.add(item)
                End If
            Next spa
            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Example: a folder with hide False gets ProductIconOrdner; any hidden record gets
    ''' ProductIconHide. A colour is set only when showHide is on: gray for hidden and black for
    ''' visible. Otherwise Nothing keeps the node's default colour. Returns Nothing if an error is
    ''' caught.
    ''' </summary>
    Public Function createSpartenAuswahl(ByVal applikationUI As ClassApplikationUI, ByVal style As ClassStyleSet.typTextStyles, ByVal IDSparte As String, ByVal IDHauptSparte As String,
                                  ByVal bezeichnung As String, ByVal hide As Boolean, ByVal flagOrdner As Boolean, ByVal showHide As Boolean, ByVal tax As Double) As ClassSpartenAuswahl
        Try
            Dim icon As String = ProductIconHide
            If flagOrdner Then
                If Not hide Then icon = ProductIconOrdner
            Else
                If Not hide Then icon = ProductIconStandard
            End If
            Dim tFarbe As System.Windows.Media.Brush = Nothing
            If showHide Then
                If hide Then
                    tFarbe = System.Windows.Media.Brushes.Gray
                Else
                    tFarbe = System.Windows.Media.Brushes.Black
                End If
            End If
            Return New ClassSpartenAuswahl(applikationUI, IDSparte, IDHauptSparte, bezeichnung, icon, flagOrdner, showHide, style, tFarbe, hide, tax)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Uses the same condition that insertSpartenBaum will use with this ID as the parent, so the
    ''' folder flag matches what expanding the node loads. Returns False if an error is caught.
    ''' </summary>
    Public Function hatUntersparten(ByVal applikationUI As ClassApplikationUI, ByVal IDSparte As String, ByVal showHide As Boolean) As Boolean
        Dim Selektion As String = ""

        Try
            Dim spartenDef As ClassObjektDefinition = applikationUI.actApplikation.getObjektDefinition("-274622228", True)
            Selektion = getSpartenSelektion(IDSparte, applikationUI.actApplikation.actApplListe, showHide)

            Return applikationUI.actApplikation.datenVorhanden(spartenDef, Selektion, ModulObjTypConst.deleteAuswahl.nurAktive)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds a SQL WHERE condition. Records with no application are included alongside those in
    ''' applListe. Quotes in the parent ID are doubled, so O'X becomes 'O''X'.
    ''' </summary>
    Private Function getSpartenSelektion(ByVal IDVaterSparte As String, ByVal applListe As String, ByVal showHide As Boolean) As String
        Dim erg As String = ""
        Try
            erg = "system_delete_at is null"
            If Not showHide Then erg += " AND hide=0"
            erg += " AND (IDapplication is null OR IDapplication IN (" & applListe & "))"
            If IDVaterSparte = "" Then
                erg += " AND IDparent is null"
            Else
                erg += " AND IDparent='" & Replace(IDVaterSparte, "'", "''") & "'"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function
End Module
