' Holds the display and editing settings for one text element, such as style, alignment, data
' type, write protection, selection list, menu, tooltip and colours. One constructor fills plain
' defaults from a style and a data type. A second derives everything from an object definition and
' one of its properties, including edit rights. A third copies another instance field by field.
' dataToText uses these settings to turn a stored value into display text, either through the
' selection list or through ModulDatentypen.dataToString.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Imports dalteVio
Imports elteTra

''' <summary>
''' Objekt mit Formatierungseinstellungen für Textelemente
''' </summary>
Public Class ClassTextelementFormatierung

    ''' <summary>
    ''' Used by dataToText for definition lookups and by controls for the style set and standard
    ''' menu.
    ''' </summary>
    Public actApplikationUI As ClassApplikationUI
    Public actTextStyle As ClassTextStyle

    Public actAusrichtung As HorizontalAlignment

    ''' <summary>
    ''' Datentyp
    ''' </summary>
    Public actDatentyp As ModulDatentypen.dbFeldTyp


    ''' <summary>
    ''' actSchreibschutz blocks editing (ClassColorBox then keeps its picker hidden); actNurLöschbar
    ''' is set to True only in the text-field special case of the property-based constructor.
    ''' </summary>
    Public actSchreibschutz As Boolean
    Public actNurLöschbar As Boolean

    ''' <summary>
    ''' Befehl, ausgelöst beim Doppelklick
    ''' </summary>
    Public actBefehl As ClassBefehl

    ''' <summary>
    ''' Definiert, ob das Element verschlüsselt (und in Passwortbox-Element angezeigt) werden sollen
    ''' </summary>
    Public actVerschlüsselt As Boolean

    Public actMinWert As Object
    Public actMaxWert As Object

    ''' <summary>
    ''' Name des gebundenen Sachbearbeiter-Objekts
    ''' </summary>
    Public actGebundenAn As String

    Public actBezeichnung As String

    ''' <summary>
    ''' Auswahlliste für Textelement
    ''' </summary>
    Public actAuswahllisteDef As ClassAuswahllisteDef

    ''' <summary>
    ''' Automatischer Filter (enthalten) aktiviert
    ''' </summary>
    Public actAuswahllisteAutofilter As Boolean


    ''' <summary>
    ''' Defaults to the application's standard text element menu; ClassColorBox uses it as its
    ''' context menu when it is not Nothing.
    ''' </summary>
    Public actMenu As ContextMenu

    Public actIsImage As Boolean
    Public actHideLeereFelder As Boolean
    Public actIsRtfMemo As Boolean
    Public actZeilenumbruch As Boolean

    Public actHöheInZeilen As Integer
    Public actFeldlänge As Integer

    Public actAlterAnzeigen As Boolean

    ''' <summary>
    ''' An empty string means ClassColorBox sets no tooltip.
    ''' </summary>
    Public actTooltip As String

    Public actHintergrundFarbe As Color
    Public actTextFarbe As Color

    ''' <summary>
    ''' When non-empty, dataToText finds an object's display text with dlookup on this field instead
    ''' of getKurzinfo; the two non-copy constructors leave it empty.
    ''' </summary>
    Public actSuchfeld As String

    ''' <summary>
    ''' Plain defaults. applikationUI may be Nothing, in which case actMenu stays Nothing.
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal textstyle As ClassTextStyle, ByVal datentyp As ModulDatentypen.dbFeldTyp)

        Try
            Me.actApplikationUI = applikationUI
            Me.actTextStyle = textstyle
            Me.actAusrichtung = HorizontalAlignment.Left

            Me.actDatentyp = datentyp

            Me.actSchreibschutz = False
            Me.actNurLöschbar = False
            Me.actBefehl = Nothing
            Me.actVerschlüsselt = False

            Me.actMinWert = Nothing
            Me.actMaxWert = Nothing

            Me.actGebundenAn = ""
            Me.actBezeichnung = ""
            Me.actAuswahllisteDef = Nothing
            Me.actAuswahllisteAutofilter = False

            If Not applikationUI Is Nothing Then Me.actMenu = applikationUI.actStandardTextelementMenu
            Me.actIsImage = False

            ' Passed to dataToString as its flag for hiding empty values; the property-based
            ' constructor sets it to the inverse of actShowZero.
            Me.actHideLeereFelder = True

            Me.actIsRtfMemo = False
            Me.actZeilenumbruch = False
            Me.actHöheInZeilen = 1
            Me.actFeldlänge = 0
            Me.actAlterAnzeigen = False
            Me.actTooltip = ""

            ' Transparent stands for "no colour set" in both colour fields.
            Me.actHintergrundFarbe = Colors.Transparent
            Me.actTextFarbe = Colors.Transparent
            Me.actSuchfeld = ""

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Uses applikationUI, def and eigenschaft without Nothing checks. If any step throws,
    ''' showError is called and the fields not yet assigned keep their type defaults (Nothing,
    ''' False, 0).
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal def As ClassObjektDefinition, ByVal eigenschaft As ClassObjektEigenschaft)

        Try

            ' The edit right is looked up per main group of the definition and per property, and
            ' is used only in the final branch.
            Dim eigenschaftRecht As ClassEigenschaftRecht = applikationUI.actApplikation.getEigenschaftRecht(def.actHauptGruppe, eigenschaft)

            'Textstyle festlegen
            Dim styleH As ClassStyleSet.typTextStyles
            ' Highlighted properties get the highlighted data field style; all others get the
            ' normal data field style.
            If eigenschaft.actDatenHervorgehoben Then
                styleH = ClassStyleSet.typTextStyles.styleDatenfeldHervorgehoben
            Else
                styleH = ClassStyleSet.typTextStyles.styleDatenfeld
            End If

            Me.actApplikationUI = applikationUI
            Me.actIsImage = eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Bild

            Me.actTextStyle = applikationUI.actStyleset.getTextStylex(styleH)

            Me.actAusrichtung = getAusrichtungEigenschaft(eigenschaft)

            Me.actDatentyp = eigenschaft.actDatentypUser
            Me.actGebundenAn = eigenschaft.actGebundenAn
            Me.actBezeichnung = eigenschaft.actBezeichnung

            Me.actBefehl = ModulBefehl.getBefehl(applikationUI.actApplikation, eigenschaft.actIDBefehl)

            Me.actAuswahllisteDef = getAuswahllisteDef(applikationUI.actApplikation, eigenschaft)

            Me.actMenu = applikationUI.actStandardTextelementMenu

            Me.actHideLeereFelder = Not eigenschaft.actShowZero

            Me.actVerschlüsselt = eigenschaft.actVerschlüsselt
            Me.actIsRtfMemo = eigenschaft.actIsRtfMemo
            Me.actZeilenumbruch = eigenschaft.actZeilenumbruch
            Me.actHöheInZeilen = eigenschaft.actHöheInZeilen
            Me.actFeldlänge = eigenschaft.actFeldlänge
            Me.actAlterAnzeigen = eigenschaft.actAlterAnzeigen
            Me.actTooltip = eigenschaft.actInfo

            Me.actHintergrundFarbe = eigenschaft.actDatenHintergrundFarbe
            Me.actTextFarbe = eigenschaft.actDatenTextFarbe
            Me.actSuchfeld = ""

            ' Example: a text-type property whose command is befehlEntwurfLöschen gets
            ' Schreibschutz False and NurLöschbar True, whatever the rights say. Any other
            ' property gets Schreibschutz = Not getRechtÄndern, so with no change right it is
            ' write-protected. With And, both comparisons are always evaluated.
            If (Me.actDatentyp = ModulDatentypen.dbFeldTyp.typText And eigenschaft.actIDBefehl = ModulObjTypConst.typBefehl.befehlEntwurfLöschen) Then
                Me.actSchreibschutz = False
                Me.actNurLöschbar = True
            Else
                Me.actSchreibschutz = Not eigenschaftRecht.getRechtÄndern
                Me.actNurLöschbar = False
            End If


        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Field-by-field copy. Reference-type fields such as actMenu point to the same instances as in
    ''' the source, so changing those objects affects both.
    ''' </summary>
    Public Sub New(ByVal formatierung As ClassTextelementFormatierung)

        Try
            Me.actApplikationUI = formatierung.actApplikationUI
            Me.actTextStyle = formatierung.actTextStyle
            Me.actAusrichtung = formatierung.actAusrichtung

            Me.actDatentyp = formatierung.actDatentyp

            Me.actSchreibschutz = formatierung.actSchreibschutz
            Me.actNurLöschbar = formatierung.actNurLöschbar
            Me.actBefehl = formatierung.actBefehl
            Me.actVerschlüsselt = formatierung.actVerschlüsselt

            Me.actMinWert = formatierung.actMinWert
            Me.actMaxWert = formatierung.actMaxWert

            Me.actGebundenAn = formatierung.actGebundenAn
            Me.actBezeichnung = formatierung.actBezeichnung
            Me.actAuswahllisteDef = formatierung.actAuswahllisteDef
            Me.actAuswahllisteAutofilter = formatierung.actAuswahllisteAutofilter

            Me.actMenu = formatierung.actMenu
            Me.actIsImage = formatierung.actIsImage
            Me.actHideLeereFelder = formatierung.actHideLeereFelder

            Me.actIsRtfMemo = formatierung.actIsRtfMemo
            Me.actZeilenumbruch = formatierung.actZeilenumbruch
            Me.actHöheInZeilen = formatierung.actHöheInZeilen
            Me.actFeldlänge = formatierung.actFeldlänge
            Me.actAlterAnzeigen = formatierung.actAlterAnzeigen

            Me.actTooltip = formatierung.actTooltip

            Me.actHintergrundFarbe = formatierung.actHintergrundFarbe
            Me.actTextFarbe = formatierung.actTextFarbe
            Me.actSuchfeld = formatierung.actSuchfeld

        Catch ex As Exception
            showError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Resolves the display text in a fixed order: an object or property selection list first, then
    ''' a coded list, then the generic conversion by data type. On an exception it returns whatever
    ''' text was set before, often "".
    ''' </summary>
    Public Function dataToText(ByVal wert As Object, Optional ByVal jahreAnzeigen As Boolean = False) As String

        Dim text As String = ""
        Dim kurzinfo As Object = Nothing

        Try

            If Not actAuswahllisteDef Is Nothing Then

                'Wert aus Auswahlliste umsetzen
                If actAuswahllisteDef.actAuswahlTyp = ModulObjTypConst.eigenschaftTyp.Objekt Or actAuswahllisteDef.actAuswahlTyp = ModulObjTypConst.eigenschaftTyp.Eigenschaft Then

                    Dim idObjekt As String = nzStr(wert)
                    If idObjekt = "" Then Return text

                    Dim def As ClassObjektDefinition = actApplikationUI.actApplikation.getObjektDefinition(actAuswahllisteDef.actIDObjekt, True)

                    ' If the referenced definition cannot be loaded, the raw ID itself is shown.
                    If def Is Nothing Then
                        text = idObjekt
                    Else

                        If actAuswahllisteDef.actAuswahlTyp = ModulObjTypConst.eigenschaftTyp.Eigenschaft Then

                            ' Property lists show the label of the property with this ID in the
                            ' sub-definition; without a sub-definition the text becomes "Nicht
                            ' gefunden: " followed by the ID.
                            If actAuswahllisteDef.actUnterobjektdefinition Is Nothing Then

                                text = "Nicht gefunden: " & idObjekt

                            Else
                                Dim se As ClassObjektEigenschaft = actAuswahllisteDef.actUnterobjektdefinition.findEigenschaft(idObjekt, True)
                                text = se.actBezeichnung

                            End If

                        Else

                            If actSuchfeld <> "" Then

                                ' A failed lookup returns "", not the ID.
                                If Not actApplikationUI.actApplikation.dlookup(def, actSuchfeld, idObjekt, kurzinfo, Nothing) Then Return text

                                text = nzStr(kurzinfo)
                            Else
                                text = def.getKurzinfo(idObjekt)
                            End If

                        End If

                    End If

                    Return text

                Else

                    ' Other list types are translated only when the list is coded; a missing or
                    ' uncoded list falls through to the generic conversion below.
                    Dim liste As ClassListeSource = Me.actAuswahllisteDef.getListeSource(Nothing)
                    If Not liste Is Nothing Then
                        If liste.actKodiert Then


                            text = liste.codeToString(wert)
                            Return text
                        End If

                    End If

                End If

            End If

            ' Generic path: the value is formatted by actDatentyp, with actHideLeereFelder and the
            ' optional years flag passed along.
            text = ModulDatentypen.dataToString(wert, actDatentyp, Me.actHideLeereFelder, jahreAnzeigen)

        Catch ex As Exception
            showError(ex)
        End Try

        Return text
    End Function
End Class
