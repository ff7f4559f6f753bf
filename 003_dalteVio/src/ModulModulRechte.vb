Option Compare Text
Option Explicit On
Option Strict On

Imports elteTra

Public Module ModulModulRechte

    ''' <summary>
    ''' holt die Module-Rechte der aufrufenden Benutzergruppe 
    ''' wenn diese keine Admin-Rechte hat!!
    ''' </summary>
    ''' <param name="dbInterface">Datenbank-Interface aus der Authentifizierung</param>
    ''' <param name="IDBenutzerGruppe">ID der (aufrufenden obersten) Benutzergruppe</param>
    ''' <param name="modulFilter">der Filtertyp</param>
    ''' <param name="modulListe">Liste der IDModule</param>
    ''' <param name="record">falls eine unzureichende Berechtigung gemeldet wurde: der Record des letzten Bedingungs-Feldes</param>
    ''' <param name="para">optional: das ClassParameter-Objekt falls eins bereits vorhanden ist</param>
    ''' <returns>true, wenn Berechtigung vorhanden, false wenn nicht</returns>
    ''' <remarks></remarks>
    Public Function getModulRechte(ByVal dbInterface As ClassDatenbank,
                                   ByVal IDBenutzerGruppe As String,
                                   ByRef modulFilter As optionUserFilter,
                                   ByRef modulListe As Collection,
                                   Optional ByRef record As ClassDbRecord = Nothing,
                                   Optional ByRef para As ClassParameter = Nothing) As Boolean
        Dim ret As Boolean = False

        Try

            Dim fields, parentGroup As String

            'Feldbezeichnungen setzen
            fields = "system_ID,IDparent_user_group,options"

            'Module-Filter ermitteln
            If Not dbInterface.loadRecord(record, "Users_Groups", IDBenutzerGruppe, fields, "system_ID", dbFeldTyp.typText, False) Then Exit Function

            'Parameter-Object zur Auswertung holen
            para = New ClassParameter(nzStr(record.getValue("options", True)), "")

            'Liste und Filter ausgeben
            modulListe = listeToCollection(nzStr(para.getPara("Module", "ModulListe", dbFeldTyp.typText, "")), ",", False, dbFeldTyp.typText, True)
            modulFilter = CType(para.getPara("Module", "ModulFilter", dbFeldTyp.typGanzeZahl, optionUserFilter.noFilter), optionUserFilter)

            'Filter auswerten
            Select Case modulFilter
                Case optionUserFilter.groupFilter
                    'für den Admin sind alle Module sichtbar bzw. zugänglich
                    modulListe = Nothing
                    modulFilter = optionUserFilter.filter
                    parentGroup = nzStr(record.getValue("IDparent_user_group", True))
                    If parentGroup = "" Then Exit Function
                    If getModulRechte(dbInterface, parentGroup, modulFilter, modulListe) = False Then Exit Function

            End Select

            ret = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' prüft, ob für den Benutzer das Modul zur Aufrufzeit berechtigt ist
    ''' </summary>
    ''' <param name="dbInterface">NUR HIER wird das Stamm-Datenbank-Interface verwendet, weil Benutzer- und Modulverwaltung in der Stammdaten-Datenbank sind!</param>
    ''' <param name="benutzer">der zu prüfende Benutzer</param>
    ''' <param name="IDModul">die ID des zu prüfenden Moduls</param>
    ''' <returns>true, wenn das Modul aufrufbar ist, false wenn nicht</returns>
    ''' <remarks></remarks>
    Public Function doGetModulRecht(ByVal dbInterface As ClassDatenbank,
                                    ByVal benutzer As ClassBenutzer,
                                    ByVal IDModul As Integer) As Boolean
        Dim modulListe As Collection = Nothing
        Dim modulFilter As optionUserFilter = optionUserFilter.noFilter
        Dim rec As ClassDbRecord = Nothing
        doGetModulRecht = False

        Try

            'bei Admn ist das Modul immer frei
            If IDModul = 0 Or benutzer.actIsAdmin Then doGetModulRecht = True : Exit Function

            If getModulRechte(dbInterface, benutzer.actID, modulFilter, modulListe, rec) = False Then Exit Function

            'Filter auswerten
            Select Case modulFilter

                Case optionUserFilter.noFilter
                    doGetModulRecht = True

                Case optionUserFilter.groupFilter, optionUserFilter.filter
                    doGetModulRecht = Not modulListe.Contains(CStr(IDModul))

            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return doGetModulRecht
    End Function

    ''' <summary>
    ''' ermittelt alle Zusatz-Module, die verboten sind
    ''' </summary>
    ''' <param name="kundennummer"></param>
    ''' <param name="applListe"></param>
    ''' <param name="programmDb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getModuleStandardVerboten(kundennummer As String, applListe As String, Optional programmDb As ClassDatenbank = Nothing) As Collection
        Dim modulListe As Collection = Nothing
        getModuleStandardVerboten = Nothing

        Try

            If programmDb Is Nothing AndAlso actProgrammDatenbank Is Nothing Then Exit Function
            If programmDb Is Nothing Then programmDb = actProgrammDatenbank.actPrgDbInterface
            Dim bedingung As String = appendBedingung("standardVerboten", getModulZusatzFilter(kundennummer, applListe, True), "AND")
            Dim coll As ClassDbRecordList = programmDb.loadRecords("Additional_Modules", bedingung, "ID", "", 0)
            If coll Is Nothing Then Exit Function
            modulListe = New Collection
            Dim modulID As String

            For Each record As ClassDbRecord In coll

                modulID = nzStr(record.getValue("ID", True))
                modulListe.Add(modulID, modulID)

            Next

            getModuleStandardVerboten = modulListe

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Module
