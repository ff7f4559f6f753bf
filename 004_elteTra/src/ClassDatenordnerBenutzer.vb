' Session-level access that combines a data-folder access, one user and the licence and portal
' state into rights checks, field lists and three option stores. getDefRecht asks the user for
' definition rights including group inheritance and substitutes full rights when none exist. It
' resolves inherited entries to allowed and then applies write protection for a read-only licence
' or a portal user. The four boolean getRecht helpers each test one action of that result.
' loadPropertiesEx filters a chosen field set by the open right of each field. The option methods
' forward to the three ClassApplOptions created in the constructor.
Option Compare Text
Option Explicit On

Public MustInherit Class ClassDatenordnerBenutzer

    Public actDatenordnerZugriff As ClassDatenordnerZugriff
    Public actBenutzer As ClassBenutzer = Nothing
    ''' <summary>
    ''' Any non-empty value marks a portal session, which getDefRecht and loadPropertiesEx then
    ''' treat as write protected.
    ''' </summary>
    Public actIDAdressePortalUser As String = ""

    Public actLizenzReadOnly As Boolean
    Public actLokalOptions As ClassApplOptions
    Public actGlobalDbOptions As ClassApplOptions
    Public actGlobalUserOptions As ClassApplOptions

    Sub New(datenordnerZugriff As ClassDatenordnerZugriff, lizenzReadOnly As Boolean, benutzer As ClassBenutzer, Optional IDPortalBenutzer As String = "")
        Try
            actDatenordnerZugriff = datenordnerZugriff
            actLizenzReadOnly = lizenzReadOnly
            actBenutzer = benutzer
            actIDAdressePortalUser = IDPortalBenutzer

            ' Created last, after the fields are set, because each store receives Me.
            actLokalOptions = New ClassApplOptions(Me, ClassApplOptions.typOption.optionLokal)
            actGlobalDbOptions = New ClassApplOptions(Me, ClassApplOptions.typOption.optionDBGlobal)
            actGlobalUserOptions = New ClassApplOptions(Me, ClassApplOptions.typOption.optionUserGlobal)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Public Function getObjektDefinition(IDObjekt As String, Optional mitMeldung As Boolean = True) As ClassObjektDefinition
        ' Not wrapped in Try, so a failure in the masks lookup reaches the caller.
        getObjektDefinition = actDatenordnerZugriff.actMasken.getObjektDefinition(IDObjekt, mitMeldung)
    End Function


    ''' <summary>
    ''' Returns Nothing when the definition is unknown, auswahl matches none of the four cases, the
    ''' chosen set is Nothing, or an error occurs. Otherwise it returns a list, possibly empty.
    ''' </summary>
    Public Function loadPropertiesEx(IDObjekt As String, auswahl As propertyAuswahl) As ClassDbRecordList
        Dim liste As New ClassDbRecordList
        Dim eigenschaften As Collection = Nothing
        loadPropertiesEx = Nothing

        Try
            Dim def As ClassObjektDefinition = getObjektDefinition(IDObjekt)
            If def Is Nothing Then Exit Function

            Select Case auswahl
                Case propertyAuswahl.alle
                    eigenschaften = def.getDefaultEigenschaften
                Case propertyAuswahl.formular
                    eigenschaften = def.getFormularEigenschaften
                Case propertyAuswahl.kurzinfo
                    eigenschaften = def.getKurzinfoEigenschaften
                Case propertyAuswahl.relationen
                    eigenschaften = def.getRelationenEigenschaften

            End Select
            If eigenschaften Is Nothing Then Exit Function

            For Each eigenschaft As ClassObjektEigenschaft In eigenschaften
                Dim r As ClassEigenschaftRecht = getEigenschaftRecht(def, eigenschaft)
                ' Fields the user may not open are left out of the list entirely.
                If r.getRechtÖffnen Then
                    ' Works on a copy so the two added values do not change the record held by the
                    ' field definition.
                    Dim c As ClassDbRecord = eigenschaft.actRecord.copy
                    ' Licence and portal write protection apply as in getDefRecht; chat objects
                    ' stay writable, as saveRecordEx skips the rights check for them.
                    c.setValueEx("actChangeRecht", r.getRechtÄndern AndAlso (def.isChatObjekt OrElse Not (actLizenzReadOnly Or actIDAdressePortalUser <> "")))
                    c.setValueEx("actIsStandardSystemFeld", eigenschaft.actIsStandardSystemFeld)

                    liste.Add(c)
                End If
            Next
            loadPropertiesEx = liste

        Catch ex As Exception
            showError(ex)
        End Try
    End Function


    Public Function getEigenschaftRecht(def As ClassObjektDefinition, eigenschaft As ClassObjektEigenschaft) As ClassEigenschaftRecht
        getEigenschaftRecht = Nothing
        Try
            ' With no user set, the call fails inside the Try and the result is Nothing after
            ' showError.
            getEigenschaftRecht = actBenutzer.getEigenschaftRecht(def, eigenschaft)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function


    Public Function getDefRecht(def As ClassObjektDefinition) As ClassRechtInclSel
        getDefRecht = Nothing
        Try

            ' Asks for rights including group inheritance; a Nothing def or a failure there gives
            ' Nothing, which the next branch turns into full rights.
            getDefRecht = actBenutzer.getDefRecht(def, True)
            If getDefRecht Is Nothing Then
                Dim r As New ClassRecht(typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt, typRecht.erlaubt)
                getDefRecht = New ClassRechtInclSel("", r, "")
            Else
                If getDefRecht.checkErbenVorhanden Then
                    ' The object returned may be the one cached in ClassRechte, so it is copied
                    ' before erbenErsetzen to avoid altering what later callers receive.
                    getDefRecht = getDefRecht.copy
                    getDefRecht.erbenErsetzen(typRecht.erlaubt)
                End If
            End If

            ' Copied again for the same reason before setSchreibschutz. For example, a Nothing def
            ' in a read-only licence first gets full rights and then write protection on the copy.
            If actLizenzReadOnly Or actIDAdressePortalUser <> "" Then
                getDefRecht = getDefRecht.copy
                getDefRecht.actRecht.setSchreibschutz()
            End If

        Catch ex As Exception
            showError(ex)
            ' Nothing after an error makes each of the four getRecht helpers below return False.
            getDefRecht = Nothing
        End Try

    End Function


    Public Function getRechtEinfügen(def As ClassObjektDefinition) As Boolean
        getRechtEinfügen = False

        Try
            Dim r As ClassRechtInclSel = getDefRecht(def)
            If r Is Nothing Then Exit Function

            ' Only typRecht.erlaubt counts; any other value, such as immerVerboten, gives False.
            getRechtEinfügen = r.actRecht.actInsert = typRecht.erlaubt

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getRechtÖffnen(def As ClassObjektDefinition) As Boolean
        getRechtÖffnen = False
        Try
            Dim r As ClassRechtInclSel = getDefRecht(def)
            If r Is Nothing Then Exit Function

            getRechtÖffnen = r.actRecht.actOpen = typRecht.erlaubt

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getRechtÄndern(def As ClassObjektDefinition) As Boolean
        getRechtÄndern = False
        Try
            Dim r As ClassRechtInclSel = getDefRecht(def)
            If r Is Nothing Then Exit Function

            getRechtÄndern = r.actRecht.actChange = typRecht.erlaubt

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getRechtLöschen(def As ClassObjektDefinition) As Boolean
        getRechtLöschen = False
        Try
            Dim r As ClassRechtInclSel = getDefRecht(def)
            If r Is Nothing Then Exit Function

            getRechtLöschen = r.actRecht.actDelete = typRecht.erlaubt

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Admins always get the plain data folder. Other users get their remote folder appended after
    ''' a backslash when one is set, for example "D:\Daten" and "Team1" give "D:\Daten\Team1".
    ''' Without a user set, the result stays at the data folder, because the failure occurs after
    ''' the first assignment.
    ''' </summary>
    Public Function getZugriffHauptordner() As String
        getZugriffHauptordner = ""
        Try
            getZugriffHauptordner = actDatenordnerZugriff.actDatenOrdner
            If Not actBenutzer.actIsAdmin Then

                If actBenutzer.actRemoteZugriffsOrdner <> "" Then
                    getZugriffHauptordner = getZugriffHauptordner & "\" & actBenutzer.actRemoteZugriffsOrdner
                End If

            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function


    ''' <summary>
    ''' The option methods are thin forwards without Try, so errors from the option stores reach the
    ''' caller.
    ''' </summary>
    Public Function getGlobalDbOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        getGlobalDbOption = actGlobalDbOptions.getOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    Public Function setGlobalDbOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, wert As Object) As Boolean
        setGlobalDbOption = actGlobalDbOptions.setOption(abschnitt, feld, datentyp, wert)
    End Function


    Public Function delGlobalDbOption(abschnitt As String, feld As String) As Boolean
        delGlobalDbOption = actGlobalDbOptions.delOption(abschnitt, feld)
    End Function


    ''' <summary>
    ''' Uses this class's own user-global store, a different object from
    ''' ClassBenutzer.actGlobalUserOptions.
    ''' </summary>
    Public Function getGlobalUserOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        getGlobalUserOption = actGlobalUserOptions.getOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    Public Function setGlobalUserOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, wert As Object) As Boolean
        setGlobalUserOption = actGlobalUserOptions.setOption(abschnitt, feld, datentyp, wert)
    End Function


    Public Function getLokalOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        getLokalOption = actLokalOptions.getOption(abschnitt, feld, datentyp, standard, immerNeuLaden)
    End Function

    Public Function setLokalOption(abschnitt As String, feld As String, datentyp As dbFeldTyp, wert As Object) As Boolean
        setLokalOption = actLokalOptions.setOption(abschnitt, feld, datentyp, wert)
    End Function


End Class
