''' <summary>
''' Holds the service's network, share, mail and login settings and moves them between these public
''' fields and the "remote" section of aBServerServiceFX.ini in the install folder.
''' loadServerSicherheit parses the file into a parameter set and fills each field from its key, or
''' from a default. saveServerSicherheit builds a new parameter set from the fields and hands its
''' text to saveText. A failure in either is reported through ModulMeldung.showError; a load that
''' fails partway leaves the fields read so far set, and a failed save returns False.
''' </summary>
Public Class ClassServiceEinstellungen
    Public actServerModulKennwort As String = ""
    Public actServerOrdnerFreigaben As Collection = Nothing
    Public actServerSQLServerFreigabe As Collection = Nothing
    Public actPortTCP As Integer
    Public actPortsHTTP As Collection = Nothing
    Public actAnzahlVerbindungen As Integer
    Public actServiceName As String
    Public actKundenportalDatenordner As String
    Public actFirma As String
    Public actEMailAbsender As String
    Public actSMTPHost As String
    Public actSMTPBenutzer As String
    Public actSMTPKennwort As String
    Public actExterneIP As String
    Public actSSL As Boolean
    Public actCors As Boolean
    Public actNurWebService As Boolean

    Public Sub loadServerSicherheit()
        Dim sectionName As String = "remote"
        Dim para As ClassParameter
        Dim defaultPort As Integer = 50000
        Dim defaultHttp As Integer = 50001
        Try
            Dim file As String = ModulSystem.InstallPfad + "\aBServerServiceFX.ini"
            Dim content As String
            ' A missing file is parsed as empty text, so every getPara below returns its default,
            ' for example port 50000 and maxConnections 20.
            If Not existDatei(file) Then
                content = ""
            Else

                content = loadText(file)
            End If
            para = New ClassParameter(content)
            ' Both passwords pass through konvertString on reading, and again on saving before
            ' they are written.
            actServerModulKennwort = konvertString(nzStr(para.getPara(sectionName, "password", dbFeldTyp.typText, "")))
            ' The value is a semicolon-separated list split into a Collection, so "C:\a;D:\b"
            ' yields two entries.
            actServerOrdnerFreigaben = listeToCollection(nzStr(para.getPara(sectionName, "publicFolder", dbFeldTyp.typText, "")), ";", False, dbFeldTyp.typText, True)
            actServerSQLServerFreigabe = listeToCollection(nzStr(para.getPara(sectionName, "SQLServerFolder", dbFeldTyp.typText, "")), ";", False, dbFeldTyp.typText, True)
            actPortTCP = nzInt(para.getPara(sectionName, "port", dbFeldTyp.typGanzeZahl, defaultPort))
            ' portHTTP can name several ports joined by ';', each kept as a text entry. With no
            ' key, the default 50001 gives a single entry.
            actPortsHTTP = listeToCollection(nzStr(para.getPara(sectionName, "portHTTP", dbFeldTyp.typText, defaultHttp)), ";", False, dbFeldTyp.typText, True)
            actAnzahlVerbindungen = nzInt(para.getPara(sectionName, "maxConnections", dbFeldTyp.typGanzeZahl, 20))
            actServiceName = nzStr(para.getPara(sectionName, "serviceName", dbFeldTyp.typText, "aBServerServiceFX"))
            actKundenportalDatenordner = nzStr(para.getPara(sectionName, "kundenportalDatenordner", dbFeldTyp.typText, ""))
            actFirma = nzStr(para.getPara(sectionName, "serviceFirma", dbFeldTyp.typText, ""))
            actEMailAbsender = nzStr(para.getPara(sectionName, "EMailAbsender", dbFeldTyp.typText, ""))
            actSMTPHost = nzStr(para.getPara(sectionName, "SMTPHost", dbFeldTyp.typText, ""))
            actSMTPBenutzer = nzStr(para.getPara(sectionName, "SMTPBenutzer", dbFeldTyp.typText, ""))
            actSMTPKennwort = konvertString(nzStr(para.getPara(sectionName, "SMTPKennwort", dbFeldTyp.typText, "")))
            actExterneIP = nzStr(para.getPara(sectionName, "externeIP", dbFeldTyp.typText, ""))
            ' The switches are read as yes/no values, with SSL on and Cors off when the key is
            ' absent.
            actSSL = para.getPara(sectionName, "SSL", dbFeldTyp.typJaNein, True)
            actCors = para.getPara(sectionName, "Cors", dbFeldTyp.typJaNein, False)
            actNurWebService = para.getPara(sectionName, "nurWeb", dbFeldTyp.typText, False)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function saveServerSicherheit() As Boolean
        Dim sectionName As String = "remote"

        ' The result stays False when anything below throws; otherwise it is whatever saveText
        ' reports.
        saveServerSicherheit = False

        Try
            Dim file As String = ModulSystem.InstallPfad + "\aBServerServiceFX.ini"
            ' The set starts empty, so the text written holds only the keys set below under
            ' "remote".
            Dim para As New ClassParameter("")

            para.setPara(sectionName, "password", dbFeldTyp.typText, konvertString(actServerModulKennwort))
            ' collectionToListe joins the entries back with ';', the same separator used to split
            ' them on load.
            para.setPara(sectionName, "publicFolder", dbFeldTyp.typText, collectionToListe(actServerOrdnerFreigaben, ";", dbFeldTyp.typText))
            para.setPara(sectionName, "SQLServerFolder", dbFeldTyp.typText, collectionToListe(actServerSQLServerFreigabe, ";", dbFeldTyp.typText))
            para.setPara(sectionName, "port", dbFeldTyp.typGanzeZahl, actPortTCP)
            para.setPara(sectionName, "portHTTP", dbFeldTyp.typText, collectionToListe(actPortsHTTP, ";", dbFeldTyp.typText))
            para.setPara(sectionName, "maxConnections", dbFeldTyp.typGanzeZahl, actAnzahlVerbindungen)
            para.setPara(sectionName, "serviceName", dbFeldTyp.typText, actServiceName)
            para.setPara(sectionName, "kundenportalDatenordner", dbFeldTyp.typText, actKundenportalDatenordner)
            para.setPara(sectionName, "serviceFirma", dbFeldTyp.typText, actFirma)
            para.setPara(sectionName, "EMailAbsender", dbFeldTyp.typText, actEMailAbsender)
            para.setPara(sectionName, "SMTPHost", dbFeldTyp.typText, actSMTPHost)
            para.setPara(sectionName, "SMTPBenutzer", dbFeldTyp.typText, actSMTPBenutzer)
            para.setPara(sectionName, "SMTPKennwort", dbFeldTyp.typText, konvertString(actSMTPKennwort))
            para.setPara(sectionName, "externeIP", dbFeldTyp.typText, actExterneIP)
            para.setPara(sectionName, "SSL", dbFeldTyp.typJaNein, actSSL)
            para.setPara(sectionName, "Cors", dbFeldTyp.typJaNein, actCors)
            para.setPara(sectionName, "nurWeb", dbFeldTyp.typJaNein, actNurWebService)

            ' getParaString renders the whole parameter set as the file text.
            saveServerSicherheit = saveText(file, para.getParaString)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function

End Class
