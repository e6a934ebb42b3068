Imports System.Data.OleDb
Imports System.Data.SqlClient
Namespace SOLTENIA.Database.System.OLEDB
''' <summary>
''' Wraps one OleDbConnection and at most one OleDbTransaction. The query helpers open the
''' connection on demand, attach the transaction when one is active, and, except for the
''' FillDataTable and FillDataSet variants, pass the SQL through SQL_Parser together with the
''' connection string, table prefixes and connection type.
''' </summary>
Public Class OLEDBAccess
    ''' <summary>
    ''' Every method in the class reuses this single connection. It is created empty by
    ''' InitializeClassObjects and gets its connection string only when OpenDBConnection runs.
    ''' </summary>
    Public m_DBConnection As OleDbConnection
    ''' <summary>
    ''' Stays set after commit or rollback. BeginTransaction tells a spent transaction from a live
    ''' one by whether its Connection has become Nothing.
    ''' </summary>
    Public m_DBTransaction As OleDbTransaction
    ''' <summary>
    ''' Decides two things in every helper: whether a command gets m_DBTransaction, and whether the
    ''' helper may open or close the connection itself. BeginTransaction sets it; CommitTransaction
    ''' and RollbackTransaction clear it whether or not they succeed.
    ''' </summary>
    Public m_Transaction_Open As Boolean
    ''' <summary>
    ''' These prefixes are not used in this class; they are only handed to SQL_Parser. Only the
    ''' three seeded by the ConnectionString setter get values automatically; the rest stay Nothing
    ''' until their properties are set.
    ''' </summary>
    Private m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText As String
    Private m_TablePrefixDVersion, m_TablePrefixDANDruck, m_TablePrefixDABDruck, m_TablePrefixDBEDruck As String
    Private m_TablePrefixDLSDruck, m_TablePrefixDREDruck, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport As String
    ''' <summary>
    ''' Passed unchanged to SQL_Parser, both in its constructor and in Convert_SQL_to_SQLServer.
    ''' </summary>
    Private m_ConnectionType As String

    ' constructors
    Public Sub New()
        ' Leaves ConnectionString as Nothing, so it must be assigned before OpenDBConnection or
        ' any query helper runs.
        InitializeClassObjects()
    End Sub

    ''' <summary>
    ''' Goes through the ConnectionString property rather than the field, so a server string is
    ''' rewritten and the prefixes are seeded here too.
    ''' </summary>
    Public Sub New(ByVal strConnectionString As String)
        Me.InitializeClassObjects()
        ' Runs after InitializeClassObjects, but the string reaches m_DBConnection only on the
        ' next OpenDBConnection.
        ConnectionString = strConnectionString
    End Sub
    ' helper
    Private Sub InitializeClassObjects()
        ' Creates the connection without a string. Opening is deferred so that ConnectionString
        ' can still be rewritten by its setter.
        m_DBConnection = New OleDbConnection
    End Sub

    ' defs
    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)
            ' A string is treated as a server connection if it contains "Database=" or "SQLOLEDB".
            ' BuildConnectionString's output contains "SQLOLEDB", so passing it here also takes
            ' this branch.
            If InStr(Value, "Database=") > 0 Or InStr(Value, "SQLOLEDB") > 0 Then
                ' *** wenn als Datenbank eine Server-Datenbank angegeben wurde, dann die Prefixes vorbelegen 
                If m_TablePrefixDKS1Main = "" Then m_TablePrefixDKS1Main = "db_dks1main_"
                ' Like the line above, these defaults apply only while the prefix is empty or
                ' Nothing (VB compares Nothing equal to ""). Prefixes set earlier through the
                ' properties are kept.
                If m_TablePrefixDKS1Archiv = "" Then m_TablePrefixDKS1Archiv = "db_dks1archiv_"
                If m_TablePrefixDText = "" Then m_TablePrefixDText = "db_dtext_"
                ' *** Umwandeln MS-Access-Connectionstring in SQLOLEDB-String
                Dim strTemp As String = Value
                If strTemp <> "" Then
                    ' Each Replace rewrites one key only if it appears exactly as written.
                    ' Example: "Driver={SQL Server};Server=s1;Database=d1;trusted_connection=YES"
                    ' becomes "Provider=SQLOLEDB;Data Source=s1;Initial Catalog=d1;Integrated
                    ' Security=SSPI".
                    strTemp = Replace(strTemp, "Driver={SQL Server};", "Provider=SQLOLEDB;")
                    strTemp = Replace(strTemp, "Server=", "Data Source=")
                    strTemp = Replace(strTemp, "Database=", "Initial Catalog=")
                    strTemp = Replace(strTemp, "trusted_connection=YES", "Integrated Security=SSPI")
                    Value = strTemp
                Else
                    Value = "Provider=SQLOLEDB;Data Source=.\SQLEXPRESS;Initial Catalog=JALNODOR;Integrated Security=SSPI;"
                End If
                ' Stores the rewritten string. The live connection keeps its old string until
                ' OpenDBConnection closes it and copies this value over.
                m_ConnectionString = Value
            Else
                ' A non-server string clears the three seeded prefixes, including any set earlier
                ' through the properties. To keep custom prefixes for such a connection, set them
                ' after ConnectionString.
                m_TablePrefixDKS1Main = ""
                m_TablePrefixDKS1Archiv = ""
                m_TablePrefixDText = ""
                ' *** aktuelle JALNODOR-Datenbank ist keine Server-Datenbank
                m_ConnectionString = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides the query helpers, the ConnectionString setter also writes this backing field,
    ''' seeding it or clearing it.
    ''' </summary>
    Public Property TablePrefixDKS1Main() As String
        Get
            Return m_TablePrefixDKS1Main
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDKS1Main = Value
        End Set
    End Property

    Public Property TablePrefixDKS1Archiv() As String
        Get
            Return m_TablePrefixDKS1Archiv
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDKS1Archiv = Value
        End Set
    End Property

    Public Property TablePrefixDText() As String
        Get
            Return m_TablePrefixDText
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDText = Value
        End Set
    End Property

    Public Property TablePrefixDVersion() As String
        Get
            Return m_TablePrefixDVersion
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDVersion = Value
        End Set
    End Property

    Public Property TablePrefixDANDruck() As String
        Get
            Return m_TablePrefixDANDruck
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDANDruck = Value
        End Set
    End Property

    Public Property TablePrefixDABDruck() As String
        Get
            Return m_TablePrefixDABDruck
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDABDruck = Value
        End Set
    End Property

    Public Property TablePrefixDBEDruck() As String
        Get
            Return m_TablePrefixDBEDruck
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDBEDruck = Value
        End Set
    End Property

    Public Property TablePrefixDLSDruck() As String
        Get
            Return m_TablePrefixDLSDruck
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDLSDruck = Value
        End Set
    End Property

    Public Property TablePrefixDREDruck() As String
        Get
            Return m_TablePrefixDREDruck
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDREDruck = Value
        End Set
    End Property

    Public Property TablePrefixDImportExport() As String
        Get
            Return m_TablePrefixDImportExport
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDImportExport = Value
        End Set
    End Property

    Public Property TablePrefixDKS1ImportExport() As String
        Get
            Return m_TablePrefixDKS1ImportExport
        End Get
        Set(ByVal Value As String)
            m_TablePrefixDKS1ImportExport = Value
        End Set
    End Property

    ''' <summary>
    ''' Not read by this class except to pass it to SQL_Parser.
    ''' </summary>
    Public Property ConnectionType() As String
        Get
            Return m_ConnectionType
        End Get
        Set(value As String)
            m_ConnectionType = value
        End Set
    End Property

    ' functions
    Public Function OpenDBConnection() As ConnectionState

        ' Any exception is discarded. Callers learn the outcome only from the returned State, e.g.
        ' Closed when the string is invalid or the server cannot be reached.
        Try
            ' Closing first is required because OleDbConnection accepts a new ConnectionString
            ' only while closed. It also means a call during an open transaction ends that
            ' transaction's connection.
            m_DBConnection.Close()
            ' This is the point where a value set through the ConnectionString property actually
            ' takes effect.
            m_DBConnection.ConnectionString = m_ConnectionString
            m_DBConnection.Open()
        Catch ex As Exception
        End Try
        ' Returns the state after the attempt: Open on success, otherwise usually Closed.
        Return m_DBConnection.State
    End Function

    Public Function CloseDBConnection() As ConnectionState

        Try
            ' Close on an already closed connection does nothing, so repeated calls return Closed
            ' without error.
            m_DBConnection.Close()
        Catch ex As Exception
        End Try
        Return m_DBConnection.State
    End Function

    ''' <summary>
    ''' Returns True when a transaction is usable afterwards, either newly started or already
    ''' running. Nested calls therefore share one transaction, and a single Commit or Rollback ends
    ''' it for all callers.
    ''' </summary>
    Public Function BeginTransaction() As Boolean

        Try
            ' ************
            ' *** wenn eine Transaktion geöffnet ist, diese nicht nochmal starten
            ' ************

            If Not (m_DBTransaction Is Nothing) Then
                ' After Commit or Rollback an OleDbTransaction's Connection is Nothing, so only a
                ' still-active transaction is reused here.
                If Not (m_DBTransaction.Connection Is Nothing) Then
                    ' Re-asserts the flag in case it was cleared while the transaction object was
                    ' still active.
                    m_Transaction_Open = True
                    Return True
                End If
            End If

            ' ************
            ' *** wenn keine DB-Verbindung offen ist, diese erzeugen
            ' ************

            If m_DBConnection.State = ConnectionState.Closed Then
                ' Only a Closed connection is reopened. Other states, such as Broken, fall
                ' through, and BeginTransaction below then fails and returns False.
                OpenDBConnection()
            End If

            ' ************
            ' *** offene DB-Verbindung zur Transaktion verwenden
            ' ************

            Try
                ' OleDb allows only one transaction per connection. If the connection could not be
                ' opened, this throws and the method reports False.
                m_DBTransaction = m_DBConnection.BeginTransaction
            Catch ex As Exception
                m_Transaction_Open = False
                Return False
            End Try
            ' From here on, every helper attaches m_DBTransaction to its commands and leaves the
            ' connection open.
            m_Transaction_Open = True

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The connection stays open after commit. The transaction object is kept, and BeginTransaction
    ''' recognises it as spent through its Nothing Connection.
    ''' </summary>
    Public Function CommitTransaction() As Boolean
        Try
            ' With no transaction ever started, m_DBTransaction is Nothing; this throws and the
            ' method returns False.
            m_DBTransaction.Commit()
        Catch ex As Exception
            ' The flag is cleared even on failure, so later helpers stop attaching the
            ' transaction.
            m_Transaction_Open = False
            Return False
        End Try
        m_Transaction_Open = False
        Return True
    End Function

    ''' <summary>
    ''' Mirrors CommitTransaction: the flag is cleared on success and failure alike, and the
    ''' connection is left open.
    ''' </summary>
    Public Function RollbackTransaction() As Boolean
        Try
            m_DBTransaction.Rollback()
        Catch ex As Exception
            m_Transaction_Open = False
            Return False
        End Try
        m_Transaction_Open = False
        Return True
    End Function

    ''' <summary>
    ''' The SQL is sent unchanged, without SQL_Parser, so it must already suit the connected
    ''' provider. objTable must be an existing DataTable; rows are added to whatever it already
    ''' holds.
    ''' </summary>
    Public Function FillDataTable(ByVal strSQLString As String, ByRef objTable As DataTable, ByVal strTableName As String) As Boolean

        Try
            ' When the connection is closed, the adapter's Fill opens it and closes it again
            ' afterwards, so no explicit open is needed here.
            Using objDA As New OleDbDataAdapter(strSQLString, m_DBConnection)
                ' Outside a transaction the command runs without one. Inside, OleDb requires the
                ' transaction to be attached, or the command fails.
                If m_Transaction_Open Then objDA.SelectCommand.Transaction = m_DBTransaction
                ' If the table has no primary key, running this twice on the same DataTable
                ' appends the rows again.
                objDA.Fill(objTable)
            End Using
            ' *** Tabellennamen aus das übergebene Tabellenobjekt retten
            ' *** Sinnvoll beim Fehlen der DBBezeichnung
            objTable.TableName = strTableName
        Catch ex As Exception
            ' Any failure, including a Nothing objTable, returns False; in that case the table
            ' name is not set.
            Return False
        End Try

        Return True

    End Function


    ' --- verbesserte Funktion zum Füllen einer DataTable
    ' *** kann eine SQL-Command oder einfach einen Tabellennamen enthalten
    ' *** Type(CommandType)= SQLSTRING (SQLCommandString enthält einen SQL-Command)
    ' *** Type(CommandType)= SQLTABLE (SQLCommandString enthält einen Tabellennamen)
    Public Function FillDataTable2(SQLCommandString As String, Optional SQLCommandType As CommandType = CommandType.Text, Optional strTableName As String = "KS1TempTable", Optional sqlParameters As IDictionary = Nothing) As DBTypes(Of DataTable)
        ' Ends up as the number of rows Fill added, and is returned as GetRows.
        Dim intRows As Integer = 0
        Try
            ' The SQL goes through no SQL_Parser here either; the command text is used exactly as
            ' given.
            Using sqlCommand As New OleDbCommand(SQLCommandString, m_DBConnection)
                ' *** Command Type festlegen
                sqlCommand.CommandType = SQLCommandType
                ' Without a transaction the adapter opens and closes a closed connection itself.
                ' With one, the connection is already open.
                If m_Transaction_Open Then sqlCommand.Transaction = m_DBTransaction
                ' The OleDb provider binds parameters by position, not by name, so the
                ' dictionary's enumeration order must match the order of the "?" placeholders in
                ' the SQL.
                If sqlParameters IsNot Nothing Then
                    For Each key In sqlParameters.Keys
                        ' The key serves only as the parameter's name. A Nothing value in the
                        ' dictionary causes an error when the command runs, which ends in the
                        ' ERROR result.
                        sqlCommand.Parameters.AddWithValue(key, sqlParameters(key))
                    Next
                End If
                Using objDT As New DataTable
                    Using objDA As New OleDbDataAdapter(sqlCommand)
                        ' *** Füllen des DataAdapters und Kontrolle des Returns
                        intRows = objDA.Fill(objDT)
                        ' *** Tabellennamen aus das übergebene Tabellenobjekt retten
                        ' *** Sinnvoll beim Fehlen der DBBezeichnung
                        objDT.TableName = strTableName
                        ' Success is reported even when no rows were found; then GetRows is 0 and
                        ' the table is empty but carries the column structure.
                        Return New DBTypes(Of DataTable) With {.ISOpOK = True, .GetMessage = "Fill data table OK", .GetRows = intRows, .GetDBObject = objDT}
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On failure the exception text, prefixed with "ERROR:", goes into GetMessage, and
            ' GetDBObject is Nothing. Callers must check ISOpOK before using the table.
            Return New DBTypes(Of DataTable) With {.ISOpOK = False, .GetMessage = "ERROR:" & ex.Message, .GetRows = 0, .GetDBObject = Nothing}
        End Try
    End Function

    ''' <summary>
    ''' Loads an editable result: the caller gets the filled DataSet back through ds and a command
    ''' builder through cmdb. Together with da, these can later be passed to UpdateDataSet. da must
    ''' be an existing adapter.
    ''' </summary>
    Public Function Retrieve(ByRef da As OleDbDataAdapter, ByRef ds As DataSet, ByRef cmdb As OleDbCommandBuilder, ByVal SqlCommand As String, Optional ByVal srcTable As String = "",
               Optional ByVal closeDB As Boolean = True, Optional ByVal ignoreerror As Boolean = False) As Boolean
        ' SqlCommand: Beliebiger SQL_Statement der als Recordset zurückgeliefert wird, da=OleDbDataadapter,ds=OleDbDataset

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                ' Inside a transaction the connection is assumed open. Outside, it is opened if
                ' needed and left open when the method returns.
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' With no srcTable the caller's DataSet is discarded and replaced. With srcTable, the
            ' rows are added to the existing ds under that table name, so ds must not be Nothing
            ' then.
            If srcTable = "" Then
                ' Wenn kein Tabellenname übergeben wurde, muß das Dataset zunächst aufgeräumt werden
                Try
                    ' Schließen des Datasets
                    ds.Dispose()
                Catch ex As Exception

                End Try
                ' Schließen des da
                Try
                    ' A cmdb of Nothing throws here; the Try ignores that, so the first call may
                    ' pass an unset builder.
                    cmdb.Dispose()
                Catch ex As Exception

                End Try
                ' Replaces the caller's reference through ByRef, so the caller sees the fresh
                ' DataSet.
                ds = New DataSet()
            End If

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' The conversion uses the current connection string, table prefixes and connection
            ' type, so these must be set before the first query.
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' Da mit SelectCommand erzeugen
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Loads keys and column types from the source before Fill. Fill can then match rows by
            ' primary key, and the command builder can generate update statements.
            da.FillSchema(ds, SchemaType.Source) ' *** 130415 Wieder aktiviert da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' Dataset füllen:            
            Try
                ' The named-table form fills into ds.Tables(srcTable). The other form fills into
                ' the default table name that Fill assigns.
                If srcTable <> "" Then
                    da.Fill(ds, srcTable)
                Else
                    da.Fill(ds)
                End If
            Catch ex As Exception
                ' Fill errors never change the result. The method still returns True, and the
                ' schema loaded above may stay in ds without rows.
                If ignoreerror = False Then
                    ' Messages containing "unique" or the German DateTime text are suppressed even
                    ' when ignoreerror is False; every other Fill error is shown.
                    If InStr(ex.Message, "unique") = 0 And InStr(ex.Message, "DateTime-Wert nicht ermitteln") = 0 Then
                        MsgBox(ex.Message)
                    End If
                End If
            End Try

            ' True means the command and schema stage succeeded, not that rows were loaded.
            Return True
        Catch ex As Exception
            ' Errors before Fill, such as an invalid SQL text in FillSchema, land here and return
            ' False.
            If ignoreerror = False Then
                MsgBox(ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of SELECT COUNT as a Double. If SqlCommand is given, it replaces
    ''' tablename, fieldname and where_clause entirely, but its first column must be aliased
    ''' countvalue.
    ''' </summary>
    Public Function count(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                             Optional ByVal closeDB As Boolean = True) As Double
        
        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                ' Like the other helpers, this leaves a connection it opened still open
                ' afterwards.
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            If SqlCommand = "" Then
                ' Field names with a hyphen are bracketed unless they already start with "[" or
                ' end with "]". Example: Art-Nr becomes [Art-Nr], while [Art-Nr] stays unchanged.
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                ' The where_clause is appended as raw SQL after " WHERE ", so its literals and
                ' quoting are the caller's task.
                SqlCommand = "SELECT COUNT(" & fieldname & ") AS countvalue " & _
                             "FROM " & tablename
                ' A where_clause of only spaces counts as empty, so no WHERE is added.
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' The generated or supplied SQL is converted the same way in every helper that calls
            ' SQL_Parser.
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' Recordset aufbauen
            Dim da As New OleDbDataAdapter
            Dim ds As New DataSet
            Dim cmdb As New OleDbCommandBuilder

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' Unlike the other value helpers, this one runs no FillSchema beforehand. A failure
            ' here goes to the outer Catch, which shows a message box and returns 0.
            da.Fill(ds)
            Dim vaWert As Object
            ' Only the first row is read. COUNT without GROUP BY returns exactly one row, but a
            ' supplied SqlCommand may return more.
            If ds.Tables(0).Rows.Count > 0 Then
                ' The value is read by position, while the NULL test below uses the alias name. A
                ' supplied query lacking the countvalue alias therefore throws and ends as 0 with
                ' a message box.
                vaWert = ds.Tables(0).Rows(0).Item(0)
                ' A NULL count is reported as 0, the same as an empty result.
                If IsDBNull(ds.Tables(0).Rows(0).Item("countvalue")) Then
                    Return 0
                Else
                    Return Convert.ToDouble(vaWert)
                End If
            Else
                ' Zero rows, NULL and errors all yield 0, so a 0 result cannot tell these cases
                ' apart.
                Return 0
            End If

        Catch ex As Exception
            ' Errors are shown in a message box, which needs an interactive session.
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row's first column as text. A supplied SqlCommand must alias that column
    ''' fieldcontent, or the NULL test below throws and the result is "".
    ''' </summary>
    Public Function getvaluestring(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                             Optional ByVal closeDB As Boolean = True) As String
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' The statement is generated only when no SqlCommand is passed; the hyphen bracketing
            ' matches count.
            If SqlCommand = "" Then
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                ' Selects the column without TOP or ORDER BY, so which row comes first depends on
                ' the database.
                SqlCommand = "SELECT " & fieldname & " AS fieldcontent " & _
                             "FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' The parser is released right after use, since it is needed only for this conversion.
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)
            o_SQL_Parser = Nothing

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Must run before the command builder is created, so the builder sees key information.
            ' Schema errors are caught below and shown in a message box.
            da.FillSchema(ds, SchemaType.Source) ' *** Wieder aktiviert da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' Any Fill error goes to the outer Catch, shows a message box and returns "".
            da.Fill(ds)

            Dim vaWert As Object
            ' More than one matching row is allowed; every row after the first is ignored.
            If ds.Tables(0).Rows.Count > 0 Then
                vaWert = ds.Tables(0).Rows(0).Item(0)
                ' NULL, no row and errors all return "", the same as a genuinely empty text.
                If IsDBNull(ds.Tables(0).Rows(0).Item("fieldcontent")) Then
                    Return ""
                Else
                    Return Convert.ToString(vaWert)
                End If
            Else
                'feld nicht gefunden
                Return ""
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same as getvaluestring, but converts the first row's fieldcontent to Double and uses 0 where
    ''' that method uses "".
    ''' </summary>
    Public Function getvaluenumeric(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                             Optional ByVal closeDB As Boolean = True) As Double
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' The generated statement matches getvaluestring's; only the conversion below differs.
            If SqlCommand = "" Then
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                SqlCommand = "SELECT " & fieldname & " AS fieldcontent " & _
                             "FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' The conversion happens before the adapter is built, so the adapter always runs the
            ' converted SQL.
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)
            o_SQL_Parser = Nothing

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Since FillSchema already created ds.Tables(0), the row test below still works if
            ' Fill fails.
            da.FillSchema(ds, SchemaType.Source) ' *** Wieder aktiviert da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' Unlike the sibling helpers, Fill errors are suppressed here without a message box. A
            ' failed Fill leaves the table empty, and the method returns 0.
            Try
                da.Fill(ds)
            Catch ex As Exception
            End Try

            Dim vaWert As Object
            ' Zero rows means no match or a failed Fill. Both return 0.
            If ds.Tables(0).Rows.Count > 0 Then
                vaWert = ds.Tables(0).Rows(0).Item(0)
                If IsDBNull(ds.Tables(0).Rows(0).Item("fieldcontent")) Then
                    Return 0
                Else
                    Return Convert.ToDouble(vaWert)
                End If
            Else
                'feld nicht gefunden oder  "Daten nicht gefunden"
                Return 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as getvaluestring, converting the first row's fieldcontent to Boolean; a
    ''' missing row, NULL or error yields False.
    ''' </summary>
    Public Function getvaluebool(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                             Optional ByVal closeDB As Boolean = True) As Boolean
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' Uses the same column alias and hyphen bracketing as the other getvalue helpers.
            If SqlCommand = "" Then
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                SqlCommand = "SELECT " & fieldname & " AS fieldcontent " & _
                             "FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' The conversion rules are the same for every helper, so Boolean columns are selected
            ' exactly like text ones.
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)
            o_SQL_Parser = Nothing

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Loads the column type, so a boolean column arrives as Boolean and converts directly
            ' below.
            da.FillSchema(ds, SchemaType.Source) ' *** wieder eingefügt da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' Any error here goes to the outer Catch, shows a message box and returns False.
            da.Fill(ds)

            Dim vaWert As Object
            ' Only the first row counts; further matches are ignored.
            If ds.Tables(0).Rows.Count > 0 Then
                vaWert = ds.Tables(0).Rows(0).Item(0)
                If IsDBNull(ds.Tables(0).Rows(0).Item("fieldcontent")) Then
                    Return False
                Else
                    ' Numeric values convert as non-zero to True and zero to False. Text converts
                    ' only if it reads "True" or "False"; other text throws and ends as False with
                    ' a message box.
                    Return Convert.ToBoolean(vaWert)
                End If
            Else
                'feld nicht gefunden oder  "Daten nicht gefunden"
                Return False
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    ' getmax 20110201
    Public Function getmax(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                             Optional ByVal closeDB As Boolean = True) As Double
        ' Selects MAX of the field, optionally filtered by where_clause, and returns it as a
        ' Double.
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' A supplied SqlCommand replaces the generated MAX query and must alias its column
            ' fieldcontent.
            If SqlCommand = "" Then
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                ' An aggregate without GROUP BY returns one row, with NULL when no row matches the
                ' filter.
                SqlCommand = "SELECT MAX(" & fieldname & ") AS fieldcontent " & _
                             "FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' Recordset aufbauen
            ds = New DataSet

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Loads the schema first, as the other helpers do, so the result column's type is
            ' known before Fill.
            da.FillSchema(ds, SchemaType.Source) ' *** Wieder eingefügt da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' A Fill error goes to the outer Catch, shows a message box and returns 0.
            da.Fill(ds)

            Dim vaWert As Object
            ' For the generated query there is always one row. An empty filter result shows up as
            ' NULL, not as a missing row.
            If ds.Tables(0).Rows.Count > 0 Then
                vaWert = ds.Tables(0).Rows(0).Item(0)
                ' Example: MAX over an empty filter gives NULL, so the method returns 0. Callers
                ' cannot tell this apart from a real maximum of 0.
                If IsDBNull(ds.Tables(0).Rows(0).Item("fieldcontent")) Then
                    Return 0
                Else
                    Return Convert.ToDouble(vaWert)
                End If
            Else
                'feld nicht gefunden oder  "Daten nicht gefunden"
                Return 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of getmax using MIN. An empty filter result likewise yields 0, indistinguishable
    ''' from a real minimum of 0.
    ''' </summary>
    Public Function getmin(ByVal tablename As String, ByVal fieldname As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
                            Optional ByVal closeDB As Boolean = True) As Double
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' A supplied SqlCommand replaces the generated MIN query and must alias its column
            ' fieldcontent.
            If SqlCommand = "" Then
                If InStr(fieldname, "-") > 0 And Not Left(fieldname, 1) = "[" And Not Right(fieldname, 1) = "]" Then
                    fieldname = "[" + fieldname + "]"
                End If
                ' Without GROUP BY, the aggregate again returns one row, which holds NULL when
                ' nothing matches.
                SqlCommand = "SELECT MIN(" & fieldname & ") AS fieldcontent " & _
                             "FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' Recordset aufbauen
            ds = New DataSet

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' Loads the result column's schema before Fill, matching getmax.
            da.FillSchema(ds, SchemaType.Source) ' *** Wieder eingefügt da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim  da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            da.Fill(ds)

            Dim vaWert As Object
            ' Only the first row is read, which is the single aggregate row for the generated
            ' query.
            If ds.Tables(0).Rows.Count > 0 Then
                vaWert = ds.Tables(0).Rows(0).Item(0)
                If IsDBNull(ds.Tables(0).Rows(0).Item("fieldcontent")) Then
                    Return 0
                Else
                    Return Convert.ToDouble(vaWert)
                End If
            Else
                'feld nicht gefunden oder  "Daten nicht gefunden"
                Return 0
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs a TOP 1 select of the field and returns whether the query executes. Rows are not
    ''' needed: an existing field in an empty table still returns True.
    ''' </summary>
    Public Function FieldExists(ByVal tablename As String, ByVal fieldName As String, Optional ByVal where_clause As String = "", Optional ByVal SqlCommand As String = "",
               Optional ByVal closeDB As Boolean = True) As Boolean
        Dim da As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim cmdb As New OleDbCommandBuilder
        ' Set to False here but never read; the result comes from the Return statements below.
        Dim boolReturn As Boolean = False

        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' A supplied SqlCommand is tested instead, which turns this into a plain check that
            ' the statement runs.
            If SqlCommand = "" Then
                If InStr(fieldName, "-") > 0 And Not Left(fieldName, 1) = "[" And Not Right(fieldName, 1) = "]" Then
                    fieldName = "[" + fieldName + "]"
                End If
                ' TOP 1 keeps the probe cheap on large tables.
                SqlCommand = "SELECT TOP 1 " & fieldName & " FROM " & tablename
                If Trim(where_clause) <> "" Then
                    SqlCommand = SqlCommand + " WHERE " + where_clause
                End If
            End If

            ' Recordset aufbauen
            ds = New DataSet

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' Da mit SelectCommand erzeugen 
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' An unknown field or table usually fails here already, when the provider prepares the
            ' statement for its schema, and leads to False.
            da.FillSchema(ds, SchemaType.Source) ' *** Wieder eingefügt da sonst nach Pfadumstellung Fehler auftreten

            ' insertcommand, updatecommand und deletecommand beim da erzeugen und ausführen
            cmdb = New OleDbCommandBuilder(da)

            ' A failure here also goes to the Catch and returns False.
            da.Fill(ds)

            ' Both branches return True; only an exception above leads to False.
            If ds.Tables(0).Rows.Count > 0 Then
                ' Recordset konnte geöffnet werden, d.h. Fieldname ist okay
                Return True
            Else
                ' Recordset liefert keine Zeilen, trotzdem OK da Fieldname richtig gewesen sein sollte
                Return True
            End If

        Catch ex As Exception
            ' No message box here, unlike the value helpers; any error, including a connection
            ' failure, simply reads as "field does not exist".
            Return False
        End Try
    End Function

    ' *** die folgende Funktion öffnet einen Table Dataadapter und liefert nur dessen Spaltennamen
    ' *** keine anschließende Verwendung im Dataadapter vorgesehen! (130821)
    Public Function GetTableStructure(ByRef da As OleDbDataAdapter, ByRef ds As DataSet, ByRef cmdb As OleDbCommandBuilder, ByVal tablename As String,
                            Optional ByVal closeDB As Boolean = True) As Boolean

        ' Set to True here but never read; the method returns its result directly.
        Dim bRC As Boolean = True
        Try
            ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
            If m_Transaction_Open = False Then
                If Not m_DBConnection.State = ConnectionState.Open Then
                    OpenDBConnection()
                End If
            End If

            ' *** check, ob Tablename gefüllt
            If (tablename = "") Or (tablename = " ") Then
                ' An empty or single-space name returns True without touching da, ds or cmdb, so
                ' the caller's objects stay as they were.
                Return True
            End If

            ' *** SQL-Command erstellen
            Dim SqlCommand As String = "SELECT * FROM " & tablename & " WHERE 1 = 2"

            ' *** Recordset aufbauen
            ds = New DataSet

            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim o_SQL_Parser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            SqlCommand = o_SQL_Parser.Convert_SQL_to_SQLServer(SqlCommand, m_ConnectionString, m_ConnectionType)

            ' *** Da mit SelectCommand erzeugen
            da.SelectCommand = New OleDbCommand(SqlCommand, m_DBConnection)

            ' *** Transaktionsobjekt anhängen
            da.SelectCommand.Transaction = m_DBTransaction

            ' *** Einlesen der DataAdapter-Strukturen
            da.FillSchema(ds, SchemaType.Source)

            ' *** CommandBuilder starten
            cmdb = New OleDbCommandBuilder(da)

            ' *** Dataset füllen
            da.Fill(ds)

            ' *** kein Datensatz soll gefüllt sein!
            If ds.Tables(0).Rows.Count > 0 Then
                ' *** Operation OK, das Table Dataset kennt die Spaltennamen
                Return True
            Else
                ' *** Operation OK, das Table Dataset kennt die Spaltennamen
                Return True
            End If

        Catch ex As Exception
            ' *** Fehler in der Select-Operation
            Return False
        End Try

    End Function

    ' 20131008 ++
    Public Function FillDataSet(ByVal strSQLString As String, ByRef intRowCount As Integer, ByRef objDataSet As DataSet, ByVal strTableName As String) As Boolean
        ' geändert für ADO.NET 20090515
        Try
            ' Like FillDataTable, the SQL is sent without SQL_Parser. objDataSet must be an
            ' existing DataSet.
            Using objDA As New OleDbDataAdapter(strSQLString, m_DBConnection)
                ' Outside a transaction, the adapter opens and closes a closed connection itself.
                If m_Transaction_Open Then objDA.SelectCommand.Transaction = m_DBTransaction
                ' intRowCount gets the number of rows added. If strTableName already exists in the
                ' set, the rows go into that table.
                intRowCount = objDA.Fill(objDataSet, strTableName)
            End Using
        Catch ex As Exception
            ' On failure intRowCount keeps its previous value, so callers should test the Boolean
            ' result first.
            Return False
        End Try
        Return True
    End Function

    ' neue Funktion zum Füllen eines Datasets mit SELECT 27032015 (zurzeit nur selektive Verwendung)
    Public Function FillDataSet(ByVal SQLCommandString As String, Optional ByVal objDS As DataSet = Nothing, Optional ByVal strTableName As String = "KS1TempTable") As DataSet
        ' Holds the row count from Fill; this overload does not return it.
        Dim intRows As Integer = 0
        Try
            ' Used only when the caller passes no DataSet; a passed one is filled in place and
            ' returned.
            Dim objDataSet As New DataSet()
            ' Because objDS is a reference, filling objDataSet also changes the caller's DataSet.
            If objDS IsNot Nothing Then
                objDataSet = objDS
            End If
            ' Again no SQL_Parser: the statement must already suit the connected provider.
            Using objDA As New OleDbDataAdapter(SQLCommandString, m_DBConnection)
                If m_Transaction_Open Then objDA.SelectCommand.Transaction = m_DBTransaction
                ' *** Füllen des DataAdapters und Kontrolle des Returns
                intRows = objDA.Fill(objDataSet, strTableName)
                ' Returns the same instance the caller passed in, or the new DataSet.
                Return objDataSet
            End Using
        Catch ex As Exception
            ' Nothing signals failure, so callers must test for it before use.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the changes in ds back through da and cb, normally as obtained from Retrieve. Returns
    ''' the number of rows written, or 0 when the update fails.
    ''' </summary>
    Public Function UpdateDataSet(ByRef da As OleDbDataAdapter, ByRef ds As DataSet, ByRef cb As OleDbCommandBuilder) As Integer
        Dim intRecordsAffected As Integer = 0

        Try
            ' *** Update-Command's initialisieren
            If cb.QuotePrefix = Nothing Then
                ' Quote characters must be set before the builder generates its commands. Brackets
                ' let generated statements use names with hyphens, such as [Art-Nr].
                cb.QuotePrefix = "["
            End If
            ' Compared with Nothing: VB treats the builder's default empty string as equal to
            ' Nothing, so the bracket is applied whenever no suffix was set.
            If cb.QuoteSuffix = Nothing Then
                cb.QuoteSuffix = "]"
            End If
            ' *** Transaktionsobjekt anhängen
            If Not (m_DBTransaction Is Nothing) Then
                ' GetUpdateCommand makes the builder generate the update statement now and returns
                ' the command that da.Update will use.
                Dim sqlCMD As OleDbCommand = cb.GetUpdateCommand()
                ' Attached only while a transaction object exists. A spent transaction, whose
                ' Connection is Nothing, still passes this test.
                sqlCMD.Transaction = m_DBTransaction
            End If
        Catch ex As Exception
            ' Setup errors go only to debug output; the update below is still attempted.
            Debug.WriteLine(ex)
        End Try

        ' Runs even when the setup above failed.
        Try
            ' *** Update Dataset
            intRecordsAffected = da.Update(ds)
            ' Update returns the number of rows it changed, summed over inserts, updates and
            ' deletes.
            Return intRecordsAffected
        Catch ex As Exception
            ' If Update throws, intRecordsAffected was never assigned, so 0 is returned after the
            ' message box.
            MsgBox(ex.Message)
            Return intRecordsAffected
        End Try


    End Function

    ''' <summary>
    ''' Runs one statement without a result set and reports the affected row count in GetRows.
    ''' Outside a transaction, closeDB True closes the connection afterwards.
    ''' </summary>
    Public Function ExecuteSQLNonQuery(ByVal strSQL As String, Optional ByVal closeDB As Boolean = True, Optional noerror As Boolean = False) As DBTypes(Of Boolean)
        Dim intRecordCount As Integer = 0
        Try
            ' 20130501 ++ Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim objSQLParser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText,
                                               m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            ' Converted before the command is built, so the command text is the converted SQL.
            strSQL = objSQLParser.Convert_SQL_to_SQLServer(strSQL, m_ConnectionString, m_ConnectionType)

            ' 20140610 ++
            Using SqlCommand As New OleDbCommand(strSQL, m_DBConnection)
                ' Wenn keine Transaktion offen ist, DB-Verbindung öffnen oder schon offen
                If m_Transaction_Open = False Then
                    ' Opening after creating the command is fine, since OleDbCommand needs an open
                    ' connection only when it executes.
                    If Not m_DBConnection.State = ConnectionState.Open Then
                        OpenDBConnection()
                    End If
                End If
                ' Inside a transaction the command must carry it, or OleDb refuses to execute.
                If m_Transaction_Open Then
                    SqlCommand.Transaction = m_DBTransaction
                End If
                ' The provider's affected-row count; for some statement types it may be -1.
                intRecordCount = SqlCommand.ExecuteNonQuery() ' record count
                ' A connection owned by an open transaction is never closed here, whatever closeDB
                ' says.
                If m_Transaction_Open = False And closeDB = True Then
                    CloseDBConnection()
                End If
            End Using
            ' GetDBObject carries no data here; ISOpOK and GetRows are the meaningful fields.
            Return New DBTypes(Of Boolean) With {.ISOpOK = True, .GetMessage = "ExecuteNonQuery OK", .GetRows = intRecordCount, .GetDBObject = False}
        Catch ex As Exception
            Debug.WriteLine(ex)
            ' noerror True suppresses only the message box; the failure is still written to debug
            ' output and reported in the result.
            If noerror = False Then MsgBox(ex.Message)
            ' Failure reports 0 rows and the exception text after "ERROR: ".
            Return New DBTypes(Of Boolean) With {.ISOpOK = False, .GetMessage = "ERROR: " & ex.Message, .GetRows = 0, .GetDBObject = False}
        End Try
    End Function

    ' *** Fügt mehrere SQL-Statements zusammen, um sie einfacher abzusetzen
    ' *** Die Befehle werden durch einen Strichpunkt (;) getrennt
    Public Function ExecuteSQLStaple(ByVal strSQL As String) As DBTypes(Of Boolean)
        ' Collects the combined result; it is returned even when the loop throws.
        Dim retTotal As New DBTypes(Of Boolean)
        Try
            ' Appending a semicolon makes a single statement yield parts after Split. Example: "A"
            ' becomes "A;", giving "A" and an empty part.
            If InStr(strSQL, ";") = 0 Then
                strSQL = strSQL & ";"
            End If
            ' Splits on every semicolon in the text, with no regard to quoting.
            Dim arStr() As String = strSQL.Split(Char.Parse(";"))
            For Each strsp As String In arStr
                Try
                    ' Empty parts, such as the one after a trailing semicolon, are skipped.
                    If strsp.Trim <> "" Then
                        ' Each part runs as its own statement, with closeDB True and message boxes
                        ' on error. Outside a transaction, each part therefore opens and closes
                        ' the connection.
                        Dim retrn As DBTypes(Of Boolean) = ExecuteSQLNonQuery(strsp, True, False)
                        ' ISOpOK becomes True once any statement succeeds, and failures never
                        ' reset it. Example: one success and two failures still report True.
                        If retrn.ISOpOK = True Then retTotal.ISOpOK = True
                        ' Failed statements return 0 rows, so the sum counts only successful ones.
                        retTotal.GetRows += retrn.GetRows
                    End If
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
        ' Callers that need per-statement results must call ExecuteSQLNonQuery themselves.
        Return retTotal
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there is no row or an error
    ''' occurs.
    ''' </summary>
    Public Function ExecuteScalar(ByVal strSQL As String) As Object
        Dim objReturn As Object = Nothing

        Try
            ' 20131009 ++ zus. Parser zur Umwandlung von Access-SQL in SQLServer-SQL verwenden
            Dim objSQLParser As New SQL_Parser(m_ConnectionString, m_TablePrefixDKS1Main, m_TablePrefixDKS1Archiv, m_TablePrefixDText, m_TablePrefixDVersion, m_TablePrefixDImportExport, m_TablePrefixDKS1ImportExport, m_ConnectionType)
            strSQL = objSQLParser.Convert_SQL_to_SQLServer(strSQL, m_ConnectionString, m_ConnectionType)

            ' The converted SQL is run on the shared connection.
            Using SqlCommand As New OleDbCommand(strSQL, m_DBConnection)
                ' Inside a transaction the open connection is reused as it is.
                If m_Transaction_Open Then
                    SqlCommand.Transaction = m_DBTransaction
                Else
                    ' Outside a transaction OpenDBConnection is always called. It closes and
                    ' reopens the connection even when it was already open.
                    OpenDBConnection()
                End If
                ' A NULL value comes back as DBNull, which differs from the Nothing returned for
                ' no rows.
                objReturn = SqlCommand.ExecuteScalar()

                ' Outside a transaction the connection is always closed afterwards, regardless of
                ' how it was opened before.
                If m_Transaction_Open = False Then CloseDBConnection()
            End Using
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            MsgBox(ex.Message)
        End Try
        ' Stays Nothing when an exception occurred, after the message box.
        Return objReturn
    End Function

    ''' <summary>
    ''' Builds an SQLOLEDB connection string with SQL login. Example: ("s1", "d1", "u1") gives
    ''' "Provider=SQLOLEDB ;Data Source=s1;Initial Catalog=d1; User ID=u1;Password=;".
    ''' </summary>
    Public Function BuildConnectionString(ByVal strDataSourceName As String,
                                          ByVal strDataBaseName As String,
                                          ByVal strUserLogin As String,
                                          Optional ByVal strPublicPassword As String = "",
                                          Optional ByVal strSecurePassword As String = "") As String

        ' *** 20110924 Hinweis: derzeit keine Umsetzung des Passwortes, da Verschlüsselungsalgorithmus noch nicht klar
        ' *** deshalb muss für strSecurePassword ein leerer String gesetzt werden!

        Dim strPasswort As String
        ' A non-empty strSecurePassword is checked only for length and is not used as the
        ' password.
        If strSecurePassword.Length > 0 Then
            strPasswort = "Ein Algorithmus zum Entschlüsseln"
        Else
            ' Leaves the Password key present but empty in the resulting string.
            strPasswort = ""
        End If

        ' *** erzeugung nach ADO.NET 

        Return "Provider=SQLOLEDB ;" _
          & "Data Source=" & strDataSourceName & ";" _
          & "Initial Catalog=" & strDataBaseName & "; " _
          & "User ID=" & strUserLogin & ";" _
          & "Password=" & strPasswort & ";"

    End Function

End Class
End Namespace
