' Brings a SQL Server database schema up to the version this module targets, driven by the
' database_version date stored in the Info table. datenbankStrukturAnpassen reads that date, runs
' datenbankStrukturAnpassenHistorisch and then its own date-guarded blocks in ascending order. It
' writes the target date back only after every block has succeeded. The blocks are built from
' small helpers that look up the catalog before sending ALTER, CREATE, DROP or sp_rename, so a run
' that stopped part way can be repeated. Most helpers return False on failure and pass exceptions
' to showError, and callers stop at the first False. Under Option Compare Text, VB string
' comparisons with =, <> and Select Case in this module ignore case.
Option Compare Text

Imports elteTra
Imports elteTra.ModulDatentypen
Imports System.ServiceModel
Imports System.ServiceProcess

''' <summary>
''' Holds no fields of its own. Every member works only on the database object, field dictionaries
''' and progress object passed to it. Order matters only where one step needs a table, column or
''' index that an earlier step creates.
''' </summary>
Public Module ModulStrukturUpdate

    ''' <summary>
    ''' führt alle nötigen Struktur-Anpassungen für ein Datenbank-Update durch
    ''' </summary>
    ''' <param name="dbUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function datenbankStrukturAnpassen(dbUser As elteTra.ClassMSSQLDatenbank, fortschritt As elteTra.ClassFortschritt) As Boolean
        Dim dummyParameter As New ClassParameter("", "")
        ' Receives the Info record from loadRecordSel. The same object is changed with setValue at
        ' the end and handed to dbUser.update, so whatever else was loaded into it is written back
        ' along with the new version.
        Dim recInfo As ClassDbRecord = Nothing

        ' Every Exit Function below leaves this False, which the caller takes as a failed update.
        ' Only the assignment after the Info write sets True.
        datenbankStrukturAnpassen = False

        Try
            ' If the Info record can't be loaded, the function gives up before showing the notice
            ' or changing anything. Without the stored version there is no way to decide which
            ' blocks are still pending.
            If Not dbUser.loadRecordSel(recInfo, "Info", "", "*", False, "") Then Exit Function
            ' The stored date is converted implicitly to DateTime. Every block compares it with
            ' strict less-than, so a block whose date equals the stored version counts as already
            ' done. A value the conversion rejects throws, and the Catch reports it with the
            ' result still False.
            Dim dbVersion As DateTime = recInfo.getValue("database_version", True)
            ' Read here but used only inside datenbankStrukturAnpassenHistorisch. There, one
            ' application ID value switches on an extra data copy in Data_Verträge.
            Dim IDApplikation As String = nzStr(recInfo.getValue("IDapplication", True))

            ' Only an exact match skips the update. Any other stored value goes through all steps,
            ' including a date later than this one. In that case every block is skipped because
            ' its date is not greater, and database_version ends up set to this date, actDbVersion
            ' (1 October 2015).
            If dbVersion = actDbVersion Then
                datenbankStrukturAnpassen = True
                Exit Function
            End If

            ' Reached only after the early exit for an up-to-date database. Users therefore see
            ' the notice once per real update, before the first schema change.
            aBMsgBox("Mit diesem Update werden Änderungen an der SQL-Datenbank vorgenommen." & vbNewLine &
                     "Sollten Sie Notebook-, Filial-Versionen oder Internet-Arbeitsplätze einsetzen, führen Sie dort unbedingt auch ein Online-Update durch.", "", "", "", False, System.Windows.MessageBoxImage.None, False)

            ' nur dieser Code enthält Abfragen auf die db-Version
            ' deshalb diese Funktion vollständig durchlaufen lassen
            If Not datenbankStrukturAnpassenHistorisch(dbUser, dbVersion, IDApplikation, fortschritt) Then Exit Function

            ' One dictionary variable serves every table definition below. Before each new
            ' definition it is either replaced with a New instance or emptied with Clear. This is
            ' needed because insertTabelle and insertNewSystemfelder take every entry in it, and
            ' Dictionary.Add throws on a key that is already present.
            Dim newFields As Dictionary(Of String, ClassFeld)

            ' Each block runs when the stored version is older than the block's date. The blocks
            ' are ordered by ascending date, so a database several versions behind passes through
            ' every later block in one run, in the order the changes were introduced. For example,
            ' a stored date between the second and third block dates skips the first two blocks
            ' and runs all the rest. Later blocks can therefore rely on tables and columns that
            ' earlier blocks create.
            If dbVersion < #12/10/2013# Then
                fortschritt.update(0, "Dokumenten-Tabelle anpassen ...", 0)
                ' Sent without a presence check, unlike the insertColumn calls. A missing
                ' Data_Dokumente table or Dateninfo column makes execute report failure and stops
                ' the update here. On a repeated run the column already has this type and the
                ' statement is simply sent again.
                Dim sql As String = "ALTER TABLE Data_Dokumente ALTER COLUMN Dateninfo nvarchar(255)"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Bankverbindungen-Tabelle anpassen ...", 0)
                ' The ten generic Daten columns are added one call at a time. insertColumn skips
                ' any that checkFeldVorhanden already finds, so a repeated run or a partly
                ' upgraded table only gets the ones still missing.
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten1", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten2", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten3", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten4", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten5", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten6", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten7", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten8", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten9", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Bankverbindungen", "Daten10", "nvarchar(50)") Then Exit Function
            End If
            If dbVersion < #01/07/2014# Then
                fortschritt.update(0, "Termin-Tabelle anpassen ...", 0)
                ' Continues the generic columns on Data_Termine with Daten11 to Daten30. Each call
                ' stands alone: an error on one column stops the update with the earlier columns
                ' already in place, and those are skipped next time.
                If Not insertColumn(dbUser, "Data_Termine", "Daten11", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten12", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten13", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten14", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten15", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten16", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten17", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten18", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten19", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten20", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten21", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten22", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten23", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten24", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten25", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten26", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten27", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten28", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten29", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Daten30", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Produkte-Tabelle anpassen ...", 0)
                ' Each new column is followed by an insertFormField call naming that column, so
                ' the column exists in the database before the form entry that refers to it. The
                ' first argument here is an object ID given as a literal string rather than a
                ' named constant.
                If Not insertColumn(dbUser, "Data_Produkte", "provisionsArt", "int") Then Exit Function
                If Not insertFormField(dbUser, "-274622228", "provisionsArt", "tax", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "unterschrift", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektMitarbeiterVermittler, "unterschrift", "GläubigerID", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                ' The two empty argument slots keep nullErlaubt True and einschränkung empty, and
                ' the trailing True asks for an index. The result is ALTER TABLE Data_Verträge ADD
                ' syncField nvarchar(255), followed by createIndex with index name syncField
                ' unless checkIndexVorhanden already finds one.
                If Not insertColumn(dbUser, "Data_Verträge", "syncField", "nvarchar(255)", , , True) Then Exit Function

                fortschritt.update(0, "Dokumenten-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Dokumente", "BezugIDObjekt", "nvarchar(50)", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Dokumente", "BezugIDInstanz", "nvarchar(50)", , , True) Then Exit Function
            End If
            If dbVersion < #03/05/2014# Then
                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "objektFeld", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Indizes in Dokumenten-Tabelle anlegen ...", 0)
                ' These indexes cover the BezugIDInstanz and BezugIDObjekt columns added in the
                ' previous block. Because blocks run in date order, a database older than both
                ' gets the columns first and the indexes right after in the same run. createIndex
                ' looks the index up by name and sends nothing when it is there.
                If Not createIndex(dbUser, "Data_Dokumente", "BezugIDInstanz") Then Exit Function
                If Not createIndex(dbUser, "Data_Dokumente", "BezugIDObjekt") Then Exit Function
            End If
            If dbVersion < #04/02/2014# Then
                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "Daten11", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten12", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten13", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten14", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten15", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten16", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten17", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten18", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten19", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Daten20", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Zusatz-Daten-Tabelle anpassen ...", 0)
                ' Data_User_DatenAllgemein gains the generic columns Daten71 to Daten100, thirty
                ' calls in all. As with every insertColumn call, each is skipped when present, and
                ' the first reported failure stops the update.
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten71", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten72", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten73", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten74", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten75", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten76", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten77", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten78", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten79", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten80", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten81", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten82", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten83", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten84", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten85", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten86", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten87", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten88", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten89", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten90", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten91", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten92", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten93", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten94", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten95", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten96", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten97", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten98", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten99", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Daten100", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Provisions-Tabellen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "ErhöhungAbMonat", "int") Then Exit Function
                If Not insertFormField(dbUser, "356783759", "ErhöhungAbMonat", "abMonat", Nothing, False, True, "Online-Update") Then Exit Function
            End If
            If dbVersion < #05/21/2014# Then
                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "Daten16", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten17", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten18", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten19", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten20", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten21", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten22", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten23", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten24", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten25", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten26", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten27", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten28", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten29", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Daten30", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Rechte-Tabelle anpassen ...", 0)
                ' A bit column that disallows NULL needs a value for rows already in the table, so
                ' the named default goes into the same statement. The statement becomes ALTER
                ' TABLE User_Rights ADD AuswahllistenAlleDatensätze bit NOT NULL CONSTRAINT
                ' DF_User_Rights_AuswahllistenAlleDatensätze DEFAULT ((0)). SQL Server fills
                ' existing rows with the default when a NOT NULL column with a default is added,
                ' so every row starts at 0.
                If Not insertColumn(dbUser, "User_Rights", "AuswahllistenAlleDatensätze", "bit", False, "DF_User_Rights_AuswahllistenAlleDatensätze DEFAULT ((0))") Then Exit Function

                fortschritt.update(0, "Buchungen-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Buchungen", "Beitragsstand", "datetime") Then Exit Function
                If Not insertFormField(dbUser, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "Beitragsstand", "SollBetrag", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Info-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "info", "IDMasterBestand", "nvarchar(50)") Then Exit Function
                ' Writes one fixed literal into IDMasterBestand of every Info row, with no WHERE
                ' clause. Running it again writes the same value, so the block stays repeatable.
                ' If execute reports failure, the update stops here with the column already added.
                If Not dbUser.execute("update Info set IDMasterBestand = 'weihnachtsmann'", True, "Update auf Info-Tabelle fehlgeschlagen!", True) Then Exit Function
            End If
            If dbVersion < #07/31/2014# Then
                fortschritt.update(0, "Tabelle Objects anpassen ...", 0)
                If Not insertColumn(dbUser, "Objects", "PortalStandardRecht", "int") Then Exit Function

                fortschritt.update(0, "Tabelle Termin-Teilnehmer anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_TerminTeilnehmer", "erledigtAm", "datetime", , , True) Then Exit Function
                If Not insertFormField(dbUser, IDObjektTerminTeilnehmer, "erledigtAm", "IDAdresse", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Tabelle Users_Groups anpassen ...", 0)
                If Not insertColumn(dbUser, "Users_Groups", "StandardNeuBesitzer", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Tabelle Data_ProvisionDefinitionsAgencies anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "VermÜber100ProzErlaubt", "bit", False, "DF_Data_ProvisionDefinitionsAgencies_VermÜber100ProzErlaubt DEFAULT ((0))") Then Exit Function

                fortschritt.update(0, "Tabelle Data_User_DatenAllgemein anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_User_DatenAllgemein", "Notizen2", "nvarchar(max)") Then Exit Function

                fortschritt.update(0, "Tabelle Data_Dokumente anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Dokumente", "KundenportalGelesenAm", "datetime", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Dokumente", "DateiGröße", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektDokumente, "DateiGröße", "orgFileName", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Dokumente", "ExterneID", "nvarchar(255)", , , True) Then Exit Function
                If Not insertFormField(dbUser, IDObjektMitarbeiterVermittler, "ExterneID", "Status", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Tabelle Data_Adressen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "WebStatus", "int") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "WebStatusDatum", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "WebSystemBenutzer", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "WebOneTimeKey", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "Terminfarbe", "int") Then Exit Function
                If Not insertFormField(dbUser, IDObjektMitarbeiterVermittler, "Terminfarbe", "GläubigerID", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Feldgrößen anpassen ...", 0)
                ' updateColumn changes the type only of columns that exist and does nothing for a
                ' missing one. These calls widen text columns, for example
                ' Properties.relation_selection to nvarchar(max). Because nullErlaubt stays True,
                ' no NOT NULL is appended to these ALTER COLUMN statements.
                If Not updateColumn(dbUser, "Properties", "relation_selection", "nvarchar(max)") Then Exit Function
                If Not updateColumn(dbUser, "Properties", "image_index", "nvarchar(255)") Then Exit Function
                If Not updateColumn(dbUser, "Objects", "image_index", "nvarchar(255)") Then Exit Function
                If Not updateColumn(dbUser, "Data_Adressen", "Name", "nvarchar(255)") Then Exit Function

                ' First use of the shared dictionary when this block runs. The later blocks each
                ' create their own New instance before adding, so none of them depends on what is
                ' left in this one.
                newFields = New Dictionary(Of String, ClassFeld)

                fortschritt.update(0, "Neue Systemfelder einfügen ...", 0)
                ' These four definitions are added to existing tables by the call below.
                ' insertSystemfelder lists the same four names for tables created from now on, so
                ' old and new tables end up with the same system columns.
                newFields.Add("systemRights", New ClassFeld("systemRights", "nvarchar(255)", True, True, "", False))
                newFields.Add("systemStatus", New ClassFeld("systemStatus", "int", True, True, "", False))
                newFields.Add("systemStatusDate", New ClassFeld("systemStatusDate", "datetime", True, False, "", False))
                newFields.Add("systemPortalChangeRequest", New ClassFeld("systemPortalChangeRequest", "xml", True, False, "", False))
                ' insertNewSystemfelder walks every base table that has system_idObject and adds
                ' only those of the four columns it lacks. A False from it, including one caused
                ' by the progress object, ends the update before the new tables below are created.
                If Not insertNewSystemfelder(dbUser, newFields, fortschritt) Then Exit Function

                ' Cleared because insertSystemfelder adds systemRights, systemStatus,
                ' systemStatusDate and systemPortalChangeRequest itself. Left in the dictionary,
                ' those keys would make its Add calls throw. insertSystemfelder would report that
                ' through showError and leave its remaining system columns out.
                newFields.Clear()
                insertSystemfelder(newFields)
                newFields.Add("Name", New ClassFeld("Name", "nvarchar(50)", True, False, "", False))
                newFields.Add("Farbe", New ClassFeld("Farbe", "int", True, False, "", False))
                ' If Data_TerminKategorien already exists, insertTabelle returns True without
                ' comparing its columns with the dictionary. A table created in an earlier run
                ' keeps whatever structure it has.
                If Not insertTabelle(dbUser, "Data_TerminKategorien", newFields) Then Exit Function

                newFields.Clear()
                insertSystemfelder(newFields)
                newFields.Add("IDSender", New ClassFeld("IDSender", "nvarchar(50)", True, True, "", False))
                newFields.Add("IDEmpfänger", New ClassFeld("IDEmpfänger", "nvarchar(50)", True, True, "", False))
                newFields.Add("Nachricht", New ClassFeld("Nachricht", "nvarchar(max)", True, False, "", False))
                newFields.Add("SendeDatum", New ClassFeld("SendeDatum", "datetime", True, True, "", False))
                newFields.Add("LeseDatum", New ClassFeld("LeseDatum", "datetime", True, True, "", False))
                newFields.Add("VorgangsNr", New ClassFeld("VorgangsNr", "nvarchar(50)", True, True, "", False))
                ' Data_Nachrichten is created here and dropped again by the next-but-one block,
                ' which replaces it with Data_ChatNachrichten. A database older than both blocks
                ' creates and removes it within the same run.
                If Not insertTabelle(dbUser, "Data_Nachrichten", newFields) Then Exit Function

                newFields.Clear()
                insertSystemfelder(newFields)
                newFields.Add("anrufendeNummer", New ClassFeld("anrufendeNummer", "nvarchar(50)", True, False, "", False))
                newFields.Add("AnrufZeitpunkt", New ClassFeld("AnrufZeitpunkt", "datetime", True, True, "", False))
                newFields.Add("GesprächsDauer", New ClassFeld("GesprächsDauer", "datetime", True, False, "", False))
                newFields.Add("angerufeneNummer", New ClassFeld("angerufeneNummer", "nvarchar(50)", True, True, "", False))
                newFields.Add("IDAdresse", New ClassFeld("IDAdresse", "nvarchar(50)", True, False, "", False))
                newFields.Add("EinAusgehend", New ClassFeld("EinAusgehend", "int", True, True, "", False))
                If Not insertTabelle(dbUser, "Data_Anrufe", newFields) Then Exit Function
            End If
            ' Every table that insertNewSystemfelder treats as a data table gets
            ' system_ImportZuordnungStatus. Tables created by insertTabelle in this run already
            ' have it, because insertSystemfelder lists it, and are skipped by the column check.
            If dbVersion < #10/01/2014# Then
                fortschritt.update(0, "Neues Systemfeld einfügen ...", 0)
                newFields = New Dictionary(Of String, ClassFeld)
                newFields.Add("system_ImportZuordnungStatus", New ClassFeld("system_ImportZuordnungStatus", "int", True, True, "", False))
                If Not insertNewSystemfelder(dbUser, newFields, fortschritt) Then Exit Function
            End If
            If dbVersion < #11/12/2014# Then
                fortschritt.update(0, "Tabelle für Chat-Benutzer anlegen ...", 0)
                newFields = New Dictionary(Of String, ClassFeld)
                insertSystemfelder(newFields)
                newFields.Add("Name", New ClassFeld("Name", "nvarchar(255)", True, True, "", False))
                newFields.Add("Mitglieder", New ClassFeld("Mitglieder", "nvarchar(max)", True, False, "", False))
                newFields.Add("LetzteZugriffe", New ClassFeld("LetzteZugriffe", "nvarchar(max)", True, False, "", False))
                newFields.Add("ChatStatusDatum", New ClassFeld("ChatStatusDatum", "datetime", True, True, "", False))
                newFields.Add("ChatStatus", New ClassFeld("ChatStatus", "int", True, True, "", False))
                newFields.Add("IDGruppenAdmin", New ClassFeld("IDGruppenAdmin", "nvarchar(50)", True, True, "", False))
                If Not insertTabelle(dbUser, "Data_ChatBenutzerGruppen", newFields) Then Exit Function

                fortschritt.update(0, "Tabelle für Chat-Nachrichten anlegen ...", 0)
                ' dropTabelle removes the old message table together with its rows when it is
                ' present, and returns True when it is absent. The rows are not copied into
                ' Data_ChatNachrichten, which is created empty below.
                If Not dropTabelle(dbUser, "Data_Nachrichten") Then Exit Function
                newFields.Clear()
                insertSystemfelder(newFields)
                newFields.Add("IDSender", New ClassFeld("IDSender", "nvarchar(50)", True, True, "", False))
                newFields.Add("IDEmpfänger", New ClassFeld("IDEmpfänger", "nvarchar(50)", True, True, "", False))
                newFields.Add("Nachricht", New ClassFeld("Nachricht", "nvarchar(max)", True, False, "", False))
                newFields.Add("SendeDatum", New ClassFeld("SendeDatum", "datetime", True, True, "DF_Data_ChatNachrichten_SendeDatum DEFAULT getdate()", False))
                newFields.Add("LeseDatum", New ClassFeld("LeseDatum", "datetime", True, True, "", False))
                newFields.Add("BezugIDInstanz", New ClassFeld("BezugIDInstanz", "nvarchar(50)", True, False, "", False))
                newFields.Add("BezugIDObjekt", New ClassFeld("BezugIDObjekt", "nvarchar(50)", True, False, "", False))
                If Not insertTabelle(dbUser, "Data_ChatNachrichten", newFields) Then Exit Function

                fortschritt.update(0, "Tabelle für Eigenschaften anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "formelJS", "nvarchar(max)") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "not_is_rtf_memo", "bit", False, "DF_Properties_is_rtf_memo DEFAULT ((0))") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "listsystem_orderBy", "nvarchar(255)") Then Exit Function

                fortschritt.update(0, "Tabelle für Standardadressen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "empfehlungsgeber", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektStandardAdressen, "empfehlungsgeber", "InteresseAn", Nothing, False, True, "Online-Update") Then Exit Function
            End If

            ' This block bundles several unrelated changes under one date guard. Each step checks
            ' for itself, so the whole block can run again after a failure part way through.
            If dbVersion < #06/02/2015# Then
                fortschritt.update(0, "Tabelle für Formulare/Abfragen anlegen ...", 0)
                newFields = New Dictionary(Of String, ClassFeld)
                insertSystemfelder(newFields)
                newFields.Add("Daten", New ClassFeld("Daten", "nvarchar(max)", True, False, "", False))
                newFields.Add("IDObjekt", New ClassFeld("IDObjekt", "nvarchar(50)", True, True, "", False))
                newFields.Add("Info", New ClassFeld("Info", "nvarchar(128)", True, False, "", False))
                newFields.Add("schreibschutz", New ClassFeld("schreibschutz", "bit", True, False, "DF_Data_FormulareAbfragen_schreibschutz DEFAULT ((0))", False))
                If Not insertTabelle(dbUser, "Data_FormulareAbfragen", newFields) Then Exit Function

                ' hänge Einschränkungen nach Localisierung an creaTable an
                fortschritt.update(0, "Tabellen für Chat anpassen ...", 0)
                ' Runs only when the table exists; AndAlso then calls insertEinschränkung, which
                ' adds nothing if a key constraint with this name is found. insertTabelle also
                ' names its primary key PK_ followed by the table name. For a chat table created
                ' there with a primary-key field, the call therefore finds the name and leaves the
                ' table alone. A missing table skips both calls and the block goes on.
                If dbUser.checkTabelleVorhanden("Data_ChatNachrichten", "") AndAlso Not insertEinschränkung(dbUser, "Data_ChatNachrichten", "PK_Data_ChatNachrichten", "PRIMARY KEY CLUSTERED (system_ID) WITH( STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]") Then Exit Function
                If dbUser.checkTabelleVorhanden("Data_ChatBenutzerGruppen", "") AndAlso Not insertEinschränkung(dbUser, "Data_ChatBenutzerGruppen", "PK_Data_ChatBenutzerGruppen", "PRIMARY KEY CLUSTERED (system_ID) WITH( STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]") Then Exit Function

                ' 3.10 / Version 1.5.4831.29454
                fortschritt.update(0, "Tabelle für temp. GDV-Import anlegen ...", 0)
                ' A fresh dictionary instead of Clear. New gives an empty set before
                ' insertSystemfelder fills it, and nothing from the chat table definitions carries
                ' over.
                newFields = New Dictionary(Of String, ClassFeld)
                insertSystemfelder(newFields)
                newFields.Add("IDHauptzeile", New ClassFeld("IDHauptzeile", "nvarchar(50)", True, True, "", False))
                newFields.Add("satzart", New ClassFeld("satzart", "nvarchar(50)", True, True, "", False))
                newFields.Add("vunummer", New ClassFeld("vunummer", "nvarchar(50)", True, True, "", False))
                newFields.Add("sparte", New ClassFeld("sparte", "nvarchar(50)", True, True, "", False))
                newFields.Add("vertragsnummer", New ClassFeld("vertragsnummer", "nvarchar(50)", True, True, "", False))
                newFields.Add("vermittlernummer", New ClassFeld("vermittlernummer", "nvarchar(50)", True, True, "", False))
                newFields.Add("satznummer", New ClassFeld("satznummer", "int", True, True, "", False))
                newFields.Add("adressKennzeichen", New ClassFeld("adressKennzeichen", "nvarchar(50)", True, True, "", False))
                newFields.Add("zielID", New ClassFeld("zielID", "nvarchar(50)", True, False, "", False))
                newFields.Add("gdvZeile", New ClassFeld("gdvZeile", "nvarchar(max)", True, False, "", False))
                ' Data_TempGDVDaten is created here. The next block extends it with insertColumn
                ' and needs this table to exist by the time it runs.
                If Not insertTabelle(dbUser, "Data_TempGDVDaten", newFields) Then Exit Function

                ' 3.10 / Version 1.5.4561.26731
                fortschritt.update(0, "Neue System-Felder einfügen ...", 0)
                newFields = New Dictionary(Of String, ClassFeld)
                ' Only the two creation columns go to existing tables here. insertSystemfelder
                ' already lists both, so tables created by insertTabelle in this run are passed
                ' over by the column checks.
                newFields.Add("system_created_at", New ClassFeld("system_created_at", "datetime", True, True, "", False))
                newFields.Add("system_created_iduser", New ClassFeld("system_created_iduser", "nvarchar(50)", True, True, "", False))
                If Not insertNewSystemfelder(dbUser, newFields, fortschritt) Then Exit Function
                ' Runs only after the columns exist. It passes the two new names,
                ' system_IDUserGroupOwner and the progress object to
                ' felderInAlleFormularSortierungenEinfügen; a False from it stops the update like
                ' every other step.
                If Not felderInAlleFormularSortierungenEinfügen(dbUser, {"system_created_iduser", "system_created_at"}, "system_IDUserGroupOwner", Nothing, fortschritt) Then Exit Function

                ' 3.10 / Version 1.5.4494.21813
                fortschritt.update(0, "Tabelle für Standardadressen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "Staatsangehörigkeit", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektStandardAdressen, "staatsangehörigkeit", "nationalität", Nothing, False, True, "Online-Update") Then Exit Function
                fortschritt.update(0, "Tabelle für Verträge anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "BruttoJahresbeitrag", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "BruttoJahresbeitrag", "BeitragInclSt", Nothing, False, True, "Online-Update") Then Exit Function
                fortschritt.update(0, "Tabelle für Agentur-Definitionen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "VertragsBeginnVon", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "VertragsBeginnBis", "datetime") Then Exit Function
            End If

            ' 3.10 / Version 1.5.4881.7176
            If dbVersion < #10/01/2015# Then
                ' These columns extend the table created in the previous block. If that table is
                ' missing, the ALTER TABLE inside insertColumn fails and the update stops here.
                fortschritt.update(0, "Tabelle für temp. GDV-Import anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_TempGDVDaten", "änderungsDatum", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_TempGDVDaten", "IDSatzart", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_TempGDVDaten", "zeilenNr", "int") Then Exit Function
                If Not insertFormField(dbUser, "c4270d52-2837-4391-b3a9-7d8d6c8dc267", "änderungsdatum", "adresskennzeichen", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertFormField(dbUser, "c4270d52-2837-4391-b3a9-7d8d6c8dc267", "IDSatzart", "satzart", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertFormField(dbUser, "c4270d52-2837-4391-b3a9-7d8d6c8dc267", "zeilenNr", "gdvZeile", Nothing, False, True, "Online-Update") Then Exit Function
                fortschritt.update(0, "Tabelle für Favoriten anpassen ...", 0)
                If Not insertColumn(dbUser, "User_Favorites", "abfrage", "nvarchar(max)") Then Exit Function
                ' dbFeldAnpassen sends ALTER COLUMN without any presence check, so this step needs
                ' User_Favorites.name to exist. If execute reports failure, the update stops
                ' before the remaining table changes.
                If Not dbFeldAnpassen(dbUser, "User_Favorites", "name", "nvarchar(255)") Then Exit Function
                fortschritt.update(0, "Tabelle für Dokumente anpassen ...", 0)
                ' Combines all three optional settings: NOT NULL, a named default of 0 and an
                ' index. The statement is ALTER TABLE Data_Dokumente ADD gelesen bit NOT NULL
                ' CONSTRAINT DF_Data_Dokumente_gelesen DEFAULT ((0)), after which createIndex
                ' builds an index called gelesen.
                If Not insertColumn(dbUser, "Data_Dokumente", "gelesen", "bit", False, "DF_Data_Dokumente_gelesen DEFAULT ((0))", True) Then Exit Function
                If Not insertFormField(dbUser, IDObjektDokumente, "gelesen", "info", Nothing, False, True, "Online-Update") Then Exit Function
                fortschritt.update(0, "Tabelle für Verträge anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "zahlBeitrag", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "zahlBeitrag", "beitraginclst", Nothing, False, True, "Online-Update") Then Exit Function
                fortschritt.update(0, "Tabelle für Aufgaben/Termine anpassen ...", 0)
                If Not dbFeldAnpassen(dbUser, "Data_Termine", "Besprechungsort", "nvarchar(255)") Then Exit Function
                fortschritt.update(0, "Tabelle für Schäden anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Schadenort", "nvarchar(255)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Schadenhergang", "nvarchar(MAX)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "SBBetrag", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "SchadennummerVN", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "SachbearbeiterVN", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Ursache", "nvarchar(255)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Verschulden", "nvarchar(50)") Then Exit Function
            End If

            ' neue DB-Version eintragen
            fortschritt.update(0, "Update-Infos eintragen ...", 0)
            ' The new version is written only after every block above has succeeded. Any failure
            ' or exception leaves the old date in Info, so the next run repeats the pending
            ' blocks. Every step therefore has to survive a second run, which is why insertColumn,
            ' createIndex, insertTabelle, dropTabelle and renameObject check for existence first.
            ' actDbVersion must stay equal to the date of the last version block.
            recInfo.setValue("database_version", actDbVersion, True)
            ' Writes the Info record back keyed on its ID column. If this fails, the result stays
            ' False and the stored date is unchanged, so the next run repeats the pending blocks.
            ' Since those blocks are built to run twice, that mostly re-checks structure that is
            ' already there.
            If Not dbUser.update("Info", "ID", recInfo, dbFeldTyp.typText, False) Then Exit Function

            ' Clears the progress display once all work, including the Info write, is done. The
            ' error paths leave before this call.
            fortschritt.reset()
            datenbankStrukturAnpassen = True

        Catch ex As Exception
            ' Any exception from the steps above lands here. showError reports it, the function
            ' result stays False and database_version in Info keeps its old value.
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Adds a set of columns to every base table that has a system_idObject column. It reads the
    ''' table list once, then checks each field per table and calls insertColumn with the field's
    ''' type, nullability, constraint and index settings. The progress object is optional; with
    ''' Nothing the loop runs without counting and without a chance to stop early.
    ''' </summary>
    Public Function insertNewSystemfelder(db As ClassMSSQLDatenbank, felder As Dictionary(Of String, ClassFeld), fortschritt As ClassFortschritt) As Boolean
        Dim count As Integer
        insertNewSystemfelder = False

        Try
            Dim recs As ClassDbRecordList
            ' Requests the TABLES schema collection with a three-element restriction array. New
            ' String(2) declares indexes 0 to 2, all left as Nothing. The filter
            ' TABLE_TYPE<>'VIEW' keeps views out of the list.
            recs = db.getSchemaTable("TABLES", New String(2) {}, "TABLE_NAME", "TABLE_TYPE<>'VIEW'")
            ' A Nothing list means the lookup failed. Returning False here stops the caller before
            ' any column is touched.
            If recs Is Nothing Then Exit Function
            Dim n As Integer = recs.Count
            ' The count set here is the total shown in each message. With 40 tables, the third one
            ' shows "(3/40)" followed by its name.
            If fortschritt IsNot Nothing Then fortschritt.setCount(n)
            For Each rec As ClassDbRecord In recs
                Dim tableName As String = nzStr(rec.getValue("table_name", True))
                If fortschritt IsNot Nothing Then
                    count += 1
                    ' A False from fortschritt.update ends the loop at once and the function
                    ' reports failure. Tables earlier in the list keep their new columns, and the
                    ' next run skips them.
                    If Not fortschritt.update(count, "Neue System-Felder einfügen (" & count & "/" & n & "): " & tableName, 0) Then Exit Function
                End If

                ' Only tables that have system_idObject get the new fields. Tables without it are
                ' passed over unchanged.
                If db.checkFeldVorhanden(tableName, "system_idObject") Then
                    For Each f As ClassFeld In felder.Values
                        ' AndAlso skips insertColumn for a column that checkFeldVorhanden already
                        ' finds. A missing column goes to insertColumn, and its False ends the
                        ' function. For a table that already has one of two requested fields,
                        ' exactly one ALTER TABLE ... ADD is sent.
                        If Not db.checkFeldVorhanden(tableName, f.actFeldname) AndAlso
                            Not insertColumn(db, tableName, f.actFeldname, f.actDatentyp, f.actNULLErlaubt, f.actEinschränkung, f.actIndizieren) Then Exit Function
                    Next
                End If
            Next

            If fortschritt IsNot Nothing Then fortschritt.reset()
            insertNewSystemfelder = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' erstellt einen Index auf der Datenbanktabelle
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="tabelle"></param>
    ''' <param name="feld"></param>
    ''' <param name="indexName"></param>
    ''' <param name="aufsteigendSortieren"></param>
    ''' <param name="eindeutig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function createIndex(db As ClassMSSQLDatenbank, tabelle As String, feld As String, Optional indexName As String = "", Optional aufsteigendSortieren As Boolean = True, Optional eindeutig As Boolean = False) As Boolean

        createIndex = False

        Try
            ' An empty index name falls back to the column name. For example, createIndex(db,
            ' "Data_Termine", "IDSerienmaster") looks for and creates an index called
            ' IDSerienmaster. Callers that need another name, such as the unique index ID on
            ' system_ID, pass it explicitly.
            If indexName = "" Then indexName = feld

            ' The check is by index name on the table, not by indexed column. An index with this
            ' name counts as present even if it covers other columns, and then no statement is
            ' sent.
            If Not db.checkIndexVorhanden(tabelle, indexName) Then

                Dim sql As String = getSQLCreateIndex(tabelle, feld, indexName, aufsteigendSortieren, eindeutig, False)
                If Not db.execute(sql, True, "", True) Then Exit Function
            End If

            createIndex = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Private Function createTrigger(dbInterface As ClassDatenbank, tabelle As String, assemblyZeile As Integer, Optional schema As String = "dbo") As Boolean
        createTrigger = False
        Dim sql As String

        Try
            ' The trigger name is the lower-cased table name behind a prefix: Data_Processes gives
            ' Trigger_data_processes. The same string names the method in the EXTERNAL NAME
            ' clause, so it must match a trigger method in the aBSqlServer.Triggers class of the
            ' server assembly.
            Dim triggerName = "Trigger_" & tabelle.ToLower
            ' Creates a CLR trigger that fires after INSERT and UPDATE. EXTERNAL NAME requires the
            ' assembly to be registered on the server; without it execute reports failure and the
            ' function returns False. There is no existence check for the trigger, and each caller
            ' calls this only right after creating the table in the same branch.
            sql = "CREATE TRIGGER [" & schema & "].[" & triggerName & "] ON [" & schema & "].[" & tabelle & "]  AFTER  INSERT, UPDATE AS EXTERNAL NAME [aBSqlServer].[aBSqlServer.Triggers].[" & triggerName & "]"
            If Not dbInterface.execute(sql, True, "", True) Then Exit Function

            ' The three sp_addextendedproperty calls attach descriptive properties to the new
            ' trigger at schema, table and trigger level. They run only after CREATE TRIGGER
            ' succeeded. If any of them fails, the function returns False with the trigger already
            ' in place.
            sql = "EXEC sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' , @level0type=N'SCHEMA',@level0name=N'" & schema & "', @level1type=N'TABLE',@level1name=N'" & tabelle & "', @level2type=N'TRIGGER',@level2name=N'" & triggerName & "'"
            If Not dbInterface.execute(sql, True, "", True) Then Exit Function
            sql = "EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Trigger1.vb' , @level0type=N'SCHEMA',@level0name=N'" & schema & "', @level1type=N'TABLE',@level1name=N'" & tabelle & "', @level2type=N'TRIGGER',@level2name=N'" & triggerName & "'"
            If Not dbInterface.execute(sql, True, "", True) Then Exit Function
            ' assemblyZeile is concatenated without quotes, so this property value is sent as a
            ' number, unlike the two string values above.
            sql = "EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=" & assemblyZeile & " , @level0type=N'SCHEMA',@level0name=N'" & schema & "', @level1type=N'TABLE',@level1name=N'" & tabelle & "', @level2type=N'TRIGGER',@level2name=N'" & triggerName & "'"
            If Not dbInterface.execute(sql, True, "", True) Then Exit Function

            createTrigger = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' löscht eine benutzerdefinierte Funktion
    ''' </summary>
    ''' <param name="dbInterfaceUser"></param>
    ''' <param name="funktionsName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function dropSqlServerUserDefinedFunction(dbInterfaceUser As elteTra.ClassDatenbank, funktionsName As String) As Boolean
        dropSqlServerUserDefinedFunction = False

        Try
            ' modulVorhanden counts sys.assembly_modules rows whose assembly_method equals the
            ' name, so only CLR-backed modules are detected. When none matches, no DROP is sent
            ' and the function still returns True.
            If modulVorhanden(dbInterfaceUser, funktionsName) Then
                Dim sql As String
                sql = "DROP FUNCTION [dbo].[" & funktionsName & "]"
                If Not dbInterfaceUser.execute(sql, True, "", True) Then Exit Function
            End If

            dropSqlServerUserDefinedFunction = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
    End Function

    Private Function checkDefaultConstraintExists(dbInterface As ClassDatenbank, tabelle As String, spalte As String) As Boolean
        checkDefaultConstraintExists = False
        Dim where As String
        Dim anzahl As Object = Nothing

        Try
            ' OBJECT_ID gives the table's object id and COLUMNPROPERTY with 'ColumnId' gives the
            ' column's id. The filter therefore matches default constraints bound to exactly this
            ' column. For a missing table or column both return NULL, the comparisons match
            ' nothing and the count is 0.
            where = "parent_object_id=OBJECT_ID('" & tabelle & "') AND parent_column_id=COLUMNPROPERTY(OBJECT_ID('" & tabelle & "'),'" & spalte & "','ColumnId')"
            ' dLookupSel puts the COUNT into anzahl. A failed lookup or a Nothing value returns
            ' False, which callers read as no constraint.
            If Not dbInterface.dLookupSel("sys.default_constraints", "COUNT(object_id)", where, anzahl, Nothing, "") Then Exit Function
            If anzahl Is Nothing Then Exit Function
            checkDefaultConstraintExists = nzInt(anzahl) > 0

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Drops every default constraint bound to one column. SQL Server refuses to drop a column
    ''' while a default is bound to it, so callers run this before ALTER TABLE ... DROP COLUMN. The
    ''' filter is the same as in checkDefaultConstraintExists; with no matching rows the loop does
    ''' nothing and the result is True.
    ''' </summary>
    Private Function dropDefaultConstraints(dbInterface As ClassDatenbank, tabelle As String, spalte As String) As Boolean
        dropDefaultConstraints = False

        Try
            Dim where As String = "parent_object_id=OBJECT_ID('" & tabelle & "') AND parent_column_id=COLUMNPROPERTY(OBJECT_ID('" & tabelle & "'),'" & spalte & "','ColumnId')"
            Dim recs As ClassDbRecordList = dbInterface.loadRecords("sys.default_constraints", where, "name", "", 0)
            If recs Is Nothing Then Exit Function
            For Each rec As ClassDbRecord In recs
                Dim constraintName = nzStr(rec.getValue("name", True))
                ' Each constraint name found goes into its own ALTER TABLE ... DROP CONSTRAINT. A
                ' failure stops the loop with the earlier constraints already dropped, and a later
                ' call finds only the remaining ones.
                If Not dbInterface.execute("ALTER TABLE " & tabelle & " DROP CONSTRAINT " & constraintName, True, "", True) Then Exit Function
            Next
            dropDefaultConstraints = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Function modulVorhanden(dbInterface As ClassDatenbank, modulName As String) As Boolean
        modulVorhanden = False
        Dim anzahl As Object = Nothing

        Try
            ' The name is matched against assembly_method, the method name inside the assembly,
            ' not against the object name. A count of 1 or more gives True.
            If Not dbInterface.dLookupSel("sys.assembly_modules", "COUNT(object_id)", "assembly_method='" & modulName & "'", anzahl, Nothing, "") Then Exit Function
            If anzahl Is Nothing Then Exit Function
            modulVorhanden = nzInt(anzahl) > 0

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' Renames a column or index through sp_rename and treats an already existing new name as done.
    ''' A repeated run therefore returns True without calling sp_rename again.
    ''' </summary>
    Private Function renameObject(db As ClassMSSQLDatenbank, tabelle As String, alterName As String, neuerName As String, objekt As String) As Boolean
        renameObject = False

        Try
            ' Under Option Compare Text the cases also match lower-case "column" or "index". Any
            ' other object type skips the check and always sends sp_rename.
            Select Case objekt
                Case "COLUMN"
                    If db.checkFeldVorhanden(tabelle, neuerName) Then
                        renameObject = True
                        Exit Function
                    End If
                Case "INDEX"
                    If db.checkIndexVorhanden(tabelle, neuerName) Then
                        renameObject = True
                        Exit Function
                    End If
            End Select

            Dim sql As String
            ' Builds the call from the dbo-qualified old name and the bare new name.
            ' renameObject(db, "Data_ProvisionDefinitionsAgencies", "APZW", "ZW", "COLUMN") sends
            ' EXECUTE sp_rename N'dbo.Data_ProvisionDefinitionsAgencies.APZW', N'ZW', 'COLUMN'.
            ' The function returns whatever execute returns.
            sql = "EXECUTE sp_rename N'dbo." & tabelle & "." & alterName & "', N'" & neuerName & "', '" & objekt & "'"
            renameObject = db.execute(sql, True, "", True)

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
    End Function


    ''' <summary>
    ''' trägt die Standardfelder aller Tabellen in das Dictionary ein
    ''' </summary>
    ''' <param name="felder"></param>
    ''' <remarks></remarks>
    Public Sub insertSystemfelder(felder As Dictionary(Of String, ClassFeld))

        Try
            ' A Nothing dictionary is ignored and nothing is added.
            If felder Is Nothing Then Exit Sub
            ' These are the standard columns every table created through insertTabelle starts
            ' with. The list includes the columns the update blocks add to existing tables with
            ' insertNewSystemfelder: system_created_at, system_created_iduser,
            ' system_ImportZuordnungStatus, systemRights, systemStatus, systemStatusDate and
            ' systemPortalChangeRequest. New tables therefore need no later top-up. Add throws if
            ' the dictionary already holds one of these keys; showError reports it, and entries
            ' added before the failing one stay in the dictionary.
            felder.Add("system_ID", New ClassFeld("system_ID", "nvarchar(50)", False, True, "", True))
            felder.Add("system_idObject", New ClassFeld("system_idObject", "nvarchar(50)", True, True, "", False))
            felder.Add("system_IDUserGroupOwner", New ClassFeld("system_IDUserGroupOwner", "nvarchar(50)", True, True, "", False))
            felder.Add("system_created_at", New ClassFeld("system_created_at", "datetime", True, True, "", False))
            felder.Add("system_created_iduser", New ClassFeld("system_created_iduser", "nvarchar(50)", True, True, "", False))
            felder.Add("system_delete_at", New ClassFeld("system_delete_at", "datetime", True, True, "", False))
            felder.Add("system_last_change_at", New ClassFeld("system_last_change_at", "datetime", True, True, "", False))
            felder.Add("system_last_change_IDUser", New ClassFeld("system_last_change_IDUser", "nvarchar(50)", True, False, "", False))
            felder.Add("system_last_change_info", New ClassFeld("system_last_change_info", "nvarchar(50)", True, False, "", False))
            felder.Add("system_changes", New ClassFeld("system_changes", "nvarchar(max)", True, False, "", False))
            felder.Add("system_id_replication", New ClassFeld("system_id_replication", "nvarchar(50)", True, False, "", False))
            felder.Add("system_ImportDestID", New ClassFeld("system_ImportDestID", "nvarchar(50)", True, False, "", False))
            felder.Add("system_ImportStatus", New ClassFeld("system_ImportStatus", "smallint", True, True, "", False))
            felder.Add("system_lock_IDcomputer", New ClassFeld("system_lock_IDcomputer", "nvarchar(50)", True, False, "", False))
            felder.Add("system_lock_info", New ClassFeld("system_lock_info", "nvarchar(50)", True, False, "", False))
            felder.Add("system_ImportZuordnungStatus", New ClassFeld("system_ImportZuordnungStatus", "int", True, True, "", False))
            felder.Add("systemRights", New ClassFeld("systemRights", "nvarchar(255)", True, True, "", False))
            felder.Add("systemStatus", New ClassFeld("systemStatus", "int", True, True, "", False))
            felder.Add("systemStatusDate", New ClassFeld("systemStatusDate", "datetime", True, False, "", False))
            felder.Add("systemPortalChangeRequest", New ClassFeld("systemPortalChangeRequest", "xml", True, False, "", False))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a table from a ClassFeld dictionary when it does not exist yet. One pass builds the
    ''' column list from each field's getSQLString and remembers the field marked as primary key.
    ''' The CREATE TABLE is followed by one createIndex call per field marked for indexing.
    ''' </summary>
    Public Function insertTabelle(db As ClassMSSQLDatenbank, tabelle As String, felder As Dictionary(Of String, ClassFeld)) As Boolean
        insertTabelle = False

        Try
            ' An existing table counts as success without comparing its columns to the dictionary.
            ' Changes to a definition therefore only take effect on databases where the table is
            ' still missing.
            If db.checkTabelleVorhanden(tabelle, "") Then
                insertTabelle = True
                Exit Function
            End If

            Dim sql As String, feldString As String = ""
            Dim pk As ClassFeld = Nothing
            ' If several fields are marked as primary key, the last one seen is used. With none
            ' marked, the table gets no key constraint.
            For Each f As ClassFeld In felder.Values
                If f.actPrimärschlüssel Then pk = f

                ' The separator goes before every entry but the first, giving "f1, f2, f3" for
                ' three fields.
                If feldString <> "" Then feldString &= ", "
                feldString &= f.getSQLString
            Next

            sql = "CREATE TABLE [dbo].[" & tabelle & "]" & "(" & feldString

            If pk IsNot Nothing Then
                ' The constraint ends with ON [PRIMARY] and the closing parenthesis of the column
                ' list. With system_ID as key field the statement reads CREATE TABLE
                ' [dbo].[T](columns, CONSTRAINT [PK_T] PRIMARY KEY CLUSTERED ([system_ID] ASC)
                ' WITH (...) ON [PRIMARY]) ON [PRIMARY]. The name PK_ plus table name is the one
                ' the insertEinschränkung calls look for.
                sql &= ", CONSTRAINT [PK_" & tabelle & "] PRIMARY KEY CLUSTERED ([" & pk.actFeldname & "] ASC) WITH (PAD_INDEX=OFF, STATISTICS_NORECOMPUTE=OFF, IGNORE_DUP_KEY=OFF, ALLOW_ROW_LOCKS=ON, ALLOW_PAGE_LOCKS=ON) ON [PRIMARY])"
            Else
                sql &= ")"
            End If

            sql &= " ON [PRIMARY]"                      ' damit wird eine PrimaryKey-Constraint auch als Index angelegt

            If Not db.execute(sql, True, "", True) Then Exit Function

            ' Indexes are made only after the table exists. The key field is left out because its
            ' clustered constraint already gives it an index.
            For Each f As ClassFeld In felder.Values
                If f.actIndizieren And pk IsNot f Then
                    ' createIndex names each index after its column, so a rerun of the caller
                    ' finds them by name.
                    If Not createIndex(db, tabelle, f.actFeldname) Then Exit Function
                End If
            Next

            insertTabelle = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' falls erforderlich wird eine neue Spalte angefügt und indiziert
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="tabelle"></param>
    ''' <param name="spaltenName"></param>
    ''' <param name="datentyp"></param>
    ''' <param name="nullErlaubt"></param>
    ''' <param name="einschränkung"></param>
    ''' <param name="indizieren"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function insertColumn(db As ClassMSSQLDatenbank, tabelle As String, spaltenName As String, datentyp As String, Optional nullErlaubt As Boolean = True, Optional einschränkung As String = "", Optional indizieren As Boolean = False) As Boolean
        insertColumn = False

        Try
            ' The column is added only when checkFeldVorhanden does not find it. An existing
            ' column keeps its current type and nullability, even if they differ from the
            ' arguments.
            If Not db.checkFeldVorhanden(tabelle, spaltenName) Then

                Dim strSQL As String
                ' Example: insertColumn(db, "Properties", "hidden", "bit", False,
                ' "DF_Properties_hidden DEFAULT ((0))") builds ALTER TABLE Properties ADD hidden
                ' bit NOT NULL CONSTRAINT DF_Properties_hidden DEFAULT ((0)). With the defaults,
                ' only the type follows the name. The constraint text must hold both the name and
                ' the constraint body, since this code adds only the word CONSTRAINT.
                strSQL = "ALTER TABLE " & tabelle & " ADD " & spaltenName & " " & datentyp
                If Not nullErlaubt Then strSQL = strSQL & " NOT NULL"
                If einschränkung <> "" Then strSQL = strSQL & " CONSTRAINT " & einschränkung
                If Not db.execute(strSQL, True, "", True) Then Exit Function
            End If

            ' The index step runs whether the column was just added or already there. A column
            ' that exists without its index therefore gets one on a later run.
            If indizieren Then
                If Not db.checkIndexVorhanden(tabelle, spaltenName) Then
                    If Not createIndex(db, tabelle, spaltenName) Then Exit Function
                End If
            End If

            insertColumn = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' wenn erforderlich wird ein Feld angepasst
    ''' </summary>
    ''' <param name="dbUser"></param>
    ''' <param name="tabelle"></param>
    ''' <param name="feld"></param>
    ''' <param name="datentyp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function dbFeldAnpassen(dbUser As elteTra.ClassMSSQLDatenbank, tabelle As String, feld As String, datentyp As String) As Boolean
        dbFeldAnpassen = False

        Try
            Dim strsql As String

            ' No presence check is made and the ALTER COLUMN is always sent. A missing table or
            ' column, or existing data that doesn't fit the new type, makes execute fail and the
            ' function return False. Example: dbFeldAnpassen(dbUser, "User_Favorites", "name",
            ' "nvarchar(255)") sends ALTER TABLE User_Favorites ALTER COLUMN name nvarchar(255).
            strsql = "ALTER TABLE " & tabelle & " ALTER COLUMN " & feld & " " & datentyp
            dbFeldAnpassen = dbUser.execute(strsql, True, "", True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function insertEinschränkung(dbUser As ClassMSSQLDatenbank, tabelle As String, einschränkungsName As String, einschränkungsDefinition As String) As Boolean
        insertEinschränkung = False

        Try
            ' Presence is judged by constraint name only, so a key constraint of that name on any
            ' table stops the ADD. The definition text is not compared.
            If Not checkPKConstraintExists(dbUser, einschränkungsName) Then
                Dim sql As String
                ' For the chat tables this gives ALTER TABLE Data_ChatNachrichten ADD CONSTRAINT
                ' [PK_Data_ChatNachrichten] PRIMARY KEY CLUSTERED (system_ID) WITH (...) ON
                ' [PRIMARY].
                sql = "ALTER TABLE " & tabelle & " ADD CONSTRAINT [" & einschränkungsName & "] " & einschränkungsDefinition
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
            End If

            insertEinschränkung = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Private Function checkPKConstraintExists(dbUser As ClassMSSQLDatenbank, einschränkungsName As String) As Boolean
        checkPKConstraintExists = False
        Dim where As String
        Dim anzahl As Object = Nothing

        Try
            ' KEY_COLUMN_USAGE holds one row per column of each primary key, unique and foreign
            ' key constraint. The count is therefore above 0 for any such constraint with this
            ' name, not only primary keys. A lookup failure returns False, which the caller reads
            ' as missing.
            where = "CONSTRAINT_NAME='" & einschränkungsName & "'"
            If Not dbUser.dLookupSel("INFORMATION_SCHEMA.KEY_COLUMN_USAGE", "COUNT(COLUMN_NAME)", where, anzahl, Nothing, "") Then Exit Function
            checkPKConstraintExists = nzInt(anzahl) > 0

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' ändert den Datentyp und prüft auf Index
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="tabelle"></param>
    ''' <param name="spaltenName"></param>
    ''' <param name="datentyp"></param>
    ''' <param name="nullErlaubt"></param>
    ''' <param name="indizieren"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function updateColumn(db As ClassMSSQLDatenbank, tabelle As String, spaltenName As String, datentyp As String, Optional nullErlaubt As Boolean = True, Optional indizieren As Boolean = False) As Boolean
        updateColumn = False

        Try
            ' A missing column is not created. The function still returns True, so a call against
            ' a table without the column passes as done.
            If db.checkFeldVorhanden(tabelle, spaltenName) Then

                Dim strSQL As String
                strSQL = "ALTER TABLE " & tabelle & " ALTER COLUMN " & spaltenName & " " & datentyp
                If Not nullErlaubt Then strSQL = strSQL & " NOT NULL"
                If Not db.execute(strSQL, True, "", True) Then Exit Function

                ' The index is checked only when the column exists and its type change succeeded.
                ' As in createIndex, the index name is the column name.
                If indizieren Then
                    If Not db.checkIndexVorhanden(tabelle, spaltenName) Then
                        If Not createIndex(db, tabelle, spaltenName) Then Exit Function
                    End If
                End If
            End If

            updateColumn = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Indizes (standard-ID) erstellen bzw. anpassen
    ''' </summary>
    ''' <param name="db"></param>
    ''' <param name="objectVersion"></param>
    ''' <param name="fortschritt"></param>
    ''' <remarks></remarks>
    Public Sub updateIndizes(db As ClassMSSQLDatenbank, objectVersion As DateTime, fortschritt As ClassFortschritt)

        Dim where As String
        Dim records As ClassDbRecordList
        Dim sqlStr As String
        Dim tableName As String, keyField As String
        Dim n As Integer = 0

        Try
            ' Every test inside the loop needs objectVersion to be earlier than this date at most.
            ' At or past it nothing would change, so the method returns before loading the table
            ' list.
            If objectVersion >= #06/08/2015# Then Exit Sub

            ' Tabllen-Indizes aktualisieren
            ' nur bei aktiven und nicht-internen Tabellen
            where = "deactivated=0 AND internal_object=0"
            ' 3.10 V1.4.3609.19662 IDselbsttäugendesPrimärschlüsselfeldKey entfernt
            records = db.loadRecords("Objects", where, "DISTINCT table_name, key_field", "table_name", 0)
            If records Is Nothing Then Exit Sub
            ' fortschritt is used here and in the loop without a Nothing check, so callers must
            ' pass an instance.
            fortschritt.setCount(records.Count)

            For Each rec As ClassDbRecord In records
                tableName = nzStr(rec.getValue("table_name", True))
                keyField = nzStr(rec.getValue("key_field", True))
                n += 1
                fortschritt.update(n, "Indizes für Tabelle '" & tableName & "' anpassen (bitte warten) ...", 0)

                ' löscht u.a. Dubletten in den Daten
                If objectVersion < #06/16/2008# Then
                    ' die folgenden zwei Tabellen werden übersprungen
                    ' Update auf Version 1.3 werden gleich gelöscht
                    ' bei diesem Versions-Update wird einer von 2 Main-Group-Datensätze gelöscht
                    ' Das führt im SR-Abgleichvorgang zu einem mehrere Stunden dauernden Absturz
                    If tableName <> "Data_ProvisionDiscounts" And
                        tableName <> "Data_ProvisionEmployeeAllocation" And keyField <> "" Then
                        ' The primary key is dropped and recreated as NONCLUSTERED on the table's
                        ' key field. The condition above requires a key field, because an empty
                        ' one would leave the key's column list empty. The execute results are not
                        ' tested, so a missing old constraint does not stop the add, and the loop
                        ' moves on to the next table either way.
                        sqlStr = "ALTER TABLE dbo." & tableName & " DROP CONSTRAINT PK_" & tableName
                        db.execute(sqlStr, True, "", True)
                        sqlStr = "ALTER TABLE dbo." & tableName & " ADD " & "CONSTRAINT PK_" & tableName & " PRIMARY KEY NONCLUSTERED (" & keyField & ") WITH (STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY]"
                        db.execute(sqlStr, True, "", True)
                    End If
                End If
                ' AndAlso checks the version first, then the column, then the index, so catalog
                ' lookups happen only for old versions. The createIndex result is not tested; a
                ' table that fails is passed over and the loop continues.
                If objectVersion < #11/03/2010# AndAlso db.checkFeldVorhanden(tableName, "system_IDUserGroupOwner") AndAlso
                   Not db.checkIndexVorhanden(tableName, "system_IDUserGroupOwner") Then
                    createIndex(db, tableName, "system_IDUserGroupOwner")
                End If
                If objectVersion < #06/08/2015# AndAlso db.checkFeldVorhanden(tableName, "system_lock_IDcomputer") AndAlso
                    Not db.checkIndexVorhanden(tableName, "system_lock_IDcomputer") Then
                    createIndex(db, tableName, "system_lock_IDcomputer")
                End If

            Next

            ' Reached only after the loop. An exception skips it and goes to showError.
            fortschritt.reset()

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
    End Sub

    Public Function dropTabelle(db As ClassDatenbank, tabelle As String) As Boolean
        dropTabelle = False

        Try
            ' A missing table counts as already dropped and returns True. DROP TABLE removes the
            ' rows along with the structure.
            If db.checkTabelleVorhanden(tabelle, "") Then
                If Not db.execute("DROP TABLE " & tabelle, True, "", True) Then Exit Function
            End If

            dropTabelle = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' führt historische Struktur-Anpassungen in der Datenbank durch
    ''' muss auskommentiert bleiben, wenn in dieser Installation ein DBv-Update nicht durchgeführt wird (deployment auf Online-Testsystem)
    ''' </summary>
    ''' <param name="dbUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function datenbankStrukturAnpassenHistorisch(dbUser As elteTra.ClassMSSQLDatenbank, databaseVersion As DateTime, IDApplikation As String, fortschritt As ClassFortschritt) As Boolean
        datenbankStrukturAnpassenHistorisch = False

        Try
            Dim sql As String
            Dim records As ClassDbRecordList
            Dim count As Integer

            ' Same pattern as the newer blocks: each block runs when the stored version is older
            ' than its date, in ascending order, and all of them finish before the caller's own
            ' blocks. A version newer than every date here skips straight to True.
            If databaseVersion < #07/22/2008# Then
                fortschritt.update(0, "Feld-Kundennummer anpassen ...", 0)
                ' Sent without a presence check, like the other direct ALTER COLUMN statements in
                ' this function. A failure reported by execute stops the update.
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN Kundennummer nvarchar(50)"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                fortschritt.update(0, "alternative Vertragsnummer einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "alternativeVertragsnummer", "nvarchar(50)") Then Exit Function
            End If
            If databaseVersion < #07/25/2008# Then
                fortschritt.update(0, "Indizes für neue Telefon- und E-Mail-Felder anlegen ...", 0)
                If Not createIndex(dbUser, "Data_Adressen", "MobilTelefonFirma") Then Exit Function
                If Not createIndex(dbUser, "Data_Adressen", "EmailFirma") Then Exit Function
            End If
            If databaseVersion < #09/03/2008# Then
                fortschritt.update(0, "Zusätzliches Notizfeld für Schäden anlegen ...", 0)
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Notizen2", "nvarchar(MAX)") Then Exit Function
                fortschritt.update(0, "Index für Info-Feld in Spezielle Vertragsdaten anlegen ...", 0)
                ' The empty index name falls back to the column name, so this creates an ascending
                ' index named Info on Data_VerträgeSparten.
                If Not createIndex(dbUser, "Data_VerträgeSparten", "Info", "", True) Then Exit Function
            End If
            If databaseVersion < #09/25/2008# Then
                fortschritt.update(0, "Neues Feld in Eigenschaften-Tabelle anlegen ...", 0)
                If Not insertColumn(dbUser, "Properties", "relation_derivation_info", "bit", False, "DF_Properties_relation_derivation_info DEFAULT ((0))") Then Exit Function
            End If
            If databaseVersion < #10/15/2008# Then
                fortschritt.update(0, "Primärschlüssel für Abrechnungen-Tabelle festlegen ...", 0)
                ' The IF EXISTS inside the statement makes the drop repeatable on the server side.
                ' The order matters: first the old index named ID goes, then system_ID becomes NOT
                ' NULL because a primary key column may not allow NULLs. Next a unique ascending
                ' index named ID is created again, and only then is the clustered primary key
                ' added.
                sql = "IF  EXISTS (SELECT * FROM sys.indexes WHERE object_id = OBJECT_ID(N'[dbo].[Data_ProvisionDiscounts]') AND name = N'ID') DROP INDEX [ID] ON [dbo].[Data_ProvisionDiscounts] WITH ( ONLINE = OFF )"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE [dbo].[Data_ProvisionDiscounts] ALTER COLUMN system_ID nvarchar(50) NOT NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                If Not createIndex(dbUser, "Data_ProvisionDiscounts", "system_ID", "ID", True, True) Then Exit Function
                sql = "ALTER TABLE [dbo].[Data_ProvisionDiscounts] ADD CONSTRAINT [PK_Data_ProvisionDiscounts] PRIMARY KEY CLUSTERED ([system_ID] ASC) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Primärschlüssel für Mitarbeiter-Zuordnungen-Tabelle festlegen ...", 0)
                sql = "IF  EXISTS (SELECT * FROM sys.indexes WHERE object_id = OBJECT_ID(N'[dbo].[Data_ProvisionEmployeeAllocation]') AND name = N'ID') DROP INDEX [ID] ON [dbo].[Data_ProvisionEmployeeAllocation] WITH ( ONLINE = OFF )"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE [dbo].[Data_ProvisionEmployeeAllocation] ALTER COLUMN system_ID nvarchar(50) NOT NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                If Not createIndex(dbUser, "Data_ProvisionEmployeeAllocation", "system_ID", "ID", True, True) Then Exit Function
                sql = "ALTER TABLE [dbo].[Data_ProvisionEmployeeAllocation] ADD CONSTRAINT [PK_Data_ProvisionEmployeeAllocation] PRIMARY KEY CLUSTERED ([system_ID] ASC) WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
            End If
            If databaseVersion < #10/24/2008# Then
                fortschritt.update(0, "Indatex-Zuordnungen in Produkt-Tabelle eintragen ...", 0)
                If Not insertColumn(dbUser, "Data_Produkte", "indatexProdukt", "nvarchar(50)") Then Exit Function
            End If
            If databaseVersion < #11/10/2008# Then
                fortschritt.update(0, "Beteiligungs-Felder im Vertrag einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "Beteiligung1", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "Beteiligung2", "nvarchar(50)") Then Exit Function
                ' The results of these insertFormField calls are not tested, so the block
                ' continues whatever they return. The insertColumn calls around them still stop
                ' the update on failure.
                insertFormField(dbUser, IDObjektVerträge, "Beteiligung1", "IDVermittler", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, IDObjektVerträge, "Beteiligung2", "Beteiligung1", Nothing, False, True, "Online-Update")
                fortschritt.update(0, "Beteiligungs-Feld in Agentur-Provisions-Definition einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisiondefinitionsAgencies", "BeteiligungsAbrechnung", "int") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisiondefinitionsAgencies", "APZeitraumMonate", "int") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisiondefinitionsAgencies", "APZW", "int") Then Exit Function
                insertFormField(dbUser, "356783762", "BeteiligungsAbrechnung", Nothing, "IDVUAbrechnung", False, True, "Online-Update")
                insertFormField(dbUser, "356783761", "BeteiligungsAbrechnung", Nothing, "IDVUAbrechnung", False, True, "Online-Update")
                insertFormField(dbUser, "356783759", "BeteiligungsAbrechnung", Nothing, "IDVUAbrechnung", False, True, "Online-Update")
                If Not insertColumn(dbUser, "Data_Vertragsforderungen", "BeteiligungsAbrechnung", "int") Then Exit Function
                insertFormField(dbUser, "356783766", "BeteiligungsAbrechnung", "Art", Nothing, False, True, "Online-Update")
            End If
            If databaseVersion < #01/19/2009# Then
                fortschritt.update(0, "Neue Eigenschaft-Felder einfügen ...", 0)
                If Not insertColumn(dbUser, "Properties", "breakLines", "bit", False, "DF_Properties_breakLines DEFAULT ((0))") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "hidden", "bit", False, "DF_Properties_hidden DEFAULT ((0))") Then Exit Function
                fortschritt.update(0, "Neues Objekt-Feld einfügen ...", 0)
                If Not insertColumn(dbUser, "Objects", "userHidden", "bit", False, "DF_Properties_userHidden DEFAULT ((0))") Then Exit Function
                fortschritt.update(0, "Neue Felder im Vertrag einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "DruckVertragsnummer", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "BezugInfo", "nvarchar(50)") Then Exit Function
                insertFormField(dbUser, IDObjektVerträge, "BezugInfo", Nothing, "IDVUAbrechnung", False, True, "Online-Update")
                fortschritt.update(0, "Tätigkeits-Status in Standardadressen einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "BerufStatus", "nvarchar(50)") Then Exit Function
                insertFormField(dbUser, IDObjektStandardAdressen, "BerufStatus", "Beruf", Nothing, False, True, "Online-Update")
            End If
            If databaseVersion < #02/05/2009# Then
                fortschritt.update(0, "Prozess-Tabelle anlegen ...", 0)
                ' The table is created only when missing, and the trigger only together with a
                ' newly created table. A rerun therefore neither recreates the table nor adds a
                ' second trigger.
                If Not dbUser.checkTabelleVorhanden("Data_Processes", "") Then
                    sql = "CREATE TABLE [dbo].[Data_Processes](" &
                              "[system_ID] [nvarchar](50) NOT NULL," &
                              "[IDAdresse] [nvarchar](50) NULL," &
                              "[IDVertrag] [nvarchar](50) NULL," &
                              "[group_id] [nvarchar](128) NULL," &
                              "[process_info] [nvarchar](50) NULL," &
                              "[actual_process_nr] [int] NULL," &
                              "[system_IDObject] [nvarchar](50) NULL," &
                              "[system_last_change_IDUser] [nvarchar](50) NULL," &
                              "[system_lock_IDcomputer] [nvarchar](50) NULL," &
                              "[system_lock_Info] [nvarchar](50) NULL," &
                              "[system_id_replication] [nvarchar](50) NULL," &
                              "[system_last_change_at] [datetime] NULL," &
                              "[system_changes] [nvarchar](max) NULL," &
                              "[system_IDUserGroupOwner] [nvarchar](50) NULL," &
                              "[system_delete_at] [datetime] NULL," &
                              "[system_last_change_info] [nvarchar](50) NULL," &
                              "[system_ImportStatus] [smallint] NULL," &
                              "[system_ImportDestID] [nvarchar](50) NULL," &
                              "[state] [int] NULL," &
                              "[Notizen] [nvarchar](max) NULL," &
                              "[creation_date] [datetime] NULL," &
                              "CONSTRAINT [PK_Data_Processes] PRIMARY KEY CLUSTERED " &
                              "(" &
                                  "[system_ID] ASC" &
                              ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                          ") ON [PRIMARY]"

                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    ' The number passed here is stored on the trigger as its SqlAssemblyFileLine
                    ' property.
                    If Not createTrigger(dbUser, "Data_Processes", 43) Then Exit Function
                End If
            End If
            If databaseVersion < #02/09/2009# Then
                fortschritt.update(0, "Mapping-Tabelle anlegen ...", 0)
                If Not dbUser.checkTabelleVorhanden("Data_Mapping", "") Then
                    sql = "CREATE TABLE [dbo].[Data_Mapping](" &
                              "[system_ID] [nvarchar](50) NOT NULL," &
                              "[source] [nvarchar](50) NULL," &
                              "[source_info] [nvarchar](128) NULL," &
                              "[IDDestination] [nvarchar](50) NULL," &
                              "[notes] [nvarchar](max) NULL," &
                              "[system_IDObject] [nvarchar](50) NULL," &
                              "[system_last_change_IDUser] [nvarchar](50) NULL," &
                              "[system_lock_IDcomputer] [nvarchar](50) NULL," &
                              "[system_lock_Info] [nvarchar](50) NULL," &
                              "[system_id_replication] [nvarchar](50) NULL," &
                              "[system_last_change_at] [datetime] NULL," &
                              "[system_changes] [nvarchar](max) NULL," &
                              "[system_IDUserGroupOwner] [nvarchar](50) NULL," &
                              "[system_delete_at] [datetime] NULL," &
                              "[system_last_change_info] [nvarchar](50) NULL," &
                              "[system_ImportStatus] [smallint] NULL," &
                              "[system_ImportDestID] [nvarchar](50) NULL," &
                              "CONSTRAINT [PK_Data_Mapping] PRIMARY KEY CLUSTERED " &
                              "(" &
                                  "[system_ID] ASC" &
                              ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                          ") ON [PRIMARY]"

                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not createTrigger(dbUser, "Data_Mapping", 32) Then Exit Function
                End If
            End If
            If databaseVersion < #03/04/2009# Then
                fortschritt.update(0, "System-Feld einfügen ...", 0)
                If Not insertColumn(dbUser, "Objects", "orderOwnerDetermination", "nvarchar(MAX)") Then Exit Function
                fortschritt.update(0, "Gesellschafts-Feld in Provisionsforderungen einfügen ...", 0)
                If Not insertColumn(dbUser, "Data_Vertragsforderungen", "IDVUVertrag", "nvarchar(50)") Then Exit Function
            End If
            If databaseVersion < #03/05/2009# Then
                insertFormField(dbUser, "356783766", "IDVUVertrag", "IDVU", Nothing, False, True, "Online-Update")
                fortschritt.update(0, "Eigenschafts-Option einfügen ...", 0)
                If Not insertColumn(dbUser, "Properties", "changeable_formula", "bit", False, "DF_Properties_changeable_formula DEFAULT ((0))") Then Exit Function
            End If
            If databaseVersion < #03/06/2009# Then
                fortschritt.update(0, "Index in Buchungen Tabelle anlegen ...", 0)
                If Not createIndex(dbUser, "Data_Buchungen", "IDAbrechnung") Then Exit Function
                If Not createIndex(dbUser, "Data_Buchungen", "Vorgang") Then Exit Function
            End If
            If databaseVersion < #03/12/2009# Then
                fortschritt.update(0, "Feld in Objektdefinition anlegen ...", 0)
                If Not insertColumn(dbUser, "Objects", "closeGroups", "bit", False, "DF_Objects_closeGroups DEFAULT ((0))") Then Exit Function
            End If
            If databaseVersion < #03/26/2009# Then
                fortschritt.update(0, "Felder für Zeiterfassung anlegen ...", 0)
                If Not insertColumn(dbUser, "Data_Dokumente", "IDAufgabeTermin", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "IDHauptTerminAufgabe", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Zeitaufwand", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Stundensatz", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Betrag", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "Abrechnungsdatum", "datetime") Then Exit Function
                insertFormField(dbUser, IDObjektDokumente, "IDAufgabeTermin", "IDWeitereDaten", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgabenTermine, "IDHauptTerminAufgabe", "system_ID", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgabenTermine, "Zeitaufwand", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgabenTermine, "Stundensatz", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgabenTermine, "Betrag", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgabenTermine, "Abrechnungsdatum", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgaben, "IDHauptTerminAufgabe", "system_ID", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgaben, "Zeitaufwand", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgaben, "Stundensatz", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgaben, "Betrag", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektAufgaben, "Abrechnungsdatum", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektTermine, "IDHauptTerminAufgabe", "system_ID", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, IDObjektTermine, "Zeitaufwand", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektTermine, "Stundensatz", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektTermine, "Betrag", Nothing, "Notizen", False, True, "Online-Update")
                insertFormField(dbUser, IDObjektTermine, "Abrechnungsdatum", Nothing, "Notizen", False, True, "Online-Update")
            End If
            If databaseVersion < #04/28/2009# Then
                fortschritt.update(0, "Felder für Extranet-Zugriff anlegen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "passwordExtranet", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "userExtranet", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "urlExtranet", "nvarchar(255)") Then Exit Function
                insertFormField(dbUser, "-61", "passwordExtranet", "EMailFirma", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, "-61", "userExtranet", "EMailFirma", Nothing, False, True, "Online-Update")
                insertFormField(dbUser, "-61", "urlExtranet", "EMailFirma", Nothing, False, True, "Online-Update")

            End If
            If databaseVersion < #05/11/2009# Then

                fortschritt.update(0, "Tabellen-Auflistung anpassen ...", 0)
                If Not insertColumn(dbUser, "Tables", "address_field", "nvarchar(50)") Then Exit Function

            End If
            If databaseVersion < #06/17/2009# Then

                fortschritt.update(0, "Prozess-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Data_Processes ALTER COLUMN state nvarchar(50) NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                fortschritt.update(0, "Schaden-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Data_Schäden_Daten ALTER COLUMN [Betrag in WE] float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Data_Schäden_Daten ALTER COLUMN Schadenbearbeitungskosten float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Data_Schäden_Daten ALTER COLUMN Franchisenbetrag float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                fortschritt.update(0, "Benutzer-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Users_Groups", "exportLimit", "int") Then Exit Function

            End If
            If databaseVersion < #09/08/2009# Then

                fortschritt.update(0, "Datenbank anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Termine", "weitereMA", "nvarchar(max)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "end_date", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "SerienIntervall", "int") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "SerienAblauf", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_Termine", "IDSerienmaster", "nvarchar(50)") Then Exit Function
                If Not createIndex(dbUser, "Data_Termine", "IDSerienmaster") Then Exit Function
                fortschritt.update(0, "Dokumente-Tabelle anpassen ...", 0)
                If Not createIndex(dbUser, "Data_Dokumente", "IDAufgabeTermin") Then Exit Function
                If Not createIndex(dbUser, "Data_Dokumente", "IDWeitereDaten") Then Exit Function
                If Not insertColumn(dbUser, "Data_Dokumente", "orgFileName", "nvarchar(128)") Then Exit Function

            End If
            If databaseVersion < #09/10/2009# Then

                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "vonVersion", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "bisVersion", "nvarchar(50)") Then Exit Function

            End If
            If databaseVersion < #09/15/2009# Then

                fortschritt.update(0, "Objekte-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Objects", "vonVersion", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Objects", "bisVersion", "nvarchar(50)") Then Exit Function

            End If
            If databaseVersion < #10/15/2009# Then

                fortschritt.update(0, "Objekte-Tabelle anpassen ...", 0)
                ' SQL Server won't drop a column while a default constraint is bound to it, so the
                ' defaults go first. The DROP and ADD are sent as one batch. Re-adding the column
                ' as float leaves it NULL in every row, since nothing copies the old values.
                If checkDefaultConstraintExists(dbUser, "Objects", "vonVersion") Then
                    If Not dropDefaultConstraints(dbUser, "Objects", "vonVersion") Then Exit Function
                End If
                sql = "ALTER TABLE Objects DROP COLUMN vonVersion" & vbCrLf &
                      "ALTER TABLE Objects ADD vonVersion float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                If checkDefaultConstraintExists(dbUser, "Objects", "bisVersion") Then
                    If Not dropDefaultConstraints(dbUser, "Objects", "bisVersion") Then Exit Function
                End If
                sql = "ALTER TABLE Objects DROP COLUMN bisVersion" & vbCrLf &
                      "ALTER TABLE Objects ADD bisVersion float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If checkDefaultConstraintExists(dbUser, "Properties", "vonVersion") Then
                    If Not dropDefaultConstraints(dbUser, "Properties", "vonVersion") Then Exit Function
                End If
                sql = "ALTER TABLE Properties DROP COLUMN vonVersion" & vbCrLf &
                      "ALTER TABLE Properties ADD vonVersion float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                If checkDefaultConstraintExists(dbUser, "Properties", "bisVersion") Then
                    If Not dropDefaultConstraints(dbUser, "Properties", "bisVersion") Then Exit Function
                End If
                sql = "ALTER TABLE Properties DROP COLUMN bisVersion" & vbCrLf &
                      "ALTER TABLE Properties ADD bisVersion float NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Termin-Tabelle anpassen ...", 0)
                ' The whole group depends on weitereMA still being there. The column drop, the
                ' Properties row delete and the IDMitarbeiter change therefore run once; on a
                ' rerun the check fails and all three are skipped.
                If dbUser.checkFeldVorhanden("Data_Termine", "weitereMA") Then
                    sql = "ALTER TABLE Data_Termine DROP COLUMN weitereMA"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    sql = "DELETE Properties WHERE system_ID='fc8bde0d-4bd3-4c90-9052-6d3ae23847fd'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    ' An index on IDMitarbeiter must go before the column becomes nvarchar(max),
                    ' because SQL Server does not allow nvarchar(max) as an index key column. The
                    ' IF EXISTS keeps the drop from failing when there is no such index.
                    sql = "IF  EXISTS (SELECT * FROM sys.indexes WHERE object_id = OBJECT_ID(N'[dbo].[Data_Termine]') AND name = N'IDMitarbeiter') DROP INDEX [IDMitarbeiter] ON [dbo].[Data_Termine] WITH ( ONLINE = OFF )" & vbCrLf &
                        "ALTER TABLE Data_Termine ALTER COLUMN IDMitarbeiter nvarchar(max) NULL"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                End If
            End If
            If databaseVersion < #10/19/2009# Then
                fortschritt.update(0, "Objekte-Tabelle anpassen ...", 0)
                ' Existing NULLs are set to 0 first because ALTER COLUMN ... NOT NULL fails while
                ' any row holds NULL. The named defaults added next supply 0 for new rows that
                ' omit these columns.
                sql = "UPDATE Objects SET archiv=0 WHERE archiv IS NULL" & vbCrLf &
                      "UPDATE Objects SET hide_derivation=0 WHERE hide_derivation IS NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Objects ALTER COLUMN archiv bit NOT NULL" & vbCrLf &
                      "ALTER TABLE Objects ADD CONSTRAINT DF_Objects_archiv DEFAULT ((0)) FOR archiv"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Objects ALTER COLUMN hide_derivation bit NOT NULL" & vbCrLf &
                      "ALTER TABLE Objects ADD CONSTRAINT DF_Objects_hide_derivation DEFAULT ((0)) FOR hide_derivation"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
            End If
            If databaseVersion < #11/03/2009# Then
                fortschritt.update(0, "Adressen-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN urlExtranet nvarchar(1000) NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "FamilienstandDatum", "datetime") Then Exit Function
                If Not insertFormField(dbUser, IDObjektStandardAdressen, "FamilienstandDatum", "Familienstand", Nothing, True, True, "Online-Update") Then Exit Function
            End If
            If databaseVersion < #02/04/2010# Then
                fortschritt.update(0, "Zuordnungs-Tabelle anlegen ...", 0)
                If Not dbUser.checkTabelleVorhanden("Data_ImportZuordnungen", "") Then
                    ' The table starts with only four columns. The standard system columns are
                    ' added by insertColumn calls in a later block of this function, which work
                    ' the same whether the table was just created or already existed.
                    sql = "CREATE TABLE [dbo].[Data_ImportZuordnungen](" &
                              "[system_ID] [nvarchar](50) NOT NULL, " &
                              "[IDMainGroup] [nvarchar](50) NULL," &
                              "[compareString] [nvarchar](1000) NULL," &
                              "[IDDestination] [nvarchar](50) NULL," &
                              "CONSTRAINT [PK_Data_ImportZuordnung] PRIMARY KEY CLUSTERED " &
                              "(" &
                                  "[system_ID] ASC" &
                              ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                          ") ON [PRIMARY]"

                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    ' The three indexes are made only when the table was created in this run.
                    ' createIndex would skip them anyway if they were present.
                    If Not createIndex(dbUser, "Data_ImportZuordnungen", "IDMainGroup") Then Exit Function
                    If Not createIndex(dbUser, "Data_ImportZuordnungen", "compareString") Then Exit Function
                    If Not createIndex(dbUser, "Data_ImportZuordnungen", "IDDestination") Then Exit Function
                End If
            End If
            If databaseVersion < #02/23/2010# Then
                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                ' The column check makes the whole group one-time. The column is added with NOT
                ' NULL and a default of 0, then filled from show_in_brief_info in rows where the
                ' two differ. The change fields come from getDefaultChangeInfo, giving SET
                ' isAutoBerichtFeld=show_in_brief_info, system_last_change_IDUser=NULL,
                ' system_last_change_info='Online-Update'.
                If Not dbUser.checkFeldVorhanden("Properties", "isAutoBerichtFeld") Then
                    sql = "ALTER TABLE Properties ADD isAutoBerichtFeld bit NOT NULL CONSTRAINT DF_Properties_isAutoBerichtFeld DEFAULT ((0))"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    sql = "UPDATE Properties SET isAutoBerichtFeld=show_in_brief_info, " & getDefaultChangeInfo() & " WHERE show_in_brief_info<>isAutoBerichtFeld"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    insertFormField(dbUser, IDObjektEigenschaften, "isAutoBerichtFeld", "no_report", Nothing, False, True, "Online-Update")
                End If
                fortschritt.update(0, "Zuordnungs-Tabelle anpassen ...", 0)
                ' insertColumn for ImportStatus appears again in a later block. A database that
                ' already ran this block has the column, and the second call does nothing.
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "ImportStatus", "int") Then Exit Function
            End If
            If databaseVersion < #03/04/2010# Then
                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                ' Removes is_collection in three steps: default constraints first, then the
                ' Properties entries bound to it for object '104', then the column. The presence
                ' check makes this one-time.
                If dbUser.checkFeldVorhanden("Properties", "is_collection") Then
                    If checkDefaultConstraintExists(dbUser, "Properties", "is_collection") Then
                        If Not dropDefaultConstraints(dbUser, "Properties", "is_collection") Then Exit Function
                    End If
                    sql = "DELETE Properties WHERE bound_on='is_collection' AND IDObject='104'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    sql = "ALTER TABLE Properties DROP COLUMN is_collection"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                End If

                fortschritt.update(0, "Termin-Tabelle anpassen ...", 0)
                ' Reverses the earlier widening: IDMitarbeiter goes back to nvarchar(50) so it can
                ' be indexed again, and the index is created right after.
                If dbUser.checkFeldVorhanden("Data_Termine", "IDMitarbeiter") Then
                    sql = "DELETE Properties WHERE system_ID='fc8bde0d-4bd3-4c90-9052-6d3ae23847fd'" & vbCrLf &
                        "UPDATE Properties SET bisVersion=NULL, " & getDefaultChangeInfo() & " WHERE system_ID='2024780040'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    sql = "ALTER TABLE Data_Termine ALTER COLUMN IDMitarbeiter nvarchar(50) NULL"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not createIndex(dbUser, "Data_Termine", "IDMitarbeiter") Then Exit Function
                End If

                fortschritt.update(0, "Tabelle Termin-Teilnehmer einfügen ...", 0)
                If Not dbUser.checkTabelleVorhanden("Data_TerminTeilnehmer", "") Then
                    ' The CREATE TABLE and the five CREATE INDEX statements from getSQLCreateIndex
                    ' are joined by line breaks and sent as one batch. One execute call therefore
                    ' builds the table together with its indexes.
                    sql = "CREATE TABLE [dbo].[Data_TerminTeilnehmer](" &
                                "[system_ID] [nvarchar](50) NOT NULL, " &
                                "[IDAufgabeTermin] [nvarchar](50) NULL," &
                                "[IDAdresse] [nvarchar](50) NULL," &
                                "[Notizen] [nvarchar](max) NULL," &
                                "[Daten1] [nvarchar](50) NULL," &
                                "[Daten2] [nvarchar](50) NULL," &
                                "[Daten3] [nvarchar](50) NULL," &
                                "[Daten4] [nvarchar](50) NULL," &
                                "[Daten5] [nvarchar](50) NULL," &
                                "[Daten6] [nvarchar](50) NULL," &
                                "[Daten7] [nvarchar](50) NULL," &
                                "[Daten8] [nvarchar](50) NULL," &
                                "[Daten9] [nvarchar](50) NULL," &
                                "[Daten10] [nvarchar](50) NULL," &
                                "[system_IDObject] [nvarchar](50) NULL," &
                                "[system_last_change_IDUser] [nvarchar](50) NULL," &
                                "[system_lock_IDcomputer] [nvarchar](50) NULL," &
                                "[system_lock_Info] [nvarchar](50) NULL," &
                                "[system_id_replication] [nvarchar](50) NULL," &
                                "[system_last_change_at] [datetime] NULL," &
                                "[system_changes] [nvarchar](max) NULL," &
                                "[system_IDUserGroupOwner] [nvarchar](50) NULL," &
                                "[system_delete_at] [datetime] NULL," &
                                "[system_last_change_info] [nvarchar](50) NULL," &
                                "[system_ImportStatus] [smallint] NULL," &
                                "[system_ImportDestID] [nvarchar](50) NULL," &
                                "CONSTRAINT [PK_Data_TerminTeilnehmer] PRIMARY KEY CLUSTERED " &
                                "(" &
                                    "[system_ID] ASC" &
                                ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                            ") ON [PRIMARY]" & vbCrLf &
                            getSQLCreateIndex("Data_TerminTeilnehmer", "IDAufgabeTermin", "", True, False, False) & vbCrLf &
                            getSQLCreateIndex("Data_TerminTeilnehmer", "IDAdresse", "", True, False, False) & vbCrLf &
                            getSQLCreateIndex("Data_TerminTeilnehmer", "system_delete_at", "", True, False, False) & vbCrLf &
                            getSQLCreateIndex("Data_TerminTeilnehmer", "system_idObject", "", True, False, False) & vbCrLf &
                            getSQLCreateIndex("Data_TerminTeilnehmer", "system_last_change_at", "", True, False, False)

                    ' The trigger is added only after this batch succeeded, so a failed CREATE
                    ' leaves neither table nor trigger behind from this step.
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not createTrigger(dbUser, "Data_TerminTeilnehmer", 10) Then Exit Function
                End If

                If Not dbUser.checkTabelleVorhanden("Data_Kommunikationsdaten", "") Then
                    sql = "CREATE TABLE [dbo].[Data_Kommunikationsdaten](" &
                              "[system_ID] [nvarchar](50) NOT NULL, " &
                              "[IDAdresse] [nvarchar](50) NULL," &
                              "[Typ] [nvarchar](50) NULL," &
                              "[Daten] [nvarchar](255) NULL," &
                              "[Notizen] [nvarchar](max) NULL," &
                              "[Daten1] [nvarchar](50) NULL," &
                              "[Daten2] [nvarchar](50) NULL," &
                              "[Daten3] [nvarchar](50) NULL," &
                              "[Daten4] [nvarchar](50) NULL," &
                              "[Daten5] [nvarchar](50) NULL," &
                              "[Daten6] [nvarchar](50) NULL," &
                              "[Daten7] [nvarchar](50) NULL," &
                              "[Daten8] [nvarchar](50) NULL," &
                              "[Daten9] [nvarchar](50) NULL," &
                              "[Daten10] [nvarchar](50) NULL," &
                              "[system_IDObject] [nvarchar](50) NULL," &
                              "[system_last_change_IDUser] [nvarchar](50) NULL," &
                              "[system_lock_IDcomputer] [nvarchar](50) NULL," &
                              "[system_lock_Info] [nvarchar](50) NULL," &
                              "[system_id_replication] [nvarchar](50) NULL," &
                              "[system_last_change_at] [datetime] NULL," &
                              "[system_changes] [nvarchar](max) NULL," &
                              "[system_IDUserGroupOwner] [nvarchar](50) NULL," &
                              "[system_delete_at] [datetime] NULL," &
                              "[system_last_change_info] [nvarchar](50) NULL," &
                              "[system_ImportStatus] [smallint] NULL," &
                              "[system_ImportDestID] [nvarchar](50) NULL," &
                              "CONSTRAINT [PK_Data_Kommunikationsdaten] PRIMARY KEY CLUSTERED " &
                              "(" &
                                  "[system_ID] ASC" &
                              ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                          ") ON [PRIMARY]" & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "IDAdresse", "", True, False, False) & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "Typ", "", True, False, False) & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "Daten", "", True, False, False) & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "system_delete_at", "", True, False, False) & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "system_idObject", "", True, False, False) & vbCrLf &
                          getSQLCreateIndex("Data_Kommunikationsdaten", "system_last_change_at", "", True, False, False)
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not createTrigger(dbUser, "Data_Kommunikationsdaten", 21) Then Exit Function
                End If
            End If
            If databaseVersion < #03/29/2010# Then
                fortschritt.update(0, "Zuordnungs-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "ImportStatus", "int") Then Exit Function
                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                sql = "DELETE Properties WHERE system_ID=''"
                dbUser.execute(sql, True, "", True)
                If Not insertColumn(dbUser, "Properties", "listsystem_table", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "listsystem_infofield", "nvarchar(50)") Then Exit Function
            End If
            If databaseVersion < #06/08/2010# Then
                fortschritt.update(0, "Schadens-Maske anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "fahrer", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektSchäden, "fahrer", "Erledigter Schaden", Nothing, False, True, "Online-Update") Then Exit Function
            End If
            If databaseVersion < #06/17/2010# Then
                fortschritt.update(0, "Schadens-Maske anpassen ...", 0)
                ' Renames only while the old column exists. On a rerun the column already carries
                ' the new name, and all three statements are skipped together.
                If dbUser.checkFeldVorhanden("Data_Schäden_Daten", "fahrer") Then
                    sql = "EXECUTE sp_rename N'dbo.Data_Schäden_Daten.fahrer', N'beteiligter', 'COLUMN'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    sql = "UPDATE Properties SET bound_on='beteiligter' WHERE system_ID='0db8231a-cf3d-48dc-a623-76c63b1d6873'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not renameFormField(dbUser, IDObjektSchäden, "fahrer", "beteiligter", False, True, "Online-Update") Then Exit Function
                End If
            End If
            If databaseVersion < #06/28/2010# Then
                fortschritt.update(0, "Standardadressen-Maske anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "SteuerID", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektStandardAdressen, "SteuerID", "Steuernummer", Nothing, False, True, "Online-Update") Then Exit Function
            End If
            If databaseVersion < #11/03/2010# Then

                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "listsystem_distinctSelection", "bit", False, "DF_Properties_listsystem_distinctSelection DEFAULT ((0))") Then Exit Function
                fortschritt.update(0, "Indizes anpassen (bitte warten) ...", 0)
                If Not createIndex(dbUser, "Data_Termine", "IDHauptTerminAufgabe") Then Exit Function
                ' bei großem Datenbestand sehr lange?!
                If Not createIndex(dbUser, "Data_User_DatenAllgemein", "BezugIDInstanz") Then Exit Function
                ' bei großem Datenbestand sehr lange?!
                If Not createIndex(dbUser, "Data_Verträge", "IDVermittler") Then Exit Function
                ' bei großem Datenbestand sehr lange?!
                If Not createIndex(dbUser, "Data_Verträge", "Fremdvertrag") Then Exit Function
                If Not createIndex(dbUser, "Data_Verträge", "IDVUAbrechnung") Then Exit Function
                If Not createIndex(dbUser, "Data_Dokumente", "system_delete_at") Then Exit Function

            End If
            If databaseVersion < #01/26/2011# Then

                fortschritt.update(0, "VerträgeSparten-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_VerträgeSparten", "syncField", "nvarchar(255)") Then Exit Function
                If Not createIndex(dbUser, "Data_VerträgeSparten", "syncField") Then Exit Function

                fortschritt.update(0, "Objekte-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Objects", "syncField", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "importBeitrag", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "importBeitrag", "IDKonto", Nothing, False, True, "Online-Update") Then Exit Function

                ' IDVUAbrechnung bedeutet beim Folgevertrag: Bezugs-Adresse
                ' deshalb den Feldnamen in der Datenbank ändern
                If dbUser.checkFeldVorhanden("Data_Verträge", "IDVUAbrechnung") And
                    Not dbUser.checkFeldVorhanden("Data_Verträge", "IDBezugAdresse") Then
                    ' The column is renamed first, then the index that createIndex named after it,
                    ' so both carry the new name. Before, Data_Verträge has IDVUAbrechnung with an
                    ' index IDVUAbrechnung. After, it has IDBezugAdresse with index
                    ' IDBezugAdresse, and the calls below add a fresh, empty IDVUAbrechnung with
                    ' its own index.
                    If Not renameObject(dbUser, "Data_Verträge", "IDVUAbrechnung", "IDBezugAdresse", "COLUMN") Then Exit Function
                    If Not renameObject(dbUser, "Data_Verträge", "IDVUAbrechnung", "IDBezugAdresse", "INDEX") Then Exit Function
                    If Not renameFormField(dbUser, IDObjektVerträge, "IDVUAbrechnung", "IDBezugAdresse", False, True, "Online-Update") Then Exit Function
                    sql = "UPDATE Properties SET bound_on='IDBezugAdresse' WHERE system_ID='1150959253'"
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                End If
                ' Runs whether or not the rename happened. insertColumn and createIndex find an
                ' existing column and index by name, so a rerun changes nothing.
                If Not insertColumn(dbUser, "Data_Verträge", "IDVUAbrechnung", "nvarchar(50)") Then Exit Function
                If Not createIndex(dbUser, "Data_Verträge", "IDVUAbrechnung") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "IDVUAbrechnung", "IDVU", Nothing, False, True, "Online-Update") Then Exit Function

            End If
            If databaseVersion < #02/25/2011# Then

                fortschritt.update(0, "Schaden-Tabelle anpassen ...", 0)
                If Not createIndex(dbUser, "Data_Schäden_Daten", "SchadennummerVU") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "IDSachbearbeiterVU", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektSchäden, "IDSachbearbeiterVU", "IDMitarbeiter", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN eMail nvarchar(128)"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN eMailFirma nvarchar(128)"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

            End If
            If databaseVersion < #04/07/2011# Then
                fortschritt.update(0, "Produkte-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Produkte", "Gruppierung", "nvarchar(128)") Then Exit Function
                If Not createIndex(dbUser, "Data_Produkte", "Gruppierung") Then Exit Function
                If Not insertFormField(dbUser, "-274622228", "Gruppierung", "name", Nothing, False, True, "Online-Update") Then Exit Function
            End If
            If databaseVersion < #07/25/2011# Then

                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "WebUser", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Adressen", "WebPassword", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "options", "nvarchar(max)") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "webVisible", "bit", False, "DF_Properties_webVisible DEFAULT ((0))") Then Exit Function

                fortschritt.update(0, "Objekte-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Objects", "webVisible", "bit", False, "DF_Objects_webVisible DEFAULT ((0))") Then Exit Function

                fortschritt.update(0, "Buchungen-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Buchungen", "info", "nvarchar(max)") Then Exit Function
                fortschritt.update(0, "Optionen-Tabelle anpassen ...", 0)
                ' Making ID NOT NULL fails while any Preferences row holds NULL in it, and that
                ' failure stops the update.
                sql = "ALTER TABLE Preferences ALTER COLUMN ID nvarchar(255) NOT NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

            End If
            If databaseVersion < #08/31/2011# Then

                fortschritt.update(0, "Benutzer-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Users_Groups", "options", "nvarchar(MAX)") Then Exit Function

            End If
            If databaseVersion < #09/06/2011# Then

                fortschritt.update(0, "Eigenschaften-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "listsystem_codefield", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Properties", "format", "nvarchar(50)") Then Exit Function

            End If
            If databaseVersion < #08/06/2012# Then

                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN AnzahlMitarbeiter int NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function
                sql = "ALTER TABLE Data_Adressen ALTER COLUMN Kinder int NULL"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Buchungen-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Buchungen", "IDReferenzBuchung", "nvarchar(50)", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "IDFormel", "nvarchar(50)", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "BerechnungsInfo", "nvarchar(128)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "SollBetrag", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "Status", "int", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "Art", "int", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "Vertragsnummer", "nvarchar(50)", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "IDHauptSparte", "nvarchar(50)", , , True) Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "IDVermittlerNr", "nvarchar(50)", , , True) Then Exit Function
                If Not createIndex(dbUser, "Data_Buchungen", "VonZeitraum") Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "ProvBezugsWert", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "ProvBezugInfo", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "ProvBezugAblauf", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "ProvArt", "int", , , True) Then Exit Function

                fortschritt.update(0, "Provisions-Definitions-Tabellen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "RatenProzent", "float") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsEmployees", "TarifFeldGebundenAn", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsEmployees", "gültigVon", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsEmployees", "gültigBis", "datetime") Then Exit Function

                fortschritt.update(0, "Abrechnungs-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDiscounts", "SRKontostand", "float") Then Exit Function

                ' Created only when missing. The batch again carries CREATE INDEX statements for
                ' four columns, and the trigger follows only when the batch succeeded.
                If Not dbUser.checkTabelleVorhanden("Data_VermittlerAufteilungen", "") Then

                    fortschritt.update(0, "Tabelle für Vermittler-Aufteilungen anlegen ...", 0)
                    sql = "CREATE TABLE [dbo].[Data_VermittlerAufteilungen](" &
                           "[system_ID] [nvarchar](50) NOT NULL, " &
                          "[system_IDObject] [nvarchar](50) NULL," &
                          "[system_lock_IDcomputer] [nvarchar](50) NULL," &
                          "[system_lock_Info] [nvarchar](50) NULL," &
                          "[system_id_replication] [nvarchar](50) NULL," &
                          "[system_last_change_IDUser] [nvarchar](50) NULL," &
                          "[system_last_change_at] [datetime] NULL," &
                          "[system_last_change_info] [nvarchar](50) NULL," &
                          "[system_changes] [nvarchar](max) NULL," &
                          "[system_IDUserGroupOwner] [nvarchar](50) NULL," &
                          "[system_delete_at] [datetime] NULL," &
                          "[system_ImportStatus] [smallint] NULL," &
                          "[system_ImportDestID] [nvarchar](50) NULL," &
                          "[Art] int NULL," &
                          "[gültigBis] datetime NULL," &
                          "[gültigVon] datetime NULL," &
                          "[IDFormel] nvarchar(50) NULL," &
                          "[IDVermittler] nvarchar(50) NULL," &
                          "[IDVertrag] [nvarchar](50) NULL," &
                          "[Info] nvarchar(255) NULL," &
                          "[Notizen] nvarchar(max) NULL," &
                          "[Prozent] float NULL," &
                          "[Stornohaftungszeit] int NULL," &
                          "[StornoSatz] float NULL," &
                          "CONSTRAINT [PK_Data_VermittlerAufteilungen] PRIMARY KEY CLUSTERED " &
                          "(" &
                              "[system_ID] ASC" &
                          ") WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY]" &
                      ") ON [PRIMARY]" & vbCrLf &
                      getSQLCreateIndex("Data_VermittlerAufteilungen", "IDVermittler", "", True, False, False) & vbCrLf &
                      getSQLCreateIndex("Data_VermittlerAufteilungen", "IDVertrag", "", True, False, False) & vbCrLf &
                      getSQLCreateIndex("Data_VermittlerAufteilungen", "system_delete_at", "", True, False, False) & vbCrLf &
                      getSQLCreateIndex("Data_VermittlerAufteilungen", "system_last_change_at", "", True, False, False)
                    If Not dbUser.execute(sql, True, "", True) Then Exit Function
                    If Not createTrigger(dbUser, "Data_VermittlerAufteilungen", 10) Then Exit Function
                End If

                fortschritt.update(0, "Tabelle für Import-Zuordnungen anpassen ...", 0)
                ' Adds, one at a time, the system columns that Data_ImportZuordnungen was created
                ' without; each is skipped when already present.
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_changes", "nvarchar(max)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_delete_at", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_id_replication", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_idObject", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_IDUserGroupOwner", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_ImportDestID", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_ImportStatus", "smallint") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_last_change_at", "datetime") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_last_change_IDUser", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_last_change_info", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_lock_IDcomputer", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_ImportZuordnungen", "system_lock_info", "nvarchar(50)") Then Exit Function
            End If
            If databaseVersion < #12/10/2013# Then

                fortschritt.update(0, "Buchungs-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Buchungen", "SRBetrag", "float") Then Exit Function
                If Not insertFormField(dbUser, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "SRBetrag", "SollBetrag", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "ReferenzStatus", "int") Then Exit Function
                If Not insertFormField(dbUser, "c6603b4d-ee91-48fd-9c04-700c8a2b4151", "ReferenzStatus", "IDReferenzBuchung", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Buchungen", "IDVUAbrechnung", "nvarchar(50)", , , True) Then Exit Function
                If Not insertFormField(dbUser, "fb36fe3a-f643-402b-b28c-f10efdc76aeb", "IDVUAbrechnung", "IDVU", Nothing, True, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                ' The check on the new name makes the column rename and the form-field rename
                ' one-time. renameObject would also return True for an existing new column, but
                ' renameFormField is not called again on a rerun.
                If Not dbUser.checkFeldVorhanden("Data_Verträge", "ProvAblauf") Then
                    If Not renameObject(dbUser, "Data_Verträge", "ProvBezugAblauf", "ProvAblauf", "COLUMN") Then Exit Function
                    If Not renameFormField(dbUser, IDObjektVerträge, "ProvBezugAblauf", "ProvAblauf", False, True, "Online-Update") Then Exit Function
                End If
                If Not insertColumn(dbUser, "Data_Verträge", "ProvBeginn", "datetime") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "ProvBeginn", "ProvAblauf", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "DynamikProzent", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "DynamikProzent", Nothing, "AFB", False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "IDAgenturFormelAP", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "IDAgenturFormelAP", "ProvAblauf", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "IDAgenturFormelBP", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "IDAgenturFormelBP", "IDAgenturFormelAP", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "abwProvJahrBP", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "abwProvJahrBP", "IDAgenturFormelBP", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_Verträge", "NettoJahresbeitragAlt", "float") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "NettoJahresbeitragAlt", "LetzteÄnderung", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Ungültige Eigenschaft löschen ...", 0)
                sql = "DELETE Properties WHERE system_id='ad98c8a2-a14f-4eff-a3f1-58ed5342f7fd'"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Eigenschafts-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "no_replication", "bit", False, "DF_Properties_no_replication DEFAULT ((0))") Then Exit Function

                fortschritt.update(0, "Agentur-Definitions-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "gültigVon", "datetime") Then Exit Function
                If Not insertFormField(dbUser, "356783762", "gültigVon", "Info", Nothing, True, True, "Online-Update") Then Exit Function
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "gültigBis", "datetime") Then Exit Function
                If Not insertFormField(dbUser, "356783762", "gültigBis", "gültigVon", Nothing, True, True, "Online-Update") Then Exit Function
                ' renameObject returns True once ZW exists, so this step passes on a rerun. The
                ' form and list renames that follow work on the object ID given as a literal
                ' string.
                If Not renameObject(dbUser, "Data_ProvisionDefinitionsAgencies", "APZW", "ZW", "COLUMN") Then Exit Function
                If Not renameFormField(dbUser, "356783761", "APZW", "ZW", False, True, "Online-Update") Then Exit Function
                If Not renameListField(dbUser, "356783761", "APZW", "ZW", False, True, "Online-Update") Then Exit Function
                If Not insertFormField(dbUser, "356783759", "ZW", "abMonat", Nothing, False, False, "") Then Exit Function
                ' bound_on 'Bezugsereignis(APZW)' umbenennen
                sql = "UPDATE Properties SET bound_on='ZW'," & getDefaultChangeInfo() & " WHERE system_ID='0b1162a5-06b3-4269-9923-acca9c83556a'"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                ' Under Option Compare Text this compares the stored application ID without regard
                ' to case. The copy below runs only for this one value.
                If IDApplikation = "16" Then
                    ' Nettobeitrag Alt in neues Feld umkopieren
                    fortschritt.update(0, "'Nettobeitrag Alt' umkopieren ...", 0)
                    ' Loads the rows whose Provisionsparameter SQL Server's IsNumeric accepts,
                    ' reading only the columns the copy uses or writes. A Nothing list stops the
                    ' update.
                    records = dbUser.loadRecords("Data_Verträge", "IsNumeric(Provisionsparameter)=1", "system_ID,Provisionsparameter,NettoJahresbeitragAlt,system_last_change_IDUser,system_last_change_info", "", 0)
                    If records Is Nothing Then Exit Function
                    count = 0
                    fortschritt.setCount(records.Count)
                    For Each rec As ClassDbRecord In records
                        count += 1
                        ' The message shows the running count and the total separated by a
                        ' backslash, for example 3\120 for the third of 120 rows.
                        fortschritt.update(count, "'Nettobeitrag Alt' umkopieren: " & count & "\" & records.Count, 0)
                        ' Each row gets the numeric value of Provisionsparameter in
                        ' NettoJahresbeitragAlt. The change fields are set the same way
                        ' getDefaultChangeInfo does in SQL: no user and the info text
                        ' Online-Update.
                        rec.setValue("NettoJahresbeitragAlt", nzDbl(rec.getValue("Provisionsparameter", True)), True)
                        rec.setValue("system_last_change_IDUser", Nothing, True)
                        rec.setValue("system_last_change_info", "Online-Update", True)
                        ' The update result is not tested, so a row that fails to save does not
                        ' stop the loop. The copy runs every time this block runs and writes the
                        ' same values again.
                        dbUser.update("Data_Verträge", "system_ID", rec, dbFeldTyp.typText, False)
                    Next
                End If

                fortschritt.update(0, "Index für Buchungstabelle anpassen ...", 0)
                If Not createIndex(dbUser, "Data_Buchungen", "system_idObject") Then Exit Function

                fortschritt.update(0, "Info-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Info", "Kundennummer", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Info", "Seriennummer", "nvarchar(50)") Then Exit Function

                fortschritt.update(0, "Tabelle für Provisions-Definitionen anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_ProvisionDefinitionsAgencies", "Hauptfälligkeit", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, "356783759", "ZW", "abMonat", Nothing, False, False, "") Then Exit Function
                If Not insertFormField(dbUser, "356783759", "Hauptfälligkeit", "ZW", Nothing, True, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Buchungen- und Rechte-Tabelle anpassen ...", 0)
                If Not createIndex(dbUser, "Data_Buchungen", "system_idObject") Then Exit Function
                If Not createIndex(dbUser, "User_Rights", "system_idObject") Then Exit Function
                If Not createIndex(dbUser, "User_Rights", "IDobject") Then Exit Function

                fortschritt.update(0, "Tables-Tabelle anpassen ...", 0)
                sql = "ALTER TABLE Tables ALTER COLUMN selection nvarchar(255)"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "FolgeVertrag", "nvarchar(50)", , , True) Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "Folgevertrag", "IDAgProvision", Nothing, True, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Objects-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Objects", "default_right", "int") Then Exit Function

                fortschritt.update(0, "Dokumenten-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Dokumente", "nichtArchivieren", "bit", False, "DF_Data_Dokumente_nichtArchivieren DEFAULT ((0))", True) Then Exit Function
                If Not insertFormField(dbUser, IDObjektDokumente, "nichtArchivieren", "Info", Nothing, True, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Eigenschafts-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Properties", "notInRegister", "bit", False, "DF_Properties_notInRegister DEFAULT ((0))") Then Exit Function
                If Not insertFormField(dbUser, IDObjektEigenschaften, "notInRegister", "show_age", Nothing, False, True, "Online-Update") Then Exit Function
                ' Sets notInRegister on a fixed list of Properties rows selected by system_ID. The
                ' column was just added with a default of 0, so all other rows keep 0.
                sql = "UPDATE Properties SET notInRegister=1 WHERE system_ID IN ('909822060','1113693332','1315487319','4587e949-7dc0-43d8-b8a6-a2492d09cc69','956d7189-9b9c-4394-b1d5-5b85a2984f12')"
                If Not dbUser.execute(sql, True, "", True) Then Exit Function

                fortschritt.update(0, "Schadens-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Gutachter", "nvarchar(255)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "SchadenNrGutachter", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten11", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten12", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten13", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten14", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten15", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten16", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten17", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten18", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten19", "nvarchar(50)") Then Exit Function
                If Not insertColumn(dbUser, "Data_Schäden_Daten", "Daten20", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektSchäden, "Gutachter", "Sachverständiger", Nothing, False, True, "Online-Update") Then Exit Function
                If Not insertFormField(dbUser, IDObjektSchäden, "SchadenNrGutachter", "Gutachter", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Adress-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Adressen", "GläubigerID", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektMitarbeiterVermittler, "GläubigerID", "Geburtsdatum", Nothing, False, True, "Online-Update") Then Exit Function

                fortschritt.update(0, "Vertrags-Tabelle anpassen ...", 0)
                If Not insertColumn(dbUser, "Data_Verträge", "MandatsReferenz", "nvarchar(50)") Then Exit Function
                If Not insertFormField(dbUser, IDObjektVerträge, "MandatsReferenz", "IDKonto", Nothing, False, True, "Online-Update") Then Exit Function

            End If

            ' Set only when every block reached above has passed. Any Exit Function returns False,
            ' and the caller then stops before its own blocks.
            datenbankStrukturAnpassenHistorisch = True

        Catch ex As Exception
            showError(ex, 0, "")

        End Try
    End Function

    ''' <summary>
    ''' returns the default SQL-Server change info
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDefaultChangeInfo() As String
        getDefaultChangeInfo = ""
        Try
            ' Returns a fragment for an UPDATE SET list, which callers join after their own
            ' assignments with a comma. For example, "UPDATE Properties SET bound_on='ZW'," &
            ' getDefaultChangeInfo() & " WHERE ..." records the change with no user and the info
            ' text Online-Update.
            getDefaultChangeInfo = "system_last_change_IDUser=NULL, system_last_change_info='Online-Update'"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


    ''' <summary>
    ''' führt ein Datenbank-Update ohne Anpassung der DB-Version durch
    ''' Dieser Code kann auf alle Systeme ausgeliefert werden
    ''' </summary>
    ''' <param name="dbUser"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function strukturUpdateOhneAnpassungDbVersion(dbUser As elteTra.ClassMSSQLDatenbank) As Boolean
        strukturUpdateOhneAnpassungDbVersion = False

        Try
            Dim sql As String

            Dim tabelle As String = "Properties"
            Dim feld As String = "abgleichOptional"

            ' Works apart from database_version: it neither reads nor writes Info, and each step
            ' can run on every start. The column is dropped only when present. Its default
            ' constraints are removed first because SQL Server won't drop a column a default is
            ' bound to.
            If dbUser.checkFeldVorhanden(tabelle, feld) Then
                ' AndAlso calls dropDefaultConstraints only when a default exists. A False from it
                ' stops the function before the DROP COLUMN.
                If checkDefaultConstraintExists(dbUser, tabelle, feld) AndAlso
                    Not dropDefaultConstraints(dbUser, tabelle, feld) Then Exit Function
                If Not dbUser.execute("ALTER TABLE " & tabelle & " DROP COLUMN " & feld, True, "", True) Then Exit Function
            End If

            ' The DELETE has no guard and runs each time, removing Properties entries for object
            ' '104' bound to the dropped field. When none are left it deletes nothing and still
            ' succeeds.
            sql = "DELETE " & tabelle & " WHERE IDObject='104' AND bound_on='" & feld & "'"
            If Not dbUser.execute(sql, True, "", True) Then Exit Function

            strukturUpdateOhneAnpassungDbVersion = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


End Module
