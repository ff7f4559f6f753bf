' Loads a delimited text file into memory: the first line becomes the column list, and each later
' line becomes a record keyed by column name. ClassCSVReader.init opens a TextFieldParser and
' registers each header through addSpalte, which gives every column a unique name and a 1-based
' position. It then reads the rows into actCSVRecords. Lines the parser rejects are split again at
' the delimiter and kept only when their field count matches the columns. ClassCSVZeile matches
' values to the reader's columns by position, so init must run first.
Imports elteTra
Imports System

Public Class ClassCSVSpalte

    Public actBezeichnung As String
    Public actDatentyp As ModulDatentypen.dbFeldTyp
    ''' <summary>
    ''' 1-based position; init reads the row value at index actSpaltenNr - 1.
    ''' </summary>
    Public actSpaltenNr As Integer

    Public Sub New(bezeichnung As String, datentyp As ModulDatentypen.dbFeldTyp, spaltenNr As Integer)

        Try

            actBezeichnung = bezeichnung
            actDatentyp = datentyp
            actSpaltenNr = spaltenNr

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

End Class

Public Class ClassCSVReader

    ''' <summary>
    ''' Keyed by column name; VB Collection keys ignore case, so "Name" and "name" are duplicates
    ''' for addSpalte.
    ''' </summary>
    Public actCSVSpalten As Collection
    Public actCSVRecords As ClassDbRecordList


    ''' <summary>
    ''' Returns True only when the whole file was read. An empty path, a missing file or an
    ''' exception shows a message and returns False. The parser is closed in Finally.
    ''' </summary>
    Public Function init(datei As String, Optional trennzeichen As String = ";", Optional werteInAnführungszeichen As Boolean = True) As Boolean

        Dim CSVSpalte As ClassCSVSpalte
        Dim werte() As String
        Dim wert As String
        Dim record As ClassDbRecord
        Dim csvTextDatei As Microsoft.VisualBasic.FileIO.TextFieldParser = Nothing

        init = False
        Try

            If String.IsNullOrWhiteSpace(datei) Then

                aBMsgBox("Der angegebene Dateipfad ist leer.")
                Exit Function

            End If

            If Not elteTra.ModulDatei.existDatei(datei) Then

                aBMsgBox("Die Datei ""{Info1}"" wurde nicht gefunden.", datei)
                Exit Function

            End If

            actCSVSpalten = New Collection()

            csvTextDatei = New Microsoft.VisualBasic.FileIO.TextFieldParser(datei, System.Text.Encoding.Default)
            csvTextDatei.TextFieldType = FileIO.FieldType.Delimited
            csvTextDatei.SetDelimiters(trennzeichen)
            csvTextDatei.HasFieldsEnclosedInQuotes = werteInAnführungszeichen
            csvTextDatei.TrimWhiteSpace = True

            ' The first line is the header, and every column starts as text whatever its content.
            Dim spaltenÜberschriften() As String = csvTextDatei.ReadFields()
            For Each wert In spaltenÜberschriften

                addSpalte(Trim(wert), dbFeldTyp.typText)

            Next

            actCSVRecords = New ClassDbRecordList()

            While csvTextDatei.EndOfData = False

                Try

                    werte = Nothing
                    werte = csvTextDatei.ReadFields()

                Catch ex As FileIO.MalformedLineException

                    ' The raw line is split with no quote handling, so a delimiter inside quotes
                    ' adds a field and the count check drops the line.
                    werte = csvTextDatei.ErrorLine.Split(trennzeichen)
                    If werte.Count <> actCSVSpalten.Count() Then

                        werte = Nothing

                    ElseIf werteInAnführungszeichen Then

                        For i = 0 To werte.Count - 1

                            wert = werte(i)
                            If werteInAnführungszeichen Then
                                ' At most one quote is removed from each end, e.g. "abc" becomes
                                ' abc.
                                If wert.StartsWith("""") Then wert = Mid(wert, 2)
                                If wert.EndsWith("""") Then wert = Left(wert, wert.Length - 1)
                            End If
                            werte(i) = wert

                        Next

                    End If

                End Try

                ' Rejected lines are dropped silently, without a record or a message.
                If werte Is Nothing Then Continue While

                record = New ClassDbRecord(False)

                ' Values are taken by column position, and fields beyond the header count are
                ' ignored.
                For Each CSVSpalte In actCSVSpalten

                    wert = werte(CSVSpalte.actSpaltenNr - 1)
                    record.add(CSVSpalte.actBezeichnung, Trim(wert))

                Next

                actCSVRecords.Add(record)

            End While

            init = True

        Catch ex As Exception
            showError(ex)
        Finally

            If Not csvTextDatei Is Nothing Then csvTextDatei.Close()

        End Try

    End Function

    Public Sub addSpalte(bezeichnung As String, datentyp As ModulDatentypen.dbFeldTyp)

        Dim spalte As ClassCSVSpalte
        Dim i As Integer = 2

        Try

            ' A duplicate gets the lowest free suffix from _2: headers A, A, A become A, A_2, A_3,
            ' and if A_2 already exists the second A becomes A_3.
            If actCSVSpalten.Contains(bezeichnung) Then

                While actCSVSpalten.Contains(bezeichnung & "_" & i)

                    i = i + 1

                End While
                bezeichnung = bezeichnung & "_" & i

            End If

            ' The position is taken before the Add, so the first column gets 1. actCSVSpalten must
            ' already exist, which init ensures.
            spalte = New ClassCSVSpalte(bezeichnung, datentyp, actCSVSpalten.Count + 1)
            actCSVSpalten.Add(spalte, bezeichnung)

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Function hatZeilen() As Boolean

        hatZeilen = False
        Try

            ' Before init, actCSVRecords is Nothing, so the error is shown and False returned.
            Return actCSVRecords.Count > 0

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Public Function getSpalte(index As Integer) As ClassCSVSpalte

        getSpalte = Nothing
        Try

            ' Index is 1-based like the Collection; out of range shows a message and returns
            ' Nothing.
            If index < 1 Or index > actCSVSpalten.Count Then

                aBMsgBox("Index außerhalb des gültigen Bereichs!")
                Exit Function

            End If

            getSpalte = actCSVSpalten.Item(index)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

End Class

Public Class ClassCSVZeile

    Public actWerte As Collection
    Public actCSV As ClassCSVReader
    Public actZeilenNr As Integer


    Public Sub New(csv As ClassCSVReader, werte As Collection, zeilenNr As Integer)

        Try

            actCSV = csv
            actWerte = werte
            actZeilenNr = zeilenNr

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Assigns values to columns in order. At the first value past the last column, getSpalte shows
    ''' its range message and construction stops, keeping the values added so far.
    ''' </summary>
    Public Sub New(csv As ClassCSVReader, werte As String(), zeilenNr As Integer)

        Dim value As String
        Dim spalte As ClassCSVSpalte
        Dim i As Integer = 0

        Try

            actCSV = csv
            actZeilenNr = zeilenNr

            actWerte = New Collection()
            For Each value In werte

                i = i + 1
                spalte = actCSV.getSpalte(i)
                If spalte Is Nothing Then Exit Sub
                actWerte.Add(value, spalte.actBezeichnung)

            Next


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


End Class
