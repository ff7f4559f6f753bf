' Lazily loads and caches one user's rights on one object definition. It covers definition-level
' rights and per-field rights, each with and without group inheritance. Each part has a status
' that moves from offen to wirdBestimmt while the data-folder access loads it, then to bestimmt or
' fehler. This class never sets a status back to offen, so a failure persists for the life of the
' object, and a re-entrant request during loading is turned into an error with a message.
' Developers get full rights without any loading, and failures yield immerVerboten rights.
Option Explicit On
Imports System.Windows
Public Class ClassRechte
    Public actBenutzer As ClassBenutzer
    Public actDef As ClassObjektDefinition

    ''' <summary>
    ''' Values start at 1, so offen is 2 and not the default 0; the fields below initialise it
    ''' explicitly.
    ''' </summary>
    Public Enum typRechteBestimmung

        fehler = 1
        offen = 2
        wirdBestimmt = 3
        bestimmt = 4

    End Enum

    Private actDefRechtStatus As typRechteBestimmung = typRechteBestimmung.offen
    Private actDefRechtOhneGruppenErbung As ClassRechtInclSel = Nothing
    Private actDefRechtInclGruppenErbung As ClassRechtInclSel = Nothing

    ''' <summary>
    ''' Public, unlike the definition-level counterparts, so other code can read or change this
    ''' status and the cached collections.
    ''' </summary>
    Public actEigenschaftRechteStatus As typRechteBestimmung = typRechteBestimmung.offen
    Public actEigenschaftenRechteOhneGruppenErbung As Collection = Nothing
    Public actEigenschaftenRechteInclGruppenErbung As Collection = Nothing

    Sub New(benutzer As ClassBenutzer, def As ClassObjektDefinition)

        Try
            actBenutzer = benutzer
            actDef = def

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function getDefRecht(ByVal inclGruppenErbung As Boolean) As ClassRechtInclSel
        getDefRecht = Nothing
        Try

            ' Developer rights are built fresh on every call and leave the status and cache
            ' untouched.
            If actBenutzer.actIsEntwickler Then
                Dim r As New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                getDefRecht = New ClassRechtInclSel("", r, "")
                Exit Function

            End If

            SyncLock Me
                ' SyncLock is re-entrant for the same thread, so a recursive call from inside
                ' loading reaches this branch, while other threads wait until loading ends.
                If actDefRechtStatus = typRechteBestimmung.wirdBestimmt Then
                    actDefRechtStatus = typRechteBestimmung.fehler
                    aBMsgBox("Ungültige Rekursion bei der Rechte-Bestimmung")
                ElseIf actDefRechtStatus = typRechteBestimmung.offen Then
                    actDefRechtStatus = typRechteBestimmung.wirdBestimmt
                    ' The two cached fields are passed in, and this call is the only place that
                    ' assigns them in this class.
                    If Not actBenutzer.actDatenordnerZugriff.getDefRechtDirekt(actBenutzer.actID, actDef, actDefRechtOhneGruppenErbung, actDefRechtInclGruppenErbung) Then
                        actDefRechtStatus = typRechteBestimmung.fehler
                    Else
                        actDefRechtStatus = typRechteBestimmung.bestimmt
                    End If
                End If
            End SyncLock

            ' Checked after the lock, so it also covers the recursion case and failures from
            ' earlier calls. If loading succeeded but left the field Nothing, that Nothing is
            ' returned, and ClassDatenordnerBenutzer.getDefRecht then grants full rights.
            If actDefRechtStatus = typRechteBestimmung.fehler Then
                Dim r As New ClassRecht(typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten)
                ' Forbids all four actions and carries the selection "1=0", a condition that is
                ' never true.
                getDefRecht = New ClassRechtInclSel("", r, "1=0")
                Exit Function
            End If

            If inclGruppenErbung Then
                getDefRecht = actDefRechtInclGruppenErbung
            Else
                getDefRecht = actDefRechtOhneGruppenErbung
            End If

        Catch ex As Exception
            showError(ex)
            Dim r As New ClassRecht(typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten)
            getDefRecht = New ClassRechtInclSel("", r, "1=0")
        End Try

    End Function


    Public Function getEigenschaftenRechte(ByVal inclGruppenErbung As Boolean) As Collection
        getEigenschaftenRechte = Nothing

        Try
            SyncLock Me
                If actEigenschaftRechteStatus = typRechteBestimmung.wirdBestimmt Then
                    actEigenschaftRechteStatus = typRechteBestimmung.fehler
                    aBMsgBox("Ungültige Rekursion bei der Feldrechte-Bestimmung")
                    ' Returns Nothing here; getEigenschaftRecht then sees fehler and forbids the
                    ' field.
                    Exit Function
                ElseIf actEigenschaftRechteStatus = typRechteBestimmung.offen Then
                    actEigenschaftRechteStatus = typRechteBestimmung.wirdBestimmt
                    If Not actBenutzer.actDatenordnerZugriff.getEigenschaftenRechte(actBenutzer.actID, actDef, actEigenschaftenRechteOhneGruppenErbung, actEigenschaftenRechteInclGruppenErbung) Then
                        actEigenschaftRechteStatus = typRechteBestimmung.fehler
                    Else
                        actEigenschaftRechteStatus = typRechteBestimmung.bestimmt
                    End If
                End If
            End SyncLock

            If inclGruppenErbung Then
                getEigenschaftenRechte = actEigenschaftenRechteInclGruppenErbung
            Else
                getEigenschaftenRechte = actEigenschaftenRechteOhneGruppenErbung
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getEigenschaftRecht(def As ClassObjektDefinition, eigenschaft As ClassObjektEigenschaft) As ClassEigenschaftRecht
        getEigenschaftRecht = Nothing
        Try

            ' Developers and Relation fields get full rights without loading any field rights.
            If actBenutzer.actIsEntwickler Or eigenschaft.actTyp = eigenschaftTyp.Relation Then
                Dim r As New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                getEigenschaftRecht = New ClassEigenschaftRecht(eigenschaft.actGebundenAn, r)
                Exit Function

            End If

            Dim eigenschaftenRechte As Collection = getEigenschaftenRechte(True)

            ' Covers a failure now or from an earlier call, since the status stays fehler.
            If actEigenschaftRechteStatus = typRechteBestimmung.fehler Then
                Dim r As New ClassRecht(typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten, typRecht.immerVerboten)
                getEigenschaftRecht = New ClassEigenschaftRecht(eigenschaft.actGebundenAn, r)
                Exit Function
            End If
            ' Loading succeeded but produced no collection, so every field is allowed.
            If eigenschaftenRechte Is Nothing Then
                Dim r As New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                getEigenschaftRecht = New ClassEigenschaftRecht(eigenschaft.actGebundenAn, r)
                Exit Function
            End If

            ' Field rights are keyed by actGebundenAn; a field without an entry is fully allowed,
            ' so restrictions apply only to listed fields.
            If Not eigenschaftenRechte.Contains(eigenschaft.actGebundenAn) Then
                Dim r As New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                getEigenschaftRecht = New ClassEigenschaftRecht(eigenschaft.actGebundenAn, r)
                Exit Function

            End If

            ' Returns the cached object itself, not a copy.
            getEigenschaftRecht = eigenschaftenRechte(eigenschaft.actGebundenAn)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getEigenschaftenListe() As ClassDbRecordList
        getEigenschaftenListe = Nothing
        Try
            ' Returns Nothing when loading the field rights failed, now or earlier; with no field
            ' rights the list is empty. Only open and change are exported, as the Integer values
            ' of typRecht.
            Dim rechte As Collection = getEigenschaftenRechte(True)
            If actEigenschaftRechteStatus = typRechteBestimmung.fehler Then Exit Function

            getEigenschaftenListe = New ClassDbRecordList
            If rechte Is Nothing Then Exit Function

            For Each recht As ClassEigenschaftRecht In rechte
                Dim dbRecord As New ClassDbRecord(False)
                dbRecord.add("IDproperty", nzStr(recht.actGebundenAn))
                dbRecord.add("open", CInt(recht.actRecht.actOpen))
                dbRecord.add("change", CInt(recht.actRecht.actChange))
                getEigenschaftenListe.Add(dbRecord)
            Next
        Catch ex As Exception
            showError(ex)
        End Try

    End Function
End Class
