' Installs a server certificate into the LocalMachine personal store and binds it to HTTP ports. A
' .crt file and its private key are first merged into a temporary PKCS#12 file with the OpenSSL
' command line and a random password, then loaded, stored, bound per port with httpcfg, and the
' temporary file is deleted. executeOpenSslCommand finds openssl.exe from a saved option, from
' guessed install folders or from a file dialog, and saves the path it used.
' openSslConfigDateiErstellen separately writes an OpenSSL request config with subject alternative
' names. Option Compare Text makes the extension check case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Windows
Imports System.Security.Cryptography.X509Certificates
Imports elteTra

Public Module ModulZertifikat
    ''' <summary>
    ''' Returns True only if every step up to the last port binding succeeds; each failure leaves
    ''' the Try early with False. The password argument is replaced by a random one for .crt input
    ''' and is asked for interactively only when still empty.
    ''' </summary>
    Public Function zertifikatImportieren(certDatei As String, portsHttp As Integer(), Optional password As String = "") As Boolean
        Dim port As Integer
        Dim store As X509Store
        Dim cert As X509Certificate2 = Nothing
        Dim p12Erstellt As Boolean = False
        Dim keyDatei As String
        Dim p12Datei As String


        zertifikatImportieren = False

        Try
            If existDatei(certDatei) = False Then
                aBMsgBox("Die Datei """ & certDatei & """ konnte nicht gefunden werden.", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            ' The key is expected beside the certificate with the same base name, e.g.
            ' "C:\certs\host.crt" leads to "C:\certs\host.key"; only if that file is missing is
            ' the user asked to pick one.
            If getExtension(certDatei) = "crt" Then
                keyDatei = cutExtension(certDatei) & ".key"

                If existDatei(keyDatei) = False Then
                    keyDatei = DateiAuswahl(False,
                                            "Key-Datei auswählen...",
                                            cutName(keyDatei, "\"),
                                            "",
                                            "Key-Dateien (*.key, *.pem)|*.key;*.pem",
                                            0,
                                            True,
                                            Nothing)

                    ' An empty result from the dialog means the user cancelled, so the import
                    ' stops with False.
                    If keyDatei = "" Then
                        '...abgebrochen
                        Exit Try
                    End If
                End If

                ' A GUID file name in the system temp folder keeps the temporary PKCS#12 file
                ' unique, and the random password that follows is passed both to OpenSSL and to
                ' the certificate loader below, so the user never has to enter it.
                p12Datei = System.IO.Path.Combine(getTempOrdnerSystem(), newGUID() & ".p12")

                'Zufällges Kennwort für Zertifikatsdatei erstellen...
                password = zufallPK12Kennwort()

                'P12(PFX)-Datei erstellen...
                If p12DateiErstellen(certDatei, keyDatei, getName(certDatei, "\"), p12Datei, password) = False Then
                    Exit Try
                End If

                ' Marks the PKCS#12 file as temporary so that only a file created here, never a
                ' file the user supplied, is deleted at the end.
                p12Erstellt = True

            Else
                ' Any other extension is loaded directly as a PKCS#12/PFX file.
                p12Datei = certDatei
            End If

            ' For .crt input the password is already set, so the prompt only appears for a
            ' supplied PFX file without a known password.
            If password = "" Then
                If aBPasswortBox("Bitte geben Sie das Passwort des Zertifikats an.", "Export-Passwort des Zertifikats", Nothing, Nothing, password, False) = False Then
                    Exit Try
                End If
            End If

            'Zertifikatsdetails anzeigen
            If cert Is Nothing Then
                ' MachineKeySet puts the private key in the machine key container and
                ' PersistKeySet keeps it after this object is released, which the store entry
                ' needs so its key stays usable for the binding.
                cert = New X509Certificate2(p12Datei, password, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)

                ' A default friendly name is set when the file carries none, so the certificate
                ' can be recognised in the store.
                If cert.FriendlyName = "" Then
                    cert.FriendlyName = "aBServerDienst"
                End If

            End If

            'Zertifikat im lokalen Zertifikatsspeicher hinzufügen
            store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)

            ' Removing before adding replaces an earlier copy of the same certificate with the
            ' freshly loaded one.
            If store.Certificates.Contains(cert) Then
                store.Remove(cert)
            End If
            store.Add(cert)
            store.Close()


            'SSL-Zertifikat an Ports binden
            'netsh http add sslcert ipport=0.0.0.0:80 certhash=063fa7b7d26b3e376a6a003bfd76b8b5c46433db appid={05a544a6-a178-43ac-a06d-5b69ffdea9fa}
            For Each port In portsHttp
                ' The existence check is skipped because the certificate was added to the store
                ' just before; the first port that fails stops the loop and the function returns
                ' False.
                If zertifikatBinden(port, cert.Thumbprint, False) = False Then
                    aBMsgBox("Das Zertifikat konnte nicht an den Port '{Info1}' gebunden werden!", nzStr(port), "", "", False, MessageBoxImage.None, False)
                    Exit Try
                End If
            Next

            'temporäre P12-Datei löschen...
            If p12Erstellt Then
                deleteFile(p12Datei, True, False)
            End If

            zertifikatImportieren = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Substring(0, 30) needs textNormieren to leave at least 30 characters of the GUID text,
    ''' otherwise an ArgumentOutOfRangeException is raised.
    ''' </summary>
    Public Function zufallPK12Kennwort() As String
        Return textNormieren(newGUID.ToString).Substring(0, 30)
    End Function
    ''' <summary>
    ''' With checkCertificateExists set, a thumbprint missing from LocalMachine\My returns True
    ''' without touching any binding.
    ''' </summary>
    Public Function zertifikatBinden(port As Integer, fingerabdruck As String, checkCertificateExists As Boolean) As Boolean
        Dim cmd As String
        Dim store As X509Store = Nothing

        zertifikatBinden = False

        Try
            'Prüfen, ob Zertifikat schon exisitiert!
            If checkCertificateExists Then
                store = New X509Store(StoreName.My, StoreLocation.LocalMachine)
                store.Open(OpenFlags.ReadOnly)

                ' validOnly False makes expired or untrusted certificates count as existing too.
                If store.Certificates.Find(X509FindType.FindByThumbprint, fingerabdruck, False).Count = 0 Then
                    'Zertifikat existiert nicht
                    zertifikatBinden = True
                    Exit Try
                End If
            End If


            'muss zuerst gelöscht werden
            cmd = InstallPfad(False) & "\httpcfg.exe"
            ' Shell waits (Wait True, timeout -1) until httpcfg exits, so the old binding is
            ' removed before the new one is set; the exit codes are not read, so True only means
            ' both commands ran.
            Interaction.Shell(cmd & " delete ssl -i 0.0.0.0:" & port, AppWinStyle.NormalFocus, True, -1)

            ' The binding covers every IPv4 address of the port and looks the certificate up by
            ' thumbprint in the MY store.
            Interaction.Shell(cmd & " set ssl -i 0.0.0.0:" & port & " -h " & fingerabdruck & " -c MY -g {a17b3edc-8e93-4fad-8969-25076be9b8e6}", AppWinStyle.NormalFocus, True, -1)


            zertifikatBinden = True
        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' The store is only opened when the existence check ran, hence the null check before
            ' closing it.
            If store IsNot Nothing Then
                store.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds an openssl pkcs12 export call with the host name as the entry name; all paths are
    ''' quoted so spaces survive.
    ''' </summary>
    Public Function p12DateiErstellen(crtDatei As String, keyDatei As String, hostname As String, ausgabeDatei As String, passwort As String) As Boolean
        Dim parameter As String

        p12DateiErstellen = False

        Try
            'Beispiel
            '-----------
            'openssl pkcs12 -export -in "2_host.example.crt" -out "2_host.example.p12" -name host.example -inkey "host.example.key" -password pass:xxxx

            parameter = "pkcs12 -export -in """ & crtDatei & """ -out """ & ausgabeDatei & """ -name """ & hostname & """ -inkey """ & keyDatei & """ -password ""pass:" & passwort & """"

            'wait important!
            If executeOpenSslCommand(parameter) = False Then
                Exit Try
            End If

            'test
            If existDatei(ausgabeDatei) = False Then
                aBMsgBox("Der Schlüssel und das Zertifikat konnten nicht verknüpft werden", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            p12DateiErstellen = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' The path is resolved in this order: stored option, guessed install folders, file dialog. The
    ''' path in use is saved back so later calls skip the search. With wait True, Shell blocks until
    ''' openssl exits, which callers need before checking output files; True only means the process
    ''' was started.
    ''' </summary>
    Public Function executeOpenSslCommand(parameter As String, Optional winStyle As AppWinStyle = AppWinStyle.NormalFocus, Optional wait As Boolean = True) As Boolean
        Dim openSslPfad As String
        Dim openSslCfg As String

        executeOpenSslCommand = False

        Try
            'openssl.exe muss im Path und die openssl.cfg muss unter C:\OpenSSL-Win64 oder C:\OpenSSL-Win32 hinterlegt sein.
            'kann unter OpenSSL-Win32/63 heruntergeladen werden.
            openSslPfad = nzStr(actOptionsAllgemein.getOption("Zertifikat", "OpenSSLPfad", dbFeldTyp.typText, ""))

            If existDatei(openSslPfad) = False Then
                openSslPfad = openSslPfadErraten()
                If existDatei(openSslPfad) = False Then
                    openSslPfad = DateiAuswahl(False,
                                               "OpenSSL.exe auswählen",
                                               cutName(openSslPfad, "\"),
                                               "openssl.exe",
                                               "OpenSSL.exe|openssl.exe",
                                               0,
                                               True,
                                               Nothing)
                    If openSslPfad = "" Then
                        aBMsgBox("Bitte installieren Sie OpenSSL und wiederholen Sie den Vorgang.", "", "", "", False, MessageBoxImage.None, False)
                        Exit Try
                    End If
                End If

            End If

            'Pfad merken
            actOptionsAllgemein.setOption("Zertifikat", "OpenSSLPfad", dbFeldTyp.typText, openSslPfad)

            'Shell execute
            'für shell execute muss die OenSSLCfg gesetzt werden...(die openssl.config ist bei der Win64 Version leer, um den path hinzuzufügen!)...
            If Environment.GetEnvironmentVariable("OPENSSL_CONF") = "" Then
                ' OPENSSL_CONF is set for this process only, and only when it is not already set;
                ' the machine-level value is used if it names an existing file, otherwise
                ' openssl.cfg beside openssl.exe. The started openssl process inherits the
                ' variable.
                openSslCfg = Environment.GetEnvironmentVariable("OPENSSL_CONF", EnvironmentVariableTarget.Machine)
                If existDatei(openSslCfg) = False Then
                    'wenn die Umgebungsvariable noch nicht vorhanden ist, nehmen wir das Verzeichniss der openssl.exe zur Hilfe
                    openSslCfg = cutName(openSslPfad, "\") & "\openssl.cfg"
                End If
                Environment.SetEnvironmentVariable("OPENSSL_CONF", openSslCfg, EnvironmentVariableTarget.Process)
            End If

            ' The executable path is quoted so install folders with spaces work.
            Interaction.Shell("""" & openSslPfad & """ " & parameter, winStyle, wait, -1)

            executeOpenSslCommand = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Returns the first candidate that exists. The first candidate treats the machine OPENSSL_CONF
    ''' value as a folder. Because the loop variable keeps its last value, the final empty entry is
    ''' what is returned when no earlier candidate is found.
    ''' </summary>
    Private Function openSslPfadErraten() As String
        Dim pfad As String = ""
        Dim pfade As New List(Of String)

        openSslPfadErraten = ""

        Try
            'openssl.exe muss im Path und die openssl.cfg muss unter C:\OpenSSL-Win64 oder C:\OpenSSL-Win32 hinterlegt sein.
            'kann unter OpenSSL-Win32/63 heruntergeladen werden.

            pfade.Add(Environment.GetEnvironmentVariable("OPENSSL_CONF", EnvironmentVariableTarget.Machine) & "\openssl.exe")
            pfade.Add("C:\OpenSSL-Win64\bin\openssl.exe")
            pfade.Add("C:\OpenSSL-Win32\bin\openssl.exe")
            pfade.Add("C:\Program Files\OpenSSL-Win64\bin\openssl.exe")
            pfade.Add("C:\Program Files\OpenSSL-Win32\bin\openssl.exe")
            pfade.Add("C:\Program Files (x86)\OpenSSL-Win32\bin\openssl.exe")
            pfade.Add("")

            For Each pfad In pfade
                If existDatei(pfad) Then
                    Exit For
                End If
            Next

            openSslPfadErraten = pfad

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ''' <summary>
    ''' Writes an OpenSSL req config whose commonName default is the first address; Collection is
    ''' 1-based, so Item(1) is the first entry, and an empty collection raises an error there that
    ''' is reported, giving False.
    ''' </summary>
    Public Function openSslConfigDateiErstellen(dateiName As String, adressen As Collection, firma As String, ort As String, land As String, Optional configDateiZeigen As Boolean = False) As Boolean
        Dim content As String
        Dim sans As String = ""

        openSslConfigDateiErstellen = False

        Try
            'Auflisten der Adressen: IP, dNSName, ...
            'Verbindung mit "," trennen.
            If adressen.Count > 1 Then
                For Each Str As String In adressen
                    sans = textVerketten(sans, If(Net.IPAddress.TryParse(Str, Nothing), "IP", "DNS") & ":" & Str, ",")
                Next

                sans = "[san]" & vbNewLine & "subjectAltName=" & sans
            End If

            '"OU", "O", "CN" eintragen

            content = "[ req ]" + vbNewLine +
"default_bits=2048" + vbNewLine +
"distinguished_name=req_DN" + vbNewLine +
"string_mask=nombstr" + vbNewLine +
vbNewLine +
"[ req_DN ]" + vbNewLine +
"countryName                     = ""Land            """ + vbNewLine +
"countryName_default             = " + land + vbNewLine +
"countryName_min                 = 2" + vbNewLine +
"countryName_max                 = 2" + vbNewLine +
"#stateOrProvinceName             = ""Bundesland      """ + vbNewLine +
"#stateOrProvinceName_default     =" + "" + vbNewLine +
"localityName                    = ""Ort             """ + vbNewLine +
"localityName_default            = " + ort + vbNewLine +
"0.organizationName              = ""Firma           """ + vbNewLine +
"0.organizationName_default      = " + firma + vbNewLine +
"#organizationalUnitName          = ""Abteilung       """ + vbNewLine +
"#organizationalUnitName_default  = " + "" + vbNewLine +
"commonName                       = ""Inhaber         """ + vbNewLine +
"commonName_max                  = 64" + vbNewLine +
"commonName_default              = " + nzStr(adressen.Item(1)) + vbNewLine +
"#emailAddress                    = ""E-Mail Addresse """ + vbNewLine +
"#emailAddress_max                = 40" + vbNewLine +
"#emailAddress_default            =" + vbNewLine + vbNewLine + sans


            ' A failed save returns False before the file is opened for viewing.
            If saveText(dateiName, content, False) = False Then
                Exit Try
            End If

            ' Opens the written file in its associated program so the user can check or edit it.
            If configDateiZeigen Then
                openDokumentShell(dateiName, AppWinStyle.NormalFocus, "")
            End If

            openSslConfigDateiErstellen = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Module
