' Represents a server-side user or group whose settings and rights are inherited along a chain of
' parent groups held in actGruppe. init resolves that parent and derives admin status, export
' limit, remote folder and user filter from it, then writes the results back into the record. It
' must run before the other methods, which walk the chain from Me up through actGruppe until
' Nothing. Option Compare Text makes every ID comparison here case-insensitive.
Option Compare Text

Public Class ClassBenutzerServer
    Inherits ClassBenutzer

    ''' <summary>
    ''' Filter mode; when a record exists, init replaces it with the record's optionFilter value.
    ''' </summary>
    Public actUserFilterTyp As optionUserFilter = optionUserFilter.noFilter
    Public actUserFilter As ClassUserFilter
    ''' <summary>
    ''' Parent group set by init; following it repeatedly must end in Nothing, or the chain loops
    ''' below never finish.
    ''' </summary>
    Public actGruppe As ClassBenutzerServer

    Public Sub New(datenordnerZugriff As ClassDatenordnerZugriffServer, ID As String, record As ClassDbRecord)

        MyBase.New(datenordnerZugriff, ID, record)
    End Sub
    Public ReadOnly Property actDatenordnerZugriffServer As ClassDatenordnerZugriffServer
        Get
            actDatenordnerZugriffServer = actDatenordnerZugriff
        End Get
    End Property
    Public Function istMitGliedVon(IDBenutzerGruppe As String) As Boolean
        istMitGliedVon = False
        Try
            Dim gruppe As ClassBenutzerServer = Me
            ' Me is checked first, so a group counts as a member of itself; with chain user →
            ' staff, asking for "STAFF" also returns True because case is ignored.
            Do
                If gruppe.actID = IDBenutzerGruppe Then
                    istMitGliedVon = True
                    Exit Function
                End If
                gruppe = gruppe.actGruppe
            Loop Until gruppe Is Nothing

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    Public Function init() As Boolean
        Dim userListe As Collection = Nothing
        Dim optionFilterGt0 As Boolean = False

        init = False
        Try

            ' An empty group ID attaches the user to the server's base user; an unknown ID leaves
            ' actGruppe Nothing, and init then returns False.
            If actIDGruppe = "" Then
                actGruppe = actDatenordnerZugriffServer.actBasisBenutzer
            Else
                actGruppe = actDatenordnerZugriffServer.getBenutzer(actIDGruppe)
            End If
            If actGruppe Is Nothing Then Exit Function

            actIsAdmin = istMitGliedVon("admins")
            If actIsAdmin Then
                ' Admins get -1 as their export limit; a stored limit of -2 means the group's
                ' value is taken, as below.
                actExportLimit = -1
                actRemoteZugriffsOrdner = ""
            ElseIf actExportLimit = -2 Or actRemoteZugriffOrdnerVonGruppe Then
                If actGruppe Is Nothing Then
                    If actExportLimit = -2 Then actExportLimit = 0
                Else
                    If actExportLimit = -2 Then actExportLimit = actGruppe.actExportLimit
                    If actRemoteZugriffOrdnerVonGruppe Then
                        actRemoteZugriffsOrdner = actGruppe.actRemoteZugriffsOrdner
                        ' Clearing the flag after copying turns the inherited folder into a fixed
                        ' value, and that value is written to the options below.
                        actRemoteZugriffOrdnerVonGruppe = False
                    End If
                End If
            End If

            If Not (actRecord Is Nothing) Then
                actRecord.setValue("is_admin", actIsAdmin, True)
                actRecord.setValue("exportLimit", actExportLimit, True)

                Dim benutzerOpt As New ClassParameter(nzStr(actRecord.getValue("options", True)))
                benutzerOpt.setPara("Verzeichnisse", "RemoteZugriffsOrdner", dbFeldTyp.typText, actRemoteZugriffsOrdner)
                benutzerOpt.setPara("Verzeichnisse", "RemoteZugriffsOrdnerVonGruppe", dbFeldTyp.typJaNein, False)
                actRecord.setValue("options", benutzerOpt.getParaString, True)

            End If

            If Not (actRecord Is Nothing) Then
                Dim list As String = nzStr(actRecord.getValue("user_list", True))
                userListe = listeToCollection(list, ",", False, dbFeldTyp.typText, True)
                actUserFilterTyp = actRecord.getValue("optionFilter", True)
                ' Without a stored mode, a non-empty user_list gives filter, no group ID gives
                ' noFilter, and otherwise the group's filter is inherited.
                If actUserFilterTyp = optionUserFilter.keineAngabe Then
                    If list <> "" Then
                        actUserFilterTyp = optionUserFilter.filter
                    ElseIf actIDGruppe = "" Then
                        actUserFilterTyp = optionUserFilter.noFilter
                    Else
                        actUserFilterTyp = optionUserFilter.groupFilter
                    End If
                End If
                optionFilterGt0 = actRecord.getValue("showRecordsWithoutUser", True)
            End If

            If actUserFilterTyp = optionUserFilter.groupFilter Then
                If actGruppe Is Nothing Then
                    actUserFilter.actUseFilter = True
                    actUserFilter.actUserListe = New Collection
                    actUserFilter.actShowRecordsOhneUser = False
                Else
                    ' Shares the group's filter object rather than copying it, so the group must
                    ' have run init first; otherwise the reads below throw and init returns False.
                    actUserFilter = actGruppe.actUserFilter
                End If
            Else
                actUserFilter = New ClassUserFilter((actUserFilterTyp = optionUserFilter.filter), userListe, optionFilterGt0)
            End If

            actUseUserFilter = actUserFilter.actUseFilter
            actUserListe = actUserFilter.actUserListe

            init = True

        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    Public Function getDatensatzRecht(datensatzRechte As ClassDatensatzRechte, aktion As typRechtAktion, checkRecht As typRecht) As Boolean
        Dim datensatzRecht As ClassDatensatzRecht
        getDatensatzRecht = False
        Try
            Dim group As ClassBenutzerServer = Me
            Do
                ' A match needs an entry for this user or group whose setting for the action
                ' equals checkRecht exactly; the user's own entries are checked before each
                ' parent's.
                For Each datensatzRecht In datensatzRechte.actRights
                    If datensatzRecht.actIDBenutzerGruppe = group.actID AndAlso datensatzRecht.actRecht.getRecht(aktion) = checkRecht Then
                        getDatensatzRecht = True
                        Exit Function
                    End If
                Next

                group = group.actGruppe
            Loop Until group Is Nothing

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    Public Function getSelektion(aktion As typRechtAktion, feld As String, Optional checkRecht As typRecht = typRecht.erlaubt) As String
        getSelektion = ""
        Dim MaskeGroup As String = ""

        Try
            ' Builds a four-character LIKE mask with one position per action, in the order öffnen,
            ' ändern, löschen, einfügen, where _ matches any single character; ändern with a right
            ' value of 1 gives _1__.
            Select Case aktion
                Case typRechtAktion.öffnen
                    MaskeGroup = checkRecht & "___"
                Case typRechtAktion.ändern
                    MaskeGroup = "_" & checkRecht & "__"
                Case typRechtAktion.löschen
                    MaskeGroup = "__" & checkRecht & "_"
                Case typRechtAktion.einfügen
                    MaskeGroup = "___" & checkRecht
            End Select

            Dim gruppe As ClassBenutzerServer = Me
            Do
                If getSelektion <> "" Then getSelektion = getSelektion & " OR "
                ' Prepending ';' lets the first entry match too; ID abc with mask _1__ adds ';' +
                ' feld like '%;abc:_1__%', giving one OR term per group in the chain, with quotes
                ' in IDs doubled.
                getSelektion = getSelektion & "';' + " & feld & " like '%;" & Replace(gruppe.actID, "'", "''") & ":" & MaskeGroup & "%'"
                gruppe = gruppe.actGruppe
            Loop Until gruppe Is Nothing

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


End Class
