Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Configuration
Imports System.Configuration

''' <summary>
''' Groups the program's SQL Server access. Most methods open their own SqlConnection from
''' Connectionstring, run one statement or stored procedure, close the connection and return a
''' table, a single value or a success flag. No connection or transaction outlives a call, so the
''' connection string read in the constructor is the only state the methods share.
''' </summary>
Public Class clsDatahandling


    ''' <summary>
    ''' Filled once by the constructor from configuration. Each query method copies it into a fresh
    ''' connection, so assigning a different value after construction redirects all later calls.
    ''' </summary>
    Public Connectionstring As String

    Public Sub New()
        ' Configuration is read again for every new instance, not cached across instances.
        Connectionstring = Get_Connectionstring()

    End Sub


    ''' <summary>
    ''' Declared without a return type, so the result is an Object holding the string. When the
    ''' configuration has no connection strings at all, neither branch assigns the result and the
    ''' caller receives Nothing.
    ''' </summary>
    Public Function Get_Connectionstring()
        ' Opens the web configuration found at the virtual path "~/MyWebSiteRoot" relative to the
        ' application root, not the configuration of the current request's folder.
        Dim rootWebConfig As Configuration = WebConfigurationManager.OpenWebConfiguration("~/MyWebSiteRoot")
        If rootWebConfig.ConnectionStrings.ConnectionStrings.Count > 0 Then
            Dim connString As ConnectionStringSettings
            ' Looks the entry up by the name "LPConnectionString". Only the count check above
            ' guards this lookup.
            connString = rootWebConfig.ConnectionStrings.ConnectionStrings("LPConnectionString")
            ' In Visual Basic, comparing a String with Nothing treats Nothing as "", so an empty
            ' connection string also takes the Else branch and yields "".
            If connString.ConnectionString <> Nothing Then
                Get_Connectionstring = connString.ConnectionString
            Else
                MsgBox("Kein Connetionstring vorhanden")
                Get_Connectionstring = ""
            End If
        Else
        End If

    End Function

    ''' <summary>
    ''' Returns a DataSet whose single filled table is named "Daten". Tablename is used in one of
    ''' three ways depending on the flags. By default it is a table name wrapped as "Select * from
    ''' Tablename". With StoredProc it is the name of a procedure. With is_SQL_String it is a
    ''' complete statement, for example Insert_FirmaBeruf passes "Select KlasseNr from Beruf where
    ''' berufnr=..." with is_SQL_String True.
    ''' </summary>
    Public Function Get_Tabledata(ByVal Tablename As String, Optional ByVal StoredProc As Boolean = False, Optional ByVal is_SQL_String As Boolean = False) As DataSet

        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        ' StoredProc decides the CommandType, and is_SQL_String only replaces the text afterwards.
        ' Passing both flags therefore runs Tablename as a procedure name, and passing only
        ' is_SQL_String runs it as plain text.
        If StoredProc Then
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = Tablename
        Else
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * from " & Tablename
        End If

        If is_SQL_String Then
            cmd.CommandText = Tablename
        End If

        ' The adapter was built with an empty select text; the command configured above replaces
        ' it before Fill runs.
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")
        OleDBConn.Close()
        Get_Tabledata = DataMng
    End Function

    ''' <summary>
    ''' Runs any statement with no result set and reports only success or failure. Every exception,
    ''' from opening the connection to execution, turns into False. The Finally block closes the
    ''' connection on both paths.
    ''' </summary>
    Public Function Run_Statement(ByVal Statement As String) As Boolean
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Try

            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandText = Statement
            cmd.ExecuteNonQuery()
            Run_Statement = True
        Catch ex As Exception
            Run_Statement = False
        Finally
            OleDBConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Hands out sequential keys from a counter table. The row of key_tabelle whose beschreibung
    ''' equals Tablename holds the last key issued; it is read, incremented and written back inside
    ''' one transaction. Example: key_wert 41 becomes 42, 42 is stored and 42 is returned. If no row
    ''' matches, Rows(0) throws and the exception reaches the caller.
    ''' </summary>
    Public Function Get_NewDBKey(ByVal Tablename As String) As Integer
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        ' Lesen und Updaten in einer Transaktion: updlock hält gleichzeitige Aufrufe bis zum Commit auf
        cmd.Transaction = OleDBConn.BeginTransaction()
        Try
            '  Hole den letzten key aus der Tabelle
            cmd.CommandText = "Select key_wert from key_tabelle with (updlock) where beschreibung=@beschreibung"
            ' If(...) turns a Nothing table name into "", so AddWithValue always receives a value.
            cmd.Parameters.AddWithValue("@beschreibung", If(Tablename, ""))
            adp.SelectCommand = cmd
            ' DataSet erstellen und befüllen 
            adp.Fill(DataMng, "Daten")

            ' newkey is inferred as Object from the row indexer, so the addition below is
            ' late-bound on whatever numeric type the column holds.
            Dim newkey = DataMng.Tables(0).Rows(0)(0)
            newkey = newkey + 1
            ' Und nun updaten ->
            cmd.CommandText = "Update key_tabelle set key_wert = " + newkey.ToString + " where beschreibung=@beschreibung"
            cmd.ExecuteNonQuery()
            ' The commit comes before the return value is set. Any earlier exception skips it, and
            ' closing in Finally then discards the read lock and the update together.
            cmd.Transaction.Commit()

            Get_NewDBKey = CInt(newkey)
        Finally
            ' Schliessen rollt auch eine offene Transaktion zurück
            OleDBConn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Despite its name, returns the next free value, not the last one. It is the largest value of
    ''' fieldname plus one, found with top 1 and a descending sort. Example: largest 17 gives 18. An
    ''' empty table, or a NULL in the top row, makes the assignment throw inside the Try, and the
    ''' result is 0. Insert_Lehrer relies on the plus one and subtracts it again.
    ''' </summary>
    Public Function Get_LastKey(ByVal Tablename As String, ByVal fieldname As String) As Integer
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        '  Hole den letzten key aus der Tabelle
        cmd.CommandText = "Select top 1 " & fieldname & " from " & Tablename & " order by " & fieldname & " desc"
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")

        Dim newkey As Integer = 0
        Try
            newkey = DataMng.Tables(0).Rows(0)(0)
            newkey = newkey + 1
        Catch ex As Exception
            newkey = 0
        End Try

        cmd.Dispose()
        OleDBConn.Close()
        DataMng.Dispose()
        Get_LastKey = newkey
    End Function

    ''' <summary>
    ''' Returns active web_menu rows of menutype 1 together with rows of the requested type. Sorting
    ''' by menutype first places type 1 entries ahead of the others. Example: Menutype 3 yields all
    ''' active type 1 entries, then all active type 3 entries, each group ordered by sort. Passing 1
    ''' yields only the type 1 entries.
    ''' </summary>
    Public Function Get_Menu(ByVal Menutype As Integer) As DataTable
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "Select * from web_menu where aktiv=1 and ( menutype=1 or menutype = " + Menutype.ToString + ") order by menutype, sort"
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")

        cmd.Dispose()
        OleDBConn.Close()

        Get_Menu = DataMng.Tables(0)

    End Function

    ''' <summary>
    ''' Inserts a bare firma row with the caller's key, aktiv 1, both timestamps from the server
    ''' clock (getdate) and mutierer 1. The key must be unique already, for example taken from
    ''' Get_NewDBKey. Returns False on any failure, including a duplicate key.
    ''' </summary>
    Public Function Insert_Firma(ByVal keyvalue As Integer) As Boolean
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into firma (firmanr, aktiv, erstellt_am, mutiert_am, mutierer) values(" + keyvalue.ToString + ",1,getdate(),getdate(),1)"
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Firma = True
        Catch ex As Exception
            Insert_Firma = False
        End Try

    End Function

    ''' <summary>
    ''' Marks one firma as aktuell and records the user and the time. There is no As clause, so the
    ''' True/False result comes back boxed as Object. An unknown firmanr updates no row and still
    ''' returns True.
    ''' </summary>
    Public Function Firma_aktivieren(ByVal firmanr As Integer, userid As Integer)
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "update firma set aktuell=1, mutiert_am=getdate(), mutierer=" + userid.ToString + " where firmanr=" + firmanr.ToString
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Firma_aktivieren = True
        Catch ex As Exception
            Firma_aktivieren = False
        End Try

    End Function

    ''' <summary>
    ''' Resets aktuell to 0 on every firma that is both aktiv and aktuell, in one statement,
    ''' stamping the given user. Firma_aktivieren can then set single rows back to aktuell.
    ''' </summary>
    Public Function Firmen_Inaktivieren(userid As Integer)
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "update firma set aktuell=0, mutiert_am=getdate(), mutierer=" + userid.ToString + " where aktiv=1 and aktuell=1"
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Firmen_Inaktivieren = True
        Catch ex As Exception
            Firmen_Inaktivieren = False
        End Try

    End Function

    ''' <summary>
    ''' Sets aktiv=0 on every firmaberuf row whose firma is inactive or not aktuell. Run right after
    ''' Firmen_Inaktivieren without any Firma_aktivieren in between, it deactivates the offers of
    ''' every firma that statement just reset.
    ''' </summary>
    Public Function Inaktive_Berufsangebote_loeschen(userid As Integer)
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "update firmaberuf set aktiv=0, mutiert_am=getdate(),mutierer=" + userid.ToString + " where firmaberuf.firmanr in (select firmanr from firma where aktiv=0 or aktuell=0)"
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Inaktive_Berufsangebote_loeschen = True
        Catch ex As Exception
            Inaktive_Berufsangebote_loeschen = False
        End Try

    End Function

    ''' <summary>
    ''' Returns the firma rows with that number: one row, or an empty table for an unknown number.
    ''' Nothing is returned only when opening or querying fails.
    ''' </summary>
    Public Function Get_Firma(ByVal Firmanr As Integer) As DataTable
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * from firma where firmanr=" + Firmanr.ToString
            adp.SelectCommand = cmd
            ' DataSet erstellen und befüllen 
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Firma = DataMng.Tables(0)

        Catch ex As Exception
            Get_Firma = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the teacher name of a class as "Name Vorname" by joining Klasse to web_Lehrer on
    ''' Lehrernr. The result is "" when the class has no matching teacher row, and Nothing when the
    ''' connection or query fails. The DataSet is disposed in Finally on both paths.
    ''' </summary>
    Public Function Get_Lehrer(ByVal Klassenr As Integer) As String
        Dim DataMng As New DataSet
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection

            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT dbo.web_Lehrer.Name +' '+ dbo.web_Lehrer.Vorname as Lehrername FROM dbo.Klasse INNER JOIN " & _
                            " dbo.web_Lehrer ON dbo.Klasse.Lehrernr = dbo.web_Lehrer.LehrerNr where dbo.klasse.klassenr=" + Klassenr.ToString
            adp.SelectCommand = cmd
            ' DataSet erstellen und befüllen 
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            ' The inner Try separates an empty result (Rows(0) throws, giving "") from a database
            ' failure, which the outer Catch maps to Nothing.
            Try
                Get_Lehrer = DataMng.Tables(0).Rows(0)(0)
            Catch ex As Exception
                Get_Lehrer = ""
            End Try


        Catch ex As Exception
            Get_Lehrer = Nothing
        Finally
            DataMng.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists number and NameZ1 of every firma without filtering on aktiv or aktuell. Nothing is
    ''' returned on failure.
    ''' </summary>
    Public Function Get_Firmenliste() As DataTable
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select FirmaNr, NameZ1 from firma "
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Firmenliste = DataMng.Tables(0)

        Catch ex As Exception
            Get_Firmenliste = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds a contact for a firma. The text fields go in as parameters, with Nothing replaced by ""
    ''' so that no parameter is left without a value. Only the integer firma number is spliced into
    ''' the text. The new row gets aktiv 1 and server timestamps. The result is boxed True/False
    ''' because the function has no As clause.
    ''' </summary>
    Public Function Insert_Ansprechpartner(ByVal Firmanr As Integer, ByVal name As String, ByVal vorname As String, ByVal telefon As String, ByVal email As String, ByVal anrede As String)
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into Ansprechpartner (firmanr, name, vorname, tel, email, anrede, erstellt_am, mutiert_am, aktiv)"
            stmt += " values(" + Firmanr.ToString + ", @name,@vorname,@telefon,@email,@anrede,getdate(),getdate(),1)"
            cmd.Parameters.AddWithValue("@name", If(name, ""))
            cmd.Parameters.AddWithValue("@vorname", If(vorname, ""))
            cmd.Parameters.AddWithValue("@telefon", If(telefon, ""))
            cmd.Parameters.AddWithValue("@email", If(email, ""))
            cmd.Parameters.AddWithValue("@anrede", If(anrede, ""))
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Ansprechpartner = True
        Catch ex As Exception
            Insert_Ansprechpartner = False
        End Try

    End Function

    ''' <summary>
    ''' Creates an offer row in FirmaBeruf. Its key comes from the counter row "FirmaBeruf" in
    ''' key_tabelle. Bemerkung is empty, aktiv is 1, and both timestamps come from a single
    ''' client-side Now. Any failure, including a missing counter row, returns False.
    ''' </summary>
    Public Function Insert_FirmaBeruf(ByVal Firmanr As Integer, ByVal berufnr As Integer, ByVal ansprechpartnernr As Integer, ByVal zeitnr As Integer, ByVal anzahl As Integer, ByVal klassenr As Integer, userid As Integer)
        Try
            Dim DataMng As New DataSet

            DataMng = Get_Tabledata("Select KlasseNr from Beruf where berufnr=" + berufnr.ToString, , True)
            DataMng.Dispose()
            ' Get_NewDBKey commits the counter increment in its own connection. If the insert
            ' below fails, that key is already consumed and the counter is not reset.
            Dim keyvalue As Integer = Get_NewDBKey("FirmaBeruf")

            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into FirmaBeruf ( FirmaBerufnr, FirmaNr, Berufnr, AnsprechpartnerNr, ZeitNr, Bemerkung, Aktiv, Erstellt_am, Mutiert_am, Mutierer, Anzahl, klassenr)"
            stmt += " values(" + keyvalue.ToString + ", " + Firmanr.ToString + "," + berufnr.ToString + "," + ansprechpartnernr.ToString + "," + _
                    zeitnr.ToString + ",'',1,@jetzt,@jetzt," + userid.ToString + "," + anzahl.ToString + "," + klassenr.ToString + ")"
            ' Both timestamps reference the same @jetzt parameter, so they are identical and use
            ' the web server's clock rather than getdate().
            cmd.Parameters.AddWithValue("@jetzt", Now)
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_FirmaBeruf = True
        Catch ex As Exception
            Insert_FirmaBeruf = False
        End Try

    End Function

    ''' <summary>
    ''' Calls the stored procedure verify_klasse with the class number and returns the first column
    ''' of its first row as a String. No Catch is present, so an empty result (Rows(0)) or a
    ''' database error propagates to the caller.
    ''' </summary>
    Public Function verify_klasse(ByVal klassenr As Integer) As String
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "verify_klasse"
        cmd.Parameters.Add("@klassenr", SqlDbType.Int)
        cmd.Parameters(0).Value = klassenr

        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")
        OleDBConn.Close()

        verify_klasse = DataMng.Tables(0).Rows(0)(0)

    End Function

    ''' <summary>
    ''' Inserts a placeholder student named "*** Neuer Schüler" with empty vorname and bemerkung,
    ''' then reports its number through Get_Last_Schueler. The number returned is the highest
    ''' SchuelerNr at the time of that second query. It matches the new row as long as no other
    ''' insert into Schueler lands between the two calls. Returns -1 if the insert fails.
    ''' </summary>
    Public Function Insert_Schueler(ByVal klassenr As Integer, klassentyp As Integer) As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into schueler (name, vorname, klassenr, klassentyp, bemerkung, aktiv, erstellt_am, mutiert_am, mutierer) values('*** Neuer Schüler','',"
            stmt += klassenr.ToString + "," + klassentyp.ToString + ",'',1,getdate(),getdate(),1)"
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Schueler = Get_Last_Schueler()
        Catch ex As Exception
            Insert_Schueler = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest SchuelerNr, or 0 when the table is empty or the query fails.
    ''' </summary>
    Public Function Get_Last_Schueler() As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT top 1 SchuelerNr "
            stmt += "FROM Schueler "
            stmt += "ORDER BY Schuelernr desc"

            ' The adapter constructor already created a SelectCommand bound to the open
            ' connection, so setting its text is enough for Fill. The separately created cmd is
            ' not used by the adapter here.
            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Last_Schueler = CInt(DataMng.Tables(0).Rows(0)(0))

        Catch ex As Exception
            Get_Last_Schueler = 0
        End Try

    End Function

    ''' <summary>
    ''' Returns every student, active or not, sorted by name and then vorname. Nothing is returned
    ''' on failure.
    ''' </summary>
    Public Function Get_Schueler_By_Schueler() As DataTable

        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT Schueler.SchuelerNr, Schueler.KlasseNr, Schueler.Name, Schueler.Vorname, "
            stmt += "Schueler.Bemerkung, Schueler.Aktiv, Schueler.Erstellt_am, Schueler.Mutiert_am, Schueler.Mutierer "
            stmt += "FROM Schueler "
            stmt += "ORDER BY Schueler.Name, Schueler.Vorname"
            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Schueler_By_Schueler = DataMng.Tables(0)

        Catch ex As Exception
            Get_Schueler_By_Schueler = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Computes the priority for a student's next job wish as the highest active prioritaet plus
    ''' one. Example: active priorities 1, 2 and 3 give 4. With no active rows, Rows(0) throws
    ''' inside the inner Try and the result is 1. A failed query also gives 1.
    ''' </summary>
    Public Function Get_Last_Schulerberuf_Priority_By_Schuler(ByVal Schuelernr As Integer) As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT top 1 prioritaet from schuelerberuf where aktiv=1 and schuelernr=" + Schuelernr.ToString + " order by prioritaet desc"

            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()
            Try
                Get_Last_Schulerberuf_Priority_By_Schuler = DataMng.Tables(0).Rows(0)(0) + 1
            Catch ex As Exception
                Get_Last_Schulerberuf_Priority_By_Schuler = 1
            End Try

        Catch ex As Exception
            Get_Last_Schulerberuf_Priority_By_Schuler = 1
        End Try

    End Function


    ''' <summary>
    ''' Returns the single student row for nr, an empty table if none exists, or Nothing on failure.
    ''' </summary>
    Public Function Get_Schueler_By_Schuelernr(ByVal nr As Integer) As DataTable

        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT SchuelerNr, KlasseNr, Name, Vorname, "
            stmt += "Bemerkung, Aktiv, Erstellt_am, Mutiert_am, Mutierer "
            stmt += "FROM Schueler "
            stmt += "where schuelernr=" + nr.ToString
            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Schueler_By_Schuelernr = DataMng.Tables(0)

        Catch ex As Exception
            Get_Schueler_By_Schuelernr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns all job wishes of one student, active and inactive, each with the Beruf Bezeichnung
    ''' in a column named Beruf. Because of the inner join, a wish whose BerufNr has no Beruf row is
    ''' left out. No ORDER BY is given, so callers cannot rely on priority order.
    ''' </summary>
    Public Function Get_Schuelerberuf(ByVal Schuelernr As Integer) As DataTable

        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT SchuelerBeruf.SchuelerBerufNr, SchuelerBeruf.SchuelerNr, SchuelerBeruf.BerufNr, SchuelerBeruf.Bemerkung, SchuelerBeruf.Aktiv, SchuelerBeruf.Erstellt_am, "
            stmt += "SchuelerBeruf.Mutiert_am, SchuelerBeruf.Mutierer, SchuelerBeruf.Prioritaet, Beruf.Bezeichnung AS Beruf FROM SchuelerBeruf INNER JOIN "
            stmt += "Beruf ON SchuelerBeruf.BerufNr = Beruf.Berufnr WHERE SchuelerBeruf.SchuelerNr = " + Schuelernr.ToString
            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Schuelerberuf = DataMng.Tables(0)

        Catch ex As Exception
            Get_Schuelerberuf = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calls the stored procedure verify_schueler and returns the first value of its result. Like
    ''' verify_klasse it has no Catch, so an empty result or a database error reaches the caller.
    ''' </summary>
    Public Function Verify_Schueler(ByVal schuelernr As Integer) As String
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "verify_schueler"
        cmd.Parameters.Add("@schuelernr", SqlDbType.Int)
        cmd.Parameters(0).Value = schuelernr

        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")
        OleDBConn.Close()

        Verify_Schueler = DataMng.Tables(0).Rows(0)(0)

    End Function

    ''' <summary>
    ''' Creates a web_user with provisorisch 1, aktiv 1 and an empty verifystring. Check_User
    ''' accepts only provisorisch 0, so the account cannot log in until provisorisch is cleared, for
    ''' example by User_Activation. Success returns -1 and failure returns 0; this differs from
    ''' Insert_Schueler, where -1 means failure.
    ''' </summary>
    Public Function Insert_Web_User(ByVal Username As String, ByVal password As String, ByVal usertype As Integer, ByVal firmanr As Integer, ByVal lehrernr As Integer) As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            ' Username, password and the timestamp are parameters. usertype, firmanr and lehrernr
            ' are integers and are written into the text directly.
            stmt = "Insert into web_user (username, passwort, usertype, provisorisch, firmanr, lehrernr, erstellt_am, mutiert_am, aktiv, verifystring) values ("
            stmt += "@username,"
            stmt += "@passwort,"
            stmt += usertype.ToString + ","
            stmt += "1,"
            stmt += firmanr.ToString + ","
            stmt += lehrernr.ToString + ","
            stmt += "@jetzt,"
            stmt += "@jetzt,"
            stmt += "1,'')"
            cmd.Parameters.AddWithValue("@jetzt", Now)
            cmd.Parameters.AddWithValue("@username", If(Username, ""))
            cmd.Parameters.AddWithValue("@passwort", If(password, ""))
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Web_User = -1
        Catch ex As Exception
            Insert_Web_User = 0
        End Try

    End Function

    ''' <summary>
    ''' Looks up a login among accounts that are active and no longer provisional, comparing
    ''' username and passwort as stored. Returns eintragnr of the first matching row, or -1 when
    ''' nothing matches. Database errors are not caught.
    ''' </summary>
    Public Function Check_User(ByVal Userid As String, ByVal UserPassword As String) As Integer
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "Select eintragnr from web_user where provisorisch=0 and aktiv=1 and username=@username and passwort=@passwort"
        cmd.Parameters.AddWithValue("@username", If(Userid, ""))
        cmd.Parameters.AddWithValue("@passwort", If(UserPassword, ""))
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")

        If DataMng.Tables(0).Rows.Count = 0 Then
            Check_User = -1
        Else
            Check_User = DataMng.Tables(0).Rows(0)(0)
        End If

        cmd.Dispose()
        OleDBConn.Close()
        DataMng.Dispose()
    End Function

    ''' <summary>
    ''' Activates an account by its verifystring. Returns False when no row carries that key or the
    ''' first matching row is already non-provisional. Otherwise it clears provisorisch through
    ''' UpdateTable and returns True. That True does not depend on whether UpdateTable succeeded.
    ''' </summary>
    Public Function User_Activation(ByVal key As String) As Boolean
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "Select * from web_user where verifystring=@key"
        cmd.Parameters.AddWithValue("@key", If(key, ""))
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")
        OleDBConn.Close()

        If DataMng.Tables(0).Rows.Count = 0 Then
            User_Activation = False
        ElseIf DataMng.Tables(0).Rows(0)("Provisorisch") = False Then
            User_Activation = False
        Else
            ' The row key is read positionally as column 0 of "Select *", so this requires
            ' Eintragnr to be the first column of web_user. The resulting statement is "Update
            ' web_user set provisorisch=0 where Eintragnr = n".
            UpdateTable("web_user", "provisorisch", "0", False, "Eintragnr", CInt(DataMng.Tables(0).Rows(0)(0)))
            User_Activation = True
        End If
    End Function

    ''' <summary>
    ''' Returns Firmanr, lehrernr and usertype of one account as a table with one row, or no rows
    ''' for an unknown number. Errors propagate to the caller.
    ''' </summary>
    Public Function Get_UserUsertype(ByVal Eintragnr As Integer) As DataTable
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "Select Firmanr, lehrernr, usertype from web_user where eintragnr = " + Eintragnr.ToString
        adp.SelectCommand = cmd
        ' DataSet erstellen und befüllen 
        adp.Fill(DataMng, "Daten")

        cmd.Dispose()
        OleDBConn.Close()
        DataMng.Dispose()
        Get_UserUsertype = DataMng.Tables(0)
    End Function

    Public Function UpdateTable(ByVal Tablename As String, ByVal Fieldname As String, ByVal fieldvalue As String, ByVal stringvalue As Boolean, ByVal KeyField As String, ByVal KeyValue As Integer) As Boolean
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Update " + Tablename + " set " + Fieldname + "="
            If stringvalue Then
                stmt += "@fieldvalue"
                cmd.Parameters.AddWithValue("@fieldvalue", If(fieldvalue, ""))
            Else
                ' Example: ("web_user", "provisorisch", "0", False, "Eintragnr", 12) builds
                ' "Update web_user set provisorisch=0 where Eintragnr = 12".
                stmt += fieldvalue
            End If
            stmt += " where " + KeyField + " = " + KeyValue.ToString
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            UpdateTable = True
        Catch ex As Exception
            UpdateTable = False
        End Try

    End Function

    ''' <summary>
    ''' Formats a date as a four-digit year, month, day, a space and a 24-hour time, all
    ''' zero-padded. The result is a sortable text form that carries no culture-specific separators.
    ''' </summary>
    Public Function ConvertDate(ByVal indate As Date) As String
        ConvertDate = Format(indate, "yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Inserts a row that holds only the key, both timestamps, mutierer 1 and aktiv 1. The key is
    ''' the next value from Get_LastKey (current maximum plus one). On an empty table Get_LastKey
    ''' yields 0, which is also this function's failure value, so a 0 result does not by itself tell
    ''' the two cases apart.
    ''' </summary>
    Public Function Insert_new_record(ByVal Tablename As String, ByVal Keyfield As String) As Integer
        Dim newkey As Integer
        newkey = Get_LastKey(Tablename, Keyfield)
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert " + Tablename + "(" + Keyfield + ",erstellt_am,mutiert_am, mutierer, aktiv) values(" + newkey.ToString + ",@jetzt,@jetzt,1,1)"
            cmd.Parameters.AddWithValue("@jetzt", Now)
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_new_record = newkey
        Catch ex As Exception
            Insert_new_record = 0
        End Try


    End Function

    ''' <summary>
    ''' Lists the reserved places for one Beruf. These are active Zuteilung rows whose SchuelerBeruf
    ''' is also active, each with the student name, the Beruf, the wish priority and the Zeiten
    ''' Bezeichnung. A query error is shown in a message box instead of being thrown.
    ''' </summary>
    Public Function Get_Reservierte_Plaetze(ByVal Berufnr As Integer) As DataTable
        Dim stmt As String

        stmt = "SELECT Schueler.SchuelerNr,Schueler.Name +' '+ Schueler.Vorname AS Schueler_Name,   Beruf.Bezeichnung,  SchuelerBeruf.Prioritaet, Zeiten.Bezeichnung as Zeit "
        stmt += " FROM Zuteilung INNER JOIN SchuelerBeruf ON (Zuteilung.SchuelerBerufNr = SchuelerBeruf.SchuelerBerufNr) INNER JOIN Schueler ON (SchuelerBeruf.SchuelerNr = Schueler.SchuelerNr) "
        stmt += "  INNER JOIN Zeiten ON (Zuteilung.Zeitnr = Zeiten.ZeitNr) INNER JOIN Beruf ON (SchuelerBeruf.BerufNr = Beruf.Berufnr) "
        stmt += "WHERE zuteilung.aktiv=1 and schuelerberuf.aktiv=1 and schuelerberuf.berufnr = " + Berufnr.ToString


        Dim DataMng As New DataSet
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        Dim cmd As New SqlCommand()
        Dim adp As New SqlDataAdapter("", OleDBConn)
        cmd.Connection = OleDBConn
        Try
            DataMng.Tables.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = stmt
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Reserviert ")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        OleDBConn.Close()
        Get_Reservierte_Plaetze = DataMng.Tables(0)

    End Function


    ''' <summary>
    ''' Computes the places still open for one Beruf. It loads the active FirmaBeruf offers and the
    ''' active allocations for them. Each allocation matching an offer on FirmaBerufNr, ZeitNr and
    ''' Ansprechpartnernr lowers that offer's Anzahl by one, and offers left at 0 are dropped. For
    ''' each remaining offer it then loads firma, time and contact details and sets Anzahl to the
    ''' places left. Example: an offer of 3 with two matching allocations appears once with Anzahl
    ''' 1.
    ''' </summary>
    Public Function Get_Freie_Plätze(ByVal Berufnr As Integer) As DataTable
        Dim DataMng As New DataSet
        Dim AngebotTable As New DataTable
        Dim ZugeteiltTable As DataTable
        Dim stmt As String
        stmt = "Select * from FirmaBeruf where aktiv=1 and Berufnr=" + Berufnr.ToString

        Dim OleDBConn As New System.Data.SqlClient.SqlConnection

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        Dim cmd As New SqlCommand()
        Dim adp As New SqlDataAdapter("", OleDBConn)
        cmd.Connection = OleDBConn
        Try
            DataMng.Tables.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = stmt
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Angebot")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' AngebotTable keeps referring to this DataTable even after the next Tables.Clear removes
        ' it from the DataSet, so its rows stay usable.
        AngebotTable = DataMng.Tables(0)


        '  nun alle Plätze die Zugeteilt sind
        ZugeteiltTable = New DataTable
        stmt = "SELECT  Zuteilung.*, FirmaBeruf.FirmaBerufnr FROM zuteilung INNER JOIN firmaberuf ON (zuteilung.firmaberufnr = firmaberuf.FirmaBerufNr) " & _
                " WHERE zuteilung.aktiv = 1 AND  firmaberuf.berufnr=" + Berufnr.ToString

        Try
            ' Clearing before each Fill keeps the freshly filled table at index 0, which the
            ' Tables(0) read after the Fill depends on.
            DataMng.Tables.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = stmt
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Zugeteilt")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ZugeteiltTable = DataMng.Tables(0)

        'Nun berechnen:
        For Each Zdr As DataRow In ZugeteiltTable.Rows
            For Each Adr As DataRow In AngebotTable.Rows
                If Zdr("FirmaBerufNr") = Adr("Firmaberufnr") Then
                    ' Zuteilung.* must supply ZeitNr and Ansprechpartnernr columns, since an
                    ' allocation counts against an offer only when all three fields agree.
                    If Zdr("ZeitNr") = Adr("Zeitnr") Then
                        If Zdr("Ansprechpartnernr") = Adr("Ansprechpartnernr") Then
                            Adr("Anzahl") = Adr("Anzahl") - 1
                        End If
                    End If
                End If
            Next
        Next
        For Each Adr As DataRow In AngebotTable.Rows
            ' Only an exact 0 drops an offer. If more allocations match than the offer has places,
            ' Anzahl becomes negative and the offer stays in the result.
            If Adr("Anzahl") = 0 Then Adr.Delete()
        Next
        ' Delete only marks rows that came from Fill, which is why deleting inside the loop above
        ' does not break the enumeration. AcceptChanges then removes the marked rows, so the next
        ' loop never reads fields of a deleted row.
        AngebotTable.AcceptChanges()

        '  nun die übrigen ermitteln
        Dim RestTable As New DataTable
        Dim firstloop As Boolean = True

        For Each Adr As DataRow In AngebotTable.Rows
            ' The literal 0 AS Anzahl only reserves the column; the loop below overwrites it with
            ' the remaining count of the matching offer.
            stmt = "SELECT Firma.FirmaNr,Firma.NameZ1,FirmaBeruf.ZeitNr, firmaberuf.firmaberufnr,Zeiten.Bezeichnung, 0 as Anzahl, Ansprechpartner.AnsprechpartnerNr, " & _
                    " Ansprechpartner.Name +' ' + Ansprechpartner.Vorname As Ansprechpartner FROM Firma INNER JOIN FirmaBeruf ON (Firma.FirmaNr = FirmaBeruf.FirmaNr)"
            stmt += "   INNER JOIN Zeiten ON (FirmaBeruf.ZeitNr = Zeiten.ZeitNr) INNER JOIN Ansprechpartner ON (Firma.FirmaNr = Ansprechpartner.FirmaNr) where firmaberuf.firmaberufnr=" + Adr("FirmaBerufnr").ToString + " and ansprechpartner.ansprechpartnernr=" + Adr("Ansprechpartnernr").ToString
            Try
                DataMng.Tables.Clear()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = stmt
                adp.SelectCommand = cmd
                adp.Fill(DataMng, "Angebot")

            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' The first result is copied whole so that RestTable takes over its columns. Later
            ' results are added row by row, matching columns by name. If no offer remains,
            ' RestTable stays an empty table without columns.
            If firstloop Then
                RestTable = DataMng.Tables(0).Copy
                firstloop = False
            Else
                'einzelnes Rowobject übertragen
                For Each R As DataRow In DataMng.Tables(0).Rows

                    Dim newrow = RestTable.NewRow
                    For Each column As DataColumn In RestTable.Columns
                        newrow(column.ColumnName) = R(column.ColumnName)
                    Next
                    RestTable.Rows.Add(newrow)


                Next

            End If
            '  nun ermittelte Anzahl einsetzen
            For Each ergZeile As DataRow In RestTable.Rows
                ' Only rows of the current offer are changed. Rows appended earlier already hold
                ' their own counts.
                If ergZeile("FirmaBerufnr") = Adr("FirmaBerufnr") Then
                    ergZeile("Anzahl") = Adr("Anzahl")
                End If
            Next
        Next
        OleDBConn.Close()
        Get_Freie_Plätze = RestTable

    End Function

    ''' <summary>
    ''' Records one allocation linking a job wish to an offer, along with the user who made it.
    ''' Every other column is left to the table's defaults. Returns False on any failure.
    ''' </summary>
    Public Function Insert_Zuteilung(ByVal Schuelerberufnr As Integer, Firmaberufnr As Integer, ByVal usernr As Integer) As Boolean
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "insert zuteilung (firmaberufnr, schuelerberufnr, mutierer) values(" + Firmaberufnr.ToString + "," + Schuelerberufnr.ToString + "," + usernr.ToString + ")"

            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Zuteilung = True
        Catch ex As Exception
            Insert_Zuteilung = False
        End Try


    End Function

    ''' <summary>
    ''' Runs the stored procedure dbo.zuteilung_durchfuehren with the given typ. No result set is
    ''' read, and "" is returned once it completes; any database error propagates to the caller.
    ''' </summary>
    Public Function Zuteilen(ByVal typ As Integer) As String

        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "dbo.zuteilung_durchfuehren"
        cmd.Parameters.Add("@typ", SqlDbType.Int)
        cmd.Parameters(0).Value = typ
        cmd.ExecuteNonQuery()
        OleDBConn.Close()
        Zuteilen = ""
    End Function
    ''' <summary>
    ''' Returns the Inhalt column of the optionen row with that number. "" is returned when the row
    ''' is missing or the query fails.
    ''' </summary>
    Public Function Get_Option(ByVal onr As Integer) As String
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * from optionen where optionnr=" + onr.ToString
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Daten")
            OleDBConn.Close()
            Get_Option = DataMng.Tables(0).Rows(0)("Inhalt")

        Catch ex As Exception
            Get_Option = ""
        End Try


    End Function

    ''' <summary>
    ''' Creates a web_dokumenttexte row with empty beschreibung and rtf, then returns its number,
    ''' read back through Get_Last_Dokument as the highest eintragnr. Returns -1 if the insert
    ''' fails. Save_rtf can then fill the content of that row.
    ''' </summary>
    Public Function Insert_Dokument(ByVal bezeichnung As String) As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into web_dokumenttexte (Bezeichnung, beschreibung, aktiv,erstellt_am,mutiert_am, mutierer, rtf) values(@bezeichnung,'',1,getdate(),getdate(),1,'')"
            cmd.Parameters.AddWithValue("@bezeichnung", If(bezeichnung, ""))
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            Insert_Dokument = Get_Last_Dokument()
        Catch ex As Exception
            Insert_Dokument = -1
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest eintragnr of web_dokumenttexte, or 0 when the table is empty or the
    ''' query fails.
    ''' </summary>
    Public Function Get_Last_Dokument() As Integer
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            Dim stmt As String = ""
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "SELECT top 1 eintragnr "
            stmt += "FROM web_dokumenttexte "
            stmt += "ORDER BY eintragnr desc"

            adp.SelectCommand.CommandText = stmt
            adp.Fill(DataMng, "Daten")

            cmd.Dispose()
            OleDBConn.Close()

            Get_Last_Dokument = CInt(DataMng.Tables(0).Rows(0)(0))

        Catch ex As Exception
            Get_Last_Dokument = 0
        End Try
    End Function

    ''' <summary>
    ''' Stores a file into the web_dokumenttexte row with EintragNr NrEintrag. The file's bytes go
    ''' to column 3, the RTF text to column 8 and the current time to column 6. The text comes from
    ''' irtf, or from reading the file when irtf is "". Returns "" on success, Nothing when the row
    ''' does not exist, and the string "False" after an exception.
    ''' </summary>
    Public Function Save_rtf(ByVal NrEintrag As Integer, ByVal Filename As String, ByVal irtf As String) As String
        Dim rtf As String
        If irtf = "" Then
            rtf = GetFileContents(Filename)
        Else
            rtf = irtf
        End If

        Dim Dbcon As New SqlClient.SqlConnection
        ' The adapter's select statement is also the template from which the SqlCommandBuilder
        ' below derives the update statement used by Update.
        Dim Dbcmd As New SqlClient.SqlDataAdapter("select * from Web_Dokumenttexte where EintragNr = " + Str(NrEintrag), Dbcon)
        Dim DbcmdBuilder As New SqlClient.SqlCommandBuilder(Dbcmd)
        Dim Dbds As New DataSet

        'Lesen ins Byte-Array und dann in die Datenbank

        Dim fs As New System.IO.FileStream(Filename, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
        ' A Visual Basic array bound is the upper index, so a file of 100 bytes gives indices 0 to
        ' 100. The stored value is one byte longer than the file, and its last byte stays 0.
        Dim BA1(fs.Length) As Byte 'Array
        fs.Read(BA1, 0, fs.Length)
        fs.Close()

        Try
            Dbcon.ConnectionString = Connectionstring
            Dbcon.Open()
            Dbcmd.Fill(Dbds, "RichFile")
            If Dbds.Tables(0).Rows.Count = 0 Then
                MsgBox("Datei kann nicht gespeichert werden.", MsgBoxStyle.Critical)
                Exit Function
            Else
                ' The columns are addressed by position in "select *", so these indexes depend on
                ' the column order of Web_Dokumenttexte.
                With Dbds.Tables(0).Rows(0)

                    .Item(3) = BA1
                    .Item(8) = rtf
                    .Item(6) = Now

                    'simulate modify
                    Dbcmd.Update(Dbds, "RichFile")
                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Save_rtf = False
            Exit Function
        Finally
            Dbcon.Close()
        End Try

        fs = Nothing
        DbcmdBuilder = Nothing
        Dbds = Nothing
        Dbcmd = Nothing


        Dbcon.Close()
        Dbcon = Nothing
        Save_rtf = ""
    End Function
    ''' <summary>
    ''' Returns the text in column 8 of the web_dokumenttexte row, or a fixed message when the row
    ''' does not exist. On an exception it shows the message in a box and returns the box result
    ''' converted to a String.
    ''' </summary>
    Public Function Get_rtf(ByVal NrEintrag As Integer, filename As String) As String
        Dim Dbcon As New SqlClient.SqlConnection
        Dim Dbcmd As New SqlClient.SqlDataAdapter("select * from Web_Dokumenttexte where EintragNr = " + Str(NrEintrag), Dbcon)
        Dim DbcmdBuilder As New SqlClient.SqlCommandBuilder(Dbcmd)
        Dim Dbds As New DataSet
        Dim row As DataRow

        Try
            Dbcon.ConnectionString = Connectionstring
            Dbcon.Open()
            Dbcmd.Fill(Dbds, "RichFile")
            Dbcon.Close()
            If Dbds.Tables(0).Rows.Count = 0 Then
                Return "Datei kann nicht gelesen werden."
            Else

                row = Dbds.Tables(0).Rows(0)
                Return row.Item(8)
            End If

        Catch ex As Exception
            Return MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reads a whole text file into a string. On failure it writes the exception message into
    ''' ErrInfo and returns Nothing, because that path never sets a return value.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, _
           Optional ByRef ErrInfo As String = "") As String

        Dim strContents As String
        Dim objReader As System.IO.StreamReader

        Try
            'create instance of file 
            objReader = New System.IO.StreamReader(FullPath)
            strContents = objReader.ReadToEnd()
            objReader.Close()
            Return strContents
        Catch Ex As Exception
            ErrInfo = Ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Works like Save_rtf against the Richtext table: bytes go to column 1 and text to column 2,
    ''' and no timestamp is set. The return values match Save_rtf's: "" on success, Nothing for a
    ''' missing row, "False" after an exception.
    ''' </summary>
    Public Function Save_Richtext(ByVal NrEintrag As Integer, ByVal Filename As String, ByVal irtf As String) As String
        Dim rtf As String
        If irtf = "" Then
            rtf = GetFileContents(Filename)
        Else
            rtf = irtf
        End If

        Dim Dbcon As New SqlClient.SqlConnection
        Dim Dbcmd As New SqlClient.SqlDataAdapter("select * from Richtext where EintragNr = " + Str(NrEintrag), Dbcon)
        Dim DbcmdBuilder As New SqlClient.SqlCommandBuilder(Dbcmd)
        Dim Dbds As New DataSet

        'Lesen ins Byte-Array und dann in die Datenbank

        Dim fs As New System.IO.FileStream(Filename, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
        ' As in Save_rtf, the array is one element longer than the file; Get_Richtext writes back
        ' exactly the file's original length.
        Dim BA1(fs.Length) As Byte 'Array
        fs.Read(BA1, 0, fs.Length)
        fs.Close()

        Try
            Dbcon.ConnectionString = Connectionstring
            Dbcon.Open()
            Dbcmd.Fill(Dbds, "RichFile")
            If Dbds.Tables(0).Rows.Count = 0 Then
                MsgBox("Datei kann nicht gespeichert werden.", MsgBoxStyle.Critical)
                Exit Function
            Else
                With Dbds.Tables(0).Rows(0)

                    .Item(1) = BA1
                    .Item(2) = rtf

                    'simulate modify
                    Dbcmd.Update(Dbds, "RichFile")
                End With
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Save_Richtext = False
            Exit Function
        Finally
            Dbcon.Close()
        End Try

        fs = Nothing
        DbcmdBuilder = Nothing
        Dbds = Nothing
        Dbcmd = Nothing


        Dbcon.Close()
        Dbcon = Nothing
        Save_Richtext = ""
    End Function
    ''' <summary>
    ''' Writes the byte column 1 of the Richtext row into filename, replacing any existing file, and
    ''' returns the path. A missing row returns a fixed message, and an exception returns the
    ''' message box result as a String.
    ''' </summary>
    Public Function Get_Richtext(ByVal NrEintrag As Integer, filename As String) As String
        Dim Dbcon As New SqlClient.SqlConnection
        Dim Dbcmd As New SqlClient.SqlDataAdapter("select * from Richtext where EintragNr = " + Str(NrEintrag), Dbcon)
        Dim DbcmdBuilder As New SqlClient.SqlCommandBuilder(Dbcmd)
        Dim Dbds As New DataSet
        Dim row As DataRow
        Dim BA1() As Byte, FSize As Long
        Dim fs As System.IO.FileStream

        Try
            Dbcon.ConnectionString = Connectionstring
            Dbcon.Open()
            Dbcmd.Fill(Dbds, "RichFile")
            Dbcon.Close()
            If Dbds.Tables(0).Rows.Count = 0 Then

                Return "Datei kann nicht gelesen werden."
            Else

                row = Dbds.Tables(0).Rows(0)
                BA1 = row.Item(1)
                ' UBound is the stored length minus one. The extra 0 byte added by Save_Richtext
                ' is therefore dropped. Example: a 100-byte file was stored as 101 bytes, and 100
                ' bytes are written back.
                FSize = UBound(BA1)
                fs = New System.IO.FileStream(filename, IO.FileMode.Create, IO.FileAccess.Write)
                fs.Write(BA1, 0, FSize)
                fs.Close()
                fs = Nothing
                Return filename
            End If

        Catch ex As Exception
            Return MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SQL_Statement column of the Report row with that number, or "" when the row is
    ''' missing or the query fails.
    ''' </summary>
    Public Function Get_SQL_Statement(ByVal Reportnr As Integer) As String
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * from Report where Reportnr=" + Reportnr.ToString
            adp.SelectCommand = cmd
            ' DataSet erstellen und befüllen 
            adp.Fill(DataMng, "Daten")
            OleDBConn.Close()
            Get_SQL_Statement = DataMng.Tables(0).Rows(0)("SQL_Statement")
        Catch ex As Exception
            Get_SQL_Statement = ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the SQLScript column of the SQLAbfragen row with that number, or "" when the row is
    ''' missing or the query fails.
    ''' </summary>
    Public Function Get_SQLAbfrage_Statement(ByVal SQLNr As Integer) As String
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim DataMng As New DataSet
            DataMng.Tables.Clear()

            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim adp As New SqlDataAdapter("", OleDBConn)
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * from SQLAbfragen where sqlnr=" + SQLNr.ToString
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Daten")
            OleDBConn.Close()
            Get_SQLAbfrage_Statement = DataMng.Tables(0).Rows(0)("SQLScript")
        Catch ex As Exception
            Get_SQLAbfrage_Statement = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds a report file path as pfad, a backslash, column 1 of the Report row, and ".frx".
    ''' Example: pfad "reports" and a column value "Liste" give "reports\Liste.frx". Only the path
    ''' is built; the file itself is not checked. "" is returned when the row is missing or the
    ''' query fails.
    ''' </summary>
    Public Function Get_RptDatei(ByVal Auswertungnr As String, ByVal pfad As String, Optional ByVal fname As String = "") As String
        'Die Rptdatei i m Pfad pfad mit dem tabellennamen filename mit der Auswertungsnr AuswertungNr holen

        Dim Dbcon As New SqlClient.SqlConnection
        ' Auswertungnr is a String that is converted to a number for Str. Str puts a leading space
        ' before non-negative numbers, which is harmless inside the where clause. This line runs
        ' before the Try, so a non-numeric value throws to the caller.
        Dim Dbcmd As New SqlClient.SqlDataAdapter("select * from Report where Reportnr = " + Str(Auswertungnr), Dbcon)
        Dim DbcmdBuilder As New SqlClient.SqlCommandBuilder(Dbcmd)
        Dim Dbds As New DataSet
        Dim row As DataRow
        Dim rptdatei As String = ""
        '   Zuerst Pfad und Filename für frx erstellen
        Try
            Dbcon.ConnectionString = Connectionstring
            Dbcon.Open()
            Dbcmd.Fill(Dbds, "RptFile")
            Dbcon.Close()

            row = Dbds.Tables(0).Rows(0)
            rptdatei = pfad + "\" + row.Item(1).ToString + ".frx"

            Return rptdatei

        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Inserts an empty web_lehrer row without a key value, so the table itself must generate
    ''' Lehrernr. The new number is passed back through the ByRef argument. Returns False on any
    ''' failure, and keyvalue is then left unchanged.
    ''' </summary>
    Public Function Insert_Lehrer(ByRef keyvalue As Integer) As Boolean
        Try
            Dim OleDBConn As New System.Data.SqlClient.SqlConnection
            Dim stmt As String = ""
            OleDBConn.ConnectionString = Connectionstring
            OleDBConn.Open()
            ' SQL-Statement definieren, Command-Objekt erstellen
            Dim cmd As New SqlCommand()
            cmd.Connection = OleDBConn
            cmd.CommandType = CommandType.Text

            stmt = "Insert into web_lehrer (aktiv, erstellt_am, mutiert_am, mutierer) values(1,getdate(),getdate(),1)"
            cmd.CommandText = stmt
            cmd.ExecuteNonQuery()

            cmd.Dispose()
            OleDBConn.Close()
            ' Get_LastKey returns the highest Lehrernr plus one, so subtracting one gives the
            ' highest number, normally the row just inserted. Example: newest Lehrernr 12 gives
            ' 13, then 12.
            Dim nk As Integer = Get_LastKey("web_lehrer", "Lehrernr")
            nk = nk - 1 'Die Funktion Get_Lastkey gibt einen um eins erhöhten kWert zurück
            keyvalue = nk
            Insert_Lehrer = True
        Catch ex As Exception
            Insert_Lehrer = False
        End Try

    End Function

    ''' <summary>
    ''' Calls the stored procedure dbo.SP_Web_Statistik with year, description and user, and returns
    ''' "" once it completes. Jahr arrives as a String and is converted when the parameter value is
    ''' sent, so a non-numeric year fails at execution. Errors are not caught.
    ''' </summary>
    Public Function Statistikdaten_Speichern(ByVal Jahr As String, ByVal Bezeichnung As String, ByVal userid As Integer) As String

        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "dbo.SP_Web_Statistik"
        cmd.Parameters.Add("@jahr", SqlDbType.Int)
        cmd.Parameters.Add("@Beschreibung", SqlDbType.VarChar)
        cmd.Parameters.Add("@Mutierer", SqlDbType.Int)

        cmd.Parameters(0).Value = Jahr
        cmd.Parameters(1).Value = Bezeichnung
        cmd.Parameters(2).Value = userid
        cmd.ExecuteNonQuery()
        OleDBConn.Close()
        Statistikdaten_Speichern = ""
    End Function
    ''' <summary>
    ''' Returns number and beschreibung of the active statistics entries, newest first by
    ''' erstellt_am. A query error is shown in a message box instead of being thrown.
    ''' </summary>
    Public Function Get_Webstatistik_Data() As DataTable
        Dim DataMng As New DataSet
        Dim mastStmt As String

        mastStmt = "Select Webstatistiknr,beschreibung from webstatistik where aktiv=1 order by erstellt_am desc"


        Dim OleDBConn As New System.Data.SqlClient.SqlConnection

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        Dim cmd As New SqlCommand()
        Dim adp As New SqlDataAdapter("", OleDBConn)
        cmd.Connection = OleDBConn
        Try
            DataMng.Tables.Clear()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = mastStmt
            adp.SelectCommand = cmd
            adp.Fill(DataMng, "Daten")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        OleDBConn.Close()

        Return DataMng.Tables(0)

    End Function

    ''' <summary>
    ''' Removes a statistics entry only logically by setting aktiv to 0, so Get_Webstatistik_Data no
    ''' longer lists it. The result is never assigned, so callers always receive Nothing.
    ''' </summary>
    Public Function Delete_Webstatistik(ByVal WebStatNr As Integer) As DataTable
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet

        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text

        cmd.CommandText = "update webstatistik set aktiv=0 where webstatistiknr=" + WebStatNr.ToString
        cmd.ExecuteNonQuery()
        OleDBConn.Close()

    End Function

    ''' <summary>
    ''' Clears the firma table and web_user rows with usertype 2, then the contacts and offers. Each
    ''' step is a separate statement without a transaction. TRUNCATE TABLE is refused by SQL Server
    ''' while a foreign key references the table, and that error stops the remaining steps.
    ''' </summary>
    Public Sub Delete_Firmen()
        Exec_Query("Truncate table dbo.firma")
        Exec_Query("Delete from web_user where usertype=2")
        ' Delete_Ansprechpartner already truncates firmaberuf, so Delete_Angebot below repeats it
        ' on an empty table without changing anything.
        Delete_Ansprechpartner()
        Delete_Angebot()
    End Sub
    ''' <summary>
    ''' Clears the contacts and, through Delete_Angebot, all offers as well.
    ''' </summary>
    Public Sub Delete_Ansprechpartner()
        Exec_Query("Truncate table dbo.ansprechpartner")
        Delete_Angebot()
    End Sub
    Public Sub Delete_Angebot()
        Exec_Query("Truncate Table dbo.firmaberuf")

    End Sub

    ''' <summary>
    ''' Clears web_lehrer and the web_user rows with usertype 3.
    ''' </summary>
    Public Sub Delete_Lehrer()
        Exec_Query("Truncate Table dbo.web_lehrer")
        Exec_Query("Delete from web_user where usertype=3")

    End Sub

    Public Sub Delete_Klasse()
        Exec_Query("Truncate Table dbo.klasse")

    End Sub

    ''' <summary>
    ''' Clears students first, then their job wishes, as two independent statements.
    ''' </summary>
    Public Sub Delete_Schueler()
        Exec_Query("Truncate Table dbo.Schueler")
        Exec_Query("Truncate Table dbo.schuelerberuf")
    End Sub

    Public Sub Delete_Zuteilung()
        Exec_Query("Truncate Table dbo.Zuteilung")
    End Sub

    ''' <summary>
    ''' Runs one statement without parameters and discards any result. Exceptions reach the caller,
    ''' which also stops the Delete methods above at the failing step.
    ''' </summary>
    Public Sub Exec_Query(ByVal sql As String)
        Dim OleDBConn As New System.Data.SqlClient.SqlConnection
        Dim DataMng As New DataSet
        DataMng.Tables.Clear()

        OleDBConn.ConnectionString = Connectionstring
        OleDBConn.Open()
        ' SQL-Statement definieren, Command-Objekt erstellen
        Dim adp As New SqlDataAdapter("", OleDBConn)
        Dim cmd As New SqlCommand()
        cmd.Connection = OleDBConn
        cmd.CommandType = CommandType.Text

        cmd.CommandText = sql
        cmd.ExecuteNonQuery()
        OleDBConn.Close()
    End Sub

End Class
