' Builds an ISO 20022 pain.008 SEPA direct-debit XML document in memory, with one creditor payment
' block and any number of debtor transactions, and then saves it or returns it as text. The
' constructor creates the Document root. init must run next to add the group header and the PmtInf
' block, whose node is kept for later. Each insertZahlungsdaten or werteEinfügen call appends one
' transaction and adds to a running count and sum. Those totals reach the header's NbOfTxs and
' CtrlSum only through updateKontrollKnoten, so it has to run after the last transaction and
' before speichern or getXML. Methods report exceptions through showError and signal failure by
' returning False, an empty string or Nothing instead of throwing.
Option Compare Text
Imports System.Xml
Imports elteTra
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulString


Public Class ClassSEPADatei

    ' *** Attribute
    Private actXMLDoc As XmlDocument
    ''' <summary>
    ''' These fields hold the text nodes inside NbOfTxs and CtrlSum, not the elements, so
    ''' updateKontrollKnoten can overwrite their values in place; both read "0" until then.
    ''' </summary>
    Private actKnotenKontrollAnzahl As XmlNode
    Private actKnotenKontrollSumme As XmlNode
    ''' <summary>
    ''' This is the PmtInf element created by init. Every transaction is appended under it, so
    ''' insertZahlungsdaten fails until init has run.
    ''' </summary>
    Private actKnotenPmtInf As XmlNode
    ''' <summary>
    ''' Count and euro sum of transactions that were appended without error; they feed the control
    ''' nodes and hatBuchungen.
    ''' </summary>
    Private actExportAnzahl As Integer
    Private actSummeEuroBeträge As Double

    ' neue SEPA XML-Datei anlegen
    Sub New()
        Try
            ' SEPADokument puts every unprefixed element into the pain.008 namespace, which
            ' matches the default xmlns set below, so child elements are written without xmlns=""
            ' declarations.
            actXMLDoc = New SEPADokument
            ' Kontrollgrößen initialisieren
            actExportAnzahl = 0
            actSummeEuroBeträge = 0
            ' Knoten <doc> anlegen
            Dim XMLBaum As XmlDeclaration = actXMLDoc.CreateXmlDeclaration("1.0", "utf-8", "")
            actXMLDoc.AppendChild(XMLBaum)
            Dim docElement As XmlElement = actXMLDoc.AppendChild(actXMLDoc.CreateElement("Document"))
            docElement.SetAttribute("xmlns", "urn:iso:std:iso:20022:tech:xsd:pain.008.002.02")
            docElement.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            ' This overload places schemaLocation in the XML Schema instance namespace declared by
            ' xmlns:xsi; the value pairs the pain.008 namespace with its schema file name.
            docElement.SetAttribute("schemaLocation", "http://www.w3.org/2001/XMLSchema-instance", _
                                    "urn:iso:std:iso:20022:tech:xsd:pain.008.002.02 pain.008.002.02.xsd")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function init(auftraggeberName As String, _
                         auftraggeberBIC As String, _
                         auftraggeberIBAN As String, _
                         auftraggeberGläubigerID As String, _
                         sammelBuchung As Boolean, _
                         fälligkeitsDatum As Date, _
                         sequenzTyp As String, _
                         firmenLastschriften As Boolean) As Boolean

        ' Initialisierung der SEPA XML Datei
        ' Rückgabewert: ok ?

        init = False
        Try
            ' Takes the root made by the constructor. A second init call would add another
            ' CstmrDrctDbtInitn and repoint actKnotenPmtInf and both control nodes, so init is
            ' meant to run once.
            Dim vaterKnoten As XmlNode = actXMLDoc.GetElementsByTagName("Document")(0)
            Dim knoten As XmlNode = vaterKnoten.AppendChild(actXMLDoc.CreateElement("CstmrDrctDbtInitn"))
            ' Datei-Informationen 
            insertGroupHeader(knoten, auftraggeberName)
            ' höchsten Knoten anlegen, Konstanten eintragen und Sammelkonto eintragen
            actKnotenPmtInf = knoten.AppendChild(actXMLDoc.CreateElement("PmtInf"))
            ' Each helper returns False after showError has reported its exception; init then
            ' returns False and leaves the partly built tree in place.
            If Not insertPmtInfKonstanten(actKnotenPmtInf, sammelBuchung, fälligkeitsDatum, sequenzTyp, firmenLastschriften) Then Exit Function
            If Not insertKonto(actKnotenPmtInf, auftraggeberName, auftraggeberIBAN, auftraggeberBIC, True) Then Exit Function
            ' The charge bearer is fixed to SLEV for the whole payment block.
            knoten = actKnotenPmtInf.AppendChild(actXMLDoc.CreateElement("ChrgBr")) : knoten.AppendChild(actXMLDoc.CreateTextNode("SLEV"))
            If Not insertGläubigerID(actKnotenPmtInf, auftraggeberGläubigerID) Then Exit Function
            init = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Appends GrpHdr with a new message id, the creation time in UTC and "0" placeholders for
    ''' count and sum, whose text nodes are stored in the fields. The initiating party name is
    ''' transliterated but keeps its spaces.
    ''' </summary>
    Private Sub insertGroupHeader(vaterKnoten As XmlNode, name As String)

        ' Datei-Kontrollinformation einfügen

        Try
            Dim xmlDoc As XmlDocument = vaterKnoten.OwnerDocument
            Dim groupHeader As XmlNode = vaterKnoten.AppendChild(xmlDoc.CreateElement("GrpHdr"))
            Dim knoten As XmlNode = groupHeader.AppendChild(xmlDoc.CreateElement("MsgId"))
            knoten.AppendChild(xmlDoc.CreateTextNode(getZeichen(ModulSystem.newGUID)))
            knoten = groupHeader.AppendChild(xmlDoc.CreateElement("CreDtTm"))
            knoten.AppendChild(xmlDoc.CreateTextNode(getISODateTime(Now, True)))
            knoten = groupHeader.AppendChild(xmlDoc.CreateElement("NbOfTxs"))
            ' The text node itself is stored, not its NbOfTxs parent, because updateKontrollKnoten
            ' assigns Value, and an XmlElement does not accept a Value assignment.
            actKnotenKontrollAnzahl = knoten.AppendChild(xmlDoc.CreateTextNode("0"))
            knoten = groupHeader.AppendChild(xmlDoc.CreateElement("CtrlSum"))
            actKnotenKontrollSumme = knoten.AppendChild(xmlDoc.CreateTextNode("0"))
            knoten = groupHeader.AppendChild(xmlDoc.CreateElement("InitgPty"))
            knoten = knoten.AppendChild(xmlDoc.CreateElement("Nm"))
            knoten.AppendChild(xmlDoc.CreateTextNode(checkStringValue(name, True)))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the fixed PmtInf fields: a new payment id, method DD, the batch-booking flag, the
    ''' payment type info and the requested collection date without time.
    ''' </summary>
    Private Function insertPmtInfKonstanten(vaterKnoten As XmlNode, _
                                            sammelBuchung As Boolean, _
                                            fälligkeitsDatum As Date, _
                                            sequenztyp As String, _
                                            firmenLastschriften As Boolean) As Boolean
        Dim knoten As XmlNode
        Dim test As String

        ' Knoten <PmtTpInf> anlegen und Konstanten eintragen

        insertPmtInfKonstanten = False
        Try
            vaterKnoten.AppendChild(actXMLDoc.CreateElement("PmtInfId")).AppendChild(actXMLDoc.CreateTextNode(getZeichen(ModulSystem.newGUID)))
            vaterKnoten.AppendChild(actXMLDoc.CreateElement("PmtMtd")).AppendChild(actXMLDoc.CreateTextNode("DD"))
            ' XML Schema booleans are lowercase, so the text form of the flag is lowercased.
            vaterKnoten.AppendChild(actXMLDoc.CreateElement("BtchBookg")).AppendChild(actXMLDoc.CreateTextNode(nzStr(sammelBuchung).ToLower))
            knoten = vaterKnoten.AppendChild(actXMLDoc.CreateElement("PmtTpInf"))
            knoten.AppendChild(actXMLDoc.CreateElement("SvcLvl")).AppendChild(actXMLDoc.CreateElement("Cd")).AppendChild(actXMLDoc.CreateTextNode("SEPA"))
            ' firmenLastschriften picks the local instrument: B2B for business debits, CORE
            ' otherwise.
            If firmenLastschriften Then
                test = "B2B"
            Else
                test = "CORE"
            End If
            knoten.AppendChild(actXMLDoc.CreateElement("LclInstrm")).AppendChild(actXMLDoc.CreateElement("Cd")).AppendChild(actXMLDoc.CreateTextNode(test))
            ' The caller must pass a valid sequence type code, because it is written into SeqTp
            ' exactly as given.
            knoten.AppendChild(actXMLDoc.CreateElement("SeqTp")).AppendChild(actXMLDoc.CreateTextNode(sequenztyp))
            vaterKnoten.AppendChild(actXMLDoc.CreateElement("ReqdColltnDt")).AppendChild(actXMLDoc.CreateTextNode(getISODateTime(fälligkeitsDatum, False)))
            insertPmtInfKonstanten = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Appends the path CdtrSchmeId/Id/PrvtId/Othr, with the creditor id as given and the scheme
    ''' name SEPA; the id is neither stripped nor transliterated.
    ''' </summary>
    Private Function insertGläubigerID(vaterKnoten As XmlNode, gläubigerID As String) As Boolean
        insertGläubigerID = False
        Try
            Dim xmlDoc As XmlDocument = vaterKnoten.OwnerDocument
            Dim knoten As XmlNode = vaterKnoten.AppendChild(xmlDoc.CreateElement("CdtrSchmeId")).AppendChild(xmlDoc.CreateElement("Id")).AppendChild(xmlDoc.CreateElement("PrvtId")).AppendChild(xmlDoc.CreateElement("Othr"))
            knoten.AppendChild(xmlDoc.CreateElement("Id")).AppendChild(xmlDoc.CreateTextNode(gläubigerID))
            knoten.AppendChild(xmlDoc.CreateElement("SchmeNm")).AppendChild(xmlDoc.CreateElement("Prtry")).AppendChild(xmlDoc.CreateTextNode("SEPA"))
            insertGläubigerID = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Appends one DrctDbtTxInf under PmtInf. The mandate reference, with spaces removed and
    ''' umlauts transliterated, serves as both EndToEndId and MndtId.
    ''' </summary>
    Public Function insertZahlungsdaten(name As String, _
                                        iban As String, _
                                        bic As String, _
                                        betrag As Double, _
                                        verwendungszweck As String, _
                                        mandatsID As String, _
                                        mandatsDatum As Date) As Boolean

        ' Einfügen der Zahlungsdaten

        insertZahlungsdaten = False
        Try
            ' For example, "Mü 12" becomes "Mue12".
            mandatsID = checkStringValue(mandatsID, False)
            Dim knoten As XmlNode = actKnotenPmtInf.AppendChild(actXMLDoc.CreateElement("DrctDbtTxInf"))
            knoten.AppendChild(actXMLDoc.CreateElement("PmtId")).AppendChild(actXMLDoc.CreateElement("EndToEndId")).AppendChild(actXMLDoc.CreateTextNode(mandatsID))
            Dim unterknoten As XmlNode = knoten.AppendChild(actXMLDoc.CreateElement("InstdAmt"))
            ' The new element has no attributes yet, so index 0 is the Ccy attribute just
            ' appended; the currency is always EUR.
            unterknoten.Attributes.Append(actXMLDoc.CreateAttribute("Ccy"))
            unterknoten.Attributes(0).Value = "EUR"
            ' The amount is written with a dot and two decimals, so 49.9 becomes "49.90".
            unterknoten.AppendChild(actXMLDoc.CreateTextNode(getXMLWährung(betrag)))
            Dim unterknoten2 As XmlNode = knoten.AppendChild(actXMLDoc.CreateElement("DrctDbtTx")).AppendChild(actXMLDoc.CreateElement("MndtRltdInf")).AppendChild(actXMLDoc.CreateElement("MndtId"))
            unterknoten2.AppendChild(actXMLDoc.CreateTextNode(mandatsID))
            ' DtOfSgntr is appended to MndtRltdInf, the parent of MndtId, after MndtId, with the
            ' date only.
            unterknoten2.ParentNode.AppendChild(actXMLDoc.CreateElement("DtOfSgntr")).AppendChild(actXMLDoc.CreateTextNode(getISODateTime(mandatsDatum, False)))
            ' Kontodaten
            insertKonto(knoten, name, iban, bic, False)
            ' The remittance text is cut to its first 140 characters, and then umlauts are
            ' transliterated with spaces kept.
            knoten.AppendChild(actXMLDoc.CreateElement("RmtInf")).AppendChild(actXMLDoc.CreateElement("Ustrd")).AppendChild(actXMLDoc.CreateTextNode(checkStringValue(Left(verwendungszweck, 140), True)))
            ' Kontrollwerte akkumulieren
            actExportAnzahl += 1
            actSummeEuroBeträge += betrag
            insertZahlungsdaten = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' zahlungsempfänger selects either the creditor elements (Cdtr, CdtrAcct, CdtrAgt) or the
    ''' debtor elements (DbtrAgt, Dbtr, DbtrAcct), each in its own schema order. Only the name is
    ''' transliterated; IBAN and BIC are written as given.
    ''' </summary>
    Private Function insertKonto(vaterKnoten As XmlNode, _
                                 name As String, _
                                 iban As String, _
                                 bic As String, _
                                 zahlungsempfänger As Boolean) As Boolean

        ' Kontodaten einfügen

        insertKonto = False
        Try
            Dim xmlDoc As XmlDocument = vaterKnoten.OwnerDocument
            If zahlungsempfänger Then
                vaterKnoten.AppendChild(xmlDoc.CreateElement("Cdtr")).AppendChild(xmlDoc.CreateElement("Nm")).AppendChild(xmlDoc.CreateTextNode(checkStringValue(name, True)))
                vaterKnoten.AppendChild(xmlDoc.CreateElement("CdtrAcct")).AppendChild(xmlDoc.CreateElement("Id")).AppendChild(xmlDoc.CreateElement("IBAN")).AppendChild(xmlDoc.CreateTextNode(iban))
                vaterKnoten.AppendChild(xmlDoc.CreateElement("CdtrAgt")).AppendChild(xmlDoc.CreateElement("FinInstnId")).AppendChild(xmlDoc.CreateElement("BIC")).AppendChild(xmlDoc.CreateTextNode(bic))
            Else
                vaterKnoten.AppendChild(xmlDoc.CreateElement("DbtrAgt")).AppendChild(xmlDoc.CreateElement("FinInstnId")).AppendChild(xmlDoc.CreateElement("BIC")).AppendChild(xmlDoc.CreateTextNode(bic))
                vaterKnoten.AppendChild(xmlDoc.CreateElement("Dbtr")).AppendChild(xmlDoc.CreateElement("Nm")).AppendChild(xmlDoc.CreateTextNode(checkStringValue(name, True)))
                vaterKnoten.AppendChild(xmlDoc.CreateElement("DbtrAcct")).AppendChild(xmlDoc.CreateElement("Id")).AppendChild(xmlDoc.CreateElement("IBAN")).AppendChild(xmlDoc.CreateTextNode(iban))
            End If
            insertKonto = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies the current count and sum into the header text nodes and can be called repeatedly.
    ''' After transactions of 10.10 and 20.20 it writes 2 and "30.30". Before init both fields are
    ''' Nothing, so the assignment throws and showError reports it.
    ''' </summary>
    Public Sub updateKontrollKnoten()

        ' Kontrollknoten mit allen Buchungen updaten

        Try
            actKnotenKontrollAnzahl.Value = nzStr(actExportAnzahl)
            actKnotenKontrollSumme.Value = getXMLWährung(actSummeEuroBeträge)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Saves the document to the given path and returns False after reporting any exception. The
    ''' totals are saved as they stand, so updateKontrollKnoten must run first.
    ''' </summary>
    Public Function speichern(datei As String) As Boolean
        speichern = False
        Try
            actXMLDoc.Save(datei)
            speichern = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the OuterXml including the declaration; the result is an empty string only when an
    ''' exception occurred.
    ''' </summary>
    Public Function getXML() As String
        getXML = ""
        Try
            getXML = actXMLDoc.OuterXml
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Reads one transaction from a Collection keyed by field name and hands it to
    ''' insertZahlungsdaten. A missing key makes Collection.Item throw, which is reported and gives
    ''' False. Up to three purpose texts are joined with ", " and empty ones are skipped, so "Rent",
    ''' "", "May" gives "Rent, May".
    ''' </summary>
    Public Function werteEinfügen(sepaWerte As Collection) As Boolean

        werteEinfügen = False
        Try
            ' Kundenname, IBAN und BIC eintragen
            Dim name As String = nzStr(sepaWerte.Item("Name"))
            Dim iban As String = nzStr(sepaWerte.Item("IBAN"))
            Dim bic As String = nzStr(sepaWerte.Item("BIC"))
            Dim betrag As Double = nzDbl(sepaWerte.Item("Betrag"))
            Dim mandatsID As String = nzStr(sepaWerte.Item("Mandatsreferenz"))
            ' This value is taken without nzStr, so it must convert to Date; otherwise the
            ' exception path returns False.
            Dim mandatsDatum As Date = sepaWerte.Item("Mandatsdatum")
            Dim verwendungszweck As String = nzStr(sepaWerte.Item("Verwendungszweck"))
            Dim verwendungszweck2 As String = nzStr(sepaWerte.Item("Verwendungszweck2"))
            If verwendungszweck2 <> "" Then
                If verwendungszweck <> "" Then verwendungszweck &= ", "
                verwendungszweck &= verwendungszweck2
            End If
            Dim verwendungszweck3 As String = nzStr(sepaWerte.Item("Verwendungszweck3"))
            If verwendungszweck3 <> "" Then
                If verwendungszweck <> "" Then verwendungszweck &= ", "
                verwendungszweck &= verwendungszweck3
            End If
            ' jetzt alle Werte in Zahlungsdaten eintragen
            werteEinfügen = insertZahlungsdaten(name, iban, bic, betrag, verwendungszweck, mandatsID, mandatsDatum)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Becomes True once at least one transaction has been appended without error, whether or not
    ''' the totals have been written yet.
    ''' </summary>
    Public Function hatBuchungen() As Boolean
        hatBuchungen = actExportAnzahl > 0
    End Function

    ''' <summary>
    ''' Matches on the qualified tag name. Elements here carry no prefix, so plain names such as
    ''' "DrctDbtTxInf" match. Returns Nothing after an error.
    ''' </summary>
    Public Function getXMLKnoten(tagName As String) As XmlNodeList
        getXMLKnoten = Nothing
        Try
            getXMLKnoten = actXMLDoc.GetElementsByTagName(tagName)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Public Function insertKnoten(parentName As String, node As XmlNode) As Boolean

        ' Knoten importieren, genau 1 Knoten mit diesem Namen muss in Datei vorhanden sein 
        ' insertKnoten = ok?

        insertKnoten = False
        Try
            Dim knoten As XmlNodeList = actXMLDoc.GetElementsByTagName(parentName)
            ' If there are zero or several matches, it returns False without any message.
            If knoten.Count <> 1 Then Exit Function
            Dim akt As XmlNode = knoten(0)
            ' A deep ImportNode copies the node and its descendants into this document, because a
            ' node owned by another document cannot be appended directly; the caller's node stays
            ' where it is.
            Dim importNode = actXMLDoc.ImportNode(node, True)
            akt.AppendChild(importNode)
            insertKnoten = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ' Elements created without prefix and namespace are placed in the pain.008 namespace.
    Private Class SEPADokument
        Inherits XmlDocument
        ''' <summary>
        ''' XmlDocument.CreateElement(name) reaches this overload with an empty namespace, so each
        ''' element made in this class, the Document root included, lands in pain.008. An explicit
        ''' prefix or namespace is kept unchanged.
        ''' </summary>
        Public Overrides Function CreateElement(prefix As String, localName As String, namespaceURI As String) As XmlElement
            If String.IsNullOrEmpty(prefix) AndAlso String.IsNullOrEmpty(namespaceURI) Then namespaceURI = "urn:iso:std:iso:20022:tech:xsd:pain.008.002.02"
            Return MyBase.CreateElement(prefix, localName, namespaceURI)
        End Function
    End Class


End Class
