''' <summary>
''' Holds the four permissions for opening, changing, deleting and inserting as typRecht values. An
''' instance starts from the constructor, can then be merged with a parent's rights through erben or
''' restricted by setSchreibschutz, and is queried either per action through getRecht or through the
''' boolean helpers.
''' </summary>
Public Class ClassRecht
    Public actOpen As ModulObjTypConst.typRecht
    Public actChange As ModulObjTypConst.typRecht
    Public actDelete As ModulObjTypConst.typRecht
    Public actInsert As ModulObjTypConst.typRecht

    ''' <summary>
    ''' Each argument that is unbekannt is replaced by erlaubt, so a freshly built object never
    ''' holds unbekannt. copy also goes through here, so the same replacement applies to copies.
    ''' </summary>
    Public Sub New(ByVal open As ModulObjTypConst.typRecht, ByVal change As ModulObjTypConst.typRecht, ByVal delete As ModulObjTypConst.typRecht, ByVal insert As ModulObjTypConst.typRecht)
        If open = ModulObjTypConst.typRecht.unbekannt Then open = ModulObjTypConst.typRecht.erlaubt
        If change = ModulObjTypConst.typRecht.unbekannt Then change = ModulObjTypConst.typRecht.erlaubt
        If delete = ModulObjTypConst.typRecht.unbekannt Then delete = ModulObjTypConst.typRecht.erlaubt
        If insert = ModulObjTypConst.typRecht.unbekannt Then insert = ModulObjTypConst.typRecht.erlaubt
        '
        actOpen = open
        actChange = change
        actDelete = delete
        actInsert = insert
    End Sub

    Public Function toText() As String
        toText = ""
        Try
            ' Concatenates the four numeric enum values in the order open, change, delete, insert;
            ' ClassDatensatzRecht.toText appends this after the group ID.
            toText = actOpen & actChange & actDelete & actInsert
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function getRecht(ByVal aktion As ModulObjTypConst.typRechtAktion) As ModulObjTypConst.typRecht
        ' The default is immerVerboten, so any action not listed below is denied.
        getRecht = ModulObjTypConst.typRecht.immerVerboten
        Try
            Select Case aktion
                Case ModulObjTypConst.typRechtAktion.öffnen
                    getRecht = actOpen
                Case ModulObjTypConst.typRechtAktion.ändern
                    getRecht = actChange
                Case ModulObjTypConst.typRechtAktion.löschen
                    getRecht = actDelete
                Case ModulObjTypConst.typRechtAktion.einfügen
                    getRecht = actInsert
            End Select
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Each right is merged with the parent's matching right by
    ''' ModulDatenordnerAllgemein.rechtErben. A Nothing parent fails while the first argument is
    ''' evaluated, so all four fields stay unchanged and the exception is reported.
    ''' </summary>
    Public Sub erben(ByVal vaterRecht As ClassRecht)
        Try
            actOpen = ModulDatenordnerAllgemein.rechtErben(actOpen, vaterRecht.actOpen)
            actChange = ModulDatenordnerAllgemein.rechtErben(actChange, vaterRecht.actChange)
            actDelete = ModulDatenordnerAllgemein.rechtErben(actDelete, vaterRecht.actDelete)
            actInsert = ModulDatenordnerAllgemein.rechtErben(actInsert, vaterRecht.actInsert)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Forbids change, delete and insert but leaves the open right as it is, which gives read-only
    ''' access.
    ''' </summary>
    Public Sub setSchreibschutz()
        Try
            actChange = ModulObjTypConst.typRecht.immerVerboten
            actDelete = ModulObjTypConst.typRecht.immerVerboten
            actInsert = ModulObjTypConst.typRecht.immerVerboten
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Function copy() As ClassRecht
        copy = New ClassRecht(actOpen, actChange, actDelete, actInsert)
    End Function
    ''' <summary>
    ''' Both conditions must hold, so an actOpen with the value 0 counts as no right to open, just
    ''' like immerVerboten.
    ''' </summary>
    Public Function getRechtÖffnen() As Boolean
        'Rückgabe:  Flag, ob der entsprechende Benutzer das Recht hat zu öffnen
        getRechtÖffnen = (actOpen <> ModulObjTypConst.typRecht.immerVerboten) And (actOpen <> 0)
    End Function
    Public Function getRechtÖffnenVerboten() As Boolean
        'Rückgabe:  Flag, ob der entsprechende Benutzer es verboten hat zu öffnen
        getRechtÖffnenVerboten = (actOpen = ModulObjTypConst.typRecht.immerVerboten)
    End Function
    Public Function getRechtÄndernVerboten() As Boolean
        'Rückgabe:  Flag, ob der entsprechende Benutzer es verboten hat zu ändern
        getRechtÄndernVerboten = (actChange = ModulObjTypConst.typRecht.immerVerboten)
    End Function
    Public Function getRechtLöschenVerboten() As Boolean
        'Rückgabe:  Flag, ob der entsprechende Benutzer es verboten hat zu löschen
        getRechtLöschenVerboten = (actDelete = ModulObjTypConst.typRecht.immerVerboten)
    End Function
    Public Function getRechtEinfügen() As Boolean
        'Rückgabe:  Flag, ob der entsprechende Benutzer es erlaubt hat einzufügen
        getRechtEinfügen = (actInsert = ModulObjTypConst.typRecht.erlaubt) 'Nicht die Abfrage über .immerVerboten, bei .erlaubtMitFlag ist das Chack vom übergeordneten Objekt abhängig
    End Function
End Class
