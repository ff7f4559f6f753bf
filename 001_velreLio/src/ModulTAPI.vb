' Connects the application to telephony through the AddTapi library: initTapi reads the TAPI
' options, stores a device ID resolved from a configured device name, and creates the shared
' ClassTelefon in actGlobalTapi. telefonNummerWählen dials through that object. findTelNummer
' turns a phone number into an address ID by building SQL conditions over the configured phone
' fields. initTapi must run before the other two, because dialing uses actGlobalTapi and
' findTelNummer reads its own-area-code value. Failures go to ModulMeldung.showError.
Option Compare Text

Imports Traysoft.AddTapi
Imports dalteVio
Imports elteTra

Public Module ModulTAPI
    '##################################################################################################################
    '### globale API Groups / Translations

    Public actGlobalTapi As ClassTelefon

    Public Sub initTapi()
        Dim aktiv As Boolean
        Dim DeviceID As Long
        Dim DeviceName As String = ""
        Dim Identify As Boolean
        Dim Prefix As String
        Dim wählAdresse As String
        Dim deviceIndex As Integer
        Dim objname As String = "TAPI"
        Try
            Dim zuBestimmenDeviceID As Boolean = True
            Dim useDevceName As Boolean = actOptionsAllgemein.getOption(objname, "useDeviceName", ModulDatentypen.dbFeldTyp.typJaNein, False)
            Dim regKeyDeviceIDVorhanden As Boolean = actOptionsAllgemein.checkRegKeyVorhanden(objname, "DeviceID")
            ' A device name is read when it is configured for use or when a device ID has already
            ' been stored.
            If useDevceName = True Or regKeyDeviceIDVorhanden Then
                DeviceName = nzStr(actOptionsAllgemein.getOption(objname, "Device", ModulDatentypen.dbFeldTyp.typText, ""))
                ' The name is resolved only while no DeviceID key exists. After the ID is stored,
                ' later starts skip the line scan.
                If DeviceName <> "" And regKeyDeviceIDVorhanden = False Then
                    ' The TAPI session is shut down, licensed and reopened to list the lines, then
                    ' closed again once the scan is done.
                    TapiApp.Shutdown()
                    setTapiSerial()
                    TapiApp.Initialize("")
                    For Each line As TapiLine In TapiApp.Lines
                        ' Option Compare Text makes this name match case-insensitive, and the
                        ' first matching line wins. If no line matches, DeviceID stays 0 and 0 is
                        ' stored.
                        If line.Name = DeviceName Then
                            DeviceID = line.PermanentID
                            Exit For
                        End If
                    Next
                    TapiApp.Shutdown()
                    actOptionsAllgemein.setOption(objname, "DeviceID", ModulDatentypen.dbFeldTyp.typWährung, DeviceID)
                    zuBestimmenDeviceID = False
                End If
            End If

            aktiv = actOptionsAllgemein.getOption(objname, "Active", ModulDatentypen.dbFeldTyp.typJaNein, False)

            ' When inactive, actGlobalTapi keeps its previous value, which is Nothing on the first
            ' call.
            If Not aktiv Then Exit Sub

            Dim debugtapi As Boolean = actOptionsAllgemein.getOption(objname, "debug", ModulDatentypen.dbFeldTyp.typJaNein, False)

            actGlobalTapi = New ClassTelefon(debugtapi)

            ' Defaults to -1 when no ID has been stored.
            DeviceID = actOptionsAllgemein.getOption(objname, "DeviceID", ModulDatentypen.dbFeldTyp.typWährung, -1)
            wählAdresse = nzStr(actOptionsAllgemein.getOption(objname, "wählAdresse", ModulDatentypen.dbFeldTyp.typText, ""))
            deviceIndex = nzInt(actOptionsAllgemein.getOption(objname, "DeviceIndex", ModulDatentypen.dbFeldTyp.typGanzeZahl, 1))
            Identify = actOptionsAllgemein.getOption(objname, "Identify", ModulDatentypen.dbFeldTyp.typJaNein, True)
            Prefix = nzStr(actOptionsAllgemein.getOption(objname, "Prefix", ModulDatentypen.dbFeldTyp.typText, ""))

            ' With useDeviceName set, the line is chosen by name and the stored ID is not used.
            If useDevceName Then
                actGlobalTapi.initTapi(aktiv, DeviceName, Identify, Prefix, wählAdresse)
            Else
                actGlobalTapi.initTapi(aktiv, DeviceID, Identify, Prefix, wählAdresse)
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Sub telefonNummerWählen(nummer As String)
        Try
            Dim objname As String = "TAPI"
            ' Dialing does nothing unless TAPI is active, and it otherwise depends on initTapi
            ' having set actGlobalTapi.
            If actOptionsAllgemein.getOption(objname, "Active", ModulDatentypen.dbFeldTyp.typJaNein, False) = False Then
                Exit Sub
            End If
            ' Stripping special characters defaults to on and dropping the country prefix defaults
            ' to off.
            Dim cutSpecialCharacters As Boolean = actOptionsAllgemein.getOption(objname, "cutSpecialCharacters", ModulDatentypen.dbFeldTyp.typJaNein, True)
            Dim landesVorwahlBeimWählenAbscheiden As Boolean = actOptionsAllgemein.getOption(objname, "landesVorwahlBeimWählenAbscheiden", ModulDatentypen.dbFeldTyp.typJaNein, False)

            actGlobalTapi.telefonNummerWählen(nummer, cutSpecialCharacters, landesVorwahlBeimWählenAbscheiden)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Function findTelNummer(ByVal applikation As ClassApplikation, ByVal telNummer As String) As String
        Dim feldWert As String = ""
        Dim delimiterStart As String = ""
        Dim delimiterEnde As String = ""
        Dim memberBedingung As String
        Dim feldBoundOn As String
        Dim record As ClassObjektRecord
        Dim recordset As ClassObjektRecordset
        Dim defAdresse As ClassObjektDefinition
        Dim defMember As ClassObjektDefinition
        Dim landesVorwahl As String
        Dim bedingungTelNummer As String
        Dim id As Object = Nothing
        ' The result is the system_ID of the first matching record, or "" when nothing matches or
        ' an error occurs.
        findTelNummer = ""
        Try
            telNummer = dalteVio.ModulTelefon.telefonNummerBereinigen(telNummer, True, True)
            If telNummer = "" Then Exit Function
            ' Quotes are doubled because the number is placed inside SQL string literals below.
            telNummer = Replace(telNummer, "'", "''")
            Dim defMemberType As ClassObjektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektEigenschaften, True)
            If defMemberType Is Nothing Then Exit Function
            defAdresse = applikation.getObjektDefinition(ModulObjTypConst.IDObjektAdressen, True)
            If defAdresse Is Nothing Then Exit Function
            landesVorwahl = dalteVio.ModulTelefon.landesVorwahlBestimmen()
            Dim eigeneVorwahl As String = Replace(actGlobalTapi.actEigeneVorwahl, "'", "''")
            ' The candidates are the number itself and the number behind the country prefix
            ' without its first two characters. For example, with prefix "0049" and number
            ' "30123", the list is '30123', '4930123'.
            bedingungTelNummer = "'" & telNummer & "', '" & Mid(landesVorwahl, 3) & telNummer & "'"
            ' An own area code adds two more candidates, the area code plus the number with and
            ' without the shortened country prefix.
            If eigeneVorwahl <> "" Then
                bedingungTelNummer &= ", '" & eigeneVorwahl & telNummer & "', '" & Mid(landesVorwahl, 3) & eigeneVorwahl & telNummer & "'"
            End If
            Dim defTelefon As ClassObjektDefinition
            If telNummer.Length <= 3 Then
                'man kann als Notruftaste und Servicenummern auswählen,
                'als Nummer eintragen, diese zusätzlich zu suchen
                defTelefon = applikation.getObjektDefinition(ModulObjTypConst.IDObjektMitarbeiterVermittler, True)
            Else
                defTelefon = defAdresse
            End If
            If defTelefon Is Nothing Then Exit Function
            ' Limits the property records to those belonging to the address definition or its
            ' derivations, and yields "1=0" when there are none.
            Dim feldNameIDAdresse As String = getObjektFilterAbleitungen(defAdresse, "IDObject")
            ModulSql.getQuote(delimiterStart, delimiterEnde)
            memberBedingung = "system_delete_at IS NULL AND IDcommand=" & 1 & " AND " & feldNameIDAdresse
            ' Each active property record with IDcommand 1 supplies a bound_on column name, and
            ' those columns are searched for the number.
            recordset = applikation.loadRecords(defMemberType, "bound_on", memberBedingung, "", 0, True, ModulObjTypConst.deleteAuswahl.nurAktive, Nothing, Nothing)
            If recordset Is Nothing OrElse recordset.Count = 0 Then Exit Function
            memberBedingung = ""
            For Each record In recordset
                feldBoundOn = delimiterStart & nzStr(record.getValue("bound_on")) & delimiterEnde
                If memberBedingung <> "" Then
                    memberBedingung &= " OR "
                End If
                ' Each column is normalised by the database function aBFunctionTelNrBereinigen and
                ' compared with the candidate list. The per-column tests are joined with OR.
                memberBedingung &= "dbo.aBFunctionTelNrBereinigen(" & feldBoundOn & ", 1, " & landesVorwahl & ") IN (" & bedingungTelNummer & ")"
            Next
            record = Nothing
            memberBedingung = appendBedingung(memberBedingung, "system_delete_at is null", "AND")
            If applikation.dlookupSel(defTelefon, "system_ID", memberBedingung, id, Nothing, "", ModulObjTypConst.deleteAuswahl.nurAktive) = False Then Exit Function
            feldWert = nzStr(id)
            ' If no record matches, active communication records whose type contains "Telefon" are
            ' searched, and their IDAdresse is returned.
            If feldWert = "" Then
                defMember = applikation.getObjektDefinition(ModulObjTypConst.IDObjektKommunikationsdaten, True)
                memberBedingung = "system_delete_at IS NULL AND PATINDEX('%Telefon%', Typ)>0 AND dbo.aBFunctionTelNrBereinigen(Daten, 1," & landesVorwahl & ") IN (" & bedingungTelNummer & ")"
                record = Nothing
                If applikation.dlookupSel(defMember, "IDAdresse", memberBedingung, id, Nothing, "", ModulObjTypConst.deleteAuswahl.nurAktive) = False Then Exit Function
                feldWert = nzStr(id)
            End If
            Return feldWert
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

    Private Function getObjektFilterAbleitungen(ByVal def As ClassObjektDefinition, ByVal feld As String) As String
        Dim idString As String
        Dim ctlOB As Collection
        Dim defAbl As ClassObjektDefinition
        idString = ""
        ' Stays "1=0", a condition that matches nothing, when there are no derivations or an error
        ' occurs.
        getObjektFilterAbleitungen = "1=0"
        Try
            ctlOB = ModulObjektDefinitionEx.getAllAbleitungen(def)
            If ctlOB Is Nothing OrElse ctlOB.Count = 0 Then
                Exit Function
            End If
            For Each defAbl In ctlOB
                If idString <> "" Then
                    idString &= ","
                End If
                ' For example, derivations with IDs A and B produce "IDObject IN ('A','B')" for
                ' feld "IDObject".
                idString &= "'" & defAbl.actIDObjekt & "'"
            Next
            Return feld & " IN (" & idString & ")"
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

End Module
