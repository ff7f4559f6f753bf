Imports elteTra.ModulMeldung

''' <summary>
''' Options shared by every node of an object type tree. The nodes receive this object and pass it
''' on when they insert their children.
''' </summary>
Public Class ClassObjektAuswahlMain
    'TreeView: Vaterobjekt
    Public actApplikationUI As ClassApplikationUI

    'TreeView: Änderungsschutz Objekte, die ge- bzw. entöffnet sind
    Public actCheckOpen As Boolean

    'TreeView: Neuerzeugung von Objekten
    Public actCheckInsert As Boolean

    Public actInclHidden As Boolean

    'Ist Auswahl eine Ableitungsauswahl
    Public actAlleAbleitungen As Boolean

    'Zusätzliche Selektion
    Public actZusatzSelektion As String

    'TreeView: Ableitungsbaum komplett öffnen
    Public actExpandAll As Boolean

    'TreeView: Nur Hauptgruppen anzeigen
    Public actNurHauptgruppen As Boolean

    'Objekte, die im TreeView erscheinen dürfen
    Public actEntwicklerIDApplikation As String

    'TreeView: Bei Ableitungsauswahl kennzeichnen, welchen Objekte von dem Objekt aus erzeugt werden dürfen.
    Public actNeueAbleitungErlaubtKennzeichnen As Boolean

    'TreeView: Userhidden in Inkl_Selektion einbeziehen
    Public actInklUserHidden As Boolean

    'TreeView: Kennzeichnung bei selektierbar
    Public actUserHiddenKennzeichnen As Boolean

    'Konstruktor
    Public Sub New(applikationUI As ClassApplikationUI, inclHidden As Boolean, checkOpen As Boolean, checkInsert As Boolean, alleAbleitungen As Boolean, Optional zusatzSelektion As String = "", _
                   Optional expandAll As Boolean = False, Optional nurHauptgruppen As Boolean = False, Optional entwicklerIDApplikation As String = "", Optional neueAbleitungErlaubtKennzeichnen As Boolean = False, _
                   Optional inklUserHidden As Boolean = False, Optional userHiddenKennzeichnen As Boolean = False)
        '
        Try
            Me.actApplikationUI = applikationUI
            Me.actCheckOpen = checkOpen
            Me.actCheckInsert = checkInsert
            Me.actInclHidden = inclHidden
            Me.actAlleAbleitungen = alleAbleitungen
            Me.actZusatzSelektion = zusatzSelektion
            Me.actExpandAll = expandAll
            Me.actNurHauptgruppen = nurHauptgruppen
            Me.actEntwicklerIDApplikation = entwicklerIDApplikation
            Me.actNeueAbleitungErlaubtKennzeichnen = neueAbleitungErlaubtKennzeichnen
            Me.actInklUserHidden = inklUserHidden
            Me.actUserHiddenKennzeichnen = userHiddenKennzeichnen
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
