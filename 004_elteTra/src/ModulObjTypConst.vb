''' <summary>
''' Program-wide constants and enumerations: object, group and application IDs, system column names,
''' folder names, demo access settings and version dates. checkVersion compares actDbVersion and
''' actSQLAssemblyVersion for exact equality, so changing either changes which data folders are
''' accepted. getTempOrdner builds its default folder from actTempOrdner, and getProgrammInstallID
''' treats ProgrammInstallIDSupport specially.
''' </summary>
Public Module ModulObjTypConst

    ''' <summary>
    ''' getProgrammInstallID keeps an installation ID equal to this value even when the recorded
    ''' machine differs from the current one.
    ''' </summary>
    Public Const ProgrammInstallIDSupport As String = "valranor-support"

    ' Demo-Zugang
    Public Const demoServerAdresse As String = "server.demo.example"
    Public Const demoServerPort As Integer = 50002
    Public Const demoWindowsBenutzer As String = "demo"
    Public Const demoWindowsKennwort As String = "<DEMO_WINDOWS_PASSWORD>"
    Public Const demoModulKennwort As String = "<DEMO_MODULE_PASSWORD>"

    Public Const prgVersion As Double = 17
    Public Const aBSqlInstanz As String = "valranor2008"

    Public Const demoDataZipOrdner As String = "DemoDataZipFiles"
    Public Const demoMasterDatenordner As String = "D:\brimeVex\Daten_Master"
    Public Const demoDatenHauptordner As String = "D:\brimeVex Interessenten"

    Public Const defaultMaxHistorie As Integer = 4

    ''' <summary>
    ''' Values start at 1, so a variable left at its default of 0 holds no named member.
    ''' </summary>
    Public Enum startUpdateTyp As Integer
        keinUpdate = 1 ' main WIzard wird nicht gestartet
        updateErforderlich = 2 ' main WIzard wird gestartet, falls kein  mobile Client oder webservice gestartet werden soll
    End Enum


    ''' <summary>
    ''' undefiniert is -1, so an uninitialised variable (0) reads as nurVater, not undefiniert.
    ''' </summary>
    Public Enum typAbgleichBereich
        undefiniert = -1
        nurVater = 0
        vaterOderGlobal = 1
        immerGlobal = 2
        nurVaterUndObjekt = 3
    End Enum

    ''' <summary>
    ''' Numbers are explicit and leave gaps, with 6, 7 and 10 to 19 unused. 0 is no member, so an
    ''' unset variable matches none of them.
    ''' </summary>
    Public Enum eigenschaftTyp As Integer
        Standard = 1
        Objekt = 2
        Kodierung = 3
        Relation = 4 ' wird dies wirklich benötigt??
        Funktion = 5 ' wird aus anderen Eigenschaften errechnet
        Bild = 8 ' wird dies wirklch benötigt??
        Recht = 9
        Eigenschaft = 20
    End Enum

    ''' <summary>
    ''' kein is 0 and is therefore also the value of an unset variable.
    ''' </summary>
    Public Enum typKundenportal As Integer
        kein = 0
        lesen = 1
        Mitteilungen = 2
    End Enum

    ''' <summary>
    ''' Same names as in typRecht but different numbers: erben is 2 here and 3 there. A numeric cast
    ''' therefore turns this erben into typRecht.immerVerboten, which is also 2.
    ''' </summary>
    Public Enum typPortalStandardRecht As Integer
        verboten = 0
        erlaubt = 1
        erben = 2
    End Enum
    ''' <summary>
    ''' gesperrt is 0 and is therefore the value of an unset status.
    ''' </summary>
    Public Enum typPortalStatus As Integer
        gesperrt = 0
        registrierungOffen = 1
        registrierungBeantragt = 2
        freigeschaltet = 3
    End Enum

    ''' <summary>
    ''' Status der Zeile in einer Datentabelle oder einem Langtext
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum typEditStatus As Integer
        ''' <summary>
        ''' offen is 0 and is therefore the value of an unset status.
        ''' </summary>
        offen = 0
        edit = 1
        locked = 2
        verboten = 3

    End Enum

    ''' <summary>
    ''' AllesErlaubt is 0, so an unset variable reads as AllesErlaubt.
    ''' </summary>
    Public Enum typDefaultRecht As Integer
        AllesErlaubt = 0
        AllesVerboten = 1
        AdminAllesSonstNurLesen = 2

    End Enum

    ''' <summary>
    ''' Explicit numbers with many gaps. befehlKeiner is 0 and is therefore the value of an unset
    ''' command.
    ''' </summary>
    Public Enum typBefehl As Integer
        befehlKeiner = 0
        befehlTelefon = 1
        befehlInternet = 2
        befehlEMail = 3

        befehlTexteditor = 4

        befehlDateiÖffnen = 8

        befehlDatumOld = 9

        befehlOrdnerAuswahl = 15
        ' gemeinsamer Ordner aus mehreren Dokumenten soll ausgewählt werden, es wird also nicht direkt editiert


        befehlDatensatzAnzeigen = 16 ' Datensatz mit der GUID soll angezeigt werden

        befehlDateiAuswahl = 17


        befehlArchivDateiÖffnen = 18

        befehlBildEinfügen = 19

        befehlTapiTreiberWählen = 21
        befehlWIADeviceWählen = 22
        befehlFarbeAuswählen = 24
        befehlSparteAuswählen = 25
        befehlKennwortAnzeigen = 27
        befehlNeuerAutoWert = 29
        befehlEntwurfLöschen = 30
        befehlKommunikation = 32 ' per Telefon, EMail ...
        befehlIBANBerechnen = 33

        befehlTWAINDeviceWählen = 34
        TestWizard = 35 ' nur in Applikation "16"
    End Enum

    ''' <summary>
    ''' Value 1 is unassigned, and checkAndFilter, being 0, is the value of an unset variable.
    ''' </summary>
    Public Enum typCheckRecht As Integer
        checkAndFilter = 0 ' Zellen vorher filtern, die ohne eigenen Schreibzugriff verboten sind
        noCheckAndNoFilter = 2
    End Enum

    ''' <summary>
    ''' undefiniert is 0 and is therefore the value of an unset status.
    ''' </summary>
    Public Enum typImportStatus As Integer
        undefiniert = 0
        neuEinfügen = 1
        aktualisieren = 2
        keineAktion = 3
        Duplikat = 4
        Veraltet = 5
    End Enum

    ''' <summary>
    ''' As in typImportStatus, undefiniert is 0 and is the value of an unset variable.
    ''' </summary>
    Public Enum typImportZuordnungsStatus As Integer
        undefiniert = 0
        direkt = 1
        indirekt = 2
    End Enum

    ''' <summary>
    ''' formular, kurzinfo and relationen use the separate bits 1, 2 and 4. alle is 0, so it can't
    ''' be tested with a bit mask. Without a Flags attribute, ToString of a combination such as 3
    ''' gives the number.
    ''' </summary>
    Public Enum propertyAuswahl
        alle = 0
        formular = 1
        kurzinfo = 2
        relationen = 4
    End Enum

    ''' <summary>
    ''' rechtErben treats erben as taking the father's right and lets an immerVerboten father
    ''' override the son. nichtErlaubt is 0 and is therefore the value of an unset right.
    ''' </summary>
    Public Enum typRecht As Integer
        nichtErlaubt = 0
        erlaubt = 1
        immerVerboten = 2
        erben = 3
        unbekannt = 4
    End Enum

    ''' <summary>
    ''' The values 2, 4 and 16 are separate bits, and undefiniert is 0.
    ''' </summary>
    Public Enum typStatusCheck As Integer
        undefiniert = 0
        checkReleasedValue = 2
        checkCheckedValue = 4
        checkStatistikValue = 16
    End Enum

    ''' <summary>
    ''' unbekannt is 0 and is therefore the value of an unset status.
    ''' </summary>
    Public Enum statusTabelleTyp As Integer
        unbekannt = 0
        nichtVorhanden = 1
        vorhandenAktuell = 2
    End Enum

    ' irgendwo im System abgespeichert!
    ' auch überall löschen ...
    Public Enum optionUserFilter
        keineAngabe = 0
        groupFilter = 1
        noFilter = 2
        filter = 3
    End Enum

    ''' <summary>
    ''' alle is 0 and is therefore the value of an unset choice.
    ''' </summary>
    Public Enum deleteAuswahl As Integer
        alle = 0
        nurAktive = 1
        nurGelöschte = 2
    End Enum

    ''' <summary>
    ''' Starts at 1, so an unset variable (0) holds no named member.
    ''' </summary>
    Public Enum typeSupportAufschaltung As Integer
        Nein = 1
        ja = 2
    End Enum

    Public Enum typRechtAktion
        öffnen = 0
        ändern = 1
        ''' <summary>
        ''' öffnen is 0 and is therefore the value of an unset action.
        ''' </summary>
        löschen = 2
        einfügen = 3
    End Enum


    ''' <summary>
    ''' objektübergreifende Systemvariablen
    ''' </summary>
    ''' <remarks></remarks>
    Public Const system_ID As String = "system_ID"
    ''' <summary>
    ''' Column-name strings are used as written, so system_changes_field holds "system_changes"
    ''' without the suffix.
    ''' </summary>
    Public Const system_changes_field As String = "system_changes"
    Public Const system_IDObject As String = "system_idObject"
    Public Const system_lock_IDcomputer As String = "system_lock_IDcomputer"
    Public Const system_lock_info As String = "system_lock_info"
    Public Const system_last_change_IDUser As String = "system_last_change_IDUser"
    Public Const system_last_change_at As String = "system_last_change_at"
    Public Const system_last_change_info As String = "system_last_change_info"
    Public Const system_created_at As String = "system_created_at"
    Public Const system_created_iduser As String = "system_created_iduser"
    Public Const system_delete_at As String = "system_delete_at"
    Public Const system_id_replication As String = "system_id_replication"

    Public Const system_IDUserGroupOwner As String = "system_IDUserGroupOwner"

    Public Const system_ImportDestID As String = "system_ImportDestID"
    Public Const system_ImportStatus As String = "system_ImportStatus"
    Public Const system_ImportZuordnungStatus As String = "system_ImportZuordnungStatus"

    Public Const systemRights As String = "systemRights"

    Public Const systemStatus As String = "systemStatus"
    Public Const systemStatusDate As String = "systemStatusDate"
    Public Const systemPortalChangeRequest As String = "systemPortalChangeRequest"


    ''' <summary>
    ''' Object IDs are strings, so numeric-looking IDs such as "-8" match only as identical text;
    ''' "-08" would not match.
    ''' </summary>
    Public Const IDObjektSystem As String = "0"
    Public Const IDObjektAutoValues As String = "-342432733"
    Public Const IDObjektGruppenBenutzer As String = "43957379"
    Public Const IDObjektBenutzer As String = "43957381"
    Public Const IDObjektGruppen As String = "43957380"
    Public Const IDObjektRechte As String = "546121324"
    ''' <summary>
    ''' Some IDs are GUID text and others are signed-number text. Both share the string type, so
    ''' nothing in the type tells the two forms apart.
    ''' </summary>
    Public Const IDObjektFeldRechte As String = "7798dd2f-a973-434d-bc35-4f5d37948398"
    Public Const IDObjektFavoriten As String = "-111994576"
    Public Const IDObjektClipboard As String = "51a999c9-8fcb-4758-a9bd-5b6865f72641"


    Public Const IDObjektObjekte As String = "984577711"

    Public Const IDObjektEigenschaften As String = "104"
    Public Const IDObjektListen As String = "673634654"
    Public Const IDObjektListenEinträge As String = "103"

    Public Const IDObjektDokumente As String = "-8"

    Public Const IDObjektAdressen As String = "523458883"
    Public Const IDObjektKundenAktive As String = "96357322"
    Public Const IDObjektKundenArchiv As String = "-1443203457"
    Public Const IDObjektInteressenten As String = "1067356201"
    Public Const IDObjektSonstigeAdressen As String = "1067417396"
    Public Const IDObjektStandardAdressen As String = "-6"
    Public Const IDObjektWPA As String = "1067934670"
    Public Const IDObjektAgenturenAktive As String = "366304453"
    Public Const IDObjektAgenturenArchiv As String = "-334245042"
    Public Const IDObjektMitarbeiterVermittler As String = "-62"
    Public Const IDObjektMitarbeiterVermittlerAktive As String = "253453361"
    Public Const IDObjektMitarbeiterVermittlerArchiv As String = "1279061588"
    Public Const IDObjektVerweise As String = "1067350695"
    Public Const IDObjektAufgabenTermine As String = "-58"
    Public Const IDObjektAufgaben As String = "-674684322"
    Public Const IDObjektTermine As String = "-674684323"
    Public Const IDObjektTerminKategorien As String = "7711bfbd-ac5c-4ce3-960d-a021782799cc"
    Public Const IDObjektTermineOffen As String = "-674684324"
    Public Const IDObjektAufgabenOffen As String = "-674684326"
    Public Const IDObjektTermineErledigt As String = "-674684325"
    Public Const IDObjektAufgabenErledigt As String = "-674684327"
    Public Const IDObjektTerminTeilnehmer As String = "9943d86d-8248-4394-a358-2eeed3ad0af8"

    Public Const IDObjektGesprächsnotizen As String = "1071501372"

    Public Const IDObjektChatNachrichten As String = "19fa45f4-ba10-4f4c-a23b-21c31fd35eb5"
    Public Const IDObjektChatGruppen As String = "3ba01069-f37c-4fd1-9a53-b9723cd1987b"
    Public Const IDObjektChatBenutzer As String = "3d9d644d-5bb2-4968-a1c1-ea93a47294ef"
    Public Const IDObjektChatBenutzerGruppen As String = "7717a8b0-d124-4c73-9886-e126e00c85c1"

    Public Const IDObjektKommunikationsdaten As String = "11899860-701c-4ccc-be65-0fa185b7fdd8"

    Public Const IDObjektVerträge As String = "-5"
    Public Const IDObjektVerträgeAktive As String = "-54346245"
    Public Const IDObjektVerträgeArchiv As String = "-54346246"

    Public Const IDObjektSchäden As String = "-57"
    Public Const IDObjektBankverbindungen As String = "-7"

    Public Const IDObjektSpezielleVertragsdaten As String = "-1441388921"

    ' Module
    Public Const IDModulChat As Integer = 30

    ' Temp-Ordner
    Public Const actTempOrdner As String = "valranor15"

    ' Ordner für gespeicherte Daten
    Public Const constStylesOrdner As String = "Styles"
    ''' <summary>
    ''' Folder names are single names without path separators.
    ''' </summary>
    Public Const constMakrosOrdner As String = "Makros"
    Public Const constArchivOrdner As String = "Archiv"
    Public Const constVorlagenOrdner As String = "Briefe"

    Public Const constSerienbriefOrdner As String = "Serienbriefe"
    Public Const constAbfragenOrdner As String = "Abfragen"
    Public Const constProvFormelnOrdner As String = "Provisionsformeln"
    Public Const constProvAufteilungOrdner As String = "Provisions-Aufteilungen"

    Public Const constNotizenOrdner As String = "Notiz-Texte"

    ' in der DB war das mal so: Sonst Verbote aufheben
    Public Const IDGruppeEntwickler As String = "developers"
    Public Const IDGruppeAdmins As String = "admins"
    Public Const IDGruppeBenutzer As String = "users"
    Public Const IDGruppeStandard As String = "standard"

    ' Direkter Datenzugriff über Kundenportal
    Public Const IDGruppeKundenportal As String = "kundenportal"

    ' Zugriffsrechte für nicht angemeldete Gruppe
    Public Const IDGruppeBasis As String = "root"

    ''' <summary>
    ''' Application IDs are numeric text, like the numeric object IDs.
    ''' </summary>
    Public Const IDApplikationSystem As String = "4"
    Public Const IDApplikationBasis As String = "250"

    ''' <summary>
    ''' Datum, ab dem die letzten Änderungen an Sonderrechten wiederhergestellt werden (Nach einer Datenrückgabe via DeltaCopy)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const wiederherstellenOhneWeitergabe As DateTime = #1/1/1800#

    ''' <summary>
    ''' Datum, bis zu dem die letzten Änderungen an usergroups, users und Rechten gelöscht werden (Nach einer Datenrückgabe via DeltaCopy)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const löschenOhneWeitergabe As DateTime = #1/2/1800#

    ''' <summary>
    ''' Version des valranor Webservice Interface als Datum
    ''' </summary>
    ''' <remarks></remarks>
    Public Const actInterfaceVersion As Date = #5/27/2015#

    ''' <summary>
    ''' Version der mobilen Clients
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly actMobileVersion As Date = New Date(2016, 2, 15, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' aktuelle Version der Datenbank der Daten-Ordner als Datum
    ''' </summary>
    ''' <remarks></remarks>
    Public Const actDbVersion As Date = #10/1/2015#

    ''' <summary>
    ''' Version der sql assembly als Datum
    ''' </summary>
    ''' <remarks></remarks>
    Public Const actSQLAssemblyVersion As Date = #5/27/2015#

End Module
