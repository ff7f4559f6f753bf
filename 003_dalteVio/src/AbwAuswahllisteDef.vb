' Builds the entries of a selection list (display text, typed code, last-use flag) from one of
' several origins held by ClassAuswahllisteDef. The origin is a ready-made ClassListeSource, a
' list definition whose rows are loaded and converted, a system list whose selection may contain
' placeholders filled from a reference record, or an object and field with a condition. The module
' looks up the definition for a property, copies definitions and turns loaded database rows into
' entries, while the class picks which origin to use. Errors go to ModulMeldung.showError, and the
' functions then return what they had built, usually Nothing.
Option Compare Text
Imports elteTra
Public Class ClassAuswahllisteDef
    Public actListeSource As ClassListeSource = Nothing
    ''' <summary>
    ''' The system-list constructor sets this together with actSystemListe, so a system list is
    ''' reachable through both fields.
    ''' </summary>
    Public actAuswahlListe As ClassAuswahllisteBasis = Nothing
    Public actSystemListe As ClassAuswahllisteSystem = Nothing
    Public actIDObjekt As String = ""
    Public actObjektFeld As String = ""
    Public actWertGebundenAn As String = ""
    Public actAuswahlTyp As ModulObjTypConst.eigenschaftTyp = ModulObjTypConst.eigenschaftTyp.Standard
    Public actUnterobjektdefinition As ClassObjektDefinition = Nothing
    Public actPlatzhalterDef As ClassObjektDefinition = Nothing

    Private actSelektionX As String = ""
    ''' <summary>
    ''' Returns the stored condition unchanged, except for property-type lists with a sub-object
    ''' definition. For those, appendBedingung adds, in this order, the object filter for the
    ''' sub-object's main group on IDObject, the version selection and type&lt;&gt;4.
    ''' </summary>
    Public Property actSelektion() As String
        Get
            Dim selektion As String
            If Me.actAuswahlTyp = ModulObjTypConst.eigenschaftTyp.Eigenschaft And Me.actUnterobjektdefinition IsNot Nothing Then

                selektion = ModulSql.appendBedingung(Me.actSelektionX, _
                                                     ModulDatenordnerBenutzerEx.getObjektFilterBasis(Me.actUnterobjektdefinition.actHauptGruppe, "IDObject", True))
                selektion = ModulSql.appendBedingung(selektion, ModulDatenordnerServer.getVersionsSelektion())

                selektion = ModulSql.appendBedingung(selektion, "type<>4")
            Else
                selektion = Me.actSelektionX
            End If

            Return selektion
        End Get
        Set(value As String)
            Me.actSelektionX = value
        End Set
    End Property

    Public Sub New(ByVal listeSource As ClassListeSource)
        Me.actListeSource = listeSource
    End Sub
    Public Sub New(ByVal auswahlListe As ClassAuswahlliste)
        Me.actAuswahlListe = auswahlListe
    End Sub
    Public Sub New(ByVal auswahlListe As ClassAuswahllisteSystem)
        Me.actAuswahlListe = auswahlListe
        Me.actSystemListe = auswahlListe
    End Sub
    ''' <summary>
    ''' Stores the raw condition in actSelektionX, so the getter adds its extra conditions on every
    ''' read instead of storing them.
    ''' </summary>
    Public Sub New(ByVal IDObjekt As String, _
                   ByVal objektFeld As String, ByVal selektion As String, ByVal platzhalterDef As ClassObjektDefinition, ByVal abwWertGebundenAn As String, _
                   ByVal auswahlTyp As ModulObjTypConst.eigenschaftTyp, ByVal unterobjektdefinition As ClassObjektDefinition)
        Me.actIDObjekt = IDObjekt
        Me.actObjektFeld = objektFeld
        Me.actSelektionX = selektion
        Me.actPlatzhalterDef = platzhalterDef
        Me.actWertGebundenAn = abwWertGebundenAn
        Me.actAuswahlTyp = auswahlTyp
        Me.actUnterobjektdefinition = unterobjektdefinition
    End Sub

    ''' <summary>
    ''' The list definition takes priority over a stored ClassListeSource. A definition built only
    ''' from object and field has neither of them and yields Nothing here.
    ''' </summary>
    Private Function doGetListeSource() As ClassListeSource
        Dim ListeSource As ClassListeSource = Nothing

        Try
            If Me.actAuswahlListe IsNot Nothing Then
                ListeSource = ModulAuswahllisteDef.getListeSourceEx(Me.actAuswahlListe)
            Else
                ListeSource = Me.actListeSource
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return ListeSource
    End Function

    ''' <summary>
    ''' Placeholder handling applies only to system lists whose selection contains "{"; everything
    ''' else goes through doGetListeSource. Without a reference record the selection is cleared, so
    ''' the whole system list is loaded. If placeholder replacement fails, the function leaves early
    ''' and returns Nothing.
    ''' </summary>
    Public Function getListeSource(Optional ByVal bezugZeileDaten As ClassObjektRecord = Nothing) As ClassListeSource
        Dim ListeSource As ClassListeSource = Nothing

        Try
            If Me.actSystemListe IsNot Nothing Then
                Dim selektion As String = Me.actAuswahlListe.actSelektion
                If InStr(selektion, "{") > 0 Then
                    If bezugZeileDaten Is Nothing Then
                        selektion = ""
                    Else
                        Dim ersetzer As New ClassPlatzhalterErsetzen(bezugZeileDaten.actApplikation, Nothing)
                        ' platzhalterErsetzenFormel rewrites selektion in place, and the rewritten
                        ' text is what getListeEx receives.
                        If ersetzer.platzhalterErsetzenFormel(selektion, bezugZeileDaten, Nothing) = False Then
                            Exit Function
                        End If
                    End If
                    Dim liste As ClassDbRecordList = Me.actSystemListe.getListeEx(selektion)
                    ListeSource = ModulAuswahllisteDef.auswahllisteToListeSource(Me.actSystemListe, liste)
                    Return ListeSource
                End If
            End If
            ListeSource = doGetListeSource()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return ListeSource
    End Function


End Class

Public Module ModulAuswahllisteDef

    ''' <summary>
    ''' Creates a new definition that refers to the same list objects as kopieVon. The origin is
    ''' chosen in this order: ClassListeSource, ClassAuswahlliste, system list, then object and
    ''' field. If none is set, or if kopieVon is Nothing and the exception is caught, the result is
    ''' Nothing.
    ''' </summary>
    Public Function getNeueAuswahllisteDef(ByVal kopieVon As ClassAuswahllisteDef) As ClassAuswahllisteDef
        Dim Liste As ClassListeSource = Nothing
        Dim Auswahllistedef As ClassAuswahlliste = Nothing
        Dim AuswahllistedefSystem As ClassAuswahllisteSystem = Nothing
        Dim selektion As String = ""
        Dim objekt As String = ""
        Dim feld As String = ""
        Dim wertGebundenAn As String = ""
        Dim listeTyp As ModulObjTypConst.eigenschaftTyp = ModulObjTypConst.eigenschaftTyp.Standard
        Dim unterobjektdefinition As ClassObjektDefinition = Nothing
        Dim platzhalterDef As ClassObjektDefinition = Nothing
        Dim neueListeDef As ClassAuswahllisteDef = Nothing

        Try
            Liste = kopieVon.actListeSource
            ' TryCast yields Nothing for a system list held in actAuswahlListe, so such a source
            ' falls through to the system-list branch.
            Auswahllistedef = TryCast(kopieVon.actAuswahlListe, ClassAuswahlliste)
            AuswahllistedefSystem = kopieVon.actSystemListe
            ' This is read through the property. For a property-type list with a sub-object
            ' definition, the copied condition therefore already contains the appended filter,
            ' version and type conditions.
            selektion = kopieVon.actSelektion
            objekt = kopieVon.actIDObjekt
            feld = kopieVon.actObjektFeld
            wertGebundenAn = kopieVon.actWertGebundenAn
            listeTyp = kopieVon.actAuswahlTyp
            unterobjektdefinition = kopieVon.actUnterobjektdefinition
            platzhalterDef = kopieVon.actPlatzhalterDef

            If Liste IsNot Nothing Then
                neueListeDef = New ClassAuswahllisteDef(Liste)
            ElseIf Auswahllistedef IsNot Nothing Then
                neueListeDef = New ClassAuswahllisteDef(Auswahllistedef)
            ElseIf AuswahllistedefSystem IsNot Nothing Then
                neueListeDef = New ClassAuswahllisteDef(AuswahllistedefSystem)
            ElseIf objekt <> "" Or feld <> "" Then
                neueListeDef = New ClassAuswahllisteDef(objekt, feld, selektion, platzhalterDef, wertGebundenAn, listeTyp, unterobjektdefinition)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return neueListeDef

    End Function


    Public Function getListeSourceEx(ByVal auswahlliste As ClassAuswahllisteBasis) As ClassListeSource
        Dim Liste As ClassListeSource = Nothing

        Try

            Dim dbListe As ClassDbRecordList = auswahlliste.getListe
            Liste = auswahllisteToListeSource(auswahlliste, dbListe)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return Liste
    End Function

    ''' <summary>
    ''' Creates one entry per loaded row. A Nothing list gives an empty source, not Nothing. The
    ''' constructor flag tells the source whether codes come from a separate code field.
    ''' </summary>
    Public Function auswahllisteToListeSource(ByVal auswahlliste As ClassAuswahllisteBasis, ByVal liste As ClassDbRecordList) As ClassListeSource
        Dim Code As Object = Nothing
        Dim Anzeige As String
        Dim lastUseAt As Boolean
        Dim ListeSource As ClassListeSource = Nothing

        Try

            ListeSource = New ClassListeSource(auswahlliste.actCodeFeld <> "")
            If liste IsNot Nothing Then
                For Each dbZeile As ClassDbRecord In liste

                    Anzeige = ModulDatentypenSystem.nzStr(dbZeile.getValue(auswahlliste.actInfoFeld))

                    If auswahlliste.actLastUseAtFeld = "" Then
                        lastUseAt = False
                    Else
                        ' A last-use field that is configured but empty in the row gives False.
                        lastUseAt = (dbZeile.getValue(auswahlliste.actLastUseAtFeld) IsNot Nothing)
                    End If

                    If auswahlliste.actCodeFeld <> "" Then
                        Dim codeString As String = ModulDatentypenSystem.nzStr(dbZeile.getValue(auswahlliste.actCodeFeld))
                        ' Rows whose code text cannot be converted to the list's data type are
                        ' skipped, so the source can hold fewer entries than there are rows.
                        If ModulDatentypen.stringToData(codeString, auswahlliste.actDatentyp, Code) = False Then
                            Continue For
                        End If
                    Else
                        ' Without a code field the display text is also the code: a row whose info
                        ' field is "Berlin" becomes entry "Berlin" with code "Berlin".
                        Code = Anzeige
                    End If
                    Dim neueZeile As New ClassListeEintrag(Anzeige, Code, lastUseAt)
                    ListeSource.addEintrag(neueZeile)
                Next

            End If

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return ListeSource
    End Function

    ''' <summary>
    ''' Finds the list definition configured for the property and returns its entries, or Nothing
    ''' when no definition exists.
    ''' </summary>
    Public Function getListeSource(ByVal applikation As ClassApplikation, ByVal eigenschaft As ClassObjektEigenschaft, _
                                   Optional ByVal bezugZeileDaten As ClassObjektRecord = Nothing) As ClassListeSource

        Dim Liste As ClassListeSource = Nothing
        Try

            Dim auswahllisteDef As ClassAuswahllisteDef

            auswahllisteDef = ModulDatenordnerBenutzerEx.getAuswahllisteDef(applikation, eigenschaft)
            If auswahllisteDef Is Nothing Then Exit Function

            Liste = auswahllisteDef.getListeSource(bezugZeileDaten)

        Catch ex As Exception

            ModulMeldung.showError(ex)
        End Try

        Return Liste
    End Function
End Module
