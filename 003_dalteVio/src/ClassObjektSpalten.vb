' Builds the ordered column list for displaying objects, either from a query's selection tree or
' from a definition's form properties, and optionally appends a short-info column named "Info" at
' the end. Each created ClassObjektSpalte keeps a back reference to this collection so that
' formula columns can use the shared placeholder replacer.
Option Compare Text

Imports elteTra

Public Class ClassObjektSpalten
    Public actApplikation As ClassApplikation
    Public actSpalten As New Collection
    Public actPlatzhalter As ClassPlatzhalterErsetzen = Nothing

    Public Sub New(applikation As ClassApplikation, abfrage As ClassAbfrage, showKurzinfoSpalte As Boolean)
        Try
            actApplikation = applikation
            actPlatzhalter = New ClassPlatzhalterErsetzen(applikation, Nothing)
            'Spalten aus Abfrage-Definition erzeugen:
            Dim def As ClassObjektDefinition = getAbfrageDef(applikation, abfrage)
            ' No definition for the query means no columns, not even the info column.
            If def Is Nothing Then Exit Sub
            insertAbfrageSpalten(def, abfrage.actSelektion.actBedingungen, "")
            insertKurzinfoSpalte(def, showKurzinfoSpalte)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub New(applikation As ClassApplikation, def As ClassObjektDefinition, showKurzinfoSpalte As Boolean)
        Try
            actApplikation = applikation
            actPlatzhalter = New ClassPlatzhalterErsetzen(applikation, Nothing)
            'Spalten aus Formular-Definition/-Eigenschaften erzeugen:
            Dim formularEigenschaften As Collection = def.getFormularEigenschaften
            If formularEigenschaften Is Nothing Then Exit Sub
            Dim defaultEigenschaften As Collection = def.getDefaultEigenschaften
            If defaultEigenschaften Is Nothing Then Exit Sub
            For Each eigenschaft As ClassObjektEigenschaft In defaultEigenschaften
                ' Only default properties that are also on the form and that the user may open
                ' become columns, in default-property order.
                If formularEigenschaften.Contains(eigenschaft.actGebundenAn) AndAlso actApplikation.getEigenschaftRecht(def, eigenschaft).getRechtÖffnen Then
                    Dim spalte As New ClassObjektSpalte(Me, def, Nothing, eigenschaft, eigenschaft.actBezeichnung)
                    actSpalten.Add(spalte)
                End If
            Next
            insertKurzinfoSpalte(def, showKurzinfoSpalte)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'KURZINFO-Spalte einfügen:
    Private Sub insertKurzinfoSpalte(def As ClassObjektDefinition, showKurzinfoSpalte As Boolean)
        Try
            If Not showKurzinfoSpalte Then Exit Sub
            Dim spalte As New ClassObjektSpalte(Me, def, "Info", True)
            actSpalten.Add(spalte)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'Alle Abfrage-Spalten einfügen:
    Private Sub insertAbfrageSpalten(def As ClassObjektDefinition, selektion As ClassBedingungen, vorsatz As String)
        Try
            ' Recursive: each condition may add its own column and, if its object is shown, the
            ' columns of its sub-selection right after it.
            For Each bedingung As ClassBedingung In selektion.actBedingungen
                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(bedingung.actGebundenAn, True)
                Dim spaltenname As String
                If bedingung.actAlternativeBezeichnung <> "" Then
                    spaltenname = bedingung.actAlternativeBezeichnung
                Else
                    ' Nested names carry the parent path: a sub-property Name under condition
                    ' column Kunde becomes "Kunde.Name". An alternative name replaces the whole
                    ' path for that column and still prefixes its children.
                    spaltenname = vorsatz & eigenschaft.actBezeichnung
                End If
                ' feldAnzeigen and objektAnzeigen are checked independently, so a condition can be
                ' hidden itself while its sub-columns still appear.
                If actApplikation.feldAnzeigen(def, eigenschaft, bedingung, "", False) Then
                    Dim spalte As New ClassObjektSpalte(Me, def, bedingung, eigenschaft, spaltenname)
                    actSpalten.Add(spalte)
                End If
                If actApplikation.objektAnzeigen(def, eigenschaft, bedingung) Then
                    'Untereigenschaften anhängen:
                    insertAbfrageSpalten(eigenschaft.getUnterObjektDefinition(Nothing), bedingung.actUnterselektion, spaltenname & ".")
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
