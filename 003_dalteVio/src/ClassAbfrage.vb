Option Compare Text
Imports elteTra

''' <summary>
''' Holds one saved query: target object ID, sort and grouping settings, statistics options, access
''' password, user list and a ClassSelektion with its conditions. ModulSelektion writes these fields
''' into a ClassParameter text and reads them back from it.
''' </summary>
Public Class ClassAbfrage
    ''' <summary>
    ''' saveAbfragePara writes this as "kennung", and loadAbfragePara compares it on load. Parameter
    ''' text without this value is refused as not being a query.
    ''' </summary>
    Public Const abfrageKennung As String = "artBase!-Abfrage"

    ''' <summary>
    ''' Stored as the integer "typ". Whether the type is Ersetzung is also passed as a flag when
    ''' conditions are converted to or from text.
    ''' </summary>
    Enum abfrageTyp
        Selektion = 1
        Ersetzung = 2
    End Enum

    Enum abfrageAuswahl
        NurKurzinfo = 1
        NurListe = 2
        NurFormular = 3
        Alle = 4
        UserDefiniert = 5
    End Enum

    ''' <summary>
    ''' Stored as the integer "StatistikSortierung". Statistikfeld is the default set by the
    ''' constructors and the value used when the key is missing on load.
    ''' </summary>
    Enum typStatistikSortierung
        Statistikfeld = 0
        Anzahl = 1
        Summe = 2
    End Enum

    Public actDatei As String
    Public actKennwort As String
    Public actTyp As abfrageTyp
    Public actSortierung As String
    Public actUserSortierung As String
    Public actGruppe As String
    Public actStatistikFeld As String
    Public actSummenFeld As String
    Public actStatistikSortierung As typStatistikSortierung
    Public actStatistikSortierungAbsteigend As Boolean = False
    Public actKeinAutoStart As Boolean
    Public actAutoUpdate As Boolean
    Public actLeereListenEinblenden As Boolean
    Public actBemerkungen As String
    ''' <summary>
    ''' Kept private, so callers go through setInfo and getInfo, which falls back to the file name
    ''' when this is empty.
    ''' </summary>
    Private actInfo As String
    Public actBenutzerListe As Collection
    Public actIDObjekt As String
    Public actSelektion As ClassSelektion
    '---------------- aus grundSelektionsArray übernommene Werte für GUI-Suchfelder ---------
    Public actSuchWerte As Collection = Nothing
    '-----------------------------------------------------------------------------------------

    '----------------- nur bei Listenansicht zu speichernde Werte (Reihenfolge der Listenspalten) ------
    Public actReihenfolgeSpalten As Collection = Nothing
    '---------------------------------------------------------------------------------

    Sub New()

    End Sub
    ''' <summary>
    ''' Copy constructor. Plain values are assigned directly, the user list and the column order are
    ''' rebuilt in new collections, and the selection is created through ClassSelektion's own copy
    ''' constructor.
    ''' </summary>
    Sub New(kopieVon As ClassAbfrage)
        Try
            actDatei = kopieVon.actDatei
            actKennwort = kopieVon.actKennwort
            actInfo = kopieVon.actInfo
            actTyp = kopieVon.actTyp
            actSortierung = kopieVon.actSortierung
            actUserSortierung = kopieVon.actUserSortierung
            actGruppe = kopieVon.actGruppe
            actStatistikFeld = kopieVon.actStatistikFeld
            actSummenFeld = kopieVon.actSummenFeld
            actStatistikSortierung = kopieVon.actStatistikSortierung
            actStatistikSortierungAbsteigend = kopieVon.actStatistikSortierungAbsteigend
            actKeinAutoStart = kopieVon.actKeinAutoStart
            actAutoUpdate = kopieVon.actAutoUpdate
            actLeereListenEinblenden = kopieVon.actLeereListenEinblenden
            actBemerkungen = kopieVon.actBemerkungen
            actBenutzerListe = kopieBenutzerListe(kopieVon.actBenutzerListe)
            actIDObjekt = kopieVon.actIDObjekt
            actSelektion = New ClassSelektion(kopieVon.actSelektion)
            'Reihenfolgeliste kopieren
            If kopieVon.actReihenfolgeSpalten IsNot Nothing Then
                actReihenfolgeSpalten = New Collection
                ' Each name is also its own key, and Collection keys must be unique. A repeated
                ' name raises an error that the Catch reports, after all other fields have already
                ' been copied.
                For Each feldName As String In kopieVon.actReihenfolgeSpalten
                    actReihenfolgeSpalten.Add(feldName, feldName)
                Next
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fresh query with default flags and a new selection made from grundSelektion and
    ''' delAuswahl. loadAbfragePara uses this constructor and then overwrites the fields it reads
    ''' from the file.
    ''' </summary>
    Sub New(IDObjekt As String, gruppeFeld As String, sortierung As String, info As String, typ As abfrageTyp, Optional grundSelektion As String = "", Optional delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.alle, Optional userSortierung As String = "")
        Try
            actTyp = typ
            actGruppe = gruppeFeld
            actSortierung = sortierung
            actUserSortierung = userSortierung
            actStatistikSortierung = typStatistikSortierung.Statistikfeld
            actKeinAutoStart = False
            actAutoUpdate = False
            actLeereListenEinblenden = False
            actBemerkungen = ""
            actInfo = info
            actIDObjekt = IDObjekt
            actSelektion = New ClassSelektion(grundSelektion, New ClassBedingungen(Nothing), delAuswahl)
            actBenutzerListe = Nothing
            actReihenfolgeSpalten = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets the same defaults as the other constructor, but stores the given selection by
    ''' reference, so the caller and this query share one ClassSelektion object.
    ''' </summary>
    Sub New(IDObjekt As String, gruppeFeld As String, sortierung As String, info As String, typ As abfrageTyp, selektion As ClassSelektion, Optional userSortierung As String = "")
        Try
            actTyp = typ
            actGruppe = gruppeFeld
            actSortierung = sortierung
            actUserSortierung = userSortierung
            actStatistikSortierung = typStatistikSortierung.Statistikfeld
            actKeinAutoStart = False
            actAutoUpdate = False
            actLeereListenEinblenden = False
            actBemerkungen = ""
            actInfo = info
            actIDObjekt = IDObjekt
            actSelektion = selektion
            actBenutzerListe = Nothing
            actReihenfolgeSpalten = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns actInfo when it is set, otherwise a name derived from actDatei through getName and
    ''' cutExtension. The result is empty when neither is set.
    ''' </summary>
    Function getInfo() As String
        Dim info As String = ""
        Try
            If actInfo <> "" Then
                info = actInfo
            Else
                If actDatei <> "" Then info = cutExtension(getName(actDatei, "\")) Else info = ""
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return info
    End Function

    Sub setInfo(info As String)
        Try
            actInfo = info
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sort text: the user sort replaces the stored sort when it is not empty, and the
    ''' group field is always put first. Example: actGruppe "Ort", actUserSortierung "" and
    ''' actSortierung "Name" give "Ort,Name". With actUserSortierung "PLZ" the result is "Ort,PLZ",
    ''' and with no group it is just "PLZ".
    ''' </summary>
    Function getFullSortierung() As String
        Dim sortierung As String = ""
        Try
            If actUserSortierung <> "" Then
                sortierung = actUserSortierung
            Else
                sortierung = actSortierung
            End If
            If actGruppe <> "" Then
                ' The comma is only added when a sort follows, so a group alone yields "Ort"
                ' without a trailing comma.
                If sortierung <> "" Then sortierung = "," & sortierung
                sortierung = actGruppe & sortierung
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return sortierung
    End Function

    '------------------ liefert Markierungsdatum (=erster Wert aus der SuchBedingung bei "system_last_change_at" mit ">=") -----------
    Function getMarkierungsDatum() As Object
        ' Both early exits return Nothing: when no condition on system_last_change_at exists, or
        ' when its art is not größer.
        Dim datum As Object = Nothing
        Try
            Dim bedingung As ClassBedingung = actSelektion.actBedingungen.findBedingung("system_last_change_at")
            If bedingung Is Nothing Then Exit Function
            If bedingung.actArt <> ClassBedingung.selektionsArt.größer Then Exit Function
            ' Only the condition's actVon value is returned.
            datum = bedingung.actVon
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return datum
    End Function

End Class
