' Holds one user's account data, read from a database record, and caches that user's rights for
' each object definition. The constructor stores the data-folder access and creates per-user
' global options under the key "User" plus the ID. It then fills the fields through update, which
' can be called again later with a fresh record. getRecht creates one ClassRechte per object ID on
' first request and reuses it afterwards. getDefRecht and getEigenschaftRecht both go through
' getRecht; errors are reported through showError and leave results at Nothing.
Option Compare Text
Option Explicit On
Imports System.Windows
Imports System.ServiceModel

Public Class ClassBenutzer



    ''' <summary>
    ''' Passed on to ClassRechte through this object, which loads the actual rights from it.
    ''' </summary>
    Public actDatenordnerZugriff As ClassDatenordnerZugriff
    Public actRecord As ClassDbRecord

    Public actID As String
    ''' <summary>
    ''' Stays at this text if update never receives a record.
    ''' </summary>
    Public actBenutzerName As String = "Benutzer nicht definiert"
    Public actKennwort As String
    Public actIDMitarbeiter As String
    Public actExportLimit As Integer
    Public actStandardNeuBesitzerIDs As String
    Public actIDGruppe As String
    Public actIsAdmin As Boolean
    Public actRemoteZugriffsOrdner As String
    Public actRemoteZugriffOrdnerVonGruppe As Boolean
    Public actGlobalUserOptions As ClassDbOptions
    ''' <summary>
    ''' Cache of ClassRechte keyed by the object ID of their definition. It is filled only by
    ''' getRecht and never emptied here, so update keeps rights already computed.
    ''' </summary>
    Private actRechte As New Collection

    Public actUseUserFilter As Boolean
    ''' <summary>
    ''' Stays Nothing unless a record with a UseUserFilter column has been read.
    ''' </summary>
    Public actUserListe As Collection = Nothing
    Sub New(datenordnerZugriff As ClassDatenordnerZugriff, ID As String, record As ClassDbRecord)

        Try
            actDatenordnerZugriff = datenordnerZugriff
            actID = ID
            actGlobalUserOptions = New ClassDbOptions(datenordnerZugriff, "User" & ID)


            update(record)


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing record only sets actRecord to Nothing; every other field keeps its previous value.
    ''' Columns read only when present (is_admin, UseUserFilter, UserListe) also keep earlier values
    ''' when absent.
    ''' </summary>
    Sub update(record As ClassDbRecord)
        Try

            actRecord = record
            If Not record Is Nothing Then
                actBenutzerName = nzStr(record.getValue("name"))
                ' Kept as returned by konvertString, not as the raw column value.
                actKennwort = konvertString(nzStr(record.getValue("password")))
                actIDMitarbeiter = nzStr(record.getValue("IDMitarbeiter"))
                actStandardNeuBesitzerIDs = nzStr(record.getValue("StandardNeuBesitzer"))
                actExportLimit = nzInt(record.getValue("exportLimit"))
                actIDGruppe = nzStr(record.getValue("IDparent_user_group"))

                If record.existFeld("is_admin") Then actIsAdmin = record.getValue("is_admin")


                ' Both folder settings come from the "Verzeichnisse" section of the options
                ' column, defaulting to False and an empty folder.
                Dim options As New ClassParameter(nzStr(record.getValue("options")), "")
                actRemoteZugriffOrdnerVonGruppe = options.getPara("Verzeichnisse", "RemoteZugriffsOrdnerVonGruppe", dbFeldTyp.typJaNein, False)
                actRemoteZugriffsOrdner = nzStr(options.getPara("Verzeichnisse", "RemoteZugriffsOrdner", dbFeldTyp.typText, ""))

                If record.existFeld("UseUserFilter") Then
                    actUseUserFilter = nzBool(record.getValue("UseUserFilter"))
                    ' The stored user list is comma separated.
                    actUserListe = listeToCollection(nzStr(record.getValue("UserListe")), ",", False, dbFeldTyp.typText, True)

                End If


            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public ReadOnly Property actIsEntwickler() As Boolean
        Get
            ' With Option Compare Text this match ignores case, so "Developers" also counts.
            Return actID = "developers"
        End Get
    End Property
    Public Function getRecht(ByVal def As ClassObjektDefinition) As ClassRechte
        getRecht = Nothing
        Try
            If def Is Nothing Then Exit Function
            ' The lock makes lookup and insert one step, so two threads cannot both add the same
            ' key; a duplicate key would make Collection.Add throw.
            SyncLock Me
                getRecht = findRecht(def)

                If Not getRecht Is Nothing Then Exit Function

                getRecht = New ClassRechte(Me, def)
                actRechte.Add(getRecht, def.actIDObjekt)

            End SyncLock

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    Private Function findRecht(ByVal def As ClassObjektDefinition) As ClassRechte
        findRecht = Nothing
        Try
            If def Is Nothing Then Exit Function
            ' Checking the key first avoids the exception that indexing a missing Collection key
            ' raises.
            If Not actRechte.Contains(def.actIDObjekt) Then Exit Function
            findRecht = actRechte(def.actIDObjekt)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getDefRecht(ByVal def As ClassObjektDefinition, ByVal inclGruppenErbung As Boolean) As ClassRechtInclSel
        getDefRecht = Nothing
        Try
            Dim r As ClassRechte = getRecht(def)
            If r Is Nothing Then Exit Function

            getDefRecht = r.getDefRecht(inclGruppenErbung)

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getEigenschaftRecht(def As ClassObjektDefinition, eigenschaft As ClassObjektEigenschaft) As ClassEigenschaftRecht
        getEigenschaftRecht = Nothing

        Try
            If def Is Nothing Then Exit Function
            ' Field rights are resolved against the main group. All definitions with the same
            ' actHauptGruppe share that group's cached ClassRechte, and a Nothing main group
            ' yields Nothing.
            def = def.actHauptGruppe
            Dim r As ClassRechte = getRecht(def)
            If r Is Nothing Then Exit Function

            getEigenschaftRecht = r.getEigenschaftRecht(def, eigenschaft)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Class
