' Fills the placeholder tree. insertMainPlatzhalter creates the three root folders, and each
' further level is added when ClassPlatzhalterEintrag expands a folder and calls
' insertPlatzhalterDb or insertPlatzhalterDef. insertPlatzhalterDef turns the properties of a
' definition into leaves and sub-folders. getPlatzhalter builds each child's placeholder by
' prefixing the folder's actPlatzhalter, so placeholders grow as dotted paths down the tree.
Option Compare Text


Imports dalteVio.ClassObjektRecord

Imports elteTra
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypen
Imports elteTra.ClassDbRecord
Imports elteTra.ClassObjektDefinition
Imports elteTra.ClassObjektEigenschaft
Imports elteTra.ClassNummernkreis

Friend Module ModulPlatzhalterEintrag


    ''' <summary>
    ''' Returns True only when all three root folders were added without an exception; defEintrag
    ''' receives the folder of the given definition.
    ''' </summary>
    Public Function insertMainPlatzhalter(ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition, ByVal tw As ClassTreeview, ByRef defEintrag As ClassPlatzhalterEintrag) As Boolean
        ' Nothing for a Boolean is False.
        Dim RTVal As Boolean = Nothing

        Try

            Dim standardDef As ClassObjektDefinition


            standardDef = applikationUI.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True)
            ' This folder uses the prefix "Benutzer", so its placeholders read like
            ' "Benutzer.Name".
            insertOrdner(applikationUI, ClassPlatzhalterEintrag.eintragTyp.ObjektDefinition, standardDef, "Benutzer", "Benutzer", tw)

            insertOrdner(applikationUI, ClassPlatzhalterEintrag.eintragTyp.DbOptionOrdner, Nothing, "", "Datenbank-Optionen", tw)

            ' With an empty prefix, placeholders of the main definition are bare property names.
            defEintrag = insertOrdner(applikationUI, ClassPlatzhalterEintrag.eintragTyp.ObjektDefinition, def, "", def.actBezeichnung, tw)
            ' Expanding raises the entry's Expanded event, which inserts its children at once.
            defEintrag.IsExpanded = True

            RTVal = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return RTVal

    End Function

    ''' <summary>
    ''' Adds the folder under ordner when one is given, otherwise at the tree root; returns Nothing
    ''' if creating the entry throws.
    ''' </summary>
    Private Function insertOrdner(ByVal applikationUI As ClassApplikationUI, ByVal typ As ClassPlatzhalterEintrag.eintragTyp, ByVal def As ClassObjektDefinition, ByVal platzhalterVorsatz As String, ByVal bezeichnung As String,
                                  ByVal tw As ClassTreeview, Optional ByVal ordner As ClassPlatzhalterEintrag = Nothing) As ClassPlatzhalterEintrag
        Dim RTVal As ClassPlatzhalterEintrag = Nothing

        Try

            RTVal = New ClassPlatzhalterEintrag(applikationUI, typ, def, platzhalterVorsatz, bezeichnung)

            If Not ordner Is Nothing Then
                ordner.add(RTVal)
            Else
                tw.add(RTVal)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return RTVal

    End Function


    Public Sub insertPlatzhalterDef(ByVal ordner As ClassPlatzhalterEintrag)

        Try

            Dim muster As ClassObjektDefinition
            Dim platzhalter As String
            Dim subPh As String
            Dim subDef As ClassObjektDefinition
            Dim datenTyp As dbFeldTyp

            Dim ke As Collection
            Dim eigenschaft As ClassObjektEigenschaft
            Dim list As New Collection


            ' Grundlegende Eigenschaften zuerst anzeigen
            muster = ordner.actDef
            ke = muster.getDefaultEigenschaften()

            ' Object properties are only collected here and handled in the second loop, so all
            ' leaves come before the sub-folders. Every other property is shown only when the open
            ' right for this definition is granted.
            For Each eigenschaft In ke

                If eigenschaft.actTyp = eigenschaftTyp.Objekt Then

                    list.Add(eigenschaft)

                ElseIf ordner.actApplikationUI.actApplikation.getEigenschaftRecht(ordner.actDef, eigenschaft).getRechtÖffnen Then

                    platzhalter = getPlatzhalter(ordner, eigenschaft.actBezeichnung)

                    ' A relation gets its sub-definition, which makes its entry an expandable
                    ' Objekt entry.
                    If eigenschaft.actTyp = eigenschaftTyp.Relation Then
                        subDef = eigenschaft.getUnterObjektDefinition(Nothing)
                    Else
                        subDef = Nothing
                    End If

                    Select Case eigenschaft.actTyp

                        ' Relations are listed with the text data type instead of the property's
                        ' user data type.
                        Case eigenschaftTyp.Relation, eigenschaftTyp.Relation

                            datenTyp = dbFeldTyp.typText

                        Case Else

                            datenTyp = eigenschaft.actDatentypUser
                    End Select

                    insertPlatzhalter(ordner, eigenschaft.actBezeichnung, datenTyp, platzhalter, subDef)

                End If

            Next

            For Each eigenschaft In list

                subDef = eigenschaft.getUnterObjektDefinition(Nothing)

                ' A definition gets one folder unless it is a group with actKeineEchteHauptgruppe
                ' set. In that case, each derivation not marked actHideDerivation gets its own
                ' folder, whose prefix comes from the derivation's name rather than the
                ' property's.
                If subDef.actIsGroup = False Or subDef.actKeineEchteHauptgruppe = False Then
                    ' Normales Objekt
                    platzhalter = getPlatzhalter(ordner, eigenschaft.actBezeichnung)
                    insertOrdner(ordner.actApplikationUI, ClassPlatzhalterEintrag.eintragTyp.ObjektDefinition, subDef, platzhalter, eigenschaft.actBezeichnung, Nothing, ordner)
                Else
                    'Gruppe
                    Dim actAbleitungen As Collection
                    Dim gDef As ClassObjektDefinition
                    actAbleitungen = subDef.getAbleitungen()
                    If Not actAbleitungen Is Nothing Then

                        For Each gDef In actAbleitungen
                            If Not gDef.actHideDerivation Then

                                platzhalter = getPlatzhalter(ordner, gDef.actBezeichnung)
                                insertOrdner(ordner.actApplikationUI, ClassPlatzhalterEintrag.eintragTyp.ObjektDefinition, gDef, platzhalter, gDef.actBezeichnung, Nothing, ordner)

                            End If
                        Next

                    End If

                End If

            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Names containing "." or "(" are bracketed, then the folder prefix is prepended with a dot.
    ''' For example, "Preis (netto)" under the prefix "Kunde" gives "Kunde.[Preis (netto)]", and
    ''' "Name" under an empty prefix stays "Name".
    ''' </summary>
    Private Function getPlatzhalter(ByVal ordner As ClassPlatzhalterEintrag, ByVal bezeichnung As String) As String
        Dim RTVal As String = bezeichnung

        Try
            ' InStr returns 0 when the text is not found, which equals Nothing for an Integer.
            If InStr(RTVal, ".", CompareMethod.Text) <> Nothing Or
                InStr(RTVal, "(", CompareMethod.Text) <> Nothing Then
                RTVal = "[" & RTVal & "]"
            End If
            If Not ordner Is Nothing Then
                If ordner.actPlatzhalter <> "" Then
                    RTVal = ordner.actPlatzhalter + "." + RTVal
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return RTVal

    End Function

    ''' <summary>
    ''' Adds one fixed leaf whose placeholder uses a literal prefix instead of getPlatzhalter, so it
    ''' does not depend on the folder's actPlatzhalter.
    ''' </summary>
    Public Sub insertPlatzhalterDb(ByVal ordner As ClassPlatzhalterEintrag)
        Dim platzhalterString As String = "Datenbank-Optionen."

        Try

            insertPlatzhalter(ordner, "Rechnungsnummer", dbFeldTyp.typText,
                              platzhalterString + "Rechnungsnummer")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' An empty platzhalter is replaced by bezeichnung in the entry constructor.
    ''' </summary>
    Public Sub insertPlatzhalter(ByVal ordner As ClassPlatzhalterEintrag, ByVal bezeichnung As String,
                               ByVal datentyp As dbFeldTyp, Optional ByVal platzhalter As String = "", Optional ByVal subDef As ClassObjektDefinition = Nothing)

        Try

            Dim eintrag As ClassPlatzhalterEintrag = New ClassPlatzhalterEintrag(ordner.actApplikationUI, bezeichnung, datentyp, platzhalter, subDef)
            ordner.add(eintrag)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Folders get "55", the same image the folder constructor passes; leaves get "176".
    ''' </summary>
    Public Function getBildIndex(ByVal flagOrdner As Boolean) As String
        Dim RTVal As String = ""

        Try
            If flagOrdner = True Then
                RTVal = "55"
            Else
                RTVal = "176"
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return RTVal

    End Function

End Module
