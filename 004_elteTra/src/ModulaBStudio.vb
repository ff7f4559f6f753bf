Option Compare Text
#If CLIENT = 0 Then

Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.text
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulKonstanten
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulDbVerbindungen

Public Module ModulaBStudio

    ''' <summary>
    ''' Starts or restarts a portal registration for the address that getPortalUserSel selects by
    ''' e-mail. It stores status registrierungBeantragt, the password passed through konvertString
    ''' and a fresh one-time key, then mails a link that registerConfirmationPortalUserEx checks
    ''' later. It returns True only when both the database update and sendMail succeed. Every other
    ''' path returns False, including exceptions reported through showError.
    ''' </summary>
    Public Function registerPortalUserEx(ByVal serviceEinstellungen As classServiceEinstellungen, ByVal eMail As String, ByVal kennwort As String) As Boolean
        Dim dbPortal As classDatenbank = Nothing
        Dim adresse As classDbRecord = Nothing

        ' The result starts as False, so each early Exit Function and the Catch path report
        ' failure without setting it again.
        registerPortalUserEx = False

        Try

            ' getKundenportalDatenbank reads the connection settings from this folder, so without
            ' it the user gets only the generic refusal.
            If serviceEinstellungen.actKundenportalDatenordner = "" Then
                aBMsgBox("Registrierung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            ' The connection comes back already open. The Finally block closes it on every exit
            ' path, including the Exit Function calls inside the Try.
            dbPortal = getKundenportalDatenbank(serviceEinstellungen)
            If dbPortal Is Nothing Then Exit Function

            Dim sel As String
            Dim adressKey As String
            Dim url As String

            sel = getPortalUserSel(eMail)

            ' A False return means the query itself failed. A True return with adresse still
            ' Nothing means no address matched, which gets the same message as a gesperrt user.
            If dbPortal.loadRecordSel(adresse, "data_adressen", sel, "*", True, "") = False Then _
                Exit Function
            If adresse Is Nothing Then
                aBMsgBox("Registrierung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            Else
                ' system_ID is the key used by the update below and is sent as the ID parameter of
                ' the confirmation link.
                adressKey = nzStr(adresse.getValue("system_ID", True))
                ' webStatus goes through nzInt before the cast, and the resulting typPortalStatus
                ' picks the branch. freigeschaltet is told it is already registered, gesperrt is
                ' refused, and every other status falls through to a new registration.
                Select Case CType(nzInt(adresse.getValue("webStatus", True)), typPortalStatus)
                    Case typPortalStatus.freigeschaltet
                        aBMsgBox("Der Benutzer '{Info1}' ist bereits registriert", eMail, "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    Case typPortalStatus.gesperrt
                        aBMsgBox("Registrierung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    ' This includes a registration that is already pending. The new GUID
                    ' overwrites webOneTimeKey, so links from earlier mails no longer match.
                    Case Else
                        ' wir senden immer eine neue one-time-key
                        Dim oneTimeKey As String
                        Dim protocol As String
                        Dim hhtp As Integer

                        oneTimeKey = newGUID()
                        adresse.setValue("webStatusDatum", Now, True)
                        adresse.setValue("webStatus", typPortalStatus.registrierungBeantragt, True)
                        adresse.setValue("webPassword", konvertString(kennwort), True)
                        adresse.setValue("webOneTimeKey", oneTimeKey, True)

                        ' The record is saved before the mail is sent. If sendMail fails, the new
                        ' key, password and status stay stored while the function returns False.
                        If dbPortal.update("data_adressen", "system_ID", adresse, dbFeldTyp.typText, False) = False Then _
                            Exit Function

                        If serviceEinstellungen.actSSL Then
                            protocol = "https"
                        Else
                            protocol = "http"
                        End If
                        ' Only the entry at index 1 of actPortsHTTP is used. If CInt cannot
                        ' convert it, it throws, and the Catch block reports that through
                        ' showError.
                        hhtp = CInt(serviceEinstellungen.actPortsHTTP(1))

                        url = protocol & "://" & serviceEinstellungen.actExterneIP & ":" & hhtp

                        url = url & "/aBRegisterConfirmationUser.html?ID=" & adressKey & "&key=" & oneTimeKey

                        If sendMail(serviceEinstellungen.actEMailAbsender, _
                                    eMail, _
                                    "", _
                                    "", _
                                    "Kundenportal-Registrierung", _
                                    url, _
                                    url, _
                                    serviceEinstellungen.actSMTPHost, _
                                    serviceEinstellungen.actSMTPBenutzer, _
                                    serviceEinstellungen.actSMTPKennwort, _
                                    Nothing, _
                                    Nothing) = False Then

                            Exit Function

                        End If

                        registerPortalUserEx = True
                        Exit Function
                End Select
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If Not dbPortal Is Nothing Then dbPortal.close()
        End Try

    End Function

    ''' <summary>
    ''' Loads the portal's server, database, user and password with loadAnmeldung from aBOptions.ini
    ''' in the customer-portal data folder, passing getPcName(). It then opens a classMSSQLDatenbank
    ''' with SQL Server authentication. It returns the open connection, or Nothing when the settings
    ''' are missing, open() fails or an exception occurs. Callers own the returned connection and
    ''' close it.
    ''' </summary>
    Private Function getKundenportalDatenbank(ByVal serviceEinstellungen As classServiceEinstellungen) As classDatenbank
        Dim anmeldung As New classAnmeldung
        Dim dbPortal As classDatenbank

        getKundenportalDatenbank = Nothing

        Try

            anmeldung = loadAnmeldung(serviceEinstellungen.actKundenportalDatenordner, getPcName(), "aBOptions.ini", True)
            If anmeldung Is Nothing Then Exit Function

            dbPortal = New classMSSQLDatenbank(getTimeoutSec(), _
                                          anmeldung.actServer, _
                                          anmeldung.actDatenbank, _
                                          anmeldung.actBenutzer, _
                                          anmeldung.actKennwort, _
                                          typAuthentifizierung.sqlServer)

            If dbPortal.open() = False Then Exit Function

            getKundenportalDatenbank = dbPortal


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Sends a password-reset link to a freigeschaltet portal user. It stores a new one-time key
    ''' and mails a link to aBForgotPassword.html carrying the address ID, the URL-encoded e-mail
    ''' and the key, which portalUserChangePasswordEx checks later. It returns True only after both
    ''' the update and the mail succeed.
    ''' </summary>
    Public Function portalUserForgotPasswordEx(ByVal serviceEinstellungen As classServiceEinstellungen, ByVal eMail As String) As Boolean
        Dim dbPortal As classDatenbank = Nothing
        Dim adresse As classDbRecord = Nothing

        portalUserForgotPasswordEx = False

        Try

            If serviceEinstellungen.actKundenportalDatenordner = "" Then
                aBMsgBox("Kennwort-Zurücksetzung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            dbPortal = getKundenportalDatenbank(serviceEinstellungen)
            If dbPortal Is Nothing Then Exit Function

            Dim sel As String
            Dim adressKey As String
            Dim url As String

            sel = getPortalUserSel(eMail)

            If dbPortal.loadRecordSel(adresse, "data_adressen", sel, "*", True, "") = False Then _
                Exit Function
            If adresse Is Nothing Then
                aBMsgBox("Kennwort-Zurücksetzung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            Else
                adressKey = nzStr(adresse.getValue("system_ID", True))
                ' Only freigeschaltet users get a link. Every other status, including a pending
                ' registration, is refused and the record stays unchanged.
                Select Case CType(nzInt(adresse.getValue("webStatus", True)), typPortalStatus)
                    Case typPortalStatus.freigeschaltet
                        Dim protocol As String
                        Dim hhtp As Integer
                        Dim oneTimeKey As String

                        oneTimeKey = newGUID()
                        ' A new key replaces any stored one, so only the latest reset link is
                        ' accepted. Status and password are not touched here.
                        adresse.setValue("webOneTimeKey", oneTimeKey, True)

                        If dbPortal.update("data_adressen", "system_ID", adresse, dbFeldTyp.typText, False) = False Then _
                            Exit Function

                        If serviceEinstellungen.actSSL Then
                            protocol = "https"
                        Else
                            protocol = "http"
                        End If
                        hhtp = CInt(serviceEinstellungen.actPortsHTTP(1))

                        url = protocol & "://" & serviceEinstellungen.actExterneIP & ":" & hhtp

                        ' The e-mail is URL-encoded because characters such as + have a meaning in
                        ' a query string. ID and key are appended as they are.
                        url = url & "/aBForgotPassword.html?ID=" & adressKey & "&eMail=" & URLEncodeEx(eMail) & "&key=" & oneTimeKey


                    Case Else
                        aBMsgBox("Kennwort-Zurücksetzung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function

                End Select

                ' url is set only in the freigeschaltet branch, and Case Else leaves before this
                ' point, so the mail is never sent with an unset link.
                If sendMail(serviceEinstellungen.actEMailAbsender, _
                            eMail, _
                            "", _
                            "", _
                            "Kundenportal-Registrierung", _
                            url, _
                            url, _
                            serviceEinstellungen.actSMTPHost, _
                            serviceEinstellungen.actSMTPBenutzer, _
                            serviceEinstellungen.actSMTPKennwort, _
                            Nothing, _
                            Nothing) = False Then

                    Exit Function

                End If

                portalUserForgotPasswordEx = True
                Exit Function

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If Not dbPortal Is Nothing Then dbPortal.close()
        End Try

    End Function

    ''' <summary>
    ''' Sets a new password for a freigeschaltet user after checking the one-time key from the reset
    ''' link. The key is cleared in the same update, so a link works for one successful change. The
    ''' result is the return value of that update.
    ''' </summary>
    Public Function portalUserChangePasswordEx(ByVal serviceEinstellungen As classServiceEinstellungen, ByVal IDAdresse As String, ByVal kennwort As String, ByVal key As String) As Boolean
        Dim dbPortal As classDatenbank = Nothing
        Dim sel As String
        Dim adresse As classDbRecord = Nothing

        portalUserChangePasswordEx = False

        Try

            If serviceEinstellungen.actKundenportalDatenordner = "" Then
                aBMsgBox("Kennwort-Änderung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            dbPortal = getKundenportalDatenbank(serviceEinstellungen)
            If dbPortal Is Nothing Then Exit Function


            ' Single quotes in the caller's ID are doubled before it goes into the SQL text, so
            ' ab'c becomes system_ID='ab''c'.
            sel = "system_ID='" & Replace(IDAdresse, "'", "''") & "'"

            If dbPortal.loadRecordSel(adresse, "data_adressen", sel, "*", True, "") = False Then _
                Exit Function
            If adresse Is Nothing Then
                aBMsgBox("Kennwort-Änderung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function

            Else

                If CType(nzInt(adresse.getValue("webStatus", True)), typPortalStatus) <> typPortalStatus.freigeschaltet Then
                    aBMsgBox("Kennwort-Änderung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If

                ' An empty key is refused even when the stored key is empty, so a key that was
                ' used and cleared cannot be replayed. Because of Option Compare Text, the
                ' comparison ignores case.
                If nzStr(adresse.getValue("webOneTimeKey", True)) <> key Or key = "" Then
                    aBMsgBox("Kennwort-Änderung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If

                adresse.setValue("webOneTimeKey", "", True)
                adresse.setValue("webPassword", konvertString(kennwort), True)

                portalUserChangePasswordEx = dbPortal.update("data_adressen", "system_ID", adresse, dbFeldTyp.typText, False)
                Exit Function

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If Not dbPortal Is Nothing Then dbPortal.close()
        End Try

    End Function

    ''' <summary>
    ''' Completes a registration from the confirmation link. If the key matches, it sets webStatus
    ''' to freigeschaltet, stamps webStatusDatum with Now and clears the key, returning the update's
    ''' result. Every refusal shows a message and returns False.
    ''' </summary>
    Public Function registerConfirmationPortalUserEx(ByVal serviceEinstellungen As classServiceEinstellungen, ByVal IDAdresse As String, ByVal key As String) As Boolean
        Dim dbPortal As classDatenbank = Nothing
        Dim sel As String
        Dim adresse As classDbRecord = Nothing

        registerConfirmationPortalUserEx = False

        Try

            If serviceEinstellungen.actKundenportalDatenordner = "" Then
                aBMsgBox("Bestätigung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            dbPortal = getKundenportalDatenbank(serviceEinstellungen)
            If dbPortal Is Nothing Then Exit Function


            sel = "system_ID='" & Replace(IDAdresse, "'", "''") & "'"

            If dbPortal.loadRecordSel(adresse, "data_adressen", sel, "*", True, "") = False Then _
                Exit Function
            If adresse Is Nothing Then
                aBMsgBox("Bestätigung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            Else
                Select Case CType(nzInt(adresse.getValue("webStatus", True)), typPortalStatus)
                    Case typPortalStatus.freigeschaltet
                        aBMsgBox("Der Benutzer ist bereits registriert", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    Case typPortalStatus.gesperrt
                        aBMsgBox("Registrierung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    ' registrierungOffen has no pending request to confirm, so the user is asked
                    ' to register again and no key is checked.
                    Case typPortalStatus.registrierungOffen
                        aBMsgBox("Bitte wiederholen Sie die Registrierung", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                        Exit Function
                    ' Reached for registrierungBeantragt and any status not listed above. The key
                    ' must equal the one stored by registerPortalUserEx.
                    Case Else

                        If nzStr(adresse.getValue("webOneTimeKey", True)) <> key Or key = "" Then
                            aBMsgBox("Bestätigung nicht möglich", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                            Exit Function
                        End If

                        adresse.setValue("webStatusDatum", Now, True)
                        adresse.setValue("webStatus", typPortalStatus.freigeschaltet, True)
                        adresse.setValue("webOneTimeKey", "", True)

                        registerConfirmationPortalUserEx = dbPortal.update("data_adressen", "system_ID", adresse, dbFeldTyp.typText, False)
                        Exit Function

                End Select
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If Not dbPortal Is Nothing Then dbPortal.close()
        End Try

    End Function

End Module
#End If
