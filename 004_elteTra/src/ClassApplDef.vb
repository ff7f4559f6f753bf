Option Compare Text

Imports <xmlns:ns="http://schemas.microsoft.com/office/2006/excel/lists/">

Imports Dart.PowerTCP.Zip

''' <summary>
''' Definition of one row of the Applications table plus its chain of parent applications.
''' </summary>
Public Class ClassApplDef

    Public actIDApplikation As String               ' id
    Public actIDBasisApplikation As String          ' id
    Public actBezeichnung As String                 ' text (:name)
    Public actQuickManualFile As String             ' text (Quick_manual_file_wpf)
    Public actLogo As String
    Public actHilfeDatei As String                  ' text (Hilfedatei)

    Public actApplListe As String                   ' e.g. 'Artikel', 'PSM'
    ' da IDBasisApplikation und Applikation aus
    ' der Anmeldung übergeben werden, werden sie
    ' nicht hier aus den Datenbank-XX-Tabellen geladen

    Public actSupport As ClassSupport

    Public actStartMenuName As String

    Public Sub New()
        ' Created here so load can assign the support fields directly.
        actSupport = New ClassSupport
    End Sub


    Public Function load(ByVal IDApplikation As String,
                         ByVal db As ClassDatenbank) As Boolean
        ' Informationen zur Applikation und deren Basisapplikationen laden

        Dim dbRec As ClassDbRecord = Nothing
        Dim value As Object = Nothing

        load = False

    Try

        actIDApplikation = IDApplikation

        Dim felder As String = "IDparent_application,name,quick_manual_file_WPF,logo_file,manual_file_WPF," &
                "startMenuName,SupportFirma,SupportTelefon,SupportTelefax,SupportInternet,SupportEMail"
        ' On failure, only actIDApplikation has been changed.
        If Not db.loadRecord(dbRec, "Applications", IDApplikation, felder, "ID", dbFeldTyp.typText, False) Then Exit Function

        actIDBasisApplikation = nzStr(dbRec.getValue("IDparent_application", True))

        actBezeichnung = nzStr(dbRec.getValue("name", True))

        actQuickManualFile = nzStr(dbRec.getValue("quick_manual_file_WPF", True))
        actLogo = nzStr(dbRec.getValue("logo_file", True))

        actHilfeDatei = nzStr(dbRec.getValue("manual_file_WPF", True))

        actStartMenuName = nzStr(dbRec.getValue("startMenuName", True))

        actSupport.actFirma = nzStr(dbRec.getValue("SupportFirma", True))
        actSupport.actTelefon = nzStr(dbRec.getValue("SupportTelefon", True))
        actSupport.actTelefax = nzStr(dbRec.getValue("SupportTelefax", True))
        actSupport.actInternet = nzStr(dbRec.getValue("SupportInternet", True))
        actSupport.actEMail = nzStr(dbRec.getValue("SupportEMail", True))

        ' Applikationsliste für Artikeltypenverwaltung
        actApplListe = "'" & Replace(actIDApplikation, "'", "''") & "'"
        ' Walks the parent chain and builds a quoted, comma-separated list for an IN clause.
        ' Example: "A" with parent "B", which has no parent, gives "'A','B'". The loop ends only
        ' at a row without a parent, so the chain must not contain a cycle. The loop uses a
        ' local copy, so actIDBasisApplikation keeps the loaded parent ID.
        Dim walkID As String = actIDBasisApplikation
        While walkID <> ""
            actApplListe &= ",'" & Replace(walkID, "'", "''") & "'"
            ' A failed lookup returns False with actApplListe partly built.
            If Not db.dLookup("Applications", "IDparent_application", walkID, value, Nothing, "ID", dbFeldTyp.typText) Then Exit Function
            walkID = nzStr(value)
        End While

        load = True

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

End Class
