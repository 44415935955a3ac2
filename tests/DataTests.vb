''' <summary>The public calls of clsDatahandling, as the pages call them, against the started
''' SQL Server stand-in (App.config's LPConnectionString).</summary>
Public Class DataTests
    Private ReadOnly Db As New clsDatahandling

    Private Function Scalar(ByVal sql As String) As Object
        Return Db.Get_Tabledata(sql, , True).Tables(0).Rows(0)(0)
    End Function

    Private Function Column(ByVal table As DataTable, ByVal name As String) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(name))).ToArray()
    End Function

    <Fact>
    Sub J7_ConnectionComesFromLPConnectionString()
        Assert.Equal(System.Configuration.ConfigurationManager.ConnectionStrings("LPConnectionString").ConnectionString, Db.Connectionstring)
        Assert.True(Db.Run_Statement("select 1"))
    End Sub

    <Fact>
    Sub J8_GenericAccess()
        Db.Exec_Query("truncate table dbo.Zeiten")
        Assert.Equal(0, Db.Get_LastKey("Zeiten", "ZeitNr"))
        Assert.True(Db.Run_Statement("insert into Zeiten (ZeitNr, Bezeichnung) values (4, 'Vormittag')"))
        Assert.False(Db.Run_Statement("insert into Zeiten (ZeitNr, Bezeichnung) values (4, 'doppelt')"))
        Assert.Equal(5, Db.Get_LastKey("Zeiten", "ZeitNr"))
        Assert.True(Db.UpdateTable("Zeiten", "Bezeichnung", "Nach'mittag", True, "ZeitNr", 4))
        Assert.True(Db.UpdateTable("Zeiten", "ZeitNr", "7", False, "ZeitNr", 4))
        Dim row = Db.Get_Tabledata("Zeiten").Tables(0).Rows(0)
        Assert.Equal({"7", "Nach'mittag"}, {CStr(row("ZeitNr")), CStr(row("Bezeichnung"))})
        Assert.Single(Db.Get_Tabledata("verify_klasse", True).Tables(0).Rows)

        Db.Exec_Query("truncate table Richtext")
        Assert.Equal(0, Db.Insert_new_record("Richtext", "EintragNr"))
        Assert.Equal(1, Db.Insert_new_record("Richtext", "EintragNr"))
        Dim key = Db.Get_NewDBKey("FirmaBeruf")
        Assert.Equal(key + 1, Db.Get_NewDBKey("FirmaBeruf"))
        Assert.Equal("2026-12-15 08:05:09", Db.ConvertDate(New Date(2026, 12, 15, 8, 5, 9)))
    End Sub

    <Fact>
    Sub J9_MenuHoldsActiveEntriesOfTypeOneAndTheGivenType()
        Db.Exec_Query("truncate table web_menu")
        Db.Exec_Query("insert into web_menu (Menutype, Sort, Aktiv) values (2, 1, 1), (1, 2, 1), (1, 1, 1), (3, 1, 1), (2, 2, 0)")
        Dim menu = Db.Get_Menu(2)
        Assert.Equal({"1/1", "1/2", "2/1"}, menu.Rows.Cast(Of DataRow)().Select(Function(r) r("Menutype") & "/" & r("Sort")))
    End Sub

    ''' <summary>A company with one contact, for the company and allocation tests.</summary>
    Private Function AddFirma(ByVal firmanr As Integer, ByVal name As String) As Integer
        Assert.True(Db.Insert_Firma(firmanr))
        Db.UpdateTable("firma", "NameZ1", name, True, "firmanr", firmanr)
        Assert.True(Db.Insert_Ansprechpartner(firmanr, "Meier", "Eva", "044", "eva@holz.ch", "Frau"))
        Return CInt(Scalar("select max(AnsprechpartnerNr) from Ansprechpartner"))
    End Function

    <Fact>
    Sub J10_CompaniesContactsAndOffers()
        Db.Delete_Firmen()
        Dim partner = AddFirma(10, "Holz AG")
        Assert.Equal("Holz AG", Db.Get_Firma(10).Rows(0)("NameZ1"))
        Assert.Equal({"Holz AG"}, Column(Db.Get_Firmenliste(), "NameZ1"))
        Dim key = CInt(Scalar("select key_wert from key_tabelle where beschreibung = 'FirmaBeruf'"))
        Assert.True(Db.Insert_FirmaBeruf(10, 3, partner, 1, 2, 5, 1))
        Assert.Equal(key + 1, Scalar("select FirmaBerufNr from FirmaBeruf where FirmaNr = 10"))

        ' Offers of companies that are not current, or not active, become inactive.
        Db.Firma_aktivieren(10, 1)
        Db.Inaktive_Berufsangebote_loeschen(1)
        Assert.Equal(1, Scalar("select count(*) from FirmaBeruf where aktiv = 1"))
        Db.Firmen_Inaktivieren(1)
        Db.Inaktive_Berufsangebote_loeschen(1)
        Assert.Equal(0, Scalar("select count(*) from FirmaBeruf where aktiv = 1"))

        PageTests.AddUser(Db, "j10firma", 2)
        Db.Delete_Firmen()
        Assert.Equal(0, Scalar("select (select count(*) from firma) + (select count(*) from Ansprechpartner) + (select count(*) from FirmaBeruf) + (select count(*) from web_user where usertype = 2)"))
    End Sub

    <Fact>
    Sub J11_TeachersAndClasses()
        Db.Delete_Lehrer()
        Db.Delete_Klasse()
        Dim nr As Integer
        Assert.True(Db.Insert_Lehrer(nr))
        Assert.Equal(Scalar("select max(LehrerNr) from web_Lehrer"), nr)
        Db.UpdateTable("web_Lehrer", "Name", "Keller", True, "LehrerNr", nr)
        Db.UpdateTable("web_Lehrer", "Vorname", "Urs", True, "LehrerNr", nr)
        Db.Exec_Query("insert into Klasse (KlasseNr, LehrerNr) values (7, " & nr & ")")
        Assert.Equal("Keller Urs", Db.Get_Lehrer(7))
        Assert.Equal("", Db.Get_Lehrer(8))
        Assert.Equal("", Db.verify_klasse(7))
        Assert.Equal("Die Klasse 8 existiert nicht.", Db.verify_klasse(8))

        PageTests.AddUser(Db, "j11lehrer", 3)
        Db.Delete_Lehrer()
        Db.Delete_Klasse()
        Assert.Equal(0, Scalar("select (select count(*) from web_Lehrer) + (select count(*) from web_user where usertype = 3)"))
        Assert.NotEqual("", Db.verify_klasse(7))
    End Sub

    <Fact>
    Sub J12_PupilsAndTheirWishes()
        Db.Delete_Schueler()
        Db.Exec_Query("delete from Beruf where BerufNr = 3")
        Db.Exec_Query("insert into Beruf (BerufNr, Bezeichnung) values (3, 'Schreiner')")
        Dim nr = Db.Insert_Schueler(7, 1)
        Assert.Equal(Db.Get_Last_Schueler(), nr)
        Assert.Equal({"*** Neuer Schüler", "7"}, {CStr(Db.Get_Schueler_By_Schuelernr(nr).Rows(0)("Name")), CStr(Db.Get_Schueler_By_Schuelernr(nr).Rows(0)("KlasseNr"))})
        Assert.Equal({CStr(nr)}, Column(Db.Get_Schueler_By_Schueler(), "SchuelerNr"))
        Assert.Equal(1, Db.Get_Last_Schulerberuf_Priority_By_Schuler(nr))
        Db.Exec_Query("insert into SchuelerBeruf (SchuelerNr, BerufNr, Prioritaet, Aktiv) values (" & nr & ", 3, 1, 1)")
        Assert.Equal(2, Db.Get_Last_Schulerberuf_Priority_By_Schuler(nr))
        Assert.Equal({"Schreiner"}, Column(Db.Get_Schuelerberuf(nr), "Beruf"))
        Assert.Equal("", Db.Verify_Schueler(nr))
        Assert.Equal("Der Schueler " & (nr + 1) & " existiert nicht.", Db.Verify_Schueler(nr + 1))
    End Sub

    <Fact>
    Sub J13_WebUsersAreProvisionalUntilActivated()
        Dim id = PageTests.AddUser(Db, "j13", 1, False)
        Assert.Equal(-1, Db.Check_User("j13", "geheim"))
        Assert.False(Db.User_Activation("unbekannt"))
        Assert.True(Db.User_Activation("key-j13"))
        Assert.False(Db.User_Activation("key-j13"))
        Assert.Equal(id, Db.Check_User("j13", "geheim"))
        Assert.Equal(-1, Db.Check_User("j13", "falsch"))
        Assert.Equal(1, Db.Get_UserUsertype(id).Rows(0)("usertype"))
        Db.UpdateTable("web_user", "aktiv", "0", False, "Eintragnr", id)
        Assert.Equal(-1, Db.Check_User("j13", "geheim"))
    End Sub

    <Fact>
    Sub J15_OptionsReadTheirContent()
        Db.Exec_Query("delete from Optionen where OptionNr = 3")
        Db.Exec_Query("insert into Optionen (OptionNr, Inhalt) values (3, 'Herbstferien')")
        Assert.Equal("Herbstferien", Db.Get_Option(3))
        Assert.Equal("", Db.Get_Option(4))
    End Sub

    <Fact>
    Sub J17_ReportsAndQueries()
        Db.Exec_Query("delete from Report where ReportNr = 5")
        Db.Exec_Query("delete from SQLAbfragen where SQLNr = 5")
        Db.Exec_Query("insert into Report (ReportNr, Reportname, SQL_Statement) values (5, 'Klassenliste', 'select * from Schueler')")
        Db.Exec_Query("insert into SQLAbfragen (SQLNr, SQLScript) values (5, 'select * from Beruf')")
        Assert.Equal("select * from Schueler", Db.Get_SQL_Statement(5))
        Assert.Equal("select * from Beruf", Db.Get_SQLAbfrage_Statement(5))
        Assert.Equal("reports\Klassenliste.frx", Db.Get_RptDatei("5", "reports"))
        Assert.Equal({"", "", ""}, {Db.Get_SQL_Statement(6), Db.Get_SQLAbfrage_Statement(6), Db.Get_RptDatei("6", "reports")})
    End Sub
End Class
