' Holds the path, login and table-access checks applied to sessions. Path checks reject any name
' containing "\.." and then require the path to equal, or lie under per istUnterordner, an allowed
' folder; checkZugriff is the shared list test, also used for SQL server names. checkAnmeldung
' decides from the other open sessions whether a login is accepted, and checkServerAccess turns
' the access rules loaded by ClassService into an SQL condition. Option Compare Text makes the
' string comparisons case-insensitive, so "D:\Daten" equals "d:\daten".
Option Compare Text

Public Module ModulServerService
    Public actServiceGlobal As ClassService

    ''' <summary>
    ''' Allows a path only inside the session's main folder, archive folder, or the Styles and
    ''' Makros folders of its data folder; every refusal shows a message.
    ''' </summary>
    Public Function checkDateiZugriff(sitzung As ClassSitzung, ByRef datei As String) As Boolean
        Dim erg As Boolean = False

        Try
            ' An empty path counts as allowed and shows no message.
            If datei = "" Then erg = True : Exit Try

            ' Any "\.." sequence skips all folder tests and leaves erg False, so upward paths are
            ' refused.
            If InStr(datei, "\..") = 0 Then
                Dim archiv As String = sitzung.actDatenordnerZugriff.getArchivOrdnerx()
                Dim styles As String = sitzung.actDatenordnerZugriff.actDatenOrdner & "\Styles"
                Dim makros As String = sitzung.actDatenordnerZugriff.actDatenOrdner & "\Makros"
                Dim hauptOrdner As String
                ' With a user folder set, its own main folder is the root; otherwise the whole
                ' data folder is, e.g. "D:\Daten".
                If sitzung.actDatenordnerBenutzer Is Nothing Then
                    hauptOrdner = sitzung.actDatenordnerZugriff.actDatenOrdner
                Else
                    hauptOrdner = sitzung.actDatenordnerBenutzer.getZugriffHauptordner
                End If
                ' With data folder "D:\Daten", "D:\Daten\Styles\a.css" passes when istUnterordner
                ' reports it under "D:\Daten\Styles".
                erg = (datei = hauptOrdner) OrElse istUnterordner(datei, hauptOrdner) OrElse (datei = archiv) OrElse istUnterordner(datei, archiv) OrElse (datei = styles) OrElse istUnterordner(datei, styles) OrElse (datei = makros) OrElse istUnterordner(datei, makros)

            End If

            If Not erg Then
                Call aBMsgBox("Unzulässiger Zugriff auf den Pfad '" & datei & "'")
            End If
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function checkDateiPfad(ByVal datei As String) As Boolean
        Dim erg As Boolean = False

        Try
            ' Only rejects "\.." here; no folder restriction is applied.
            If InStr(datei, "\..") <> 0 Then
                Call aBMsgBox("Unzulässiger Pfad '{Info1}'", datei)
                Exit Try
            End If
            erg = True
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function checkDatenordnerZugriff(serviceEinstellungen As ClassServiceEinstellungen, datenordner As String) As Boolean
        Dim erg As Boolean = False

        Try
            If InStr(datenordner, "\..") = 0 Then
                ' A "\.."-free path must also equal or lie under one of the configured server
                ' folder shares.
                erg = checkZugriff(serviceEinstellungen.actServerOrdnerFreigaben, datenordner)
            End If

            If Not erg Then
                Call aBMsgBox("Unzulässiger Zugriff auf den Pfad '" & datenordner & "'")
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function checkZugriff(freigaben As Collection, name As String) As Boolean
        Dim erg As Boolean = False

        Try
            ' An empty name or no list means unrestricted, so both return True.
            If name = "" Or freigaben Is Nothing Then
                erg = True : Exit Try
            End If

            For Each freigabe As String In freigaben
                ' The first entry that equals the name or contains it as a subfolder grants
                ' access.
                If freigabe = name OrElse istUnterordner(name, freigabe) Then
                    erg = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function checkAnmeldung(sitzung As ClassSitzung) As Boolean
        Dim erg As Boolean = False

        Try
            ' This program ID is always accepted, whatever other sessions exist.
            If sitzung.actProgrammID = "valranor-support" Then
                erg = True : Exit Try
            End If

            For Each sitzungX As ClassSitzung In sitzung.actService.actSitzungen
                If Not sitzungX Is sitzung Then
                    If sitzungX.actTyp = ClassSitzung.typSitzung.remoteZugriff Then
                        ' Customer number "0" is refused when another remote session on the same
                        ' data-folder access object, by reference, has a real customer number.
                        If sitzung.actKundennummer = "0" Then
                            If sitzungX.actDatenordnerZugriff Is sitzung.actDatenordnerZugriff And sitzungX.actKundennummer <> "0" Then
                                Exit Try
                            End If
                        Else
                            ' Otherwise it is refused when another remote session has the same
                            ' customer and serial number under a different program ID that is not
                            ' the support ID.
                            If sitzungX.actKundennummer = sitzung.actKundennummer And sitzungX.actSeriennummer = sitzung.actSeriennummer And sitzungX.actProgrammID <> "valranor-support" And sitzungX.actProgrammID <> sitzung.actProgrammID Then
                                Exit Try
                            End If
                        End If
                    End If
                End If
            Next

            erg = True
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    '''<summary>
    ''' Prüft ob für die übergeben Tabelle der Zugriff erlaubt ist
    ''' </summary>
    Public Function checkServerAccess(serverAccess As ClassParameter, db As String, tabelle As String, sel As String,
                                      seriennummer As String, arbeitsplatzID As String) As String
        ' The default "1=0" matches no rows, so an early exit or an error denies every row.
        Dim erg As String = "1=0"
        Dim gruppe As String
        Dim selGruppe As String
        Dim strQuoteLeft As String = ""
        Dim strQuoteRight As String = ""

        Try
            If serverAccess Is Nothing Then
                erg = sel
                Exit Try
            End If

            ' Group lookup order: workstation ID, then serial number, then the "Sonstige
            ' Seriennummer" fallback; no group at all keeps "1=0".
            gruppe = nzStr(serverAccess.getPara("Datenbank:" & db, "ArbeitsplatzID:" & arbeitsplatzID, dbFeldTyp.typText, ""))

            If gruppe = "" Then
                gruppe = nzStr(serverAccess.getPara("Datenbank:" & db, "Seriennummer:" & seriennummer, dbFeldTyp.typText, ""))
                If gruppe = "" Then
                    gruppe = nzStr(serverAccess.getPara("Datenbank:" & db, "Sonstige Seriennummer", dbFeldTyp.typText, ""))
                    If gruppe = "" Then
                        Exit Try
                    End If
                End If
            End If

            'Tabellen Namen trimmen
            Dim tb As String = tabelle
            ' Strips one quote character at each end, e.g. "[Kunden]" becomes "Kunden" when
            ' getQuote yields "[" and "]".
            getQuote(strQuoteLeft, strQuoteRight)
            If Left(tb, 1) = strQuoteLeft Then tb = Mid(tb, 2)
            If Right(tb, 1) = strQuoteRight Then tb = Left(tb, tb.Length - 1)

            'Über die Tabelle die Selektion bestimmen
            selGruppe = nzStr(serverAccess.getPara("Gruppe:" & gruppe, "Tabelle:" & tb, dbFeldTyp.typText, ""))
            If selGruppe = "" Then
                ' Tables without their own entry fall back to the group's "Sonstige Tabelle"
                ' selection.
                selGruppe = nzStr(serverAccess.getPara("Gruppe:" & gruppe, "Sonstige Tabelle", dbFeldTyp.typText, ""))
            End If

            'Selektion Holen
            Dim selOrdner As String = nzStr(serverAccess.getPara("Selektionen", selGruppe, dbFeldTyp.typText, ""))
            ' "true" adds no restriction, "false" blocks all rows, and any other text is used as
            ' an SQL condition.
            Select Case selOrdner
                Case "true"
                    selOrdner = ""
                Case "false"
                    selOrdner = "1=0"
            End Select
            ' The rule is combined with the caller's selection through appendBedingung.
            erg = appendBedingung(sel, selOrdner)

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function getDbPfad(datenordnerBenutzerServer As ClassDatenordnerBenutzerServer) As String
        Dim erg As String = ""

        Try
            ' E.g. server "SRV01" and database "Lager" give "SRV01\Lager"; an error leaves the
            ' empty string.
            erg = datenordnerBenutzerServer.actDatenordnerZugriffServer.actSqlAnmeldung.actServer & "\" & datenordnerBenutzerServer.actDatenordnerZugriffServer.actSqlAnmeldung.actDatenbank
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

End Module
