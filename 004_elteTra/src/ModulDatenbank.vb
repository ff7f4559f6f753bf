' Collects database helpers built on ClassDatenbank, ClassRecordset and ClassDbRecord. They build
' and run DELETE and single-value SELECT statements, copy record fields, map column types to
' dbFeldTyp and compact Access files. Every routine wraps its work in Try/Catch, reports
' exceptions through showError and then returns its initial fallback value (False, Nothing,
' typUnbekannt or 0), so callers must test return values instead of catching. Option Compare Text
' makes the string comparisons below case-insensitive, so 'NVARCHAR' matches 'nvarchar'.
' getDatatypeFieldsize reads SQL Server type names itself and hands the numeric codes of other
' databases to datentypBestimmen.
Option Compare Text

Imports System.Data.OleDb


Public Module ModulDatenbank

    ''' <summary>
    ''' Reads the Database/TimeoutSeconds option as a whole number, passing 300 as the default to
    ''' getOption; if that call throws, the error is shown and 0 is returned instead.
    ''' </summary>
    Public Function getTimeoutSec() As Integer
        Dim timeout As Integer = 0
        Try
            timeout = actOptionsAllgemein.getOption("Database", "TimeoutSeconds", dbFeldTyp.typGanzeZahl, 300)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return timeout
    End Function

    ''' <summary>
    ''' Builds a DELETE for either dialect: SQL Server takes 'DELETE table', the other branch uses
    ''' 'DELETE * FROM table'. For example, tabelle 'Kunden' with selektion 'ID=5' on a non-SQL
    ''' database gives 'DELETE * FROM Kunden WHERE ID=5'. An empty selektion deletes every row.
    ''' Table name and condition are inserted verbatim, so the caller must pass valid SQL fragments.
    ''' </summary>
    Public Function deleteTabelle(db As ClassDatenbank, tabelle As String, Optional selektion As String = "") As Boolean
        Dim erg As Boolean = False

        Try
            Dim firstSQL As String
            If db.isSql Then
                firstSQL = "DELETE " + tabelle
            Else
                firstSQL = "DELETE * FROM " + tabelle
            End If

            If Not selektion = "" Then
                firstSQL += " WHERE " + selektion
            End If

            erg = db.execute(firstSQL, True, "", True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function


    Public Sub copyFeld(recordVon As ClassDbRecord, recordNach As ClassDbRecord, feld As String)
        Try
            recordNach.setValue(feld, recordVon.getValue(feld, True), True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first value of ausdruck, aliased as Ergebnis, through erg. The Boolean result
    ''' only reports whether the query ran. It is False when the recordset cannot be opened or an
    ''' exception occurs, and erg is then left unchanged. Otherwise it is True, and erg is set to
    ''' defaultErg when no row matches. Example: tabelle 'Artikel', ausdruck 'Preis', selektion
    ''' 'Nr=7' gives 'SELECT TOP 1 Preis AS Ergebnis FROM ' plus the getQuote delimiters around
    ''' Artikel plus ' WHERE Nr=7'.
    ''' </summary>
    Public Function dLookup(db As ClassDatenbank, tabelle As String, ausdruck As String, selektion As String, ByRef erg As Object, defaultErg As Object) As Boolean
        Dim with_ As String = "", bracket_ As String = ""
        Dim sql As String
        Dim rst As ClassRecordset
        dLookup = False


        Try

            ' getQuote fills with_ and bracket_, which are placed before and after the table name.
            getQuote(with_, bracket_)
            sql = "SELECT TOP 1 " & ausdruck & " AS Ergebnis FROM " & with_ & tabelle & bracket_

            ' In Visual Basic an empty string compares equal to vbNullString, so both Nothing and
            ' "" leave out the WHERE clause.
            If selektion <> vbNullString Then
                sql = sql & " WHERE " & selektion
            End If

            rst = db.createRst(sql, False)

            ' Exit Function returns the False set above without showing any error.
            If Not rst.open() Then Exit Function

            If rst.count = 0 Then
                erg = defaultErg
            Else
                erg = rst.getRow(1).getValue("Ergebnis")
            End If
            rst.close()
            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' For SQL Server, datatype is a type name and fieldSizeObj carries the column length on entry.
    ''' On exit, fieldSizeObj keeps a length only for text types mapped to typText and is Nothing in
    ''' every other branch. A text type reported with length -1 becomes typMemo with no size;
    ''' varchar with 50 becomes typText and keeps 50. For other databases the code is passed on to
    ''' datentypBestimmen.
    ''' </summary>
    Public Function getDatatypeFieldsize(datatype As Object, ByRef fieldSizeObj As Object, isSql As Boolean) As dbFeldTyp
        Dim feldTyp As dbFeldTyp = dbFeldTyp.typUnbekannt
        Dim datentypString As String
        Dim fieldsize As Integer
        Try
            If isSql Then
                datentypString = nzStr(datatype)
                If datentypString = "bigint" OrElse datentypString = "int" OrElse datentypString = "smallint" OrElse datentypString = "tinyint" Then
                    feldTyp = dbFeldTyp.typGanzeZahl
                    fieldSizeObj = Nothing
                ElseIf datentypString = "decimal" OrElse datentypString = "numeric" OrElse datentypString = "float" OrElse datentypString = "real" Then
                    feldTyp = dbFeldTyp.typDezimalzahl
                    fieldSizeObj = Nothing
                ElseIf datentypString = "timestamp" Then
                    feldTyp = dbFeldTyp.typUnbekannt
                    fieldSizeObj = Nothing
                ElseIf datentypString = "smalldatetime" OrElse datentypString = "datetime" Then
                    feldTyp = dbFeldTyp.typDatumUhrzeit
                    fieldSizeObj = Nothing
                ElseIf datentypString = "bit" Then
                    feldTyp = dbFeldTyp.typJaNein
                    fieldSizeObj = Nothing
                ElseIf datentypString = "nchar" OrElse datentypString = "ntext" OrElse datentypString = "nvarchar" OrElse datentypString = "varchar" OrElse datentypString = "text" OrElse datentypString = "char" Then
                    fieldsize = nzInt(fieldSizeObj)
                    If fieldsize = -1 Then
                        feldTyp = dbFeldTyp.typMemo
                        fieldSizeObj = Nothing
                    Else
                        feldTyp = dbFeldTyp.typText
                    End If
                Else
                    fieldSizeObj = Nothing
                End If
            Else
                feldTyp = datentypBestimmen(datatype, fieldSizeObj)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return feldTyp

    End Function

    ''' <summary>
    ''' Maps a numeric type code to dbFeldTyp: 2 and 3 give whole numbers, 5 decimal, 6 currency, 7
    ''' date/time, 11 yes/no and &amp;H82 (130) text. Only the text case leaves fieldSizeObj
    ''' untouched, so the caller keeps the column length. Every other code clears it, including
    ''' unknown codes, which return typUnbekannt.
    ''' </summary>
    Public Function datentypBestimmen(datatype As Object, ByRef fieldSizeObj As Object) As dbFeldTyp
        Dim feldTyp As dbFeldTyp = dbFeldTyp.typUnbekannt

        Try
            Select Case nzInt(datatype)
                Case 2, 3
                    feldTyp = dbFeldTyp.typGanzeZahl
                    fieldSizeObj = Nothing
                Case 5
                    feldTyp = dbFeldTyp.typDezimalzahl
                    fieldSizeObj = Nothing
                Case 6
                    feldTyp = dbFeldTyp.typWährung
                    fieldSizeObj = Nothing
                Case 7
                    feldTyp = dbFeldTyp.typDatumUhrzeit
                    fieldSizeObj = Nothing
                Case 11 'boolean
                    feldTyp = dbFeldTyp.typJaNein
                    fieldSizeObj = Nothing
                Case &H82
                    feldTyp = dbFeldTyp.typText
                Case Else
                    fieldSizeObj = Nothing
            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return feldTyp
    End Function

    ''' <summary>
    ''' Opens a single-use SQL Server connection with SQL authentication, runs one command and
    ''' closes it. Returns False when opening fails or an exception occurs; otherwise it returns the
    ''' result of execute.
    ''' </summary>
    Public Function executeSQLCommand(timeout As Integer, server As String, user As String, password As String, datenbank As String, command As String) As Boolean
        Dim erg As Boolean = False
        Dim db As ClassMSSQLDatenbank

        Try
            db = New ClassMSSQLDatenbank(timeout, server, datenbank, user, password, typAuthentifizierung.sqlServer)

            If Not db.open() Then Exit Function

            erg = db.execute(command, True, "", True)

            db.close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returns True when ldbFile no longer exists after the delete attempt, which includes the case
    ''' where it never existed. Returns False when the file survives or an error is raised.
    ''' </summary>
    Public Function checkExclusiv(ldbFile As String) As Boolean
        Dim erg As Boolean = False

        Try
            deleteFile(ldbFile, False, False)
            erg = Not existDatei(ldbFile)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Compacts an Access file into a sibling file and then swaps it in. Example:
    ''' 'C:\Daten\Lager.mdb' is compacted to 'C:\Daten\Lager_compress.mdb'. A leftover file of that
    ''' name is removed first so the target path is free.
    ''' </summary>
    Public Function mdbPacken(program_path As String, datei As String, userID As String, mdwPfad As String, kennwort As String, databasePassword As String) As Boolean
        Dim JE As New JRO.JetEngine
        Dim verbindung As String, verbindungTemp As String
        Dim orgPfad As String, orgDatei As String, orgTyp As String
        Dim newVerbindung As String

        mdbPacken = False

        Try

            orgPfad = cutName(datei, "\")
            orgDatei = getName(datei, "\")
            orgTyp = getExtension(orgDatei)
            orgDatei = cutExtension(orgDatei)

            newVerbindung = orgPfad & "\" & orgDatei & "_compress." & orgTyp

            If existDatei(newVerbindung) Then
                deleteFile(newVerbindung, True, False)
            End If

            ' When JetComp.exe sits in program_path it is started with source, destination,
            ' workgroup file and credentials, and Shell waits for it to exit. Otherwise
            ' JRO.JetEngine.CompactDatabase receives Access connection strings for both files
            ' built by getVerbindungAccess.
            If existDatei(program_path & "\JetComp.exe") Then
                Shell(program_path & "\JetComp.exe -src:" & Chr(34) & datei & Chr(34) & " -dest:" & Chr(34) & newVerbindung & Chr(34) & " -y " & Chr(34) & mdwPfad & Chr(34) & " -u " & userID & " -p " & kennwort & " -w " & databasePassword, AppWinStyle.NormalFocus, True)
            Else
                verbindung = getVerbindungAccess(datei, mdwPfad, userID, kennwort, databasePassword)
                verbindungTemp = getVerbindungAccess(newVerbindung, mdwPfad, userID, kennwort, databasePassword)
                JE.CompactDatabase(verbindung, verbindungTemp)
            End If

            ' The original is sent to the recycle bin and replaced by renaming only if the
            ' compacted file was produced, and only then is True returned.
            If existDatei(newVerbindung) Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(datei, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)
                renameFile(newVerbindung, datei, True)
                mdbPacken = True
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Creates a ClassDbRecord (constructed with True) whose IDFeld is set to wert, or to a fresh
    ''' newGUID() when wert is Nothing. If the constructor throws, Nothing is returned. If setValue
    ''' throws, the record is returned without the ID.
    ''' </summary>
    Public Function createNewDbRecord(IDFeld As String, Optional ByVal wert As Object = Nothing) As ClassDbRecord
        Dim dbRecord As ClassDbRecord = Nothing

        Try
            If wert Is Nothing Then wert = newGUID()

            dbRecord = New ClassDbRecord(True)

            dbRecord.setValue(IDFeld, wert, True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return dbRecord
    End Function

    Public Function getDatabasePassword() As String
        getDatabasePassword = ""

        Try
            getDatabasePassword = "<DATABASE_PASSWORD>"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Module
