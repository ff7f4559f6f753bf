''' <summary>
''' Tests des Setups (miviRex): nur die Wege ohne WPF, SQL-Server und Jet, die unter Mono laufen.
''' </summary>
Public Class miviRexTests

    ''' <summary>
    ''' SQL-Server-Datenbank ohne Server: merkt sich die ausgeführten Befehle.
    ''' </summary>
    Private Class SqlProtokollDatenbank
        Inherits ClassMSSQLDatenbank

        Public actSql As New List(Of String)
        Public actTabelleVorhanden As Boolean

        Public Sub New()
            MyBase.New(0, "", "", "", "")
        End Sub

        Public Overrides Function checkTabelleVorhanden(ByVal tabelle As String, Optional ByVal sel As String = "") As Boolean
            Return actTabelleVorhanden
        End Function

        Public Overrides Function checkFeldVorhanden(tabelle As String, feld As String) As Boolean
            Return False
        End Function

        Public Overrides Function execute(ByVal sql As String, Optional ByVal mitMeldung As Boolean = True, Optional ByRef meldung As String = "", Optional ByVal inclEvent As Boolean = True) As Boolean
            actSql.Add(sql)
            Return True
        End Function
    End Class

    ' CLR-Anpassung und Strukturabgleich: Typname aus system_type_id und Länge; die Codes von
    ' GlobalsE (Parameter der CLR-Funktionen) sind dieselben
    <Fact>
    Public Sub getSQLTypName_liefertSpaltentyp()
        Assert.Equal("nvarchar(50)", miviRex.ModulStrukturFunktionen.getSQLTypName(miviRex.GlobalsE.SystemtypenE.SystemtypNVarchar, 50))
        Assert.Equal("nvarchar(max)", miviRex.ModulStrukturFunktionen.getSQLTypName(miviRex.GlobalsE.SystemtypenE.SystemtypNVarchar, -1))
        Assert.Equal("datetime", miviRex.ModulStrukturFunktionen.getSQLTypName(miviRex.GlobalsE.SystemtypenE.SystemtypDatetime, 0))
        Assert.Equal("bit", miviRex.ModulStrukturFunktionen.getSQLTypName(miviRex.GlobalsE.SystemtypenE.SystemtypBit, 0))
        Assert.Equal("varbinary(16)", miviRex.ModulStrukturFunktionen.getSQLTypName(165, 16))
        Assert.Equal("", miviRex.ModulStrukturFunktionen.getSQLTypName(35, 16))
    End Sub

    ' Struktur-Update: neue Tabelle mit Primärschlüssel, NOT NULL und Default-Einschränkung; eine
    ' vorhandene Tabelle bleibt unverändert
    <Fact>
    Public Sub insertTabelle_legtTabelleAn()
        Dim db As New SqlProtokollDatenbank
        Dim felder As New Dictionary(Of String, miviRex.ClassFeld)
        felder.Add("system_ID", New miviRex.ClassFeld("system_ID", "nvarchar(50)", False, True, "", True))
        felder.Add("SendeDatum", New miviRex.ClassFeld("SendeDatum", "datetime", True, False, "DF_Data_Test_SendeDatum DEFAULT getdate()", False))

        Assert.True(miviRex.ModulStrukturUpdate.insertTabelle(db, "Data_Test", felder))
        Assert.Equal("CREATE TABLE [dbo].[Data_Test]([system_ID] nvarchar(50) NOT NULL, [SendeDatum] datetime CONSTRAINT DF_Data_Test_SendeDatum DEFAULT getdate(), " &
                      "CONSTRAINT [PK_Data_Test] PRIMARY KEY CLUSTERED ([system_ID] ASC) WITH (PAD_INDEX=OFF, STATISTICS_NORECOMPUTE=OFF, IGNORE_DUP_KEY=OFF, ALLOW_ROW_LOCKS=ON, ALLOW_PAGE_LOCKS=ON) ON [PRIMARY]) ON [PRIMARY]", Assert.Single(db.actSql))

        ' dieselbe Einschränkung beim Anfügen einer Spalte
        db.actSql.Clear()
        Assert.True(miviRex.ModulStrukturUpdate.insertColumn(db, "Data_Test", "SendeDatum", "datetime", False, "DF_Data_Test_SendeDatum DEFAULT getdate()"))
        Assert.Equal("ALTER TABLE Data_Test ADD SendeDatum datetime NOT NULL CONSTRAINT DF_Data_Test_SendeDatum DEFAULT getdate()", Assert.Single(db.actSql))

        db.actSql.Clear()
        db.actTabelleVorhanden = True
        Assert.True(miviRex.ModulStrukturUpdate.insertTabelle(db, "Data_Test", felder))
        Assert.Empty(db.actSql)
    End Sub

    ' Neustart nach der SQL-Server-Installation: der RunOnce-Eintrag gibt Ordner und Lizenznummern
    ' als Optionen weiter, die Main und getLizenz wieder lesen
    <Fact>
    Public Sub getAutostartEintrag_gibtOptionenWeiter()
        Dim eintrag As String = miviRex.ModulMain.getAutostartEintrag("C:\valraNor Programm", "D:\valraNor Daten", "4711", "0815")

        Assert.EndsWith("\miviRex.exe"" /program_path=C:\valraNor Programm /data_path=D:\valraNor Daten /kundennummer=4711 /seriennummer=0815", eintrag)
        Assert.Equal("C:\valraNor Programm", ModulOptions.getOption(eintrag, "program_path"))
        Assert.Equal("D:\valraNor Daten", ModulOptions.getOption(eintrag, "data_path"))
        Assert.Equal("4711", ModulOptions.getOption(eintrag, "kundennummer"))
        Assert.Equal("0815", ModulOptions.getOption(eintrag, "seriennummer"))
    End Sub

End Class
