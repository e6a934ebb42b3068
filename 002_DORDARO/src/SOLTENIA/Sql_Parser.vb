' Rewrites Access-style SQL strings into SQL Server (T-SQL) form and puts a database prefix in
' front of table names. The constructor stores the connect string and six prefixes, and it derives
' a database type from the connect string; that type decides whether Convert_SQL_to_SQLServer
' returns a statement untouched. Otherwise that method runs a fixed chain: plain swaps through
' Replace_Text, then replace_* helpers that walk parentheses by hand to rewrite IIf, InStr, CDate,
' IsNull, Trim, IsNumeric, IsDate and IN 'file' clauses, and last Create_Table_Prefix. Several
' steps use Count_chars to skip text inside single-quoted literals. Most methods run under On
' Error Resume Next, so a failing step is passed over rather than raised.
Namespace SOLTENIA
''' <summary>
''' State is set once in the constructor and only read afterwards: lv_DBType picks the pass-through
''' case and the default prefix, and the gv_Prefix_* fields are what gets inserted or recognised as
''' already present.
''' </summary>
Public Class SQL_Parser
    ''' <summary>
    ''' Holds one of "ACCESS", "DKS1MAIN.MDB", "MYSQL", "DTEXT.MDB", or this initial value when the
    ''' connect string matches none of the constructor's tests.
    ''' </summary>
    Private lv_DBType As String = "Access"
    Public gv_Connection_String As String
    ''' <summary>
    ''' The dks1main and dks1archiv prefixes serve two roles: one of them may be inserted, and both
    ''' are tested by every prefix pass to tell whether a name already carries a prefix.
    ''' </summary>
    Public gv_Prefix_dks1main As String
    Public gv_Prefix_dks1archiv As String
    Public gv_Prefix_dtext As String
    Public gv_Prefix_dversion As String
    Public gv_Prefix_dimportexport As String
    Public gv_Prefix_dks1importexport As String
    ''' <summary>
    ''' Takes connectiontype only to decide the type; Convert_SQL_to_SQLServer and
    ''' Create_Table_Prefix are given their own connectiontype on each call.
    ''' </summary>
    Public Sub New(ConnectString As String, Prefix_dks1main As String, Prefix_dks1archiv As String, Prefix_dtext As String, Prefix_dversion As String, Prefix_dimportexport As String, Prefix_dks1importexport As String, connectiontype As String)
        ' The tests are tried in order and the first match wins, all ignoring case. A string
        ' naming an .mdb file is ACCESS even if it also names SQLOLEDB.
        If ConnectString.ToUpper.Contains(".mdb".ToUpper) Then
            lv_DBType = "ACCESS"
        ElseIf ConnectString.ToUpper.Contains("Provider=SQLOLEDB".ToUpper) Then
            lv_DBType = "DKS1MAIN.MDB"
        ElseIf ConnectString.ToUpper.Contains("MySQL".ToUpper) Then
            lv_DBType = "MYSQL"
        End If
        ' "text" overrides whatever the connect string gave, so a SQLOLEDB connection of type
        ' "text" later takes the dtext prefix.
        If connectiontype = "text" Then
            lv_DBType = "DTEXT.MDB"
        End If
        gv_Connection_String = ConnectString
        gv_Prefix_dks1main = Prefix_dks1main
        gv_Prefix_dks1archiv = Prefix_dks1archiv
        gv_Prefix_dtext = Prefix_dtext
        gv_Prefix_dversion = Prefix_dversion
        gv_Prefix_dimportexport = Prefix_dimportexport
        gv_Prefix_dks1importexport = Prefix_dks1importexport
    End Sub

    ''' <summary>
    ''' Returns the converted statement. The ConnectString and connectiontype passed here are used
    ''' for this call only; the stored fields are not updated.
    ''' </summary>
    Public Function Convert_SQL_to_SQLServer(ByVal SQLString As String, ConnectString As String, connectiontype As String) As String
        ' If a step raises, that assignment is skipped and SQLString keeps its previous value, so
        ' the rest of the chain still runs on it.
        On Error Resume Next
        ' And binds tighter than Or, so this reads: MYSQL, or ACCESS, or (DTEXT.MDB with an empty
        ' dtext prefix). Each of these returns the input unchanged.
        If lv_DBType = "MYSQL" Or lv_DBType = "ACCESS" Or lv_DBType = "DTEXT.MDB" And gv_Prefix_dtext = "" Then
            Convert_SQL_to_SQLServer = SQLString
        Else
            ' Uses the ConnectString argument, not the stored field. A connection naming any of
            ' these three strings also gets the statement back unchanged.
            If InStr(UCase(ConnectString), "KS1INI") = 0 And InStr(UCase(ConnectString), "DRUCK.MDB") = 0 And InStr(UCase(ConnectString), "IMPORTEXPORT") = 0 Then
                ' TRUE and FALSE are swapped for 1 and 0 first. This runs while double quotes are
                ' still double quotes, and their literal test counts only single quotes.
                SQLString = replace_TRUE(SQLString)
                SQLString = replace_FALSE(SQLString)
                SQLString = Replace_Text(SQLString, "CSTR(", "CONVERT(nvarchar,")
                SQLString = Replace_Text(SQLString, "CINT(", "CONVERT(int,")
                SQLString = Replace_Text(SQLString, "CLNG(", "CONVERT(int,")
                SQLString = Replace_Text(SQLString, "CDBL(", "CONVERT(float,")
                SQLString = Replace_Text(SQLString, "CBOOL(", "CONVERT(bit,")
                ' "CHR(" is exactly four characters long, so Replace_Text's chr(n) decoding, which
                ' needs a longer argument, leaves it as literal text.
                SQLString = Replace_Text(SQLString, "CHR(", "CHAR(")
                SQLString = Replace_Text(SQLString, "ASC(", "ASCII(")
                SQLString = Replace_Text(SQLString, "DELETE *", "DELETE")
                SQLString = Replace_Text(SQLString, "UCASE(", "UPPER(")
                SQLString = Replace_Text(SQLString, "LCASE(", "LOWER(")
                SQLString = replace_TRIM(SQLString)
                ' Double quotes become single quotes before Create_Table_Prefix runs. Its
                ' odd-quote test in the dot pass counts only single quotes, so string literals
                ' have to be in that form by then.
                SQLString = Replace_Text(SQLString, Chr(34), "'")
                SQLString = Replace_Text(SQLString, "[!", "[^")
                ' Access date literals written as #...# become quoted strings.
                SQLString = Replace_Text(SQLString, "#", "'")
                SQLString = Replace_Text(SQLString, "MID(", "SUBSTRING(")
                ' Each helper below scans its own call, so the order matters. The CDbl swap above
                ' must already have produced "CONVERT(float," for the dot pass to spot it.
                ' replace_IN_DATABASE must produce OPENROWSET before the prefix passes, which skip
                ' it.
                SQLString = replace_ISNULL(SQLString)
                SQLString = replace_ISNUMERIC(SQLString)
                SQLString = replace_ISDATE(SQLString)
                SQLString = replace_IN_DATABASE(SQLString)
                SQLString = replace_IIF(SQLString)
                SQLString = replace_instr(SQLString)
                SQLString = replace_CDATE(SQLString)

                ' "none" skips prefixing only; every rewrite above and the USER/KEY handling below
                ' still run.
                If connectiontype <> "none" Then
                    SQLString = Create_Table_Prefix(SQLString, ConnectString, connectiontype)
                End If
                ' Brackets are first removed and then put back wherever the word stands after a
                ' space. Already bracketed and bare names therefore end up the same: "[USER], "
                ' and " USER," both end as "[USER],".
                SQLString = Replace_Text(SQLString, "[USER],", "USER,", False, False)
                SQLString = Replace_Text(SQLString, "[USER] ", "USER ", False, False)
                SQLString = Replace_Text(SQLString, " USER,", "[USER],", False, False)
                SQLString = Replace_Text(SQLString, " USER ", "[USER] ", False, False)
                SQLString = Replace_Text(SQLString, "[KEY],", "KEY,", False, False)
                SQLString = Replace_Text(SQLString, "[KEY] ", "KEY ", False, False)
                SQLString = Replace_Text(SQLString, " KEY,", " [KEY],", False, False)
                SQLString = Replace_Text(SQLString, " KEY ", " [KEY] ", False, False)
                ' The KEY rule above also turns " PRIMARY KEY " into " PRIMARY [KEY] ", so this
                ' line restores the constraint keyword.
                SQLString = Replace_Text(SQLString, " PRIMARY [KEY] ", " PRIMARY KEY ", False, False)


            End If
            Convert_SQL_to_SQLServer = SQLString
        End If

    End Function

    ''' <summary>
    ''' Rewrites IIf(cond, a, b) as CASE WHEN cond THEN a ELSE b END. Each pass handles the first
    ''' IIF( left in the string, so nested calls are reached on later passes. For example,
    ''' "IIF(a&gt;1,'x','y')" becomes "CASE WHEN a&gt;1 THEN 'x' ELSE 'y' END ".
    ''' </summary>
    Public Function replace_IIF(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_zaehler_klammer As Integer
        Dim lv_zaehler_Komma As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        On Error Resume Next
        i = InStr(UCase(SQLString), "IIF(")
        Do While i > 0
            ' "IIF(" is 4 characters and "CASE WHEN " is 10, so lv_pos = i + 9 points at that
            ' trailing space. The scan starts just after it, at depth 1 for the removed
            ' parenthesis.
            SQLString = Left(SQLString, i - 1) & "CASE WHEN " & Mid(SQLString, i + 4)
            lv_zaehler_klammer = 1
            lv_zaehler_Komma = 0
            lv_Zchn = "@"
            lv_pos = i + 9
            ' The scan stops at the call's own closing parenthesis (depth 0) or when Mid runs past
            ' the end and returns "".
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
                ' Only commas at depth 1 separate the IIf arguments; commas inside nested calls
                ' are at a deeper level. Each comma is replaced by a six-character word, and
                ' lv_pos moves forward by 5 so the next read comes right after it.
                If lv_Zchn = "," And lv_zaehler_klammer = 1 Then
                    lv_zaehler_Komma = lv_zaehler_Komma + 1
                    If lv_zaehler_Komma = 1 Then
                        SQLString = Left(SQLString, lv_pos - 1) & " THEN " & Mid(SQLString, lv_pos + 1)
                        lv_pos = lv_pos + 5
                    End If
                    If lv_zaehler_Komma = 2 Then
                        SQLString = Left(SQLString, lv_pos - 1) & " ELSE " & Mid(SQLString, lv_pos + 1)
                        lv_pos = lv_pos + 5
                    End If
                End If
            Loop
            ' Replaces the closing parenthesis with END. If the string ended first, lv_pos is past
            ' the end and " END " is appended.
            SQLString = Left(SQLString, lv_pos - 1) & " END " & Mid(SQLString, lv_pos + 1)
            lv_pos = lv_pos + 5
            i = InStr(UCase(SQLString), "IIF(")
        Loop

        replace_IIF = SQLString
    End Function

    ''' <summary>
    ''' Rewrites InStr(str, search) as CHARINDEX(search, str), since the two argument orders differ.
    ''' For example, "INSTR(Name,'x')" becomes "CHARINDEX('x',Name)".
    ''' </summary>
    Public Function replace_instr(ByVal SQLString As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim lv_zaehler_klammer As Integer
        Dim lv_zaehler_Komma As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim temp_string As String = ""
        Dim Temp_string2 As String = ""
        Dim temp1 As String = ""
        i = InStr(UCase(SQLString), "INSTR(")
        Do While i > 0
            ' Only the five letters are swapped and "(" is kept, so "CHARINDEX(" fills positions i
            ' to i+9 and the scan starts after that parenthesis.
            SQLString = Left(SQLString, i - 1) & "CHARINDEX" & Mid(SQLString, i + 5)
            lv_zaehler_klammer = 1
            lv_zaehler_Komma = 0
            lv_Zchn = "@"
            lv_pos = i + 9
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                temp_string = temp_string & lv_Zchn
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
                If lv_Zchn = "," And lv_zaehler_klammer = 1 Then
                    lv_zaehler_Komma = lv_zaehler_Komma + 1
                    If lv_zaehler_Komma = 1 Then
                        ' At the first top-level comma, the text gathered so far without the comma
                        ' is the first argument. temp_string is reset so it then gathers the rest.
                        Temp_string2 = Left(temp_string, Len(temp_string) - 1)
                        temp_string = ""
                    End If
                End If
            Loop

            temp1 = Left(temp_string, Len(temp_string) - 1)
            temp_string = ""
            ' Keeps everything up to and including "CHARINDEX(", then writes the second argument,
            ' a comma and the first one. The text after the old closing parenthesis follows.
            SQLString = Left(SQLString, i + 9) & temp1 & "," & Temp_string2 & ")" & Mid(SQLString, lv_pos + 1)
            lv_pos = lv_pos + 5
            i = InStr(UCase(SQLString), "INSTR(")
        Loop

        replace_instr = SQLString
    End Function

    ''' <summary>
    ''' Rewrites CDate(x) as CONVERT(datetime,CAST(x as date),104). The argument is found by
    ''' parenthesis depth, so nested calls inside it are carried over whole.
    ''' </summary>
    Public Function replace_CDATE(ByVal SQLString As String) As String

        On Error Resume Next
        Dim i As Integer
        Dim lv_zaehler_klammer As Integer
        Dim lv_zaehler_Komma As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim temp_string As String = ""
        Dim lv_string As String
        Dim temp1 As String = ""
        i = InStr(UCase(SQLString), "CDATE(")
        Do While i > 0
            SQLString = Left(SQLString, i - 1) & "CAST" & Mid(SQLString, i + 5)
            lv_zaehler_klammer = 1
            lv_zaehler_Komma = 0
            lv_Zchn = "@"
            lv_pos = i + 4
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                temp_string = temp_string & lv_Zchn
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
            Loop

            lv_string = Left(temp_string, Len(temp_string) - 1)
            temp_string = ""
            ' For example, "CDATE(Datum)" becomes "CONVERT(datetime,CAST(Datum as date),104)". The
            ' new text contains no "CDATE(", so the next search moves on.
            SQLString = Left(SQLString, i - 1) & "CONVERT(datetime,CAST(" & lv_string & " as date),104)" & Mid(SQLString, lv_pos + 1)
            lv_pos = lv_pos + 5
            i = InStr(UCase(SQLString), "CDATE(")
        Loop

        replace_CDATE = SQLString
    End Function

    ''' <summary>
    ''' Rewrites IsNull(x) as "x IS NULL " and NOT IsNull(x) as "x IS NOT NULL ". The call name is
    ''' cut out first, so the argument starts at i.
    ''' </summary>
    Public Function replace_ISNULL(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim lv_zaehler_klammer As Integer
        On Error Resume Next
        i = InStr(UCase(SQLString), "ISNULL(")
        Do While i > 0
            ' After this cut, i points at the first character of the argument and the matching ")"
            ' is still in place.
            SQLString = Left(SQLString, i - 1) & Mid(SQLString, i + 7)
            Dim lv_NOT As String = ""
            ' Only the five characters before the call are looked at. Mid$ raises an error when its
            ' start is below 1. So when the call begins within the first five characters, this line
            ' is skipped under On Error Resume Next and lv_NOT stays empty.
            If UCase(Mid$(SQLString, i - 5, 5)).Contains("NOT") Then lv_NOT = "NOT "
            lv_pos = i - 1
            'Wenn ISNULL
            lv_zaehler_klammer = 1
            lv_Zchn = "@"
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
            Loop
            If lv_NOT <> "" Then
                ' The NOT form keeps text up to i-5 and drops the four characters before the
                ' argument. For example, "WHERE NOT ISNULL(Ort)" gives i=11 and lv_pos=14, and
                ' becomes "WHERE  Ort IS NOT NULL ".
                SQLString = Left(SQLString, i - 5) & " " & Right(Left(SQLString, lv_pos - 1), Len(Left(SQLString, lv_pos)) - i) & " IS " & lv_NOT & "NULL " & Mid(SQLString, lv_pos + 1)
            Else
                ' The argument stays in place and only its closing parenthesis is replaced:
                ' "ISNULL(Ort)" becomes "Ort IS NULL ".
                SQLString = Left(SQLString, lv_pos - 1) & " IS " & lv_NOT & "NULL " & Mid(SQLString, lv_pos + 1)
            End If
            lv_pos = lv_pos + 5
            i = InStr(UCase(SQLString), "ISNULL(")
        Loop
        replace_ISNULL = SQLString
    End Function

    ''' <summary>
    ''' Turns TRIM(x) into LTRIM(RTRIM(x)), finding the argument by parenthesis depth.
    ''' </summary>
    Public Function replace_TRIM(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim lv_zaehler_klammer As Integer
        On Error Resume Next
        i = InStr(UCase(SQLString), "TRIM(")
        Do While i > 0
            ' LTRIM( and RTRIM( stay. T-SQL trims one side per call, so a bare TRIM trims both:
            ' "TRIM(x)" becomes "LTRIM(RTRIM(x))".
            If i = 1 OrElse Not UCase(Mid(SQLString, i - 1, 1)) Like "[0-9A-Z_]" Then
                lv_pos = i + 4
                lv_zaehler_klammer = 1
                lv_Zchn = "@"
                Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                    lv_pos = lv_pos + 1
                    lv_Zchn = Mid(SQLString, lv_pos, 1)
                    If lv_Zchn = "(" Then
                        lv_zaehler_klammer = lv_zaehler_klammer + 1
                    End If
                    If lv_Zchn = ")" Then
                        lv_zaehler_klammer = lv_zaehler_klammer - 1
                    End If
                Loop
                ' lv_pos - i - 5 is the argument length. For "TRIM(a)" at i=1, lv_pos=7, so one
                ' character, "a", is taken.
                SQLString = Left(SQLString, i - 1) & "LTRIM(RTRIM(" & Mid(SQLString, i + 5, lv_pos - i - 5) & "))" & Mid(SQLString, lv_pos + 1)
            End If
            ' Searching from i+5 passes over the new "LTRIM(", and the "TRIM(" inside "RTRIM("
            ' fails the boundary test. That keeps the loop from rewriting its own output.
            i = InStr(i + 5, UCase(SQLString), "TRIM(")
        Loop

        replace_TRIM = SQLString
    End Function

    ''' <summary>
    ''' T-SQL ISNUMERIC returns an integer, so each call is turned into a comparison:
    ''' "ISNUMERIC(PLZ)" becomes "ISNUMERIC(PLZ) = 1 ".
    ''' </summary>
    Public Function replace_ISNUMERIC(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim lv_zaehler_klammer As Integer
        On Error Resume Next
        i = InStr(UCase(SQLString), "ISNUMERIC(")
        Do While i > 0
            ' ISNUMERIC has nine letters, so i+9 is its "(". Depth starts at 1 and the scan begins
            ' just after it.
            lv_pos = i + 9
            'Wenn ISNUMERIC
            lv_zaehler_klammer = 1
            lv_Zchn = "@"
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
            Loop
            ' The call's closing parenthesis is replaced by ") = 1 "; the name and argument stay
            ' as they were.
            SQLString = Left(SQLString, lv_pos - 1) & ") = 1 " & Mid(SQLString, lv_pos + 1)

            lv_pos = lv_pos + 2
            ' The call name is kept, so the search resumes inside it at i+9, past its start, to
            ' avoid matching the same call again.
            i = InStr(i + 9, UCase(SQLString), "ISNUMERIC(")
        Loop

        replace_ISNUMERIC = SQLString
    End Function

    ''' <summary>
    ''' Same method as replace_ISNUMERIC: "ISDATE(x)" becomes "ISDATE(x) = 1 ". i+6 is the "(" and
    ''' the search resumes from there.
    ''' </summary>
    Public Function replace_ISDATE(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_pos As Integer
        Dim lv_Zchn As String
        Dim lv_zaehler_klammer As Integer
        On Error Resume Next
        i = InStr(UCase(SQLString), "ISDATE(")
        Do While i > 0
            lv_pos = i + 6
            'Wenn ISDATE
            lv_zaehler_klammer = 1
            lv_Zchn = "@"
            Do While lv_zaehler_klammer <> 0 And lv_Zchn <> ""
                lv_pos = lv_pos + 1
                lv_Zchn = Mid(SQLString, lv_pos, 1)
                If lv_Zchn = "(" Then
                    lv_zaehler_klammer = lv_zaehler_klammer + 1
                End If
                If lv_Zchn = ")" Then
                    lv_zaehler_klammer = lv_zaehler_klammer - 1
                End If
            Loop
            SQLString = Left(SQLString, lv_pos - 1) & ") = 1 " & Mid(SQLString, lv_pos + 1)

            lv_pos = lv_pos + 2
            i = InStr(i + 6, UCase(SQLString), "ISDATE(")
        Loop

        replace_ISDATE = SQLString
    End Function

    ''' <summary>
    ''' Turns Access's "Table IN 'file'" into an OPENROWSET call through the Jet OLE DB provider.
    ''' For example, "FROM Kunden IN 'x.mdb' WHERE" becomes "FROM
    ''' OPENROWSET('Microsoft.Jet.OLEDB.4.0','x.mdb';'admin';'',Kunden) WHERE".
    ''' </summary>
    Public Function replace_IN_DATABASE(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_Punkt As Integer
        Dim lv_TableName As String
        Dim lv_Quotechar As String
        Dim lv_Quotechar_end As Integer
        Dim lv_DatabaseName As String
        On Error Resume Next

        i = InStr(UCase(SQLString), " IN '")

        Do While i > 0
            ' Any error from the previous pass, such as a missing closing quote, ends the loop.
            If Err.Number <> 0 Then Exit Do
            ' The table name is the word between the previous space and the space in " IN '". In
            ' the example, lv_Punkt=5 and i=12, which gives "Kunden".
            lv_Punkt = InStrRev(SQLString, " ", i - 1, CompareMethod.Binary)
            lv_TableName = Mid$(SQLString, lv_Punkt + 1, i - lv_Punkt - 1)
            lv_Quotechar = Mid$(SQLString, i + 4, 1)
            lv_Quotechar_end = InStr(i + 5, SQLString, lv_Quotechar)
            lv_DatabaseName = Mid$(SQLString, i + 5, lv_Quotechar_end - (i + 5))
            ' The space before the table name is dropped and replaced by the leading space of "
            ' OPENROWSET(". Everything after the closing quote is kept.
            SQLString = Left$(SQLString, lv_Punkt - 1) & " OPENROWSET('Microsoft.Jet.OLEDB.4.0','" & lv_DatabaseName & "';'admin';''," & lv_TableName & ")" & Mid$(SQLString, lv_Quotechar_end + 1)
            i = InStr(UCase(SQLString), " IN '")
        Loop
        replace_IN_DATABASE = SQLString
        Err.Clear()
    End Function

    ''' <summary>
    ''' Removes square brackets around names, except names containing a hyphen or a space, and
    ''' SCHEMA and KEY. For example, "[Name]" becomes "Name" but "[Kunden Nr]" stays.
    ''' </summary>
    Public Function replace_eckige_Klammer(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_Quotechar_start As Integer
        Dim lv_Quotechar_end As Integer
        Dim lv_Missingname As String
        On Error Resume Next
        i = InStr(UCase(SQLString), "[")
        Do While i > 0
            lv_Quotechar_start = i
            lv_Quotechar_end = InStr(i + 1, SQLString, "]")
            lv_Missingname = Mid$(SQLString, i + 1, lv_Quotechar_end - (i + 1))
            If InStr(lv_Missingname, "-") = 0 And InStr(lv_Missingname, " ") = 0 And UCase(lv_Missingname) <> "SCHEMA" And UCase(lv_Missingname) <> "KEY" Then
                SQLString = Left$(SQLString, lv_Quotechar_start - 1) & lv_Missingname & Mid$(SQLString, lv_Quotechar_end + 1)
            End If
            ' The search resumes at the old position of "]". After the two brackets are removed,
            ' that position is already past the unbracketed name.
            i = InStr(lv_Quotechar_end, UCase(SQLString), "[")
        Loop
        replace_eckige_Klammer = SQLString
    End Function

    ''' <summary>
    ''' Inserts a database prefix before table names that follow FROM, UPDATE, JOIN, VIEW, INSERT
    ''' INTO, CREATE TABLE and DROP TABLE, and before qualifiers written as name.column. Each pass
    ''' leaves alone a name that already starts with the dks1main or dks1archiv prefix.
    ''' </summary>
    Public Function Create_Table_Prefix(ByVal SQLString As String, ConnectString As String, connectiontype As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim lv_Missingname As String
        Dim lv_ignore As Boolean
        Dim lv_temp As Integer
        Dim lv_missingPrefix As String
        On Error Resume Next

        ' lv_DBType chooses the prefix, and any unlisted type takes dks1main's. connectiontype can
        ' then override it, or stop prefixing for "system".
        Select Case lv_DBType
            Case "DKS1MAIN.MDB"
                lv_missingPrefix = gv_Prefix_dks1main
            Case "DKS1ARCHIV.MDB"
                lv_missingPrefix = gv_Prefix_dks1archiv
            Case "DTEXT.MDB"
                lv_missingPrefix = gv_Prefix_dtext
            Case "DVERSION.MDB"
                lv_missingPrefix = gv_Prefix_dversion
            Case "DIMPORTEXPORT.MDB"
                lv_missingPrefix = gv_Prefix_dimportexport
            Case "DKS1IMPORTEXPORT.MDB"
                lv_missingPrefix = gv_Prefix_dks1importexport
            Case Else
                lv_missingPrefix = gv_Prefix_dks1main
        End Select
        If connectiontype = "archiv" Then lv_missingPrefix = gv_Prefix_dks1archiv
        If connectiontype = "text" Then lv_missingPrefix = gv_Prefix_dtext
        If connectiontype = "system" Then
            Return SQLString
        End If
        lv_ignore = False

        ' With a prefix of "db1_", "FROM Kunden" becomes "FROM db1_Kunden".
        i = InStr(UCase(SQLString), "FROM ")
        Do While i > 0
            lv_ignore = False
            j = i + 4

            ' j moves to the first letter after the keyword, skipping spaces and parentheses. If
            ' there is no letter before the end, lv_ignore skips this occurrence.
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop

            If lv_ignore = False Then

                ' The prefix is looked for both at the name and one character later, and an
                ' existing prefix at either place blocks insertion.
                If Mid$(SQLString, j + 1, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j + 1, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv Then

                    Err.Clear()
                    ' A subquery ("FROM (SELECT ...") and an OPENROWSET call from
                    ' replace_IN_DATABASE are not table names, so they get no prefix.
                    If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10).ToUpper <> "OPENROWSET" And Left(Mid(SQLString, j), 6).ToUpper <> "SELECT" Then
                        SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                    End If
                End If

            End If

            ' The next search starts at the name (or subquery) after the keyword, so the same FROM
            ' is not prefixed twice and a subquery's own FROM is still found.
            i = InStr(j, UCase(SQLString), "FROM ")
        Loop
        lv_ignore = False
        '
        '********** UPDATE **************
        '
        i = InStr(UCase(SQLString), "UPDATE ")
        ' The UPDATE, VIEW, INSERT INTO, CREATE TABLE, ALTER TABLE and DROP TABLE passes share
        ' this shape. They find the first letter after the keyword and refuse to prefix if any
        ' quote appears before it. Then they insert unless a prefix or OPENROWSET is already
        ' there.
        Do While i > 0
            lv_ignore = False
            j = i + 6
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            ' Walks back from the name to the start of the string. A ' or " anywhere before it,
            ' not just an open one, sets lv_ignore.
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If
            If lv_ignore = False Then


                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then

                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)

                End If
            End If
            ' The next search skips the keyword plus the length of an inserted prefix, so the same
            ' UPDATE is not found again.
            i = InStr(i + Len(lv_missingPrefix) + 7, UCase(SQLString), "UPDATE ")
        Loop
        lv_ignore = False
        '
        '********** JOIN **************
        '
        i = InStr(UCase(SQLString), "JOIN ")
        ' Unlike the other keyword passes, JOIN does not check for an earlier quote.
        Do While i > 0
            lv_ignore = False
            j = i + 4
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 5, UCase(SQLString), "JOIN ")
        Loop
        lv_ignore = False
        '
        '********** VIEW **************
        '
        i = InStr(UCase(SQLString), "VIEW ")
        Do While i > 0
            lv_ignore = False
            j = i + 4
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If

            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 5, UCase(SQLString), "VIEW ")
        Loop
        lv_ignore = False
        '
        '********** . **************
        '
        i = InStr(UCase(SQLString), ".")
        ' Handles qualified names such as "Kunden.Name" by prefixing the part before each dot.
        ' Numbers, literals, aliases, paths and single-letter qualifiers are left as they are.
        Do While i > 0
            lv_ignore = False
            j = i - 1
            ' j ends on the character just before the qualifier. For "x=Kunden.Name", j points at
            ' "=".
            Do While UCase(Mid(SQLString, j, 1)) Like "[0-9A-Z_]"
                j = j - 1
            Loop

            ' A qualifier right after a quote, backslash, tilde or hyphen is treated as part of a
            ' literal, path or expression and is skipped.
            If Mid(SQLString, j, 1) = "'" Or Mid(SQLString, j, 1) = Chr(34) Or Mid(SQLString, j, 1) = "\" Or Mid(SQLString, j, 1) = "~" Or Mid(SQLString, j, 1) = "-" Then

                lv_ignore = True
            End If
            ' "float," catches "CONVERT(float,1.5)" produced by the CDbl swap. The token after the
            ' delimiter is tested as a number so decimals like 1.5 are not prefixed.
            If Mid(SQLString, j, 1) = " " Or Mid(SQLString, j, 1) = "=" Or LCase(Mid(SQLString, j - 5, 6)) = "float," Then
                lv_temp = InStr(j + 1, SQLString, " ")

                If lv_temp > 0 Then
                    lv_Missingname = Mid$(SQLString, j + 1, lv_temp - j - 1)

                    ' The dot is swapped for a comma before IsNumeric, so 1.5 is tested as 1,5.
                    If IsNumeric(Replace_Text(lv_Missingname, ".", ",")) Then
                        lv_ignore = True

                    End If
                Else
                    lv_Missingname = Mid$(SQLString, j + 1, Len(SQLString) - j)

                    If IsNumeric(Replace_Text(lv_Missingname, ".", ",")) Then
                        lv_ignore = True

                    End If

                End If

                If lv_ignore = False Then

                    Dim temp_i As Integer


                    ' The token is tested again, cut at a following comma or closing parenthesis,
                    ' so a number such as 1.5 in "1.5)" is also seen as numeric.
                    temp_i = InStr(j + 1, SQLString, ",")

                    If temp_i < lv_temp Or lv_temp = 0 Then
                        lv_temp = temp_i
                    End If

                    temp_i = InStr(j + 1, SQLString, ")")
                    If temp_i < lv_temp Or lv_temp = 0 Then
                        lv_temp = temp_i
                    End If

                    If lv_temp > 0 Then

                        lv_Missingname = Mid$(SQLString, j + 1, lv_temp - j - 1)

                        If IsNumeric(Replace_Text(lv_Missingname, ".", ",")) Then
                            lv_ignore = True
                        End If

                    End If

                End If

            End If

            ' An odd number of single quotes from j to the end means j lies inside an open
            ' literal. "WHERE a = 'x.y'" is one such case.
            If Count_chars(Mid$(SQLString, j), "'") Mod 2 <> 0 Then lv_ignore = True


            If Mid(SQLString, j, 1) = " " Or Mid(SQLString, j, 1) = "=" Or Mid(SQLString, j, 1) = "," Then

                lv_Missingname = Mid$(SQLString, j + 1, i - j - 1)
                ' If the qualifier appears elsewhere after "AS " or as a separate word, it is
                ' taken as an alias and not prefixed. "SELECT k.Name FROM Kunden AS k" leaves k
                ' alone.
                If InStr(UCase(SQLString), "AS " & UCase(lv_Missingname)) > 0 Or InStr(UCase(SQLString), " " & UCase(lv_Missingname) & " ") > 0 Then
                    lv_ignore = True
                End If
            End If

            If lv_ignore = False Then
                If Mid$(SQLString, j + 1, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j + 1, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    ' i - j - 1 is the qualifier length, so one-letter qualifiers such as "a.Feld"
                    ' are never prefixed.
                    If i - j > 2 Then
                        SQLString = Left$(SQLString, j) & lv_missingPrefix & Mid$(SQLString, j + 1)
                        ' i moves past the inserted prefix so the next search starts after this
                        ' same dot.
                        i = i + Len(lv_missingPrefix)
                    End If
                End If
            End If
            i = InStr(i + 2, UCase(SQLString), ".")
        Loop
        lv_ignore = False
        '
        '********** INSERT INTO **************
        '
        i = InStr(UCase(SQLString), "INSERT INTO ")
        ' "INSERT INTO " has twelve characters, so j = i+11 is its trailing space, from which the
        ' scan for the first letter begins.
        Do While i > 0
            lv_ignore = False
            j = i + 11
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If
            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 11, UCase(SQLString), "INSERT INTO ")
        Loop
        lv_ignore = False
        '
        '********** CREATE TABLE **************
        '
        i = InStr(UCase(SQLString), "CREATE TABLE ")
        Do While i > 0
            lv_ignore = False
            ' "CREATE TABLE " has thirteen characters, so j = i+13 already points at the character
            ' after the space.
            j = i + 13
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If
            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 11, UCase(SQLString), "CREATE TABLE ")
        Loop
        lv_ignore = False
        '
        '********** ALTER TABLE **************
        '
        i = InStr(UCase(SQLString), "ALTER TABLE ")
        Do While i > 0
            lv_ignore = False
            j = i + 12
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If
            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 11, UCase(SQLString), "ALTER TABLE ")
        Loop
        lv_ignore = False
        '
        '********** DROP TABLE **************
        '
        i = InStr(UCase(SQLString), "DROP TABLE ")
        Do While i > 0
            lv_ignore = False
            j = i + 11
            Do Until UCase(Mid(SQLString, j, 1)) Like "[A-Z]"
                j = j + 1
                If j > Len(SQLString) Then lv_ignore = True : Exit Do
            Loop
            lv_temp = j
            Do Until UCase(Mid(SQLString, lv_temp, 1)) Like "['""]"
                lv_temp = lv_temp - 1
                If lv_temp <= 0 Then Exit Do
            Loop
            If lv_temp > 0 Then
                lv_ignore = True
            End If
            If lv_ignore = False Then
                If Mid$(SQLString, j, Len(gv_Prefix_dks1main)) <> gv_Prefix_dks1main And Mid$(SQLString, j, Len(gv_Prefix_dks1archiv)) <> gv_Prefix_dks1archiv And Left(Mid(SQLString, j), 10) <> "OPENROWSET" Then
                    Err.Clear()
                    SQLString = Left$(SQLString, j - 1) & lv_missingPrefix & Mid(SQLString, j)
                End If
            End If
            i = InStr(i + Len(lv_missingPrefix) + 11, UCase(SQLString), "DROP TABLE ")
        Loop


        ' Collapses these doubled archive qualifiers into one.
        SQLString = Replace_Text(SQLString, "db_dks1archiv_Faktuauskunft.ErfassAllg.", "db_dks1archiv_Faktuauskunft.")
        SQLString = Replace_Text(SQLString, "db_dks1archiv_ErfassAllg.ErfassAllg.", "db_dks1archiv_ErfassAllg.")
        SQLString = Replace_Text(SQLString, "db_dks1archiv_Faktuauskunft.db_dks1archiv_ErfassAllg.", "db_dks1archiv_Faktuauskunft.")
        SQLString = Replace_Text(SQLString, "db_dks1archiv_ErfassAllg.db_dks1archiv_ErfassAllg.", "db_dks1archiv_ErfassAllg.")

        Create_Table_Prefix = SQLString
    End Function

    ''' <summary>
    ''' Replaces every occurrence of one text with another, ignoring case. An identical pair returns
    ''' the input at once.
    ''' </summary>
    Public Function Replace_Text(ByVal Eingabetext As String, ByVal altes_Zeichen As String, ByVal neues_Zeichen As String, Optional ByVal neues_Zeichen_an_altes_Zeichen_anhaengen As Boolean = False, Optional ByVal GrossKleinbeachten As Boolean = False) As String
        On Error Resume Next
        If altes_Zeichen = neues_Zeichen Then
            Replace_Text = Eingabetext
        Else
            ' An old text written as "chr(n)", such as "chr(13)", becomes the single character
            ' Chr(13). The digits are those between "chr(" and the last character.
            If LCase$(Left$(altes_Zeichen, 4)) = "chr(" Then
                If Len(altes_Zeichen) > 4 Then
                    altes_Zeichen = Mid$(altes_Zeichen, 5, Len(altes_Zeichen) - 5)
                    altes_Zeichen = Chr(CInt(altes_Zeichen))
                End If
            End If
            ' Start 1 and count -1 replace all occurrences. CompareMethod.Text makes "cstr(" match
            ' "CSTR(".
            Replace_Text = Replace(Eingabetext, altes_Zeichen, neues_Zeichen, 1, -1, CompareMethod.Text)
        End If

    End Function

    ''' <summary>
    ''' Counts occurrences of one text in another, ignoring case. Used to tell whether a position
    ''' lies inside a single-quoted literal.
    ''' </summary>
    Public Function Count_chars(Temp_String As String, Zeichen As String) As Integer
        Dim i As Integer
        On Error Resume Next
        Dim lv_count As Integer
        lv_count = 0
        Temp_String = UCase$(Temp_String)
        Zeichen = UCase$(Zeichen)
        i = InStr(Temp_String, Zeichen)
        Do While (i > 0)
            If Err.Number <> 0 Then Exit Do
            lv_count = lv_count + 1
            ' The search resumes one character after each hit, so overlapping matches of a longer
            ' text are all counted.
            i = InStr(i + 1, Temp_String, Zeichen)
        Loop
        Err.Clear()
        Count_chars = lv_count
    End Function

    ''' <summary>
    ''' Replaces TRUE with 1 wherever it appears outside a single-quoted literal, in any case.
    ''' </summary>
    Public Function replace_TRUE(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_ignore As Boolean
        i = InStr(UCase(SQLString), "TRUE")

        Do While i > 0
            lv_ignore = False
            ' An odd number of single quotes from here to the end means this TRUE is inside a
            ' literal. In "Name = 'TRUE'", the rest "TRUE'" holds one quote, so it stays.
            If Count_chars(Mid$(SQLString, i), "'") Mod 2 <> 0 Then lv_ignore = True

            If lv_ignore = False Then
                SQLString = Left$(SQLString, i - 1) & "1" & Mid$(SQLString, i + 4)
            End If

            ' After a swap, position i holds "1", so resuming at i+1 cannot find the same word
            ' again.
            i = InStr(i + 1, UCase(SQLString), "TRUE")
        Loop
        replace_TRUE = SQLString
    End Function

    ''' <summary>
    ''' Same test as replace_TRUE, writing 0 over the five letters of FALSE.
    ''' </summary>
    Public Function replace_FALSE(ByVal SQLString As String) As String
        Dim i As Integer
        Dim lv_ignore As Boolean
        i = InStr(UCase(SQLString), "FALSE")

        Do While i > 0
            lv_ignore = False
            If Count_chars(Mid$(SQLString, i), "'") Mod 2 <> 0 Then lv_ignore = True

            If lv_ignore = False Then
                SQLString = Left$(SQLString, i - 1) & "0" & Mid$(SQLString, i + 5)
            End If

            i = InStr(i + 1, UCase(SQLString), "FALSE")
        Loop
        replace_FALSE = SQLString
    End Function
End Class
End Namespace
