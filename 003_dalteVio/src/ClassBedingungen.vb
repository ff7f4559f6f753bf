' Keeps an ordered set of ClassBedingung objects keyed by the property each is bound to, plus a
' free-text additional condition, and forms one level of the condition tree; actVaterBedingung is
' the condition owning this level, or Nothing at the top. Conditions enter through addBedingung or
' the loaders, which point each condition's actSelektion back to this instance. bedingungenToText
' and textToBedingungen persist the whole tree through ClassParameter, each condition in a section
' named after its parent section plus "/" and its binding. The other methods walk the tree
' recursively to copy display flags, reset filters, test for activity and collect set conditions.
Option Compare Text
Imports elteTra

Public Class ClassBedingungen
    Public actVaterBedingung As ClassBedingung
    ''' <summary>
    ''' A Visual Basic Collection keyed by actGebundenAn; key lookups ignore case, and adding a
    ''' second condition with an existing key throws, which is then reported through showError.
    ''' </summary>
    Public actBedingungen As New Collection
    Public actZusatzBedingung As String = ""
    ''' <summary>
    ''' Deep-copies kopieVon in its order: each condition is copied with this instance as its owner
    ''' and re-added under its binding; vaterBedingung becomes the parent of the copy.
    ''' </summary>
    Sub New(kopieVon As ClassBedingungen, vaterBedingung As ClassBedingung)     'kopieVon kopiert an selektion
        Try
            actVaterBedingung = vaterBedingung
            actZusatzBedingung = kopieVon.actZusatzBedingung
            For Each kv As ClassBedingung In kopieVon.actBedingungen
                Dim neueBedingung As New ClassBedingung(kv, Me)
                actBedingungen.Add(neueBedingung, neueBedingung.actGebundenAn)
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Sub New(vaterBedingung As ClassBedingung)
        Try
            actVaterBedingung = vaterBedingung
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the display flags from vonBedingungen: all flags are cleared first, conditions
    ''' missing here are created without a kind, and sub-selections are followed recursively, so a
    ''' property absent in the source ends up hidden.
    ''' </summary>
    Public Sub feldauswahlÜbernehmen(vonBedingungen As ClassBedingungen)
        Try
            Dim mitd As ClassBedingung
            feldauswahlLöschen()
            For Each d As ClassBedingung In vonBedingungen.actBedingungen
                mitd = findBedingung(d.actGebundenAn)
                If mitd Is Nothing Then
                    mitd = New ClassBedingung(d.actGebundenAn)
                    mitd.actSelektion = Me
                    actBedingungen.Add(mitd, mitd.actGebundenAn)
                End If
                mitd.actAnzeigen = d.actAnzeigen
                If d.actUnterselektion Is Nothing = False Then
                    If mitd.actUnterselektion Is Nothing Then
                        mitd.actUnterselektion = New ClassBedingungen(mitd)
                    End If
                    mitd.actUnterselektion.feldauswahlÜbernehmen(d.actUnterselektion)
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    Public Sub feldauswahlLöschen()
        Try
            For Each d As ClassBedingung In actBedingungen
                d.actAnzeigen = False
                If Not d.actUnterselektion Is Nothing Then
                    d.actUnterselektion.feldauswahlLöschen()
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the kind and both bounds throughout the tree but keeps the conditions themselves,
    ''' their display flags, alternative names and replacement settings.
    ''' </summary>
    Public Sub resetBedingungen()
        Try
            actZusatzBedingung = ""
            For Each d As ClassBedingung In actBedingungen
                d.actArt = ClassBedingung.selektionsArt.keineSelektion
                d.actVon = Nothing
                d.actBis = Nothing
                If Not d.actUnterselektion Is Nothing Then
                    d.actUnterselektion.resetBedingungen()
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty name or an unknown binding, checking Contains first so that
    ''' Item does not throw.
    ''' </summary>
    Public Function findBedingung(ByVal gebundenAn As String) As ClassBedingung
        Dim retValue As ClassBedingung = Nothing
        Try
            If gebundenAn = "" Then
                Exit Try
            End If
            If actBedingungen.Contains(gebundenAn) = False Then
                Exit Try
            End If
            retValue = actBedingungen.Item(gebundenAn)
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    Public Sub removeBedingung(ByVal gebundenAn As String)
        Try
            If gebundenAn = "" Then
                Exit Try
            End If
            If actBedingungen.Contains(gebundenAn) = False Then
                Exit Try
            End If
            actBedingungen.Remove(gebundenAn)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' einfügenVorIndex is a 1-based position passed as the Before argument of Collection.Add; 0
    ''' becomes Nothing, which appends at the end. A condition without a binding is refused with a
    ''' message box because the binding is the key.
    ''' </summary>
    Public Sub addBedingung(ByVal bedingung As ClassBedingung, Optional ByVal einfügenVorIndex As Integer = 0)
        Try
            If bedingung Is Nothing Then Exit Try
            If bedingung.actGebundenAn = "" Then
                aBMsgBox("Erwarte Angabe für Datenbindung", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Try
            End If
            bedingung.actSelektion = Me
            Dim i As Object
            If einfügenVorIndex = 0 Then
                i = Nothing
            Else
                i = einfügenVorIndex
            End If
            actBedingungen.Add(bedingung, bedingung.actGebundenAn, i)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the existing condition when the binding is already present, so repeated calls create
    ''' no duplicates; otherwise creates and inserts a new one.
    ''' </summary>
    Public Function addBedingung(ByVal gebundenAn As String, Optional ByVal einfügenVorIndex As Integer = 0) As ClassBedingung
        Dim retValue As ClassBedingung = Nothing
        Try
            retValue = findBedingung(gebundenAn)
            If retValue Is Nothing = False Then
                Exit Try
            End If
            retValue = New ClassBedingung(gebundenAn)
            addBedingung(retValue, einfügenVorIndex)
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Starts at 14 and returns 15 as soon as any condition in the tree uses a kind numbered 14 or
    ''' higher; e.g. one inListe (20) condition inside a sub-selection makes the whole result 15.
    ''' </summary>
    Public Function getVersion() As Integer
        Dim retValue As Integer = 14
        Try
            For Each bed As ClassBedingung In actBedingungen
                If bed.actArt >= 14 Then
                    retValue = 15
                    Exit Try
                End If
                If Not bed.actUnterselektion Is Nothing Then
                    Dim i As Integer = bed.actUnterselektion.getVersion
                    If i > retValue Then
                        retValue = i
                        Exit Try
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' The additional condition goes under abschnitt itself and each condition under abschnitt
    ''' &amp; "/" &amp; binding; e.g. "S" with conditions for Name and Ort gives sections "S/Name"
    ''' and "S/Ort".
    ''' </summary>
    Public Sub bedingungenToText(ByRef iniPara As ClassParameter, ByVal abschnitt As String, ByVal flagErsetzung As Boolean)
        Try
            iniPara.setPara(abschnitt, "zusatzBedingung", dbFeldTyp.typText, actZusatzBedingung)
            Dim subAbschnitt As String
            For Each bed As ClassBedingung In actBedingungen
                subAbschnitt = abschnitt & "/" & bed.actGebundenAn
                bed.bedingungToText(iniPara, subAbschnitt, flagErsetzung)
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces actBedingungen with an empty Collection first, then loads the form properties of
    ''' def followed by its relation properties, so the loaded order follows def rather than the
    ''' stored order, and sections whose binding is not a property of def are skipped.
    ''' </summary>
    Public Function textToBedingungen(ByVal def As ClassObjektDefinition, ByVal iniPara As ClassParameter, ByVal abschnitt As String, ByVal flagErsetzung As Boolean) As Boolean
        Dim retValue As Boolean = False
        Try
            Dim abschnitte As Collection
            Dim ef As Collection
            actBedingungen = New Collection
            actZusatzBedingung = nzStr(iniPara.getPara(abschnitt, "zusatzBedingung", dbFeldTyp.typText, ""))
            abschnitte = iniPara.getAbschnitte(abschnitt & "/")
            ef = def.getFormularEigenschaften
            If loadBed(ef, abschnitt, abschnitte, iniPara, flagErsetzung) = False Then
                Exit Try
            End If
            ef = def.getRelationenEigenschaften
            If loadBed(ef, abschnitt, abschnitte, iniPara, flagErsetzung) = False Then
                Exit Try
            End If
            retValue = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Adds a condition for each property whose section exists; the first condition that fails to
    ''' load stops the loop with False, leaving those already added in place.
    ''' </summary>
    Private Function loadBed(ByVal eigenschaften As Collection, ByVal abschnitt As String, _
                             ByVal abschnitte As Collection, ByVal iniPara As ClassParameter, _
                             ByVal flagErsetzung As Boolean) As Boolean
        Dim abs As String
        Dim retValue As Boolean = False
        Try
            For Each e As ClassObjektEigenschaft In eigenschaften
                abs = abschnitt & "/" & e.actGebundenAn
                If abschnitte.Contains(abs) Then
                    Dim bed As New ClassBedingung(e.actGebundenAn)
                    If bed.textToBedingung(e, iniPara, abs, flagErsetzung) = False Then Exit Try
                    addBedingung(bed)
                End If
            Next
            retValue = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' True when there is an additional condition or any condition at all, even one with kind
    ''' keineSelektion; hatSelektion instead needs a set kind somewhere in the tree.
    ''' </summary>
    Public Function istAktiv() As Boolean
        Dim retValue As Boolean = False
        Try
            retValue = (actZusatzBedingung <> "") Or (actBedingungen.Count > 0)
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    Public Function hatSelektion() As Boolean
        Dim retValue As Boolean = False
        Try
            For Each bed As ClassBedingung In actBedingungen
                If bed.actArt <> ClassBedingung.selektionsArt.keineSelektion Then
                    retValue = True
                    Exit Try
                End If
                Dim us As ClassBedingungen
                us = bed.actUnterselektion
                If Not us Is Nothing Then
                    If us.hatSelektion = True Then
                        retValue = True
                        Exit Try
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    Public Function getBedingungenSelektion() As Collection
        Dim retValue As Collection = Nothing
        Try
            Dim bedingungen As New Collection
            doGetBedingungenSelektion(bedingungen)
            retValue = bedingungen
        Catch ex As Exception
            showError(ex)
        End Try
        Return retValue
    End Function
    ''' <summary>
    ''' Appends conditions with a set kind depth-first, each before those of its own sub-selection,
    ''' flattening the tree into one unkeyed list.
    ''' </summary>
    Public Sub doGetBedingungenSelektion(ByVal bedingungen As Collection)
        Try
            For Each bed As ClassBedingung In actBedingungen
                If bed.actArt <> ClassBedingung.selektionsArt.keineSelektion Then
                    bedingungen.Add(bed)
                End If
                Dim us As ClassBedingungen
                us = bed.actUnterselektion
                If Not us Is Nothing Then
                    us.doGetBedingungenSelektion(bedingungen)
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
