' Lists the field mappings of an import schema as table rows, one row per mapping. Columns come
' from the formatting entries returned by getFormatierungenZuordnung, minus any whose bound name
' is a key in actOhneSpalten. update rebuilds columns when asked and always rebuilds rows.
' insertKonstanteVerweisFormel adds a new constant, reference or formula mapping to both the
' schema and the table. Rows can call raiseZeileChanged so that the table's owner receives
' zeileChanged.
Option Compare Text
Imports elteTra

Public Class ClassTabelleZuordnungen
    Inherits ClassTabelle

    Public Event zeileChanged()

    Public actFormatierungen As Collection
    Public actImportSchema As ClassImportSchema
    Public actNichtErlaubteEigenschaften As Collection
    Public actOhneSpalten As Collection

    Public Sub New(ByVal info As String, _
                   ByVal applikationUI As ClassApplikationUI, _
                   ByVal importschema As ClassImportSchema, _
                   Optional ByVal showCheckboxes As Boolean = False, _
                   Optional ByVal autoNummerierung As Boolean = False, _
                   Optional ByVal nurIDZielObjekt As String = "", _
                   Optional ByVal nichtErlaubteEigenschaften As Collection = Nothing, _
                   Optional ByVal ohneSpalten As Collection = Nothing)

        MyBase.New(info, applikationUI, False, autoNummerierung, "", 0, showCheckboxes, 0, False, Windows.HorizontalAlignment.Left)

        Try
            actNichtErlaubteEigenschaften = nichtErlaubteEigenschaften
            actImportSchema = importschema
            actFormatierungen = getFormatierungenZuordnung(applikationUI, nurIDZielObjekt)
            actOhneSpalten = ohneSpalten

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Public Sub update(ByVal inklSpalten As Boolean)

        Try
            If inklSpalten Then
                insertColumns()
            End If
            deleteZeilen()
            insertZeilen()

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Private Sub insertColumns()
        Dim tf As ClassTextelementFormatierung
        Dim actColumn As ClassTabellenColumn
        Try

            resetColumns()

            For Each tf In actFormatierungen
                ' Nothing means no columns are hidden. Collection.Contains checks keys, so
                ' actOhneSpalten must be keyed by bound name, not just hold the names as values.
                If Not actOhneSpalten Is Nothing Then
                    If actOhneSpalten.Contains(tf.actGebundenAn) Then
                        Continue For
                    End If
                End If


                actColumn = New ClassTabellenColumn(Me, tf.actBezeichnung, actApplikationUI.actStyleset.actBreiteDatenfeld, True, ModulDatentypen.dbFeldTyp.typText, False, "")
                addColumn(actColumn, Nothing)
            Next

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Private Sub insertZeilen()
        Dim tabZ As ClassTabellenZeileZuordnung
        Dim feldZ As ClassFeldZuordnung
        Try

            For Each feldZ In actImportSchema.actZuordnungen

                tabZ = New ClassTabellenZeileZuordnung(Me, feldZ)
                addZeile(tabZ, Nothing)
                ' Each row is attached to the table before its cells are created, the same order
                ' used in insertKonstanteVerweisFormel.
                tabZ.createZellen()

            Next
            ' Called once after all rows exist, not once per row.
            initSpalten(False)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    Public Function insertKonstanteVerweisFormel(ByVal typ As ClassFeldZuordnung.feldTyp, ByVal IDZielObjekt As String) As ClassTabellenZeileZuordnung
        Dim f As ClassFeldZuordnung
        Dim tabZ As ClassTabellenZeileZuordnung, tabZ_new As ClassTabellenZeileZuordnung
        Dim IDPrefix As String = ""
        Dim ID As String
        Dim ZObjekt As ClassObjektDefinition = Nothing

        tabZ = Nothing
        Try
            ' Any other mapping type leaves the function at once, returning Nothing.
            If Not (typ = ClassFeldZuordnung.feldTyp.konstante) _
                And Not (typ = ClassFeldZuordnung.feldTyp.verweis) _
                And Not (typ = ClassFeldZuordnung.feldTyp.formel) Then

                Exit Function
            End If

            ' An empty ID leaves ZObjekt as Nothing, so the new mapping is created without a
            ' target object.
            If IDZielObjekt <> "" Then
                ZObjekt = actApplikationUI.actApplikation.getObjektDefinition(IDZielObjekt, True)
            End If

            Select Case typ
                Case ClassFeldZuordnung.feldTyp.konstante
                    IDPrefix = "const_"
                Case ClassFeldZuordnung.feldTyp.verweis
                    IDPrefix = "ref_"
                Case ClassFeldZuordnung.feldTyp.formel
                    IDPrefix = "calc_"
            End Select

            ' For example, a constant becomes "const_" followed by a new GUID. The loop draws
            ' again while the schema already holds that ID, so the new ID is unique within the
            ' schema.
            ID = IDPrefix & newGUID()
            Do While actImportSchema.enthältZuordnung(ID)
                ID = IDPrefix & newGUID()
            Loop
            f = New ClassFeldZuordnung(actImportSchema, ID, "", ZObjekt, Nothing, False, typ, Nothing)
            ' The mapping joins the schema before its row is built. If building the row then
            ' throws, the schema keeps the mapping but the function returns Nothing, because tabZ
            ' is set only at the end.
            actImportSchema.addZuordnung(f)

            tabZ_new = New ClassTabellenZeileZuordnung(Me, f)
            addZeile(tabZ_new, Nothing)
            tabZ_new.createZellen()
            tabZ = tabZ_new

        Catch ex As Exception
            showError(ex)
        End Try
        Return tabZ

    End Function
    Public Sub raiseZeileChanged()
        Try
            RaiseEvent zeileChanged()
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Same lookup as in the encoding table: case-insensitive, first match wins, and Nothing if no
    ''' entry matches.
    ''' </summary>
    Public Function findFormatierung(ByVal feld As String) As ClassTextelementFormatierung
        Dim f As ClassTextelementFormatierung = Nothing

        Try

            For Each x As ClassTextelementFormatierung In actFormatierungen
                If x.actGebundenAn = feld Then
                    f = x
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
        Return f
    End Function
    Public Function spalteAnzeigen(ByVal feld As String) As Boolean
        Dim b As Boolean = False
        Try
            ' OrElse skips Contains when the list is Nothing. With no list the result is True; if
            ' the bound name is a key in the list, the result is False.
            b = (actOhneSpalten Is Nothing) OrElse Not actOhneSpalten.Contains(feld)

        Catch ex As Exception
            showError(ex)
        End Try
        Return b
    End Function
End Class
