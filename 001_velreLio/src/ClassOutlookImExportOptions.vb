' Exposes the Outlook import/export settings as typed properties whose getters and setters call
' the application's getGlobalUserOption and setGlobalUserOption under the section
' "OutlookImExport". Nothing is cached, so each read fetches the stored value again. Most
' properties pass a fixed key and field type, and on reads a fallback value. Two keys are built at
' run time: the last Outlook folder is keyed by the Outlook user name from ClassOutlook, and the
' last object is keyed by Outlook folder ID. ClassStandardwert and ClassOutlookInfo are plain
' holders: the first pairs a property with a value, the second pairs an entry ID with an info text
' and a sync status.
Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem

'globale Optionen, mit denen im Einzelnen festgelegt wird, welche Eigenschaften zw. Outlook und der Anwendung abgeglichen werden sollen
Public Class ClassOutlookImExportOptions
    ''' <summary>
    ''' Set by the constructor. Every property accessor dereferences it, so it must not be Nothing.
    ''' </summary>
    Private actApplikation As dalteVio.ClassApplikation
    ''' <summary>
    ''' Used only to build the per-user key of actLastOutlookFolder.
    ''' </summary>
    Private actOutlook As ClassOutlook
    ''' <summary>
    ''' Section name shared by every key in this class. If it is renamed, values stored under the
    ''' old name are no longer read.
    ''' </summary>
    Private actOptionsAbschnitt As String = "OutlookImExport"

    'Termin-/Aufgabenabgleich

    Public Property actErledigteAufgabenAnzeigen As Boolean
        Get
            ' The last argument is the fallback passed for this option, so completed tasks start
            ' out switched off.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "importCompletedTasks", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            ' Writes with the same key and field type that the getter reads with. Getter and
            ' setter must stay in step, or written values are never read back.
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "importCompletedTasks", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actNichtZugeordneteAufgabenTermineEinfügen As Boolean
        Get
            ' Unlike the completed-tasks option, this one falls back to True.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "importNotAllocatedAppointmentsTasks", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "importNotAllocatedAppointmentsTasks", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actOutlookAdresseEinfügen As Boolean
        'Adresse Zuordnen versus Adresse erstellen
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "insertOutlookContact", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "insertOutlookContact", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actOutlookAufgabenTerminAbgleichGlobal As Boolean
        Get
            ' Key names are English while property names are German, so search for the key string
            ' when tracing a stored value.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "compareOutlookAppTasksGlobally", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "compareOutlookAppTasksGlobally", dbFeldTyp.typJaNein, value)
        End Set
    End Property
    Public Property actKontaktInfosInOutlookNotizen As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "contactDataInNotes", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "contactDataInNotes", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actNachrichtenLöschen As Boolean
        Get
            ' Falls back to False, so mails are kept unless the user switches this on.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "deleteMails", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "deleteMails", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actMailadresseÜbernehmen As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "setMailAddress", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "setMailAddress", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actMailSelektionBereich As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "mailSelectionArea", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "mailSelectionArea", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    'Adressabgleich

    Public Property actNichtZugeordneteAdressenEinfügen As Boolean
        Get
            ' Address counterpart of the task/appointment option above; it is stored under its own
            ' key and falls back to True.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "importNotAllocatedAddresses", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "importNotAllocatedAddresses", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actNeueAdresseEinfügenAls As String
        Get
            ' Stored as text. The fallback is the object type ID
            ' ModulObjTypConst.IDObjektKundenAktive, and the result goes through nzStr before it
            ' is returned.
            Return nzStr(actApplikation.getGlobalUserOption(actOptionsAbschnitt, "adresseEinfügenAls", dbFeldTyp.typText, ModulObjTypConst.IDObjektKundenAktive))
        End Get
        Set(value As String)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "adresseEinfügenAls", dbFeldTyp.typText, value)
        End Set
    End Property

    Public Property actGeburtsdatumÜbertragen As Boolean
        Get
            ' This key starts with a capital letter, unlike most others. Keys have to be reused
            ' exactly as written here.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "SendBirthdayToOutlook", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "SendBirthdayToOutlook", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    'Felder werden mit den übergebenen Default-Werten belegt
    Public Property actStandardwerteSetzen As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "SetDefaultValuesOnImport", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "SetDefaultValuesOnImport", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actTelNrOhneSonderzeichen As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "TelNumberWithoutSpecials", dbFeldTyp.typJaNein, False)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "TelNumberWithoutSpecials", dbFeldTyp.typJaNein, value)
        End Set
    End Property
    Public Property actOutlookAdressAbgleichGlobal As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "compareOutlookAddressesGlobally", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "compareOutlookAddressesGlobally", dbFeldTyp.typJaNein, value)
        End Set
    End Property


    Public Property actOutlookAdresseEinfügenIn As String
        Get
            ' Stored as text with an empty-string fallback.
            Return nzStr(actApplikation.getGlobalUserOption(actOptionsAbschnitt, "insertOutlookContactsInFolder", dbFeldTyp.typText, ""))
        End Get
        Set(value As String)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "insertOutlookContactsInFolder", dbFeldTyp.typText, value)
        End Set
    End Property

    Public Property actArtbaseAdresseEinfügen As Boolean
        Get
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "insertArtbaseAddress", dbFeldTyp.typJaNein, True)
        End Get
        Set(value As Boolean)
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "insertArtbaseAddress", dbFeldTyp.typJaNein, value)
        End Set
    End Property

    Public Property actUmfang As ModulOutlookAbgleich.typUmfang
        Get
            ' Stored as a whole number with fallback 2 and converted implicitly to typUmfang on
            ' return, so whatever number is stored comes back as that enum value.
            Return actApplikation.getGlobalUserOption(actOptionsAbschnitt, "direction", dbFeldTyp.typGanzeZahl, 2)
        End Get
        Set(value As ModulOutlookAbgleich.typUmfang)
            ' The enum is written as its integer value through nzInt, to match the whole-number
            ' read.
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "direction", dbFeldTyp.typGanzeZahl, nzInt(value))
        End Set
    End Property

    Public Property actLastOutlookFolder As String
        Get
            ' The key ends with the Outlook user name without spaces, for example
            ' "LastOutlookFolder_FirstLast", so each Outlook user keeps a separate last folder.
            ' This needs a ClassOutlook whose init succeeded; otherwise getBenutzer reports an
            ' error and the user part of the key is empty.
            Return nzStr(actApplikation.getGlobalUserOption(actOptionsAbschnitt, "LastOutlookFolder_" & actOutlook.getBenutzer(True), dbFeldTyp.typText, ""))
        End Get
        Set(value As String)
            ' Must build the key exactly as the getter does, or the saved folder is never read
            ' back.
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "LastOutlookFolder_" & actOutlook.getBenutzer(True), dbFeldTyp.typText, value)
        End Set
    End Property

    'speichert zur ID eines Outlookfolders, in welchem Agentaobjekt der letzte Abgleich stattfand
    Public ReadOnly Property actLastDorbenexObjekt(outlookfolderID As String) As String
        Get
            ' There is one key per Outlook folder ID, and the result is empty when nothing is
            ' stored for that folder. This property is read-only, so values are written only
            ' through setLastDorbenexObjekt.
            Return nzStr(actApplikation.getGlobalUserOption(actOptionsAbschnitt, "LastDorbenexObjekt_" & outlookfolderID, dbFeldTyp.typText, ""))
        End Get
    End Property
    ''' <summary>
    ''' Writes the value that actLastDorbenexObjekt reads. The folder ID must be the same string
    ''' used when reading, because it becomes part of the key.
    ''' </summary>
    Public Sub setLastDorbenexObjekt(outlookfolderID As String, IDObjekt As String)
        Try
            actApplikation.setGlobalUserOption(actOptionsAbschnitt, "LastDorbenexObjekt_" & outlookfolderID, dbFeldTyp.typText, IDObjekt)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'Konstrukor
    Public Sub New(applikation As dalteVio.ClassApplikation, outlookClass As ClassOutlook)
        Try
            ' Both references are kept as passed in, and every option access goes through them.
            actApplikation = applikation
            actOutlook = outlookClass
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'gibt die Applikation zurück
    Public Function getApplikation() As dalteVio.ClassApplikation
        ' Returns the same ClassApplikation that the options are read from and written to.
        getApplikation = Nothing
        Try
            getApplikation = actApplikation
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Class

