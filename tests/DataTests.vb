''' <summary>The public calls of clsDatahandling, as the pages call them, against the started
''' SQL Server stand-in (App.config's LPConnectionString).</summary>
Public Class DataTests
    Private ReadOnly Db As New clsDatahandling

    Private Function Scalar(ByVal sql As String) As Object
        ' Runs raw SQL through Get_Tabledata with the third argument True, as every raw select in
        ' these tests passes it, and returns the first cell of the first row. A result with no
        ' rows throws instead of giving Nothing.
        Return Db.Get_Tabledata(sql, , True).Tables(0).Rows(0)(0)
    End Function

    Private Function Column(ByVal table As DataTable, ByVal name As String) As String()
        ' CStr turns each cell into text, so a DBNull in the column throws. The rows keep the
        ' order the query returned, and the asserts compare them in that order.
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(name))).ToArray()
    End Function

    <Fact>
    Sub J7_ConnectionComesFromLPConnectionString()
        Assert.Equal(System.Configuration.ConfigurationManager.ConnectionStrings("LPConnectionString").ConnectionString, Db.Connectionstring)
        ' "select 1" reads no table, so True here only shows that the configured connection opens
        ' and a statement runs.
        Assert.True(Db.Run_Statement("select 1"))
    End Sub

    <Fact>
    Sub J8_GenericAccess()
        ' Emptying the table first lets Get_LastKey report 0 for a table without rows.
        Db.Exec_Query("truncate table dbo.Zeiten")
        Assert.Equal(0, Db.Get_LastKey("Zeiten", "ZeitNr"))
        Assert.True(Db.Run_Statement("insert into Zeiten (ZeitNr, Bezeichnung) values (4, 'Vormittag')"))
        ' A second row with ZeitNr 4 is refused by the database, and Run_Statement reports this as
        ' False instead of throwing.
        Assert.False(Db.Run_Statement("insert into Zeiten (ZeitNr, Bezeichnung) values (4, 'doppelt')"))
        ' The highest key is 4, so the next one is 5.
        Assert.Equal(5, Db.Get_LastKey("Zeiten", "ZeitNr"))
        ' With True the value is written as quoted text, and the apostrophe in Nach'mittag must
        ' come back unchanged, as the read-back below checks.
        Assert.True(Db.UpdateTable("Zeiten", "Bezeichnung", "Nach'mittag", True, "ZeitNr", 4))
        ' With False the value goes in unquoted as a number. The row's key moves from 4 to 7 while
        ' the condition still matches the old key 4.
        Assert.True(Db.UpdateTable("Zeiten", "ZeitNr", "7", False, "ZeitNr", 4))
        ' The table holds only the one row, so Rows(0) is the updated row.
        Dim row = Db.Get_Tabledata("Zeiten").Tables(0).Rows(0)
        Assert.Equal({"7", "Nach'mittag"}, {CStr(row("ZeitNr")), CStr(row("Bezeichnung"))})
        Assert.Single(Db.Get_Tabledata("verify_klasse", True).Tables(0).Rows)

        Db.Exec_Query("truncate table Richtext")
        ' Insert_new_record follows the same numbering as Get_LastKey: 0 for the empty table, then
        ' 1.
        Assert.Equal(0, Db.Insert_new_record("Richtext", "EintragNr"))
        Assert.Equal(1, Db.Insert_new_record("Richtext", "EintragNr"))
        Dim key = Db.Get_NewDBKey("FirmaBeruf")
        ' Each call advances the FirmaBeruf counter by exactly one.
        Assert.Equal(key + 1, Db.Get_NewDBKey("FirmaBeruf"))
        ' Callers at the same time never get the same key.
        Dim parallel As New clsDatahandling With {.Connectionstring = Db.Connectionstring & ";Max Pool Size=2"}
        ' Max Pool Size=2 and two workers keep both connections busy at the same moment, so the
        ' twenty calls overlap. Twenty distinct results means no two calls handed out the same
        ' counter value.
        Assert.Equal(20, Enumerable.Range(0, 20).AsParallel().WithDegreeOfParallelism(2).Select(Function(i) parallel.Get_NewDBKey("FirmaBeruf")).Distinct().Count())
        ' ConvertDate writes year-month-day and a 24-hour time, each part zero-padded, so 8:05:09
        ' becomes 08:05:09.
        Assert.Equal("2026-12-15 08:05:09", Db.ConvertDate(New Date(2026, 12, 15, 8, 5, 9)))
    End Sub

    <Fact>
    Sub J9_MenuHoldsActiveEntriesOfTypeOneAndTheGivenType()
        Db.Exec_Query("truncate table web_menu")
        ' Five entries: type 2 sort 1 active, type 1 sort 2, type 1 sort 1, type 3 sort 1, and
        ' type 2 sort 2 inactive.
        Db.Exec_Query("insert into web_menu (Menutype, Sort, Aktiv) values (2, 1, 1), (1, 2, 1), (1, 1, 1), (3, 1, 1), (2, 2, 0)")
        Dim menu = Db.Get_Menu(2)
        ' For type 2, the type 3 entry and the inactive entry 2/2 drop out. The rest come back
        ' sorted by Menutype, then Sort: 1/1, 1/2, 2/1.
        Assert.Equal({"1/1", "1/2", "2/1"}, menu.Rows.Cast(Of DataRow)().Select(Function(r) r("Menutype") & "/" & r("Sort")))
    End Sub

    ''' <summary>A company with one contact, for the company and allocation tests.</summary>
    Private Function AddFirma(ByVal firmanr As Integer, ByVal name As String) As Integer
        Assert.True(Db.Insert_Firma(firmanr))
        Db.UpdateTable("firma", "NameZ1", name, True, "firmanr", firmanr)
        Assert.True(Db.Insert_Ansprechpartner(firmanr, "Meier", "Eva", "044", "eva@holz.ch", "Frau"))
        ' The new contact is taken to be the one with the highest AnsprechpartnerNr.
        Return CInt(Scalar("select max(AnsprechpartnerNr) from Ansprechpartner"))
    End Function

    <Fact>
    Sub J10_CompaniesContactsAndOffers()
        Db.Delete_Firmen()
        Dim partner = AddFirma(10, "Holz AG")
        Assert.Equal("Holz AG", Db.Get_Firma(10).Rows(0)("NameZ1"))
        ' Delete_Firmen emptied the table first, so the list holds only this company.
        Assert.Equal({"Holz AG"}, Column(Db.Get_Firmenliste(), "NameZ1"))
        ' The FirmaBeruf counter is read before the insert, so the new offer is expected to get
        ' the next value.
        Dim key = CInt(Scalar("select key_wert from key_tabelle where beschreibung = 'FirmaBeruf'"))
        ' The offer is dated now, whatever the server's culture writes.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' th-TH uses the Thai Buddhist calendar by default, so culture-formatted dates put the
        ' year 543 higher, 2026 as 2569. A date written that way would not land near now.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Dim inserted = Db.Insert_FirmaBeruf(10, 3, partner, 1, 2, 5, 1)
        ' The culture is restored before any assert, so the checks below and later tests run under
        ' the original culture.
        Globalization.CultureInfo.CurrentCulture = culture
        Assert.True(inserted)
        Assert.Equal(key + 1, Scalar("select FirmaBerufNr from FirmaBeruf where FirmaNr = 10"))
        ' The stored creation time must lie within one minute of now, which a year shifted by 543
        ' would miss.
        Assert.InRange(CDate(Scalar("select Erstellt_am from FirmaBeruf where FirmaNr = 10")), Now.AddMinutes(-1), Now.AddMinutes(1))

        ' Offers of companies that are not current, or not active, become inactive.
        Db.Firma_aktivieren(10, 1)
        ' The company is marked current for the given value, so the cleanup leaves its one offer
        ' active.
        Db.Inaktive_Berufsangebote_loeschen(1)
        Assert.Equal(1, Scalar("select count(*) from FirmaBeruf where aktiv = 1"))
        Db.Firmen_Inaktivieren(1)
        Db.Inaktive_Berufsangebote_loeschen(1)
        ' Once the companies are made inactive, the same cleanup turns the offer inactive too.
        Assert.Equal(0, Scalar("select count(*) from FirmaBeruf where aktiv = 1"))

        PageTests.AddUser(Db, "j10firma", 2)
        Db.Delete_Firmen()
        ' Delete_Firmen must clear companies, contacts, offers and company users of type 2
        ' together, so the four counts add up to 0.
        Assert.Equal(0, Scalar("select (select count(*) from firma) + (select count(*) from Ansprechpartner) + (select count(*) from FirmaBeruf) + (select count(*) from web_user where usertype = 2)"))
    End Sub

    <Fact>
    Sub J11_TeachersAndClasses()
        Db.Delete_Lehrer()
        Db.Delete_Klasse()
        Dim nr As Integer
        ' nr starts at 0 and holds the new LehrerNr afterwards, so Insert_Lehrer must take it
        ' ByRef for the next assert to hold.
        Assert.True(Db.Insert_Lehrer(nr))
        Assert.Equal(Scalar("select max(LehrerNr) from web_Lehrer"), nr)
        Db.UpdateTable("web_Lehrer", "Name", "Keller", True, "LehrerNr", nr)
        Db.UpdateTable("web_Lehrer", "Vorname", "Urs", True, "LehrerNr", nr)
        Db.Exec_Query("insert into Klasse (KlasseNr, LehrerNr) values (7, " & nr & ")")
        ' Get_Lehrer looks up the teacher by class number and joins Name and Vorname with a space.
        ' An unknown class gives "".
        Assert.Equal("Keller Urs", Db.Get_Lehrer(7))
        Assert.Equal("", Db.Get_Lehrer(8))
        Assert.Equal("", Db.verify_klasse(7))
        ' verify_klasse answers "" for an existing class and a German message naming the class
        ' otherwise.
        Assert.Equal("Die Klasse 8 existiert nicht.", Db.verify_klasse(8))

        PageTests.AddUser(Db, "j11lehrer", 3)
        Db.Delete_Lehrer()
        Db.Delete_Klasse()
        ' Delete_Lehrer also removes the users of type 3.
        Assert.Equal(0, Scalar("select (select count(*) from web_Lehrer) + (select count(*) from web_user where usertype = 3)"))
        ' After Delete_Klasse, class 7 no longer exists, so the check returns a message.
        Assert.NotEqual("", Db.verify_klasse(7))
    End Sub

    <Fact>
    Sub J12_PupilsAndTheirWishes()
        Db.Delete_Schueler()
        Db.Exec_Query("delete from Beruf where BerufNr = 3")
        ' The job is deleted first, so a rerun does not collide on BerufNr 3.
        Db.Exec_Query("insert into Beruf (BerufNr, Bezeichnung) values (3, 'Schreiner')")
        Dim nr = Db.Insert_Schueler(7, 1)
        Assert.Equal(Db.Get_Last_Schueler(), nr)
        Dim pupil = Db.Get_Schueler_By_Schuelernr(nr).Rows(0)
        ' A new pupil gets a placeholder name and the class number given as the first argument.
        Assert.Equal({"*** Neuer Schüler", "7"}, {CStr(pupil("Name")), CStr(pupil("KlasseNr"))})
        Assert.Equal({CStr(nr)}, Column(Db.Get_Schueler_By_Schueler(), "SchuelerNr"))
        ' The next priority is one above the highest existing wish: 1 with no wishes, 2 after a
        ' wish of priority 1.
        Assert.Equal(1, Db.Get_Last_Schulerberuf_Priority_By_Schuler(nr))
        Db.Exec_Query("insert into SchuelerBeruf (SchuelerNr, BerufNr, Prioritaet, Aktiv) values (" & nr & ", 3, 1, 1)")
        Assert.Equal(2, Db.Get_Last_Schulerberuf_Priority_By_Schuler(nr))
        ' The wish list shows the job's Bezeichnung under the column Beruf.
        Assert.Equal({"Schreiner"}, Column(Db.Get_Schuelerberuf(nr), "Beruf"))
        Assert.Equal("", Db.Verify_Schueler(nr))
        Assert.Equal("Der Schueler " & (nr + 1) & " existiert nicht.", Db.Verify_Schueler(nr + 1))
    End Sub

    <Fact>
    Sub J13_WebUsersAreProvisionalUntilActivated()
        ' activate is False, so the user stays provisional.
        Dim id = PageTests.AddUser(Db, "j13", 1, False)
        ' A provisional user cannot log in, even with the right password.
        Assert.Equal(-1, Db.Check_User("j13", "geheim"))
        Assert.False(Db.User_Activation("unbekannt"))
        Assert.True(Db.User_Activation("key-j13"))
        ' The verify string works only once.
        Assert.False(Db.User_Activation("key-j13"))
        ' Check_User returns the user's Eintragnr on success and -1 otherwise.
        Assert.Equal(id, Db.Check_User("j13", "geheim"))
        Assert.Equal(-1, Db.Check_User("j13", "falsch"))
        Assert.Equal(1, Db.Get_UserUsertype(id).Rows(0)("usertype"))
        Db.UpdateTable("web_user", "aktiv", "0", False, "Eintragnr", id)
        ' Setting aktiv back to 0 blocks the login again.
        Assert.Equal(-1, Db.Check_User("j13", "geheim"))
    End Sub

    <Fact>
    Sub J15_OptionsReadTheirContent()
        Db.Exec_Query("delete from Optionen where OptionNr = 3")
        Db.Exec_Query("insert into Optionen (OptionNr, Inhalt) values (3, 'Herbstferien')")
        Assert.Equal("Herbstferien", Db.Get_Option(3))
        ' A missing option gives "" instead of throwing.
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
        ' Get_RptDatei takes the report number as text and joins the folder with Reportname plus
        ' ".frx".
        Assert.Equal("reports\Klassenliste.frx", Db.Get_RptDatei("5", "reports"))
        ' Unknown numbers give "" from all three lookups.
        Assert.Equal({"", "", ""}, {Db.Get_SQL_Statement(6), Db.Get_SQLAbfrage_Statement(6), Db.Get_RptDatei("6", "reports")})
    End Sub

    <Fact>
    Sub J14_AllocationFillsFreePlacesOnce()
        Db.Delete_Firmen()
        Db.Delete_Schueler()
        Db.Delete_Zuteilung()
        Db.Exec_Query("truncate table Zeiten")
        Db.Exec_Query("insert into Zeiten (ZeitNr, Bezeichnung) values (1, 'Vormittag')")
        Db.Exec_Query("delete from Beruf where BerufNr = 3")
        Db.Exec_Query("insert into Beruf (BerufNr, Bezeichnung) values (3, 'Schreiner')")
        Dim partner = AddFirma(1, "Holz AG")
        Db.Insert_FirmaBeruf(1, 3, partner, 1, 2, 7, 1)
        ' The fifth argument is the number of places, as the free list below shows: 2 for the
        ' first offer, 1 for the second.
        Db.Insert_FirmaBeruf(1, 3, partner, 1, 1, 7, 1)
        ' Ordered by key, offers(1) is the offer with one place.
        Dim offers = Db.Get_Tabledata("select FirmaBerufNr from FirmaBeruf order by FirmaBerufNr", , True).Tables(0).Rows
        Dim wishes As New List(Of Integer)
        For i = 1 To 3
            Dim pupil = Db.Insert_Schueler(7, 1)
            Db.UpdateTable("Schueler", "Name", "Kind" & i, True, "SchuelerNr", pupil)
            Db.Exec_Query("insert into SchuelerBeruf (SchuelerNr, BerufNr, Prioritaet, Aktiv) values (" & pupil & ", 3, 1, 1)")
            ' The newest wish is taken as the one with the highest SchuelerBerufNr.
            wishes.Add(CInt(Scalar("select max(SchuelerBerufNr) from SchuelerBeruf")))
        Next
        Assert.Equal({"2", "1"}, Column(Db.Get_Freie_Plätze(3), "Anzahl"))

        ' Kind1 takes the single place, so that offer drops out of the free list.
        Assert.True(Db.Insert_Zuteilung(wishes(0), CInt(offers(1)(0)), 1))
        Dim free = Db.Get_Freie_Plätze(3)
        Assert.Equal({"2"}, Column(free, "Anzahl"))
        ' Each free place carries the company, the time's Bezeichnung and the contact as "Name
        ' Vorname".
        Assert.Equal({"Holz AG Vormittag Meier Eva"}, free.Rows.Cast(Of DataRow)().Select(Function(r) r("NameZ1") & " " & r("Bezeichnung") & " " & r("Ansprechpartner")))
        Assert.Equal({"Kind1 Vormittag"}, Db.Get_Reservierte_Plaetze(3).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Schueler_Name")).Trim() & " " & r("Zeit")))

        ' The pupil who has a place keeps that one; the other two fill the offer with two places.
        Db.Zuteilen(1)
        ' Kind1 keeps its place, and Kind2 and Kind3 fill both places of the other offer, so
        ' nothing stays free.
        Assert.Empty(Db.Get_Freie_Plätze(3).Rows)
        Assert.Equal({"Kind1", "Kind2", "Kind3"}, Column(Db.Get_Reservierte_Plaetze(3), "Schueler_Name").Select(Function(n) n.Trim()).OrderBy(Function(n) n))
        Db.Zuteilen(1)
        ' A second run adds nothing, because every pupil already has a place.
        Assert.Equal(3, Scalar("select count(*) from Zuteilung"))

        Db.Delete_Zuteilung()
        Assert.Empty(Db.Get_Reservierte_Plaetze(3).Rows)
    End Sub

    <Fact>
    Sub J16_DocumentsStoreFilesAndGiveThemBack()
        Dim nr = Db.Insert_Dokument("Elternbrief")
        Assert.Equal(Db.Get_Last_Dokument(), nr)
        Dim source = Path.GetTempFileName()
        File.WriteAllText(source, "{\rtf1 Liebe Eltern}")
        Assert.Equal("{\rtf1 Liebe Eltern}", Db.GetFileContents(source))
        ' An empty third argument stores the file's content. An empty return means success.
        Assert.Equal("", Db.Save_rtf(nr, source, ""))
        Assert.Equal("{\rtf1 Liebe Eltern}", Db.Get_rtf(nr, source))
        ' A non-empty third argument is stored in place of the file's content.
        Assert.Equal("", Db.Save_rtf(nr, source, "{\rtf1 Neuer Brief}"))
        Assert.Equal("{\rtf1 Neuer Brief}", Db.Get_rtf(nr, source))

        Dim richtext = Db.Insert_new_record("Richtext", "EintragNr")
        Assert.Equal("", Db.Save_Richtext(richtext, source, ""))
        Dim copy = source & ".copy"
        ' The target file starts with longer old text, so any leftover tail would show after the
        ' write.
        File.WriteAllText(copy, "{\rtf1 Ein viel längerer alter Brief}")
        ' Get_Richtext writes the stored text into the given file, replacing it completely, and
        ' returns that path.
        Assert.Equal(copy, Db.Get_Richtext(richtext, copy))
        Assert.Equal("{\rtf1 Liebe Eltern}", File.ReadAllText(copy))
        File.Delete(source)
        File.Delete(copy)
    End Sub

    <Fact>
    Sub J18_StatisticsNewestFirstUntilDeleted()
        Db.Statistikdaten_Speichern("2025", "Herbst", 1)
        ' The pause gives the two entries different save times, so their order is fixed.
        Threading.Thread.Sleep(20)
        Db.Statistikdaten_Speichern("2026", "Winter", 1)
        ' Entries come back newest first.
        Dim rows = Db.Get_Webstatistik_Data().Rows
        Assert.Equal("Winter", rows(0)("beschreibung"))
        Assert.Equal(2026, Scalar("select Jahr from webstatistik where Webstatistiknr = " & rows(0)("Webstatistiknr")))
        Db.Delete_Webstatistik(CInt(rows(0)("Webstatistiknr")))
        ' With the newest entry deleted, the older one comes first.
        Assert.Equal("Herbst", Db.Get_Webstatistik_Data().Rows(0)("beschreibung"))
    End Sub
End Class
