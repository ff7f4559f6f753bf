' Holds shared definitions for the query forms: width constants, the AbfrageTyp enum and four
' lists of selection kinds that differ in which kinds they offer. Each list is built on its first
' request and cached in a module field, so every later caller receives the same ClassListeSource
' instance. Entries are added in the order written, and each pairs a selektionsArt value with a
' German label.
Imports System.Windows.Controls

Imports dalteVio.ClassBedingung

Imports elteTra
Imports dalteVio


Public Module ModulAbfrageFormular

    Public Const BreiteAnzeigen = 70
    Public Const BreiteArt = 120
    Public Const BreiteFormel = 120

    ''' <summary>
    ''' Numbering starts at 1, so the default 0 of an AbfrageTyp variable matches no member;
    ''' Relation is the type ClassAbfrageRelation passes for its sub-form.
    ''' </summary>
    Public Enum AbfrageTyp
        Main = 1
        Objekt = 2
        UnterObjekt = 3
        Relation = 4
    End Enum

    ''' <summary>
    ''' Cache fields for the four lists; Nothing means that list has not been built yet.
    ''' </summary>
    Private actTextCollectionSelektionsArten As ClassListeSource = Nothing
    Private actStandardCollectionSelektionsArten As ClassListeSource = Nothing
    Private actBoolCollectionSelektionsArten As ClassListeSource = Nothing
    Private actObjCodeSelektionsArten As ClassListeSource = Nothing

    Public Function getTextSelektionsArten() As ClassListeSource

        Try
            ' Returns the cached list when present, so all callers share one instance and any
            ' change made through one caller is seen by the others.
            If actTextCollectionSelektionsArten IsNot Nothing Then Return actTextCollectionSelektionsArten

            ' addEintrag takes the value first and the label second, the reverse of the
            ' ClassListeEintrag constructor used in ClassAbfrageRelation.
            actTextCollectionSelektionsArten = New ClassListeSource(True)
            ' The fullest list, with 17 entries: presence checks, equality, word-start, word-end
            ' and part matches, list membership, four comparisons, range and formula.
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.keineSelektion, "Keine Selektion", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.leer, "Leer", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.nichtLeer, "Nicht leer", False)

            actTextCollectionSelektionsArten.addEintrag(selektionsArt.gleich, "Gleich", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.ungleich, "Ungleich", False)

            ' Only this list offers prefix, suffix, teilAusdruck and keinTeilAusdruck.
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.prefix, "Wortanfang", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.suffix, "Wortende", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.teilAusdruck, "Teilausdruck", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.keinTeilAusdruck, "Kein Teilausdruck", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.inListe, "In Liste", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.nichtInListe, "Nicht in Liste", False)

            actTextCollectionSelektionsArten.addEintrag(selektionsArt.größer, "Größer", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.ab, "Größer gleich", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.kleiner, "Kleiner", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.bis, "Kleiner gleich", False)

            actTextCollectionSelektionsArten.addEintrag(selektionsArt.bereich, "Bereich", False)
            actTextCollectionSelektionsArten.addEintrag(selektionsArt.formel, "Formel", False)


            Return actTextCollectionSelektionsArten


        Catch ex As Exception
            ' After an exception the error is shown and the function returns Nothing, the default
            ' for a reference type.
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    Public Function getStandardSelektionsArten() As ClassListeSource

        Try
            If actStandardCollectionSelektionsArten IsNot Nothing Then Return actStandardCollectionSelektionsArten

            ' The text list without its four word-match kinds, which leaves 13 entries.
            actStandardCollectionSelektionsArten = New ClassListeSource(True)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.keineSelektion, "Keine Selektion", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.leer, "Leer", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.nichtLeer, "Nicht leer", False)

            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.gleich, "Gleich", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.ungleich, "Ungleich", False)

            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.inListe, "In Liste", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.nichtInListe, "Nicht in Liste", False)

            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.größer, "Größer", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.ab, "Größer gleich", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.kleiner, "Kleiner", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.bis, "Kleiner gleich", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.bereich, "Bereich", False)
            actStandardCollectionSelektionsArten.addEintrag(selektionsArt.formel, "Formel", False)


            Return actStandardCollectionSelektionsArten


        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    Public Function getBoolSelektionsArten() As ClassListeSource

        Try
            If actBoolCollectionSelektionsArten IsNot Nothing Then Return actBoolCollectionSelektionsArten

            actBoolCollectionSelektionsArten = New ClassListeSource(True)
            ' Six entries: besides keineSelektion and formel, this list offers Ja and Nein and
            ' keeps gleich and ungleich under labels marked "(alt)".
            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.keineSelektion, "Keine Selektion", False)

            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.Ja, "Ja", False)
            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.Nein, "Nein", False)
            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.formel, "Formel", False)

            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.gleich, "Gleich (alt)", False)
            actBoolCollectionSelektionsArten.addEintrag(selektionsArt.ungleich, "Ungleich (alt)", False)

            Return actBoolCollectionSelektionsArten


        Catch ex As Exception
            ' As in the other getters, an exception leads to a return value of Nothing.
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

    Public Function getObjCodeSelektionsArten() As ClassListeSource

        Try
            If actObjCodeSelektionsArten IsNot Nothing Then Return actObjCodeSelektionsArten

            actObjCodeSelektionsArten = New ClassListeSource(True)
            ' Eight entries: presence, equality, list membership and formula, with no ordering
            ' comparisons or range.
            actObjCodeSelektionsArten.addEintrag(selektionsArt.keineSelektion, "Keine Selektion", False)
            actObjCodeSelektionsArten.addEintrag(selektionsArt.leer, "Leer", False)
            actObjCodeSelektionsArten.addEintrag(selektionsArt.nichtLeer, "Nicht leer", False)

            actObjCodeSelektionsArten.addEintrag(selektionsArt.gleich, "Gleich", False)
            actObjCodeSelektionsArten.addEintrag(selektionsArt.ungleich, "Ungleich", False)

            actObjCodeSelektionsArten.addEintrag(selektionsArt.inListe, "In Liste", False)
            actObjCodeSelektionsArten.addEintrag(selektionsArt.nichtInListe, "Nicht in Liste", False)

            actObjCodeSelektionsArten.addEintrag(selektionsArt.formel, "Formel", False)

            Return actObjCodeSelektionsArten

        Catch ex As Exception
            ' An exception here also yields Nothing instead of a list.
            ModulMeldung.showError(ex, 0, "")

        End Try

    End Function

End Module