'Hilfsklasse
Public Class ClassStandardwert
    ''' <summary>
    ''' Holds one property/value pair. The fields are public and can be changed after construction.
    ''' </summary>
    Public actEigenschaft As ClassObjektEigenschaft 'der auszufüllende Eigenschaften
    Public actWert As Object 'der einzufügende Wert
    Public Sub New(eigenschaft As ClassObjektEigenschaft, wert As Object)
        Try
            actEigenschaft = eigenschaft
            actWert = wert
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class

'Hilfsklasse Outlook-Info
Public Class ClassOutlookInfo
    ''' <summary>
    ''' The three public fields of ClassOutlookInfo are set together by New and setValues.
    ''' </summary>
    Public actInfo As String
    Public actEntryID As String
    Public actAbgleichStatus As ModulOutlookAbgleich.abgleichStatusx
    Public Sub New(info As String, entryID As String, abgleichStatus As ModulOutlookAbgleich.abgleichStatusx)
        Try
            actInfo = info
            actEntryID = entryID
            actAbgleichStatus = abgleichStatus
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites all three fields the same way the constructor does, so one instance can be reused
    ''' for another entry.
    ''' </summary>
    Public Sub setValues(info As String, entryID As String, abgleichStatus As ModulOutlookAbgleich.abgleichStatusx)
        Try
            actInfo = info
            actEntryID = entryID
            actAbgleichStatus = abgleichStatus
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub resetValues()
        Try
            actInfo = ""
            actEntryID = ""
            ' Resetting leaves empty info and entry ID and the status unbekannt.
            actAbgleichStatus = ModulOutlookAbgleich.abgleichStatusx.unbekannt
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class
