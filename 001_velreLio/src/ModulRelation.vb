' Lets the user pick one record from a query result in a modal selection form, for use as a
' relation target. The caller supplies the query; the chosen record comes back through the ByRef
' parameter. The Boolean result says whether a record was chosen.
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSuche
Imports elteTra.ModulDatenbankAPI
Imports elteTra.ModulDatenbank
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulSicherheit
Imports elteTra.ModulObjektDefinition
Imports elteTra.ModulDialoge
Imports dalteVio.ModulStandardLibrary
Imports dalteVio.ModulApplikationExt
Imports elteTra.ClassObjektDefinition
Imports elteTra.ClassAnsicht
Imports dalteVio.ClassAbfrage

Public Module ModulRelation
    Public Function selectRelationsDatensatz(ByVal applikationUI As ClassApplikationUI, _
                                           ByVal abfrage As dalteVio.ClassAbfrage, _
                                           ByVal info As String, _
                                           ByRef relationsZeile As dalteVio.ClassObjektRecord) As Boolean
        Dim erfolgreich As Boolean = False
        Dim def As elteTra.ClassObjektDefinition
        Dim formAuswahl As FormularZeilenAuswahl

        Try


            ' Without a definition for the query there is no parent field or icon to show, so the
            ' function returns False.
            def = getAbfrageDef(applikationUI.actApplikation, abfrage)

            If def Is Nothing Then
                Exit Function
            End If

            ' A condition on the definition's parent field is added and marked as shown. The user
            ' then sees that field in the selection form.
            abfrage.actSelektion.actBedingungen.addBedingung(def.actVaterFeld).actAnzeigen = True

            formAuswahl = New FormularZeilenAuswahl("Datensatz aus '" & info & "' auswählen ...", def.actBildIndex, applikationUI, abfrage, False, False, -1, False, True, True, Nothing, True, False)

            ' The final True argument makes openForm wait until the user closes the form, so
            ' actRecords is read afterwards.
            openForm(formAuswahl, applikationUI.actWindow, True)

            ' No records means the form was closed without a choice. relationsZeile keeps its old
            ' value.
            If formAuswahl.actRecords Is Nothing Then
                Exit Function
            Else
                relationsZeile = formAuswahl.actRecords.getRecord(1)
                erfolgreich = True
            End If

        Catch ex As Exception
            showError(ex)

        End Try

        Return erfolgreich
    End Function
   
End Module
