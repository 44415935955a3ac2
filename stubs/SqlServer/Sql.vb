' Part of the SQL Server stand-in: translates T-SQL to SQLite, runs it, and writes the results as
' TDS tokens (column metadata, rows, DONE, ERROR).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Sql
    Private Const Ignore As RegexOptions = RegexOptions.IgnoreCase
    Private ReadOnly Literal As New Regex("('(?:[^']|'')*')")
    ''' <summary>The server's collation, Latin1_General CI_AS: LCID 0x409, flags, sort id.</summary>
    Friend ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    ''' <summary>The T-SQL forms that SolviRex uses, in SQLite's words; string literals stay as they are.</summary>
    Function Translate(ByVal statement As String) As String
        Dim parts = Literal.Split(statement)
        Dim limit = ""
        For i = 0 To parts.Length - 1 Step 2
            Dim s = parts(i)
            If i = 0 Then
                ' Only a TOP at the very start of the statement becomes a LIMIT, appended after
                ' the whole statement. A TOP in a subquery or with PERCENT, which SQL Server
                ' accepts, passes through untranslated.
                Dim top = Regex.Match(s, "^\s*SELECT\s+TOP\s+(\d+)\s", Ignore)
                If top.Success Then
                    s = "SELECT " & s.Substring(top.Length)
                    limit = " LIMIT " & top.Groups(1).Value
                End If
                s = Regex.Replace(s, "^\s*INSERT\s+(?!INTO\b)", "INSERT INTO ", Ignore)
                s = Regex.Replace(s, "^\s*TRUNCATE\s+TABLE\b", "DELETE FROM", Ignore)
            End If
            s = Regex.Replace(s, "\bdbo\.", "", Ignore)
            s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", Ignore)
            s = Regex.Replace(s, "\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", Ignore)
            s = Regex.Replace(s, "\(\s*max\s*\)", "", Ignore)
            s = Regex.Replace(s, "\bwith\s*\(\s*updlock\s*\)", "", Ignore)
            ' + beside a string literal joins strings
            If i > 0 Then s = Regex.Replace(s, "^\s*\+", " ||")
            If i < parts.Length - 1 Then s = Regex.Replace(s, "\+\s*$", "|| ")
            parts(i) = s
        Next
        Return String.Concat(parts) & limit
    End Function

    ''' <summary>The statements of a batch, split at semicolons outside string literals.</summary>
    Function Statements(ByVal batch As String) As List(Of String)
        Dim result As New List(Of String) From {""}
        Dim parts = Literal.Split(batch)
        For i = 0 To parts.Length - 1
            Dim pieces = If(i Mod 2 = 1, {parts(i)}, parts(i).Split(";"c))
            result(result.Count - 1) &= pieces(0)
            result.AddRange(pieces.Skip(1))
        Next
        Return result.Where(Function(s) s.Trim() <> "").ToList()
    End Function

    ''' <summary>Loads schema.sql into a new database: tables, CREATE PROCEDURE and CREATE TRIGGER
    ''' batches between GO lines.</summary>
    Sub LoadSchema(ByVal schema As String)
        Exec("CREATE TABLE sqlserver_procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)")
        For Each batch In Regex.Split(Regex.Replace(schema, "--[^\r\n]*", ""), "^\s*GO\s*$", RegexOptions.Multiline Or Ignore)
            Dim proc = Regex.Match(batch, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:dbo\.)?(\w+)(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or Ignore)
            Dim trigger = Regex.Match(batch, "^\s*CREATE\s+TRIGGER\s+(\w+)\s+ON\s+(?:dbo\.)?(\w+)\s+(?:AFTER|FOR)\s+(\w+)\s+AS\b(.*)$", RegexOptions.Singleline Or Ignore)
            If proc.Success Then
                Exec("INSERT INTO sqlserver_procedures VALUES (@p0, @p1)", proc.Groups(1).Value, proc.Groups(3).Value)
            ElseIf trigger.Success Then
                ' The trigger becomes a SQLite FOR EACH ROW trigger, firing once per row. SQL
                ' Server's AFTER triggers fire once per statement and see inserted and deleted
                ' tables, and those names are not translated to NEW or OLD here.
                Exec(String.Format("CREATE TRIGGER {0} AFTER {2} ON {1} FOR EACH ROW BEGIN {3}; END", trigger.Groups(1).Value,
                                   trigger.Groups(2).Value, trigger.Groups(3).Value, String.Join("; ", Statements(trigger.Groups(4).Value).Select(AddressOf Translate))))
            Else
                Statements(batch).ForEach(Sub(s) Exec(Translate(s)))
            End If
        Next
        ' SQL Server turns text written to a datetime column into a date: keep such columns in one form.
        For Each table In Query("SELECT name FROM sqlite_master WHERE type = 'table'")
            Dim columns = Query("SELECT name FROM pragma_table_info(@p0) WHERE type LIKE '%date%'", table)
            If columns.Count = 0 Then Continue For
            Dim assignments = String.Join(", ", columns.Select(Function(c) String.Format("[{0}] = sqldatum([{0}])", c)))
            For Each action In {"INSERT", "UPDATE"}
                Exec(String.Format("CREATE TRIGGER [{0}_{1}_datum] AFTER {1} ON [{0}] BEGIN UPDATE [{0}] SET {2} WHERE rowid = NEW.rowid; END", table, action, assignments))
            Next
        Next
    End Sub

    Private Function Command(ByVal statement As String, ByVal values As Object()) As SqliteCommand
        Dim cmd = Program.Db.CreateCommand()
        cmd.CommandText = statement
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    Private Sub Exec(ByVal statement As String, ParamArray values As Object())
        Using cmd = Command(statement, values)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Query(ByVal statement As String, ParamArray values As Object()) As List(Of String)
        Dim result As New List(Of String)
        Using cmd = Command(statement, values), r = cmd.ExecuteReader()
            Do While r.Read()
                result.Add(r.GetString(0))
            Loop
        End Using
        Return result
    End Function

    ''' <summary>A date, or a date written as text, in the one form that datetime columns keep
    ''' (to 1/300 second, as SQL Server keeps it).</summary>
    Function NormalDate(ByVal value As Object) As Object
        Dim d As DateTime
        If TypeOf value Is DateTime Then
            d = CDate(value)
        ElseIf Not (TypeOf value Is String AndAlso ParseDate(CStr(value), d)) Then
            Return value
        End If
        Return d.Date.AddMilliseconds(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3) / 0.3).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Private Function ParseDate(ByVal text As String, ByRef d As DateTime) As Boolean
        ' Date text is accepted in invariant or German form, without regard to the session's
        ' language or DATEFORMAT settings that SQL Server uses to parse it.
        Return DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
               DateTime.TryParse(text, New CultureInfo("de-DE"), DateTimeStyles.None, d)
    End Function

    ''' <summary>Runs a batch (procedure Nothing), sp_executesql, or a stored procedure by name, and
    ''' writes its results, then the final DONE (or RETURNSTATUS and DONEPROC).</summary>
    Sub Run(ByVal w As BinaryWriter, ByVal batch As String, ByVal params As IDictionary(Of String, Object), ByVal procedure As String)
        Dim status = 0
        SyncLock Program.Gate
            Dim mark = w.BaseStream.Position
            Try
                If batch Is Nothing Then
                    Dim name = Regex.Replace(procedure, "^\[?dbo\]?\.|[\[\]]", "", Ignore)
                    Dim found = Query("SELECT body FROM sqlserver_procedures WHERE name = @p0", name)
                    If found.Count = 0 Then Throw New ArgumentException("Could not find stored procedure '" & name & "'.")
                    batch = found(0)
                End If
                ' SqlClient asks for schema and key information with these options around the statement.
                Dim fmtOnly = Regex.IsMatch(batch, "\bSET\s+FMTONLY\s+ON\b", Ignore)
                Dim browse = Regex.IsMatch(batch, "\bSET\s+NO_BROWSETABLE\s+ON\b", Ignore)
                batch = Regex.Replace(batch, "\bSET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\b", "", Ignore)
                ' Statements run even when FMTONLY was set, so data changes take effect and only
                ' the rows are dropped. SQL Server returns just the metadata without executing
                ' anything.
                For Each statement In Statements(batch)
                    mark = w.BaseStream.Position
                    Execute(w, Translate(statement), params, fmtOnly, browse, CByte(If(procedure Is Nothing, &HFD, &HFF)))
                Next
            Catch ex As Exception
                Console.Error.WriteLine(ex.Message & " -- " & batch)
                ' Every failure is reported as error 50000, state 1, class 16, whatever SQLite
                ' raised. SQL Server sends each error's own number and severity.
                w.BaseStream.SetLength(mark)
                ' ERROR: number, state, class 16, message, server, procedure, line
                Token(w, &HAA, BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CUShort(ex.Message.Length)),
                      Encoding.Unicode.GetBytes(ex.Message), Session.BVarChar("SolviRex"), {0}, BitConverter.GetBytes(1))
                status = 2
            End Try
        End SyncLock
        If procedure IsNot Nothing Then
            ' RETURNSTATUS is always 0 here, unlike SQL Server, which returns the value given by
            ' the procedure's RETURN statement.
            w.Write(CByte(&H79)) : w.Write(0)
        End If
        Done(w, CByte(If(procedure Is Nothing, &HFD, &HFE)), status, 0, 0)
    End Sub

    ''' <summary>A transaction manager request (begin 5, commit 7, rollback 8). From begin to end the
    ''' session holds the gate, so that no other session's statement comes between, as SQL Server's
    ''' locks keep them apart.</summary>
    Sub Transaction(ByVal w As BinaryWriter, ByVal request As Integer)
        If request = 5 Then
            Monitor.Enter(Program.Gate)
            Exec("BEGIN")
            Token(w, &HE3, {8, 8}, BitConverter.GetBytes(1L), {0}) ' ENVCHANGE: the new transaction
        Else
            Token(w, &HE3, {CByte(If(request = 7, 9, 10)), 0, 8}, BitConverter.GetBytes(1L)) ' ENVCHANGE: it ended
            EndTransaction(If(request = 7, "COMMIT", "ROLLBACK"))
        End If
        Done(w, &HFD, 0, 0, 0)
    End Sub

    ''' <summary>Ends the session's transaction, if it has one, and releases the gate.</summary>
    Sub EndTransaction(ByVal statement As String)
        If Not Monitor.IsEntered(Program.Gate) Then Return
        Exec(statement)
        Monitor.Exit(Program.Gate)
    End Sub

    ''' <summary>A token with a length: its type, the length of its parts, the parts.</summary>
    Sub Token(ByVal w As BinaryWriter, ByVal type As Byte, ParamArray parts As Byte()())
        Dim body = parts.SelectMany(Function(p) p).ToArray()
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Sub Done(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal command As Integer, ByVal count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub

    Private Enum Kind
        Int
        BigInt
        Bit
        DateTime
        Float
        Text
        Binary
    End Enum

    Private Sub Execute(ByVal w As BinaryWriter, ByVal statement As String, ByVal params As IDictionary(Of String, Object),
                        ByVal fmtOnly As Boolean, ByVal browse As Boolean, ByVal doneToken As Byte)
        Using cmd = Program.Db.CreateCommand()
            cmd.CommandText = statement
            For Each name In Regex.Matches(statement, "@\w+").Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                Dim value As Object = Nothing
                If params IsNot Nothing Then params.TryGetValue(name, value)
                cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
            Next
            Using r = cmd.ExecuteReader()
                If r.FieldCount = 0 Then
                    Done(w, doneToken, If(r.RecordsAffected < 0, 1, &H11), &HC5, Math.Max(r.RecordsAffected, 0))
                    Return
                End If
                Dim schema = r.GetSchemaTable()
                Dim rows As New List(Of Object())
                Do While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                Loop
                Dim kinds = Enumerable.Range(0, r.FieldCount).Select(Function(i) ColumnKind(schema.Rows(i), rows, i)).ToArray()
                Dim converted = rows.Select(Function(row) row.Select(Function(v, i) Convert(v, kinds(i))).ToArray()).ToList()
                WriteResult(w, schema, kinds, If(fmtOnly, New List(Of Object()), converted), browse)
                Done(w, doneToken, &H11, &HC1, If(fmtOnly, 0, rows.Count))
            End Using
        End Using
    End Sub

    ''' <summary>A column's type from its declared type, else from its values.</summary>
    Private Function ColumnKind(ByVal info As DataRow, ByVal rows As List(Of Object()), ByVal i As Integer) As Kind
        Dim declared = If(IsDBNull(info("BaseTableName")), "", CStr(info("DataTypeName")).ToLowerInvariant())
        If declared.Contains("bigint") Then Return Kind.BigInt
        If declared.Contains("int") Then Return Kind.Int
        If declared.Contains("bit") Then Return Kind.Bit
        If declared.Contains("date") OrElse declared.Contains("time") Then Return Kind.DateTime
        If declared.Contains("char") OrElse declared.Contains("text") Then Return Kind.Text
        If declared.Contains("binary") OrElse declared.Contains("image") OrElse declared.Contains("blob") Then Return Kind.Binary
        If {"real", "float", "double", "dec", "num", "money"}.Any(Function(t) declared.Contains(t)) Then Return Kind.Float
        Dim values = rows.Select(Function(row) row(i)).Where(Function(v) Not IsDBNull(v)).ToList()
        If values.Count = 0 OrElse TypeOf values(0) Is String Then Return Kind.Text
        If TypeOf values(0) Is Byte() Then Return Kind.Binary
        If TypeOf values(0) Is Double Then Return Kind.Float
        Return If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), Kind.Int, Kind.BigInt)
    End Function

    Private Function Convert(ByVal value As Object, ByVal type As Kind) As Object
        If IsDBNull(value) Then Return value
        Select Case type
            Case Kind.Int : Return System.Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Case Kind.BigInt : Return System.Convert.ToInt64(value, CultureInfo.InvariantCulture)
            Case Kind.Bit : Return If(TypeOf value Is String, Boolean.Parse(CStr(value)), System.Convert.ToInt64(value) <> 0)
            Case Kind.DateTime
                Dim d As DateTime
                If Not ParseDate(CStr(value), d) Then Throw New FormatException("Conversion failed when converting date and/or time from character string.")
                Return d
            Case Kind.Float : Return System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Case Kind.Text : Return If(TypeOf value Is Byte(), Encoding.UTF8.GetString(CType(value, Byte())), System.Convert.ToString(value, CultureInfo.InvariantCulture))
            Case Else : Return If(TypeOf value Is String, Encoding.UTF8.GetBytes(CStr(value)), value)
        End Select
    End Function

    ''' <summary>COLMETADATA; in browse mode TABNAME and COLINFO (base table, key); then the rows.</summary>
    Private Sub WriteResult(ByVal w As BinaryWriter, ByVal schema As DataTable, ByVal kinds As Kind(), ByVal rows As List(Of Object()), ByVal browse As Boolean)
        w.Write(CByte(&H81)) : w.Write(CUShort(kinds.Length))
        For i = 0 To kinds.Length - 1
            ' Every column is reported as nullable and updatable, unlike SQL Server, which reports
            ' each column's real nullability and updatability.
            w.Write(0) : w.Write(CUShort(9)) ' user type; updatable, nullable
            ' Text is always described as NVARCHAR(MAX) and binary as VARBINARY(MAX). Clients
            ' therefore never see a declared length or a CHAR/VARCHAR type as SQL Server would
            ' report it.
            Select Case kinds(i)
                Case Kind.Int : w.Write(New Byte() {&H26, 4})
                Case Kind.BigInt : w.Write(New Byte() {&H26, 8})
                Case Kind.Bit : w.Write(New Byte() {&H68, 1})
                Case Kind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Kind.Float : w.Write(New Byte() {&H6D, 8})
                Case Kind.Text : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
                Case Kind.Binary : w.Write(New Byte() {&HA5, &HFF, &HFF})
            End Select
            w.Write(Session.BVarChar(CStr(schema.Rows(i)("ColumnName"))))
        Next
        If browse Then
            Dim tables = schema.Rows.Cast(Of DataRow)().Where(Function(c) Not IsDBNull(c("BaseTableName"))).Select(Function(c) CStr(c("BaseTableName"))).Distinct().ToList()
            Dim names = tables.SelectMany(Function(t) New Byte() {1}.Concat(BitConverter.GetBytes(CUShort(t.Length))).Concat(Encoding.Unicode.GetBytes(t))).ToArray()
            Token(w, &HA4, names)
            Dim info As New List(Of Byte)
            For i = 0 To kinds.Length - 1
                Dim c = schema.Rows(i)
                Dim table = If(IsDBNull(c("BaseTableName")), 0, tables.IndexOf(CStr(c("BaseTableName"))) + 1)
                Dim baseName = If(IsDBNull(c("BaseColumnName")), CStr(c("ColumnName")), CStr(c("BaseColumnName")))
                Dim renamed = table > 0 AndAlso baseName <> CStr(c("ColumnName"))
                info.AddRange({CByte(i + 1), CByte(table), CByte(If(table = 0, 4, 0) Or If(c("IsKey").Equals(True), 8, 0) Or If(renamed, &H20, 0))})
                If renamed Then info.AddRange(Session.BVarChar(baseName))
            Next
            Token(w, &HA5, info.ToArray())
        End If
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To kinds.Length - 1
                WriteValue(w, kinds(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(ByVal w As BinaryWriter, ByVal type As Kind, ByVal value As Object)
        If IsDBNull(value) Then
            If type = Kind.Text OrElse type = Kind.Binary Then w.Write(ULong.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case type
            Case Kind.Int : w.Write(CByte(4)) : w.Write(CInt(value))
            Case Kind.BigInt : w.Write(CByte(8)) : w.Write(CLng(value))
            Case Kind.Bit : w.Write(CByte(1)) : w.Write(CBool(value))
            Case Kind.Float : w.Write(CByte(8)) : w.Write(CDbl(value))
            Case Kind.DateTime
                Dim d = CDate(value)
                w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Else ' PLP: total length, one chunk, terminator
                Dim bytes = If(type = Kind.Text, Encoding.Unicode.GetBytes(CStr(value)), CType(value, Byte()))
                w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                w.Write(0)
        End Select
    End Sub
End Module
