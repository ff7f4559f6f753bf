' Holds one filter condition bound to a single object property, with its kind of test, bounds,
' display flag, optional replacement value or formula and an optional nested ClassBedingungen for
' a sub-object. actSelektion points up to the owning ClassBedingungen and actUnterselektion points
' down, so the two classes form a tree that the copy constructor duplicates recursively.
' bedingungToText writes the condition into a ClassParameter section and textToBedingung reads the
' same keys back, each handing the nested tree to ClassBedingungen under the same section name.
' Every member passes exceptions to showError, so a failure leaves fields partly set instead of
' propagating.
Option Compare Text
Imports elteTra

Public Class ClassBedingung
    ''' <summary>
    ''' The numbers are what bedingungToText stores under "type" and what getVersion in
    ''' ClassBedingungen compares against 14, so existing values must not change; kinds numbered 14
    ''' or higher (keinTeilausdruck, formel, inListe, nichtInListe, ja, nein) mark a stored
    ''' selection as version 15.
    ''' </summary>
    Enum selektionsArt
        keineSelektion = 0
        teilausdruck = 1
        keinTeilausdruck = 14
        bereich = 2
        ab = 3
        bis = 4
        gleich = 5
        suffix = 7
        prefix = 8
        leer = 9
        nichtLeer = 10
        ungleich = 11
        größer = 12
        kleiner = 13
        formel = 19
        inListe = 20
        nichtInListe = 21
        ja = 22
        nein = 23
    End Enum
    ''' <summary>
    ''' Stored under "beziehungstyp" only when a sub-selection exists; keineSelektion is the
    ''' fallback when that key is missing on read.
    ''' </summary>
    Enum selektionBeziehung
        keineSelektion = 0
        zutreffend = 1
        nichtZutreffend = 2
    End Enum
    Public actSelektion As ClassBedingungen                 'Reverenz auf Selektion, in welchem Bedingungen enthalten sind
    Public actGebundenAn As String                          'gibt die Objekteigenschaft an, an welche die Bedingung gebunden ist. 
    Public actAusdruck As String
    Public actAnzeigen As Boolean
    Public actArt As selektionsArt = selektionsArt.keineSelektion      'gibt die Art der Bedingungen an 
    ''' <summary>
    ''' Holds a Collection for kinds where vonIstCollection reports true, the formula text for
    ''' formel, and otherwise a single typed value.
    ''' </summary>
    Public actVon As Object
    Public actBis As Object
    Public actAlternativeBezeichnung As String
    Public actErsetzenWert As Object
    Public actErsetzenFormel As String
    Public actUnterSelektionBeziehung As selektionBeziehung
    Public actUnterselektion As ClassBedingungen
    ''' <summary>
    ''' Copies every field from kopieVon and attaches the copy to selektion; actVon, actBis and
    ''' actErsetzenWert are assigned by reference, so a Collection used for list kinds is shared
    ''' with the source, while a sub-selection is rebuilt as a new ClassBedingungen whose parent is
    ''' this copy.
    ''' </summary>
    Sub New(ByVal kopieVon As ClassBedingung, ByVal selektion As ClassBedingungen)     'kopieVon kopiert an selektion
        Try
            actSelektion = selektion
            actGebundenAn = kopieVon.actGebundenAn
            actAusdruck = kopieVon.actAusdruck
            actAnzeigen = kopieVon.actAnzeigen
            actArt = kopieVon.actArt
            actVon = kopieVon.actVon
            actBis = kopieVon.actBis
            actAlternativeBezeichnung = kopieVon.actAlternativeBezeichnung
            actErsetzenWert = kopieVon.actErsetzenWert
            actErsetzenFormel = kopieVon.actErsetzenFormel
            actUnterSelektionBeziehung = kopieVon.actUnterSelektionBeziehung
            If kopieVon.actUnterselektion Is Nothing Then
                actUnterselektion = Nothing
            Else
                actUnterselektion = New ClassBedingungen(kopieVon.actUnterselektion, Me)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Creates a condition with kind keineSelektion; actSelektion stays Nothing until addBedingung
    ''' or the caller sets it.
    ''' </summary>
    Sub New(ByVal gebundenAn As String)
        Try
            actGebundenAn = gebundenAn
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keys are written only when they carry information: "indication" only when True, and "type"
    ''' with its values only when a kind is set, so textToBedingung falls back to False and
    ''' keineSelektion for missing keys.
    ''' </summary>
    Public Sub bedingungToText(ByRef iniPara As ClassParameter, ByVal abschnitt As String, ByVal flagErsetzung As Boolean)
        Try
            iniPara.setPara(abschnitt, "property", dbFeldTyp.typText, _
                            actGebundenAn)
            If actAnzeigen = True Then
                iniPara.setPara(abschnitt, "indication", dbFeldTyp.typJaNein, _
                                 actAnzeigen)
            End If
            If actArt <> selektionsArt.keineSelektion Then
                iniPara.setPara(abschnitt, "type", dbFeldTyp.typGanzeZahl, _
                                 actArt)
                If actVon IsNot Nothing Then
                    Dim tdb As dbFeldTyp
                    ' For list kinds the element type comes from the first item, so an empty
                    ' Collection writes neither "datatype" nor "value1", and reading it back
                    ' starts from an empty string.
                    If vonIstCollection(actArt) = True Then
                        Dim vColl As Collection
                        vColl = actVon
                        If vColl.Count > 0 Then
                            tdb = getObjektTyp(vColl(1).GetType)
                            iniPara.setPara(abschnitt, "datatype", dbFeldTyp.typGanzeZahl, tdb)
                            iniPara.setPara(abschnitt, "value1", dbFeldTyp.typText, collectionToListe(vColl, vbTab, tdb))
                        End If
                    Else
                        If actArt = selektionsArt.formel Then
                            iniPara.setPara(abschnitt, "value1", dbFeldTyp.typText, actVon)
                        Else
                            tdb = getObjektTyp(actVon.GetType)
                            iniPara.setPara(abschnitt, "datatype", dbFeldTyp.typGanzeZahl, tdb)
                            iniPara.setPara(abschnitt, "value1", tdb, actVon)
                        End If
                    End If
                End If
                ' value1, value2 and "replace" all write the same "datatype" key, so the type
                ' written last is the one textToBedingung uses to read all three values.
                If actBis IsNot Nothing Then
                    Dim tdb As dbFeldTyp
                    tdb = getObjektTyp(actBis.GetType)
                    iniPara.setPara(abschnitt, "datatype", dbFeldTyp.typGanzeZahl, tdb)
                    iniPara.setPara(abschnitt, "value2", tdb, actBis)
                End If
            End If
            If actAlternativeBezeichnung <> "" Then
                iniPara.setPara(abschnitt, "alternativeName", dbFeldTyp.typText, _
                                 actAlternativeBezeichnung)
            End If
            ' Replacement value and formula are written only when flagErsetzung is set, and are
            ' read back only with the same flag.
            If flagErsetzung = True Then
                If actErsetzenWert IsNot Nothing Then
                    Dim tdb As dbFeldTyp
                    tdb = getObjektTyp(actErsetzenWert.GetType)
                    iniPara.setPara(abschnitt, "datatype", dbFeldTyp.typGanzeZahl, tdb)
                    iniPara.setPara(abschnitt, "replace", tdb, actErsetzenWert)
                End If
                If actErsetzenFormel <> "" Then
                    iniPara.setPara(abschnitt, "replaceFormel", dbFeldTyp.typText, _
                                      actErsetzenFormel)
                End If
            End If
            ' The presence flag is always written; nested conditions go into sections below this
            ' one, e.g. section "S/Name" with a sub-condition bound to Ort writes "S/Name/Ort".
            iniPara.setPara(abschnitt, "UnterSelektionVorhanden", dbFeldTyp.typJaNein, (actUnterselektion IsNot Nothing))
            If actUnterselektion IsNot Nothing Then
                iniPara.setPara(abschnitt, "beziehungstyp", dbFeldTyp.typGanzeZahl, actUnterSelektionBeziehung)
                actUnterselektion.bedingungenToText(iniPara, abschnitt, flagErsetzung)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when every step, including any nested sub-selection, succeeded;
    ''' actGebundenAn is not read here and must already be set through the constructor.
    ''' </summary>
    Public Function textToBedingung(ByVal eigenschaft As ClassObjektEigenschaft, ByVal iniPara As ClassParameter, ByVal abschnitt As String, ByVal flagErsetzung As Boolean) As Boolean
        Dim retValue As Boolean = False
        Try
            actAnzeigen = iniPara.getPara(abschnitt, "indication", dbFeldTyp.typJaNein, _
                                          False)
            actArt = CType(iniPara.getPara(abschnitt, "type", dbFeldTyp.typGanzeZahl, _
                                           selektionsArt.keineSelektion), selektionsArt)
            Dim datatype As dbFeldTyp = CType(iniPara.getPara(abschnitt, "datatype", dbFeldTyp.typGanzeZahl, dbFeldTyp.typUnbekannt), dbFeldTyp)
            ' When no "datatype" was stored, the property's actDatentypUser decides how value1,
            ' value2 and "replace" are read.
            If datatype = dbFeldTyp.typUnbekannt Then datatype = eigenschaft.actDatentypUser
            If actArt = selektionsArt.keineSelektion Then
                actVon = Nothing
                actBis = Nothing
            Else
                If vonIstCollection(actArt) = True Then
                    Dim s As String = nzStr(iniPara.getPara(abschnitt, "value1", dbFeldTyp.typText, ""))
                    actVon = listeToCollection(s, vbTab, False, datatype, True)
                Else
                    If actArt = selektionsArt.formel Then
                        actVon = iniPara.getPara(abschnitt, "value1", dbFeldTyp.typText, "")
                    Else
                        actVon = iniPara.getPara(abschnitt, "value1", datatype, Nothing)
                    End If
                End If
                actBis = iniPara.getPara(abschnitt, "value2", datatype, Nothing)
            End If
            actAlternativeBezeichnung = nzStr(iniPara.getPara(abschnitt, "alternativeName", dbFeldTyp.typText, ""))

            If flagErsetzung = True Then
                actErsetzenWert = iniPara.getPara(abschnitt, "replace", datatype, Nothing)
                actErsetzenFormel = nzStr(iniPara.getPara(abschnitt, "replaceFormel", dbFeldTyp.typText, ""))
            End If
            ' A stored sub-selection needs a sub-object definition from the property; if there is
            ' none, or its conditions fail to load, the result is False and the fields read so far
            ' stay set.
            If iniPara.getPara(abschnitt, "UnterSelektionVorhanden", dbFeldTyp.typJaNein, False) Then
                actUnterSelektionBeziehung = iniPara.getPara(abschnitt, "beziehungstyp", dbFeldTyp.typGanzeZahl, selektionBeziehung.keineSelektion)
                Dim unterdef As ClassObjektDefinition = eigenschaft.getUnterObjektDefinition(Nothing)
                If unterdef Is Nothing Then
                    Exit Try
                End If
                actUnterselektion = New ClassBedingungen(Me)
                If actUnterselektion.textToBedingungen(unterdef, iniPara, abschnitt, flagErsetzung) = False Then
                    Exit Try
                End If
            End If

            retValue = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function

End Class
