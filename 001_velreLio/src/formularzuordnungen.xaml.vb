' Runs a dialog that edits an import schema, meaning field mappings with optional codings,
' constants, references and formulas, on a working copy, so the caller's schema stays untouched
' until the user confirms. The constructor copies the incoming schema, and ContentRendered builds
' the mapping table from that copy. Button handlers and table events change the copy and set
' flagSaveChanges, and enableButtons refreshes the toolbar after each change. OK runs the
' validation chain in schemaÜbernehmen and then swaps the copy into actImportSchema. Cancel and
' Closing close whatever working copy is left. Option Compare Text makes = and <> on strings in
' this file case-insensitive.
Option Compare Text
Imports System.ComponentModel
Imports System.Windows
Imports dalteVio.ModulWindow
Imports dalteVio.ModulCodeSecurity
Imports elteTra
Imports elteTra.ClassObjektEigenschaft
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulDatei
Imports dalteVio

Public Class FormularZuordnungen
    ''' <summary>
    ''' Holds the confirmed schema; after a successful OK it refers to the former working copy,
    ''' which is still open because the Closing handler only closes actArbeitsImportSchema, now
    ''' Nothing.
    ''' </summary>
    Public actImportSchema As ClassImportSchema
    Private actApplikationUI As ClassApplikationUI
    ''' <summary>
    ''' Working copy that all edits go to; Nothing before a schema exists and again after it has
    ''' been adopted or discarded, and most methods treat Nothing as having nothing to do.
    ''' </summary>
    Private actArbeitsImportSchema As ClassImportSchema = Nothing
    ''' <summary>
    ''' Declared WithEvents so that reassigning it in showImportSchema moves the newSelectedRow and
    ''' zeileChanged handlers to the new table.
    ''' </summary>
    Private WithEvents actTabelleZuordnungen As ClassTabelleZuordnungen
    ''' <summary>
    ''' Set by every edit path and by neu, cleared by a successful save, a load or a discard; it
    ''' drives btnSave and the save prompt in schemaÜbernehmen.
    ''' </summary>
    Private flagSaveChanges As Boolean = False
    Private actNurAdressdaten As Boolean
    Private actNurIDZielObjekt As String
    Private actNichtErlaubteEigenschaften As Collection
    Private actOhneSpalten As Collection
    Private actVorsatzRegAbschnitt As String
    Private actPflichtfelder As Collection
    ''' <summary>
    ''' The optional collections are kept unchanged and passed on to the schema factories and to the
    ''' mapping table; pflichtFelder must contain ClassObjektEigenschaft items, because the loop
    ''' casts each element.
    ''' </summary>
    Public Sub New(applikationUI As ClassApplikationUI, importschema As ClassImportSchema, nurAdressdaten As Boolean, vorsatzRegAbschnitt As String, Optional nurIDZielObjekt As String = "", Optional nichtErlaubteEigenschaften As Collection = Nothing, Optional ohneSpalten As Collection = Nothing, Optional pflichtFelder As Collection = Nothing)
        ' Dieser Aufruf ist für den Designer erforderlich.
        Dim pflichtfeldText As String = ""
        Dim objektEigenschaft As ClassObjektEigenschaft

        Try
            Me.InitializeComponent()

            actApplikationUI = applikationUI
            actNurAdressdaten = nurAdressdaten
            actNurIDZielObjekt = nurIDZielObjekt
            actNichtErlaubteEigenschaften = nichtErlaubteEigenschaften
            actOhneSpalten = ohneSpalten
            actVorsatzRegAbschnitt = vorsatzRegAbschnitt
            actPflichtfelder = pflichtFelder

            actImportSchema = importschema
            ' Edits go to a copy, so discarding the dialog leaves the caller's schema as it was;
            ' with no schema passed in, the dialog starts empty until New or Load is used.
            If importschema IsNot Nothing Then actArbeitsImportSchema = importschema.kopie

            ' Restores the stored window size under the section from getRegAbschnitt; the Closed
            ' handler calls the same routine with False.
            checkWindowSize(Me, getRegAbschnitt, True)

            ' Joins the required field labels with line breaks, so "Name" and "Ort" become two
            ' lines; an empty collection leaves the panel hidden because the text stays empty.
            If pflichtFelder IsNot Nothing Then
                For Each objektEigenschaft In pflichtFelder
                    If pflichtfeldText <> "" Then pflichtfeldText += vbCrLf
                    pflichtfeldText += objektEigenschaft.actBezeichnung
                Next

                If pflichtfeldText <> "" Then
                    Me.txtPflichtfelder.Visibility = Windows.Visibility.Visible
                    Me.actRunPflichtfelder.Text = pflichtfeldText
                End If
            End If

            ' At this point actTabelleZuordnungen is still Nothing, so enableButtons returns at
            ' once and the buttons keep their markup state until the table is built.
            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every close, including after Cancel, which has already discarded; the second call
    ''' does nothing because the working copy is then Nothing.
    ''' </summary>
    Private Sub FormularZuordnungen_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            schemaVerwerfen()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub FormularZuordnungen_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Try
            checkWindowSize(Me, getRegAbschnitt, False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The table is built only after the window content has rendered, not in the constructor.
    ''' </summary>
    Private Sub FormularZuordnungen_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Try
            If actArbeitsImportSchema IsNot Nothing Then showImportSchema()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a fixed suffix to the caller's prefix, so "Adressen" gives "Adressen_Scheme"; used
    ''' for the window size storage and as the help topic.
    ''' </summary>
    Private Function getRegAbschnitt() As String
        getRegAbschnitt = actVorsatzRegAbschnitt & "_Scheme"
    End Function

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            If Not schemaÜbernehmen(False) Then Exit Sub

            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the working copy and adopts it into actImportSchema, returning True when the
    ''' dialog may close. The result starts as False, so every Exit Try and any caught exception
    ''' leaves the dialog open. The checks run in a fixed order: at least one mapped field, required
    ''' fields (hard stops), then match fields and references (the user may confirm and continue).
    ''' </summary>
    Private Function schemaÜbernehmen(mitAbfrage As Boolean) As Boolean
        Dim x As System.Windows.MessageBoxResult
        Dim fehlendePflichtfelder As String = ""

        schemaÜbernehmen = False

        Try
            ' With no working copy there is nothing to adopt, and closing is allowed.
            If actArbeitsImportSchema Is Nothing Then Return True

            If Not checkFeldZugeordnet() Then
                aBMsgBox("Es muss mindestens ein Feld zugeordnet werden!")
                Exit Try
            End If

            If Not checkPflichtfelder(fehlendePflichtfelder) Then
                aBMsgBox("Damit der Import korrekt funktioniert, müssen noch folgende Pflichtfelder zugeordnet werden:{Info1}{Info2}", vbCrLf & vbCrLf, fehlendePflichtfelder)
                Exit Try
            End If

            If Not checkAbgleichFelder() Then
                x = aBMsgBoxX("Es sind keine Abgleich-Felder definiert! Dadurch kann es eventuell zu doppelten Datensätzen kommen. Fortfahren?", Windows.MessageBoxButton.YesNo, Windows.MessageBoxResult.Yes)
                If x = MessageBoxResult.No Then Exit Try
            End If

            If Not checkVerweise() Then
                x = aBMsgBoxX("Obwohl unterschiedliche Objekte befüllt werden, sind keine Verweise definiert. Dadurch kann es sein, dass die Datensätze nach dem Import nicht korrekt verknüpft sind! Fortfahren?", Windows.MessageBoxButton.YesNo, Windows.MessageBoxResult.Yes)
                If x = MessageBoxResult.No Then Exit Try
            End If

            ' The save prompt runs only when there are unsaved changes and the caller asked for
            ' it; btnOK passes False, so OK adopts unsaved edits without writing them to the file.
            If flagSaveChanges Then
                If mitAbfrage Then
                    ' do.LoopUntil: sonst Transfer in "Try" nicht möglich ...
                    Do
                        ' Yes saves and leaves the loop to continue with adoption, and a failed
                        ' save keeps the dialog open. No skips saving and falls through to close
                        ' the working copy and return True without adopting it. Cancel keeps the
                        ' dialog open.
                        x = aBMsgBoxX("Sollen die vorgenommen Änderungen gespeichert werden?", Windows.MessageBoxButton.YesNoCancel, Windows.MessageBoxResult.Yes)
                        Select Case x
                            Case MessageBoxResult.Yes
                                If actArbeitsImportSchema.speichern(Me, actApplikationUI) Then Exit Do

                                aBMsgBox("Änderungen konnten nicht übernommen werden!")
                                Exit Try
                            Case MessageBoxResult.No
                            Case MessageBoxResult.Cancel
                                Exit Try
                            Case Else
                                Exit Do
                        End Select
                        ' Reached only through the No branch, because every other case leaves the
                        ' loop or the Try first.
                        closeSchema(actArbeitsImportSchema)
                        Return True
                    Loop
                End If
            End If

            ' Computing the import targets must succeed before the swap; on failure the old schema
            ' stays in place and the dialog stays open.
            If Not actArbeitsImportSchema.setImportZielDefinitionen() Then
                aBMsgBox("Import-Ziele konnten nicht bestimmt werden!")
                Exit Try
            End If

            ' The previous confirmed schema is closed before being replaced. Clearing the working
            ' copy afterwards stops the Closing handler from closing the schema that was just
            ' adopted.
            closeSchema(actImportSchema)
            actImportSchema = actArbeitsImportSchema
            actArbeitsImportSchema = Nothing

            Return True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Closes the working copy and clears the change flag; the caller's actImportSchema is not
    ''' touched.
    ''' </summary>
    Private Sub schemaVerwerfen()
        Try
            If actArbeitsImportSchema Is Nothing Then Exit Try

            closeSchema(actArbeitsImportSchema)
            flagSaveChanges = False
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ByRef so that the caller's field is set to Nothing after closeDb, which makes later Nothing
    ''' checks on that field see the schema as gone.
    ''' </summary>
    Private Sub closeSchema(ByRef importschema As ClassImportSchema)
        Try
            If importschema Is Nothing Then Exit Try

            importschema.closeDb()
            importschema = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every required field is mapped, and also when there is no working copy or
    ''' no required field list. Missing labels are returned through the parameter, one per line, for
    ''' the error message.
    ''' </summary>
    Private Function checkPflichtfelder(ByRef fehlendePflichtfelder As String) As Boolean
        Dim objektEigenschaft As ClassObjektEigenschaft

        checkPflichtfelder = False

        Try
            fehlendePflichtfelder = ""

            If actArbeitsImportSchema Is Nothing OrElse actPflichtfelder Is Nothing Then
                checkPflichtfelder = True
                Exit Try
            End If

            ' When this object definition lookup returns Nothing, the function leaves with False
            ' and an empty missing list.
            If actApplikationUI.actApplikation.getObjektDefinition("05862626-e4bb-41e2-9cfb-8bdd62a6744f", True) Is Nothing Then Exit Try

            For Each objektEigenschaft In actPflichtfelder
                If actArbeitsImportSchema.feldIstZugeordnet(objektEigenschaft) = False Then
                    If fehlendePflichtfelder <> "" Then fehlendePflichtfelder += vbCrLf
                    fehlendePflichtfelder += objektEigenschaft.actBezeichnung
                End If
            Next

            checkPflichtfelder = (fehlendePflichtfelder = "")
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when the mapped fields target more than one object and no mapping of type
    ''' verweis exists. For example, fields mapped to objects A and A pass, while A and B with no
    ''' reference fail. The result starts as True, so a missing schema or an exception lets the
    ''' check pass.
    ''' </summary>
    Private Function checkVerweise() As Boolean
        Dim feldZuordnung As ClassFeldZuordnung
        Dim zielDefinition As ClassObjektDefinition = Nothing
        Dim unterschiedlicheZielObjekte As Boolean = False

        checkVerweise = True

        Try
            If actArbeitsImportSchema Is Nothing Then Exit Try

            For Each feldZuordnung In actArbeitsImportSchema.actZuordnungen
                If feldZuordnung.actZielEigenschaft IsNot Nothing Then
                    If zielDefinition Is Nothing Then
                        zielDefinition = feldZuordnung.actZielDefinition
                    Else
                        If zielDefinition.actIDObjekt <> feldZuordnung.actZielDefinition.actIDObjekt Then
                            unterschiedlicheZielObjekte = True
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Any single reference mapping is enough; Exit Try keeps the initial True.
            If unterschiedlicheZielObjekte Then
                For Each feldZuordnung In actArbeitsImportSchema.actZuordnungen
                    If feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.verweis Then Exit Try
                Next

                checkVerweise = False
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' True as soon as one mapping has a target property; False for an empty mapping list or when
    ''' an exception is caught.
    ''' </summary>
    Private Function checkFeldZugeordnet() As Boolean
        Dim feldZuordnung As ClassFeldZuordnung

        checkFeldZugeordnet = False

        Try
            If actArbeitsImportSchema Is Nothing Then
                checkFeldZugeordnet = True
                Exit Try
            End If

            For Each feldZuordnung In actArbeitsImportSchema.actZuordnungen
                If feldZuordnung.actZielEigenschaft IsNot Nothing Then
                    checkFeldZugeordnet = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' True when at least one mapping is marked as a match field. The check is waived when there is
    ''' no working copy or when the caller excluded the searchField column, since match fields then
    ''' cannot be set in the table.
    ''' </summary>
    Private Function checkAbgleichFelder() As Boolean
        Dim feldZuordnung As ClassFeldZuordnung

        checkAbgleichFelder = False

        Try
            If actArbeitsImportSchema Is Nothing OrElse (actOhneSpalten IsNot Nothing AndAlso actOhneSpalten.Contains("searchField")) Then
                checkAbgleichFelder = True
                Exit Try
            End If

            For Each feldZuordnung In actArbeitsImportSchema.actZuordnungen
                If feldZuordnung.actAbgleichFeld Then
                    checkAbgleichFelder = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Try
            schemaVerwerfen()
            Me.Close()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the file name before saving makes the schema look new; setTitle then follows
    ''' whatever name the schema holds after saving.
    ''' </summary>
    Private Sub btnSaveAs_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveAs.Click
        Try
            If actArbeitsImportSchema Is Nothing Then Exit Try

            actArbeitsImportSchema.actZuordnungsDatei = ""
            speichern()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            If actArbeitsImportSchema Is Nothing Then Exit Try

            speichern()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by Save and Save As. The title is refreshed even after a failed save, but the change
    ''' flag and buttons are reset only on success, so Save stays enabled.
    ''' </summary>
    Private Sub speichern()
        Try
            If actArbeitsImportSchema Is Nothing Then Exit Try

            Dim gespeichert As Boolean = actArbeitsImportSchema.speichern(Me, actApplikationUI)
            setTitle()
            If Not gespeichert Then Exit Try
            flagSaveChanges = False
            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A cancelled load leaves the current copy open and only refreshes it; the change flag is
    ''' cleared in both cases.
    ''' </summary>
    Private Sub btnLoad_Click(sender As Object, e As RoutedEventArgs) Handles btnLoad.Click
        Try
            Dim importSchema As ClassImportSchema = importSchemaLaden(Me, actApplikationUI, actNurIDZielObjekt, actNichtErlaubteEigenschaften)

            If importSchema IsNot Nothing Then
                closeSchema(actArbeitsImportSchema)
                actArbeitsImportSchema = importSchema
            End If

            flagSaveChanges = False
            showImportSchema()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnNewAttachedSQLDB_Click(sender As Object, e As RoutedEventArgs) Handles btnNewAttachedSQLDB.Click
        Try
            neu(True)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnNew_Click(sender As Object, e As RoutedEventArgs) Handles btnNew.Click
        Try
            neu(False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a fresh schema, either plain or with an attached SQL database. A cancelled creation
    ''' keeps the current copy, and a new one replaces and closes it. A new schema counts as
    ''' unsaved, so Save becomes available.
    ''' </summary>
    Private Sub neu(sqlDb As Boolean)
        Try
            Dim neuesSchema As ClassImportSchema = neuesImportSchemaAnlegen(Me, actApplikationUI.actApplikation, actNurAdressdaten, sqlDb, "", actNurIDZielObjekt, actNichtErlaubteEigenschaften)
            If neuesSchema Is Nothing Then Exit Sub
            closeSchema(actArbeitsImportSchema)
            actArbeitsImportSchema = neuesSchema

            flagSaveChanges = True
            showImportSchema()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs) Handles btnHelp.Click
        Try
            openHelp(actApplikationUI.actApplikation.actApplHilfeDatei, getRegAbschnitt)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnDeleteCodes_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteCodes.Click
        Try
            kodierungLöschenBearbeiten(True)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnCodes_Click(sender As Object, e As RoutedEventArgs) Handles btnCodes.Click
        Try
            kodierungLöschenBearbeiten(False)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works on the selected table row only; with no selection nothing happens. Only the delete
    ''' path sets flagSaveChanges here; the edit path receives the flag's value together with the
    ''' dialog and the prefix.
    ''' </summary>
    Private Sub kodierungLöschenBearbeiten(löschen As Boolean)
        Dim tabellenZeile As ClassTabellenZeileZuordnung

        Try
            tabellenZeile = actTabelleZuordnungen.actTabellenZeile
            If tabellenZeile Is Nothing Then Exit Try

            If löschen Then
                tabellenZeile.kodierungLöschen()
                flagSaveChanges = True
            Else
                tabellenZeile.kodierungBearbeiten(Me, flagSaveChanges, actVorsatzRegAbschnitt)
            End If

            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected row from the table first and then its mapping from the working copy, so
    ''' view and schema stay in step. The button is enabled only for constant, reference and formula
    ''' rows.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnDelete.Click
        Dim tabellenZeile As ClassTabellenZeileZuordnung

        Try
            tabellenZeile = actTabelleZuordnungen.actTabellenZeile
            If tabellenZeile Is Nothing Then Exit Try

            tabellenZeile.remove()
            actArbeitsImportSchema.removeZuordnung(tabellenZeile.actFeldzuordnung)
            flagSaveChanges = True

            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnNewReference_Click(sender As Object, e As RoutedEventArgs) Handles btnNewReference.Click
        Try
            insertKonstanteVerweisFormel(ClassFeldZuordnung.feldTyp.verweis)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Private Sub btnNewConstant_Click(sender As Object, e As RoutedEventArgs) Handles btnNewConstant.Click
        Try
            insertKonstanteVerweisFormel(ClassFeldZuordnung.feldTyp.konstante)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub btnNewFormula_Click(sender As Object, e As RoutedEventArgs) Handles btnNewFormula.Click
        Try
            insertKonstanteVerweisFormel(ClassFeldZuordnung.feldTyp.formel)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a new row of the given type, restricted to the target object given by
    ''' actNurIDZielObjekt, and focuses it so the user can fill it in right away.
    ''' </summary>
    Private Sub insertKonstanteVerweisFormel(typ As ClassFeldZuordnung.feldTyp)
        Try
            If actTabelleZuordnungen Is Nothing Then Exit Try

            actTabelleZuordnungen.insertKonstanteVerweisFormel(typ, actNurIDZielObjekt).setFocus
            flagSaveChanges = True
            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the mapping table from the working copy. The old table is detached from the border
    ''' before a new one is built and hooked in, and update(True) fills it before it is shown.
    ''' </summary>
    Private Sub showImportSchema()
        Try
            If actArbeitsImportSchema Is Nothing Then Exit Sub

            If actTabelleZuordnungen IsNot Nothing Then actDatenBorder.Child = Nothing
            setTitle()

            actTabelleZuordnungen = New ClassTabelleZuordnungen("", actApplikationUI, actArbeitsImportSchema, False, True, actNurIDZielObjekt, actNichtErlaubteEigenschaften, actOhneSpalten)

            actTabelleZuordnungen.update(True)
            actDatenBorder.Child = actTabelleZuordnungen

            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the file name without folder or extension as the title, or a fixed text when the schema
    ''' has no file name yet.
    ''' </summary>
    Private Sub setTitle()
        Try
            If actArbeitsImportSchema.actZuordnungsDatei = "" Then
                Me.Title = "Neues Import-Schema"
            Else
                Me.Title = "Import-Schema: " & cutExtension(getName(actArbeitsImportSchema.actZuordnungsDatei))
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Derives the toolbar state from the selected row and the change flag; it runs after every
    ''' action and row change. Before the table exists it does nothing.
    ''' </summary>
    Private Sub enableButtons()
        Dim tabellenZeile As ClassTabellenZeileZuordnung
        Dim feldZuordnung As ClassFeldZuordnung

        Try
            If actTabelleZuordnungen Is Nothing Then Exit Try

            tabellenZeile = actTabelleZuordnungen.actTabellenZeile

            If tabellenZeile IsNot Nothing Then
                feldZuordnung = tabellenZeile.actFeldzuordnung

                If feldZuordnung IsNot Nothing Then
                    ' Codings apply only to standard mappings whose row has a non-empty
                    ' destPropertyBoundOn value; both operands are always evaluated because And
                    ' does not short-circuit.
                    btnCodes.IsEnabled = nzStr(tabellenZeile.getValuex("destPropertyBoundOn")) <> "" And feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard

                    ' Reset first so that only a standard row with existing codings enables coding
                    ' deletion.
                    btnDeleteCodes.IsEnabled = False
                    Select Case feldZuordnung.actTyp
                        Case ClassFeldZuordnung.feldTyp.standard
                            If feldZuordnung.hatKodierungen Then
                                btnCodes.text = "Kodierung bearbeiten"
                                btnDeleteCodes.IsEnabled = True
                            Else
                                btnCodes.text = "Kodierung anlegen"
                            End If
                        ' Label and icon change only for the deletable types; for a standard row
                        ' they keep their last values, but the button is disabled below.
                        Case ClassFeldZuordnung.feldTyp.konstante
                            btnDelete.text = "Konstante löschen"
                            btnDelete.imageSource = "data_delete.ico"
                        Case ClassFeldZuordnung.feldTyp.verweis
                            btnDelete.text = "Verweis löschen"
                            btnDelete.imageSource = "table_delete.ico"
                        Case ClassFeldZuordnung.feldTyp.formel
                            btnDelete.text = "Formel löschen"
                            btnDelete.imageSource = "gear_delete.ico"
                    End Select
                    btnDelete.IsEnabled = feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.konstante Or feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.verweis Or feldZuordnung.actTyp = ClassFeldZuordnung.feldTyp.formel
                End If
            End If

            btnNewFormula.IsEnabled = (actArbeitsImportSchema IsNot Nothing)
            btnNewConstant.IsEnabled = (actArbeitsImportSchema IsNot Nothing)
            btnNewReference.IsEnabled = (actArbeitsImportSchema IsNot Nothing)

            ' Save follows the change flag, while Save As stays enabled once the table exists.
            btnSave.IsEnabled = flagSaveChanges
            btnSaveAs.IsEnabled = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting another row changes which buttons apply, without marking the schema as changed.
    ''' </summary>
    Private Sub actTabelleZuordnungen_newSelectedRow() Handles actTabelleZuordnungen.newSelectedRow
        Try
            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any edit inside the table counts as unsaved work, which enables Save and triggers the prompt
    ''' in schemaÜbernehmen when it is called with mitAbfrage.
    ''' </summary>
    Private Sub actTabelleZuordnungen_zeileChanged() Handles actTabelleZuordnungen.zeileChanged
        Try
            flagSaveChanges = True
            enableButtons()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
