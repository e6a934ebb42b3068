Imports System.Drawing
Imports DORDARO
Imports SOLTENIA
Imports SOLTENIA.Database.System.OLEDB

'Theme colours from KS1ini, the start without arguments, SOLTENIA's OLEDBAccess and SQL_Parser,
'over the OleDb stand-in
Public Class DatabaseTests

    <Fact>
    Public Sub The_theme_in_KS1ini_colours_the_window_and_the_ribbon()
        ' The program is hosted with the commands dump and exit, and the asserts search the
        ' returned log lines for the colours dumped for the Office 2017 theme.
        Dim log = New Install(theme:="Office 2017").Host("DORDARO.exe", Install.Args(), "dump", "exit")
        ' ToArgb gives the signed Integer form, so Color.White gives -1 and the expected text
        ' contains "panel=-1".
        Assert.Contains("RIBBON back=" & Color.FromArgb(0, 120, 215).ToArgb & " panel=" & Color.White.ToArgb, log)
        Assert.Contains("FORMBACK " & Color.White.ToArgb, log)

        'Stored colours of 0 and unset ones take the fallback colours
        For Each stored In {"'0'", "NULL"}
            ' Each round uses a fresh install with the theme Manuell, so the UPDATE of the '0'
            ' round does not carry over into the NULL round.
            Dim i As New Install(theme:="Manuell")
            i.Exec("sqlite3", "KS1ini.mdb ""UPDATE KS1ini SET JALNODOR_Theme_Backcolor = " & stored & ", JALNODOR_Theme_Backcolor_Toolbar = " & stored & ", JALNODOR_Theme_Backcolor_Control = " & stored & """", Nothing)
            log = i.Host("DORDARO.exe", Install.Args(), "dump", "exit")
            ' The expected colours are the stub renderer's defaults: RibbonBackground 191,219,255
            ' and Text black. FORMBACK below equals the default TabContentNorth, 227,239,255.
            Assert.Contains("RIBBON back=" & Color.FromArgb(191, 219, 255).ToArgb & " panel=" & Color.Black.ToArgb, log)
            Assert.Contains("FORMBACK " & Color.FromArgb(227, 239, 255).ToArgb, log)
        Next
    End Sub

    <Fact>
    Public Sub ShadeColor_clamps_each_channel()
        ' Each channel is multiplied by 1.2. Red 250 gives 300, which is clamped to 255. Green 198
        ' gives 237.6, expected as 238. Blue 0 stays 0.
        Assert.Equal(Color.FromArgb(255, 238, 0), New JALNODOR_Colorization().ShadeColor(Color.FromArgb(250, 198, 0), 1.2))
    End Sub

    <Fact>
    Public Sub Without_arguments_the_licence_check_refuses_without_a_key_in_Access_and_server_form()
        For Each useSqlServer In {"0", "1"}
            ' With an empty argument string the licence check runs. It runs once with the Access
            ' connection and once with the server connection.
            Dim log = New Install(useSqlServer:=useSqlServer).Host("DORDARO.exe", "")
            ' Exactly one MSG line is allowed in the log, the one saying no database connection
            ' could be made; any further message would make the sequences differ.
            Assert.Equal({"MSG Der Updatemanager konnte keine Verbindung zur Datenbank aufbauen"}, log.Where(Function(l) l.StartsWith("MSG ")))
        Next
    End Sub

    'The OleDb stand-in's classes that DORDARO holds
    Private Shared Function OleDb(ByVal name As String) As Object
        Return Activator.CreateInstance(GetType(OLEDBAccess).Assembly.GetType("System.Data.OleDb." & name))
    End Function

    Private Shared Function NewDatabase(Optional ByVal prefix As String = "") As OLEDBAccess
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".mdb")
        IO.File.WriteAllBytes(file, New Byte() {})
        Dim db As New OLEDBAccess("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file & ";")
        ' With a prefix, the same two rows are stored under a server-style table name such as
        ' db_dks1main_Kunden.
        db.ExecuteSQLStaple("CREATE TABLE " & prefix & "Kunden (ID INTEGER PRIMARY KEY, Name TEXT, Umsatz REAL, Aktiv BOOLEAN);" &
                            "INSERT INTO " & prefix & "Kunden VALUES (1, 'Alpha', 10.5, 1);INSERT INTO " & prefix & "Kunden VALUES (2, 'Beta', 20, 0)")
        Return db
    End Function

    <Fact>
    Public Sub OLEDBAccess_reads_over_the_stand_in()
        Dim db = NewDatabase()
        ' These expected values follow from the two rows. ID 2 is Beta. ID 1 is Alpha with Umsatz
        ' 10.5 and Aktiv 1. So the maximum is 20, the minimum is 10.5 and the count is 2.
        Assert.Equal("Beta", db.getvaluestring("Kunden", "Name", "ID = 2"))
        Assert.Equal(10.5, db.getvaluenumeric("Kunden", "Umsatz", "ID = 1"))
        Assert.True(db.getvaluebool("Kunden", "Aktiv", "ID = 1"))
        Assert.Equal(20, db.getmax("Kunden", "Umsatz"))
        Assert.Equal(10.5, db.getmin("Kunden", "Umsatz"))
        Assert.Equal(2, db.count("Kunden", "ID"))
        Assert.True(db.FieldExists("Kunden", "Name"))
        Assert.False(db.FieldExists("Kunden", "Fehlt"))
        Dim da = OleDb("OleDbDataAdapter"), ds As New DataSet, cb = OleDb("OleDbCommandBuilder")
        Assert.True(db.GetTableStructure(da, ds, cb, "Kunden"))
        ' The four columns are ID, Name, Umsatz and Aktiv, taken from the CREATE TABLE above.
        Assert.Equal(4, ds.Tables(0).Columns.Count)
        Dim rows As Integer
        Assert.True(db.FillDataSet("SELECT * FROM Kunden", rows, ds, "K"))
        Assert.Equal(2, rows)
        ' A missing table is expected to give False rather than an exception.
        Assert.False(db.FillDataSet("SELECT * FROM Fehlt", rows, ds, "F"))
        ' Without a table name, the result table is expected under the name KS1TempTable.
        Assert.Equal(2, db.FillDataSet("SELECT * FROM Kunden").Tables("KS1TempTable").Rows.Count)
        Dim table As New DataTable
        Assert.True(db.FillDataTable("SELECT Name FROM Kunden", table, "N"))
        Assert.Equal("N", table.TableName)
        ' Only Alpha has Aktiv set, so one row is expected for Aktiv = TRUE.
        Assert.Equal(1, db.FillDataTable2("SELECT * FROM Kunden WHERE Aktiv = TRUE").GetRows)

        'A server database given in the ODBC form: its connection string is converted and its tables prefixed
        Dim file = NewDatabase("db_dks1main_").ConnectionString.Split("="c)(2).TrimEnd(";"c)
        ' For the connection string built in NewDatabase, the third piece after splitting on '='
        ' is the file path with its ';', so /tmp/ab.mdb; gives /tmp/ab.mdb. The file is renamed
        ' without its extension, and the Database value below names it that way.
        IO.File.Move(file, Path.ChangeExtension(file, Nothing))
        Dim server As New OLEDBAccess("Driver={SQL Server};Server=srv;Database=" & Path.ChangeExtension(file, Nothing) & ";")
        ' Messages is expected to stay empty, and Beta is expected to be found by the plain name
        ' Kunden, although the table was created as db_dks1main_Kunden.
        Assert.Empty(Messages(Sub() Assert.Equal("Beta", server.getvaluestring("Kunden", "Name", "ID = 2"))))
    End Sub

    'The texts of the message boxes that the calls show; each is closed at once, so that none stops the run
    Private Shared Function Messages(ByVal calls As Action) As List(Of String)
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks on the thread that created it, and only while that thread
        ' pumps messages. A modal message box shown by calls does that, so the tick can close it.
        Using timer As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' ToArray copies the open forms first, because Close
                                       ' removes a form from OpenForms while the list is being
                                       ' walked.
                                       For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray
                                           ' Every open form is read as a message box, so each one
                                           ' must have a private instance field msgbox_text.
                                           shown.Add(CStr(f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                                           f.Close()
                                       Next
                                   End Sub
            timer.Start()
            calls()
        End Using
        Return shown
    End Function

    <Fact>
    Public Sub OLEDBAccess_writes_and_updates_a_data_set_over_the_stand_in()
        Dim db = NewDatabase()
        Assert.Empty(Messages(Sub()
                                  Assert.Equal(1, db.ExecuteSQLNonQuery("INSERT INTO Kunden VALUES (3, 'Gamma', 5, 1)").GetRows)
                                  ' SQLite returns COUNT(*) as a 64-bit integer, so the expected
                                  ' value is the Long 3L.
                                  Assert.Equal(3L, db.ExecuteScalar("SELECT COUNT(*) FROM Kunden"))
                                  Dim da = OleDb("OleDbDataAdapter"), ds As New DataSet, cb = OleDb("OleDbCommandBuilder")
                                  Assert.True(db.Retrieve(da, ds, cb, "SELECT * FROM Kunden ORDER BY ID"))
                                  ds.Tables(0).Rows(0)("Name") = "Alpha neu"
                                  ds.Tables(0).Rows.Add(4, "Delta", 1, False)
                                  Assert.Equal(2, db.UpdateDataSet(da, ds, cb))
                              End Sub))
        Assert.Equal("Alpha neu", db.getvaluestring("Kunden", "Name", "ID = 1"))
        Assert.Equal("Delta", db.getvaluestring("Kunden", "Name", "ID = 4"))
    End Sub

    <Fact>
    Public Sub OLEDBAccess_rolls_back_and_commits_and_reads_inside_and_after_a_transaction()
        Dim db = NewDatabase()
        Assert.Empty(Messages(Sub()
                                  Assert.True(db.BeginTransaction())
                                  db.ExecuteSQLNonQuery("INSERT INTO Kunden VALUES (3, 'Gamma', 5, 1)")
                                  ' Reads made inside the open transaction are expected to see the
                                  ' uncommitted row Gamma.
                                  Assert.Equal("Gamma", db.getvaluestring("Kunden", "Name", "ID = 3"))
                                  Assert.Equal(3L, db.ExecuteScalar("SELECT COUNT(*) FROM Kunden"))
                                  Dim found = db.FillDataTable2("SELECT Name FROM Kunden WHERE ID = @id", sqlParameters:=New Hashtable From {{"@id", 3}})
                                  Assert.Equal("Gamma", found.GetDBObject.Rows(0)(0))
                                  Assert.True(db.RollbackTransaction())
                                  ' After the rollback, Gamma's insert is gone, so the count for
                                  ' ID 3 is 0.
                                  Assert.Equal(0, db.count("Kunden", "ID", "ID = 3"))
                                  Assert.True(db.BeginTransaction())
                                  db.ExecuteSQLNonQuery("INSERT INTO Kunden VALUES (4, 'Delta', 5, 1)")
                                  Assert.True(db.CommitTransaction())
                                  Assert.Equal("Delta", db.getvaluestring("Kunden", "Name", "ID = 4"))
                              End Sub))
    End Sub

    Private Shared Function Server(ByVal sql As String, Optional ByVal type As String = "") As String
        ' The Provider SQLOLEDB marks the server form. The three prefixes are for main, archive
        ' and text tables, which the type argument selects in the later asserts.
        Dim connection = "Provider=SQLOLEDB;Data Source=srv;Initial Catalog=J;"
        Return New SQL_Parser(connection, "db_dks1main_", "db_dks1archiv_", "db_dtext_", "", "", "", type).Convert_SQL_to_SQLServer(sql, connection, type)
    End Function

    <Fact>
    Public Sub SQL_Parser_rewrites_Access_functions_for_SQL_Server()
        ' Expected strings are compared exactly, including the double space before AS that the
        ' CASE rewrite leaves.
        Assert.Equal("SELECT CASE WHEN a=1 THEN 'x' ELSE 'y' END  AS b FROM db_dks1main_T", Server("SELECT IIF(a=1,'x','y') AS b FROM T"))
        Assert.Equal("SELECT CHARINDEX('x',Name) FROM db_dks1main_T", Server("SELECT INSTR(Name,'x') FROM T"))
        Assert.Equal("SELECT CONVERT(datetime,CAST(d as date),104) FROM db_dks1main_T", Server("SELECT CDATE(d) FROM T"))
        ' TRUE and FALSE outside quotes become 1 and 0, while the quoted 'TRUE' stays as it is.
        Assert.Equal("SELECT CONVERT(nvarchar,a), UPPER(b), LTRIM(RTRIM(c)), LTRIM(d), RTRIM(e) FROM db_dks1main_T WHERE f = 1 AND g = 'TRUE' AND h = 0", Server("SELECT CSTR(a), UCASE(b), TRIM(c), LTRIM(d), RTRIM(e) FROM T WHERE f = TRUE AND g = 'TRUE' AND h = FALSE"))
        Assert.Equal("SELECT CHAR(65), ASCII(Name) FROM db_dks1main_T", Server("SELECT CHR(65), ASC(Name) FROM T"))
        Assert.Equal("SELECT * FROM db_dks1main_Kunden WHERE ID IS NULL ", Server("SELECT * FROM Kunden WHERE ISNULL(ID)"))
        Assert.Equal("SELECT * FROM db_dks1main_Kunden WHERE Ort IS NULL ", Server("SELECT * FROM Kunden WHERE ISNULL(Ort)"))
        ' NOT ISNULL(ID) becomes ID IS NOT NULL. The space after WHERE and the space left where
        ' NOT stood give two spaces, and a trailing space follows.
        Assert.Equal("SELECT * FROM db_dks1main_Kunden WHERE  ID IS NOT NULL ", Server("SELECT * FROM Kunden WHERE NOT ISNULL(ID)"))
        Assert.Equal("SELECT * FROM db_dks1main_Kunden WHERE  Ort IS NOT NULL ", Server("SELECT * FROM Kunden WHERE NOT ISNULL(Ort)"))
        ' Only a NOT directly before ISNULL is folded in. NOT Aktiv = TRUE keeps its NOT, and TRUE
        ' becomes 1.
        Assert.Equal("SELECT * FROM db_dks1main_Kunden WHERE Ort IS NULL  AND NOT Aktiv = 1", Server("SELECT * FROM Kunden WHERE ISNULL(Ort) AND NOT Aktiv = TRUE"))
        ' An Access IN 'file' source becomes an OPENROWSET over Jet, and the table inside it gets
        ' no prefix.
        Assert.Equal("SELECT * FROM OPENROWSET('Microsoft.Jet.OLEDB.4.0','x.mdb';'admin';'',Kunden)", Server("SELECT * FROM Kunden IN 'x.mdb'"))
    End Sub

    <Fact>
    Public Sub SQL_Parser_prefixes_tables_by_statement_and_connection_type()
        Assert.Equal("UPDATE db_dks1main_T SET a = 1", Server("UPDATE T SET a = 1"))
        ' A name that already carries the prefix is not prefixed a second time.
        Assert.Equal("UPDATE db_dks1main_T SET a = 1", Server("UPDATE db_dks1main_T SET a = 1"))
        Assert.Equal("SELECT * FROM (SELECT a FROM db_dks1main_T) AS x", Server("SELECT * FROM (SELECT a FROM T) AS x"))
        ' FROM inside a quoted literal does not start a table name.
        Assert.Equal("SELECT * FROM db_dks1main_T WHERE a = 'FROM '", Server("SELECT * FROM T WHERE a = 'FROM '"))
        'Qualifiers that are aliases, in any case and also after a comma, get no prefix
        Assert.Equal("SELECT kd.Name FROM db_dks1main_Kunden AS kd", Server("SELECT kd.Name FROM Kunden AS kd"))
        Assert.Equal("SELECT Name,KD.Ort FROM db_dks1main_Kunden AS KD", Server("SELECT Name,KD.Ort FROM Kunden AS KD"))
        ' k is an alias, so k.Name and k.PLZ stay as they are. Orte is a table, so its qualifiers
        ' get the prefix.
        Assert.Equal("SELECT k.Name,db_dks1main_Orte.Ort FROM db_dks1main_Kunden k INNER JOIN db_dks1main_Orte ON k.PLZ = db_dks1main_Orte.PLZ",
                     Server("SELECT k.Name,Orte.Ort FROM Kunden k INNER JOIN Orte ON k.PLZ = Orte.PLZ"))
        Assert.Equal("INSERT INTO db_dks1main_T (a) VALUES (1)", Server("INSERT INTO T (a) VALUES (1)"))
        Assert.Equal("SELECT * FROM db_dks1main_A INNER JOIN db_dks1main_B ON A.x = B.x", Server("SELECT * FROM A INNER JOIN B ON A.x = B.x"))
        Assert.Equal("CREATE TABLE db_dks1main_T (ID int PRIMARY KEY )", Server("CREATE TABLE T (ID int PRIMARY KEY )"))
        Assert.Equal("ALTER TABLE db_dks1main_T ADD c int", Server("ALTER TABLE T ADD c int"))
        Assert.Equal("DROP TABLE db_dks1main_T", Server("DROP TABLE T"))
        ' The type archiv selects the second prefix and text the third. The type system, on the
        ' next lines, adds none.
        Assert.Equal("SELECT * FROM db_dks1archiv_T", Server("SELECT * FROM T", "archiv"))
        Assert.Equal("SELECT * FROM db_dtext_T", Server("SELECT * FROM T", "text"))
        Assert.Equal("SELECT * FROM T", Server("SELECT * FROM T", "system"))
        ' With the type none, the reserved words USER and KEY are put in brackets, and the space
        ' after SELECT is dropped.
        Assert.Equal("SELECT[USER], [KEY] FROM T", Server("SELECT USER, KEY FROM T", "none"))
        Dim access = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=x.mdb;"
        ' With a Jet connection the statement is expected back unchanged, IIF included.
        Assert.Equal("SELECT IIF(a,1,2) FROM T", New SQL_Parser(access, "", "", "", "", "", "", "").Convert_SQL_to_SQLServer("SELECT IIF(a,1,2) FROM T", access, ""))
        Dim mysql = "Driver={MySQL ODBC};Server=s;"
        ' With an ODBC MySQL connection neither TRUE nor the table name is changed, even though
        ' the prefix p_ is given.
        Assert.Equal("SELECT TRUE FROM T", New SQL_Parser(mysql, "p_", "", "", "", "", "", "").Convert_SQL_to_SQLServer("SELECT TRUE FROM T", mysql, ""))
    End Sub

End Class
