Imports System.Xml
Imports System.Windows.Forms
Imports SOLTENIA.Database.System.OLEDB
Imports System.IO.Compression
Imports System.Runtime.InteropServices

Namespace DORDARO
''' <summary>
''' Form that searches a web server for newer builds of the installed programs, lets the user choose
''' them in a grid, backs up the installation folder and installs the chosen packages over it. It
''' works on shared fields such as m_path, m_updates, m_updatetypelist and the flags m_abort,
''' m_close_ok and m_download_ready.
''' </summary>
Public Class DORDARO

    ''' <summary>
    ''' Form size captured at the end of loading, after the ribbon and grid have been set up.
    ''' </summary>
    Public m_size As New Size

    ''' <summary>
    ''' Startup reads the start parameters from the command line or, when none are given, from the
    ''' local settings database and the license key. It then fills the ribbon info boxes, resets the
    ''' protocol file and prepares the grid. Any failure shows the message, logs it and ends the
    ''' process, so the form never runs without a client number.
    ''' </summary>
    Private Sub DORDARO_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try

            gv_CustomColors.Ink(Me)
            m_version_date = "06.11.2023"
            m_url_user = "YOUR_URL_USER"
            m_url_pass = "YOUR_URL_PASSWORD"
            m_file_state = "Status.txt"
            m_file_rights = "Freischaltung.txt"
            m_URLServer = My.Settings.URLServer

            Me.Text = "JALNODOR Updatemanager " & Application.ProductVersion & " (" & m_version_date & ")"

            ChK_restart.BackColor = CType(Ribbon1.Renderer, RibbonProfessionalRenderer).ColorTable.RibbonBackground
            lbl_copy.BackColor = ChK_restart.BackColor
            ChK_restart.ForeColor = CType(Ribbon1.Renderer, RibbonProfessionalRenderer).ColorTable.PanelText
            lbl_copy.ForeColor = ChK_restart.ForeColor

            ' When run from the IDE, a test subfolder is appended to m_path. Backups, unzipping
            ' and the local version lookups then work on a separate tree instead of the real
            ' installation.
            If RunningUnderIDE() Then
                m_path &= "test\"
            End If

            ' Fixed to "prod"; it becomes part of the client markers matched in the rights file.
            m_testsystem = "prod"

            'Updatemanager wird durch JALNODOR chewebste.exe gestartet, daher befinden sich die Commandline Arguments in der Application
            Dim m_param As String = ""
            ' Arguments are rejoined with single spaces before the split on "@". A value that was
            ' split at spaces into several arguments, such as a client name or a path, is whole
            ' again.
            For Each arg As String In My.Application.CommandLineArgs
                If m_param <> "" Then m_param &= " "
                m_param &= arg
            Next

            If m_param <> "" Then
                ' Fields are positional after splitting on "@": 0 client id, 2 data path, 3 mode,
                ' 4 language, 6 start parameter, 7 client name, 8 user, 9 short user; 1 and 5 are
                ' skipped. For "4711@a@C:\Data\@1@de@b@x@Name@Meier@MA" this gives client 4711,
                ' mode "1", user Meier and short user MA. Missing trailing fields leave the
                ' earlier values unchanged.
                Dim params() As String = m_param.Split("@")

                If params.Count > 0 Then
                    m_clientid = params(0)
                    If params.Count > 2 Then m_datapath = params(2)
                    If params.Count > 3 Then m_mode = params(3)
                    If params.Count > 4 Then m_language = params(4)
                    If params.Count > 6 Then m_startparam = params(6)
                    If params.Count > 7 Then m_clientname = params(7)
                    If params.Count > 8 Then
                        Try
                            m_user = params(8)
                        Catch ex As Exception
                        End Try
                    End If

                    If params.Count > 9 Then
                        Try
                            m_user_short = params(9)
                        Catch ex As Exception
                        End Try
                    End If

                End If
            Else
                'wenn Programm gegen Lizenzdaten geprüft werden soll, Parameter holen und Kundennummer entschlüsseln
                Dim m_db_OLEDB As New OLEDBAccess
                Dim oledbAdapter1 As New OleDb.OleDbDataAdapter
                Dim oledbBuilder1 As New OleDb.OleDbCommandBuilder
                Dim m_ds As New DataSet

                ' The settings table is read through gv_Connection_String_ks1ini, a separate
                ' connection from the main data connection built below.
                m_db_OLEDB.ConnectionString = gv_Connection_String_ks1ini

                Dim use_sql As Boolean = False
                Dim use_sql_auth As Boolean = False
                Dim m_key As String = "UID=YOUR_SQL_USER;PWD=YOUR_SQL_PASSWORD"

                m_db_OLEDB.Retrieve(oledbAdapter1, m_ds, oledbBuilder1, "SELECT * FROM KS1ini", "", True, False)

                Dim viewTable As DataTable
                viewTable = m_ds.Tables(0)
                'Variablen mit Recordset füllen
                For j As Integer = 0 To viewTable.Rows.Count - 1
                    ' Each row overwrites the values, so with several rows in KS1ini the last
                    ' non-null value of each column wins. The two flag columns are read as text
                    ' and converted to Boolean.
                    If Not IsDBNull(viewTable.Rows(j).Item("use_SQL_Server")) Then use_sql = Trim(CStr(viewTable.Rows(j).Item("use_SQL_Server")))
                    If Not IsDBNull(viewTable.Rows(j).Item("SQL_Server_Connection")) Then gv_Connection_String = Trim(CStr(viewTable.Rows(j).Item("SQL_Server_Connection")))
                    If Not IsDBNull(viewTable.Rows(j).Item("JALNODOR_Server_Auth")) Then use_sql_auth = Trim(CStr(viewTable.Rows(j).Item("JALNODOR_Server_Auth")))

                    If Not IsDBNull(viewTable.Rows(j).Item("Datenverzeichnis")) Then m_datapath = Trim(CStr(viewTable.Rows(j).Item("Datenverzeichnis")))
                    If Not IsDBNull(viewTable.Rows(j).Item("letzter_User")) Then m_user = Trim(CStr(viewTable.Rows(j).Item("letzter_User")))
                Next
                viewTable = Nothing


                ' With SQL Server, the credential fragment in m_key is appended to the stored
                ' connection string only if it is not already contained. Otherwise the main
                ' database is the Access file dks1main.mdb in the data directory, so m_datapath
                ' has to end with a backslash.
                If use_sql Then
                    If InStr(gv_Connection_String, m_key) = 0 Then gv_Connection_String &= m_key
                Else
                    gv_Connection_String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_datapath & "dks1main.mdb;" 'Übergabe für Einstellungslaufwerk in dks1.ini
                End If

                'Open access Database
                Dim m_db As New OLEDBAccess

                m_db.ConnectionString = gv_Connection_String


                ' A non-empty license key means the main database could be read; an empty result
                ' is handled as a failed connection.
                Dim m_lkey As String = m_db.getvaluestring("dstandard", "Lizenzkey", "", "", True)
                If m_lkey <> "" Then
                    ' Mode "1" makes the form visible, so a manual start without parameters always
                    ' runs interactively.
                    m_mode = "1"
                    ' "&", "=" and "%" in the user and client name are replaced with "_" because
                    ' both values are later placed into the query string of the server report.
                    m_user = m_user.Replace("&", "_")
                    m_user = m_user.Replace("=", "_")
                    m_user = m_user.Replace("%", "_")

                    m_clientname = m_db.getvaluestring("STDFirmen", "Name", "", "", True)
                    m_clientname = m_clientname.Replace("&", "_")
                    m_clientname = m_clientname.Replace("=", "_")
                    m_clientname = m_clientname.Replace("%", "_")

                    ' The order matters: the check digit is removed before decrypting, and the
                    ' client number is read from the decrypted key.
                    m_lkey = cut_checkdigit(m_lkey)
                    m_lkey = decrypt_license_key(m_lkey)
                    m_clientid = get_lkey_clientnumber(m_lkey)

                Else
                    MsgBox("Der Updatemanager konnte keine Verbindung zur Datenbank aufbauen")
                    Me.Close()
                    End

                End If
            End If

            ' Both start paths must end with a client number, because the rights check on the
            ' server matches against it; without one the program ends here.
            If m_clientid = "" Then
                MsgBox("Der Updatemanager wurde nicht korrekt gestartet!")
                Me.Close()
                End
            End If


            Me.RTB_customer.LabelWidth = 40
            RTB_customer.Text = "Kunde"
            RTB_customer.TextBoxText = m_clientid & " " & m_clientname & " (" & m_user & ")"
            Me.RTB_path.LabelWidth = 40
            RTB_path.Text = "Pfad"
            RTB_path.TextBoxText = m_path

            ' The protocol file is deleted first so each run starts a fresh log; the error raised
            ' for a missing file is ignored.
            Try
                Kill(m_path & m_protfile)
            Catch ex As Exception
            End Try

            fct_write_to_file(m_protfile, "Starting JALNODOR Updatemanager", True)

            ' The columns must exist before fct_search_updates addresses cells by column name.
            DGV_initialize()

            ' Install is only enabled once a search has found updates; search is available from
            ' the start.
            RB_install.Enabled = False
            Me.RB_abort.Enabled = False
            Me.RB_search.Enabled = True

            m_size = Me.Size

            ' In mode "1" the form is shown at once; otherwise it stays hidden and the Shown
            ' handler decides what happens.
            If m_mode = "1" Then
                Me.Show()
            Else

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            fct_write_to_file(m_protfile, "ERROR " & ex.Message, True)
            Me.Close()
            End
        End Try

    End Sub

    ''' <summary>
    ''' Runs the first search as soon as the form appears. Outside mode "1" the form is hidden
    ''' first, so the search runs in the background and afterwards shows a tray popup or ends the
    ''' process.
    ''' </summary>
    Private Sub DORDARO_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try

            If Not m_mode = "1" Then
                Me.Visible = False
            End If

            fct_search_updates()
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Closing is refused while m_close_ok is False, that is during a search or an install. When
    ''' allowed, the tray icon is hidden and disposed. The DoEvents call in between lets the hide be
    ''' processed so no stale icon stays in the tray.
    ''' </summary>
    Private Sub DORDARO_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If Not m_close_ok Then
            e.Cancel = True
        Else
            Try
                NotifyIcon1.Visible = False
                Application.DoEvents()
                NotifyIcon1.Icon = Nothing
                NotifyIcon1.Dispose()
            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub DORDARO_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub


    Private Sub RB_search_Click(sender As System.Object, e As System.EventArgs) Handles RB_search.Click
        fct_search_updates()
    End Sub

    ''' <summary>
    ''' Installs every checked grid row. It creates the backup and download folders and zips the
    ''' installation into a backup. Then for each row it downloads the package, unzips it over
    ''' m_path and reports the installation to the server. A failed backup stops before any
    ''' download; a failed download or unzip stops the loop, but rows already installed stay
    ''' installed.
    ''' </summary>
    Private Sub RB_install_Click(sender As System.Object, e As System.EventArgs) Handles RB_install.Click
        Try
            RB_install.Enabled = False

            Try
                ' CreateDirectory does nothing if the folder already exists; other errors are
                ' ignored here and show up later in the backup or the download.
                System.IO.Directory.CreateDirectory(m_path_backup)
            Catch ex As Exception
            End Try

            Try
                System.IO.Directory.CreateDirectory(m_path_download)
            Catch ex As Exception
            End Try

            ' Blocks closing while backup and installation run. Every way out below sets it back
            ' to True, except the updater restart and the program restart, which end the process.
            m_close_ok = False

            'Backup erstellen
            Dim month = Now.Date.ToString(m_dateformat)
            Dim month_numeric = fct_get_date_numeric(month)
            Dim m_subpath As String = month_numeric.ToString
            Dim m_backuppath As String = m_path_backup & m_subpath & "\"
            Dim m_backupfile As String = "JALNODOR_Backup_" & m_subpath & "_" & Now.ToString("HHmmss") & ".zip"

            fct_write_to_file(m_protfile, vbCrLf & "Creating Backup", True)
            Label1.Text = "Erstelle Backup..."
            Label1.Refresh()

            Dim result = fct_create_backup(m_path, m_backuppath, m_backupfile)
            If result = False Then
                Label1.Text = ""
                Label1.Refresh()

                ProgressBar1.Value = 0
                ProgressBar1.Refresh()
                m_close_ok = True
                fct_write_to_file(m_protfile, vbCrLf & "ERROR Backup", True)
                Exit Sub
            Else

                fct_write_to_file(m_protfile, vbCrLf & "Backup OK", True)

                m_stopwatch.Start()
                For i = 0 To DGV.Rows.Count - 1

                    ' Only rows whose checkbox is set are installed; the search unchecks rows that
                    ' follow a "UM" row.
                    If DGV.Rows(i).Cells("check").Value = True Then

                        Dim m_url As String = CStr(DGV.Rows(i).Cells("url").Value)
                        Dim m_type As String = CStr(DGV.Rows(i).Cells("type").Value)
                        ' The package is stored in the download folder under the file name at the
                        ' end of its URL. An older copy is deleted first so a stale file cannot
                        ' stand in for the new download.
                        Dim m_file As String = m_path_download & System.IO.Path.GetFileName(m_url)

                        Try
                            Kill(m_file)
                        Catch ex As Exception
                            'Wird geschlossen, aber weiter unten abgefangen
                        End Try

                        m_current_download_title = CStr(DGV.Rows(i).Cells("title").Value)

                        ' The download runs asynchronously and signals completion through
                        ' m_download_ready and m_download_error. The loop below keeps the UI
                        ' responsive with DoEvents until the flag is set, and a download error
                        ' ends the whole install run.
                        fct_downloadfile_async(m_url, m_file)
                        'hier warten nachdem Asynchron heruntergeladen wird, bis download fertig ist
                        While m_download_ready = False
                            Application.DoEvents()
                        End While
                        If m_download_error Then Exit For


                        'Update installieren

                        Dim current = m_updates.Find(Function(p)
                                                         Return p.type = m_type
                                                     End Function)

                        'File Bezeichnung zum type suchen
                        Dim zipupdate = m_updatetypelist.Find(Function(p)
                                                                  Return p.type = m_type
                                                              End Function)

                        Label1.Text = "Installiere Update..."
                        Label1.Refresh()

                        fct_write_to_file(m_protfile, vbCrLf & "Install Update", True)

                        ' The zip is unpacked straight into the installation folder, overwriting
                        ' the existing program files. The path is built from the category's
                        ' ZIPFile name, not from the file name of the download URL.
                        Dim result1 = fct_unzip(m_path_download & zipupdate.ZIPFile, m_path)

                        If result1 = False Then
                            fct_write_to_file(m_protfile, vbCrLf & "ERROR Install", True)
                            Exit For
                        Else
                            fct_write_to_file(m_protfile, vbCrLf & "Install OK", True)
                            Dim um_version As String = Application.ProductVersion
                            ' Reports the installation to the server as a GET request. It sends
                            ' client, type, old and new version with date, computer, Windows user,
                            ' program user and updater version. Free-text values are escaped with
                            ' Uri.EscapeDataString, and the response is not used.
                            fct_downloadfile(m_URLServer & "/download/check_um.php?" _
                            & "id=" & m_clientid _
                            & "&name=" & Uri.EscapeDataString(m_clientname) _
                            & "&version_id=" & m_type _
                            & "&version_old=" & zipupdate.version & " / " & zipupdate.filedate _
                            & "&version_new=" & current.version & " / " & current.filedate _
                            & "&computer=" & fct_get_windows_Computername() _
                            & "&computeruser=" & Uri.EscapeDataString(fct_get_windows_User()) _
                            & "&user=" & Uri.EscapeDataString(m_user) _
                            & "&updatemanager_version=" & um_version & " / " & m_version_date)

                            'Updatemanager neustarten, wenn er neu installiert wurde
                            If m_type = "UM" Then
                                fct_restart()
                                End
                            End If

                        End If

                    End If
                Next

                m_stopwatch.Stop()

                Label1.Text = ""
                Label1.Refresh()

                m_close_ok = True

                'JALNODOR neu starten
                If Me.ChK_restart.Checked = True Then
                    fct_start_JALNODOR()
                    End
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            fct_write_to_file(m_protfile, vbCrLf & "ERROR " & ex.Message, True)
            m_close_ok = True
        End Try

    End Sub


    ''' <summary>
    ''' Only sets m_abort. The search loops read it after each DoEvents, so the abort takes effect
    ''' at the next category or build entry; the install loop does not check it.
    ''' </summary>
    Private Sub RB_abort_Click(sender As System.Object, e As System.EventArgs) Handles RB_abort.Click

        Dim result As Integer = MsgBox("Möchten Sie wirklich abbrechen?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, "JALNODOR Updatemanager")
        If result = MsgBoxResult.Yes Then
            m_abort = True
        End If

    End Sub


    'Sucht auf dem Updateserver nach für den Kunden freigeschalteten Updates
    '------------------------------------------------------------------------------------------------------------
    Public Sub fct_search_updates()
        ' Rebuilds the category list and queries the server for each category, collecting
        ' candidates in m_updates. It then fills one grid row per update and decides whether to
        ' show the window, show a tray popup or end the process.
        Try

            m_abort = False
            m_close_ok = False
            state_search()

            DGV.Rows.Clear()
            fct_set_updatelist()

            m_updates.Clear()

            Me.ProgressBar1.Value = 0
            ' The progress bar advances one step per category, so Maximum equals the category
            ' count (five when fct_set_updatelist completes).
            Me.ProgressBar1.Maximum = m_updatetypelist.Count

            fct_write_to_file(m_protfile, "Update-Categories: " & m_updatetypelist.Count.ToString, True)
            For Each t_entry In m_updatetypelist
                Me.ProgressBar1.Value += 1
                fct_write_to_file(m_protfile, "Searching in Category " & t_entry.type, True)
                Application.DoEvents()
                If m_abort Then Exit For
                ' Besides the abort button, Escape is polled with GetAsyncKeyState before each
                ' category; a confirmed abort keeps the updates found so far.
                If GetAsyncKeyState(Keys.Escape) Then
                    Dim result As Integer = MsgBox("Möchten Sie wirklich abbrechen?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, "JALNODOR Updatemanager")
                    If result = MsgBoxResult.Yes Then
                        m_abort = True
                        Exit For
                    End If
                End If
                fct_get_updates(t_entry)
            Next

            fct_write_to_file(m_protfile, "Updates found: " & m_updates.Count.ToString, True)

            'updates finden
            If m_updates.Count > 0 Then
                ' All rows are added at once and then filled by index in the order of m_updates.
                DGV.Rows.Add(m_updates.Count)

                Dim counter As Integer = 0
                Dim um_found As Boolean = False
                For Each m_update In m_updates

                    Dim m_update_type = m_updatetypelist.Find(Function(p)
                                                                  Return p.type = m_update.type
                                                              End Function)

                    ' A "UM" row is always checked. Any other row is checked only if no "UM" row
                    ' came before it; otherwise it is unchecked and grey, because installing "UM"
                    ' restarts the process and later rows would never run. Example: [UM, AT]
                    ' leaves AT unchecked, while [AT, UM] keeps both checked.
                    If m_update.type = "UM" Then
                        DGV.Rows(counter).Cells("check").Value = True
                        um_found = True
                    Else
                        If um_found Then
                            DGV.Rows(counter).Cells("check").Value = False
                            DGV.Rows(counter).DefaultCellStyle.BackColor = Color.LightGray
                        Else
                            DGV.Rows(counter).Cells("check").Value = True
                        End If
                    End If


                    DGV.Rows(counter).Cells("type").Value = m_update.type
                    DGV.Rows(counter).Cells("title").Value = m_update.title
                    DGV.Rows(counter).Cells("description").Value = m_update.updateinfo.type & vbNewLine & m_update.updateinfo.description_long
                    DGV.Rows(counter).Cells("infolink").Value = m_update.updateinfo.URL
                    ' Version "1.0.0" with date "01.01.1900" is the marker fct_set_updatelist
                    ' writes for a file not present locally; it is shown as "nicht vorhanden".
                    If m_update_type.version = "1.0.0" And m_update_type.filedate = "01.01.1900" Then
                        DGV.Rows(counter).Cells("old_build").Value = "nicht vorhanden"
                    Else
                        DGV.Rows(counter).Cells("old_build").Value = m_update_type.version & " (" & m_update_type.filedate & ")"
                    End If

                    DGV.Rows(counter).Cells("new_build").Value = m_update.version & " (" & m_update.filedate & ")"
                    DGV.Rows(counter).Cells("url").Value = m_update.URL

                    counter += 1
                Next

                RB_install.Enabled = True

                ' In mode "1", or when the window is already visible, the window is restored and
                ' shown. In hidden background mode a tray popup announces the updates instead.
                If m_mode = "1" Or Me.Visible = True Then
                    If Me.WindowState = FormWindowState.Minimized Then
                        Me.WindowState = FormWindowState.Normal
                    End If

                    Me.Visible = True

                Else
                    fct_show_popup()

                End If


            Else
                Label1.Text = "Es konnten keine Updates gefunden werden!"
                Label1.Refresh()

                RB_install.Enabled = False

                ' In hidden background mode a search without results closes the form and ends the
                ' process. m_close_ok is set first because FormClosing would otherwise cancel the
                ' close.
                If Not (m_mode = "1" Or Me.Visible = True) Then
                    m_close_ok = True
                    Me.Close()
                    End
                End If
            End If

            ProgressBar1.Value = 0

            System.Windows.Forms.Cursor.Current = Cursors.Default
        Catch ex As Exception

        End Try

        ' Runs after the Try, so the buttons and the close permission are restored even after an
        ' error; the install button keeps the state set above.
        state_normal()
        m_close_ok = True
    End Sub


    'diese Funktion lädt die Webseite und prüft, ob neue Versionen verfügbar sind
    '------------------------------------------------------------------------------------------------------------
    Private Function fct_get_updates(ByVal t_entry As m_updatetype) As Boolean
        '----------------------------------------------------------------------------------------------------------

        Try
            'Webpage holen
            Dim webresponse As String = fct_downloadfile(t_entry.URL)
            ' An empty response skips the category; the download function handles its own failure.
            If webresponse = "" Then
                'Fehler bereits in Funktion gehandelt dah verschieden
            Else
                fct_parse_webresponse(webresponse, t_entry)
            End If
        Catch ex As Exception

        End Try


    End Function


    ''' <summary>
    ''' Scans a server directory listing for entries marked "[DIR]" and takes each folder name from
    ''' the following href="name/" as a version. Folders that fct_compare_Version accepts against
    ''' the installed version are searched further for builds. Example: for href="2.1.0/" starting
    ''' at position 10, the name begins at 16, after the six characters of href=". The closing /" is
    ''' at 21, so Mid takes 21-10-6 = 5 characters: "2.1.0".
    ''' </summary>
    Private Sub fct_parse_webresponse(ByVal t_webresponse As String, ByVal t_entry As globalfunctions.m_updatetype)
        '----------------------------------------------------------------------------------------------------------


        Try
            'webresponse auswerten
            Dim start As Integer = 0
            Dim ende As Integer = 0

            start = InStr(t_webresponse, "[DIR]")
            While start > 0

                ' InStr positions are 1-based, and each search starts at the last found position,
                ' so entries are read in listing order.
                start = InStr(start, t_webresponse, "href=")
                If start > 0 Then
                    ende = InStr(start, t_webresponse, "/""")
                    If ende > 0 Then
                        Dim founddir As String = Mid(t_webresponse, start + 6, ende - start - 6)

                        fct_write_to_file(m_protfile, "Found Update: " & founddir, True)

                        If fct_compare_Version(t_entry.version, founddir) = True Then
                            'Version gefunden, die größer als die angegebene Version zum Updatetyp ist
                            'gefundene Updatetypes vorerst komplett hinzufügen

                            'Build zum Update uhne gefunden, die neuer als die angegebene Version ist
                            fct_get_folder_builds(founddir, t_entry)

                        Else
                            fct_write_to_file(m_protfile, "  -> not relevant", True)

                        End If


                    End If
                End If

                ' When no closing marker was found past the current href, ende stays behind start
                ' and the scan stops.
                If ende < start Then
                    Exit While
                End If
                ' The next "[DIR]" is searched after the last closing marker.
                start = InStr(ende + 1, t_webresponse, "[DIR]")

            End While


        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Loads the listing of one version folder (category URL, folder name and a slash) and passes
    ''' it on for build parsing.
    ''' </summary>
    Private Sub fct_get_folder_builds(ByVal t_folder As String, ByVal t_entry As globalfunctions.m_updatetype)
        'Builds in Version rausfinden, die grösser als vorhandene Vers. ist
        '----------------------------------------------------------------------------------------------------------

        Try
            'Webpage holen
            Dim webresponse As String = fct_downloadfile(t_entry.URL & t_folder & "/")
            If webresponse = "" Then
                'Fehler bereits in Funktion gehandelt dah verschieden
            Else
                fct_parse_folder_builds(webresponse, t_folder, t_entry)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Looks for "Build_" entries in a version folder listing; each name runs up to the next "/".
    ''' The date after the first underscore, or the whole remainder when there is none, is turned
    ''' into a number and compared with the installed file date. Only newer builds go on to the
    ''' rights check. Example: "Build_3_15.03.2023/" gives m_build "3_15.03.2023" and the date
    ''' "15.03.2023".
    ''' </summary>
    Private Sub fct_parse_folder_builds(ByVal t_webresponse As String, ByVal t_folder As String, ByVal t_entry As globalfunctions.m_updatetype)
        '----------------------------------------------------------------------------------------------------------

        Try
            'webresponse auswerten
            Dim start As Integer = 0
            Dim ende As Integer = 0

            start = InStr(t_webresponse, "Build_")
            While start > 0
                ' DoEvents for each entry keeps the window responsive and lets the abort button
                ' and Escape stop the scan.
                Application.DoEvents()
                If m_abort Then Exit While
                If GetAsyncKeyState(Keys.Escape) Then
                    Dim result As Integer = MsgBox("Möchten Sie wirklich abbrechen?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo)
                    If result = MsgBoxResult.Yes Then
                        m_abort = True
                        Exit While
                    End If
                End If

                ende = InStr(start, t_webresponse, "/")

                If ende > 0 Then

                    Dim founddir As String = Mid(t_webresponse, start, ende - start)
                    Dim m_build = founddir.Replace("Build_", "")
                    Dim m_build_date = m_build
                    If InStr(m_build_date, "_") Then
                        Dim m_buildpart() As String = m_build.Split("_")
                        m_build_date = m_buildpart(1)
                    End If

                    Dim m_build_date_numeric As Integer = fct_get_date_numeric(m_build_date)

                    fct_write_to_file(m_protfile, "Found Update Build: " & m_build_date, True)

                    'hier prüfen, ob der folder größer als build ist
                    If m_build_date_numeric > t_entry.build_date_numeric Then
                        ' The path passed on is "<version>/<Build_...>" relative to the category
                        ' URL; t_folder, the version folder name, becomes the update's version.
                        fct_get_folder_files(founddir, m_build, (t_folder & "/" & founddir), t_folder, t_entry)
                    Else
                        fct_write_to_file(m_protfile, "  -> not relevant", True)

                    End If

                End If

                If ende < start Then
                    Exit While
                End If

                start = InStr(ende + 1, t_webresponse, "Build_")

            End While

        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Downloads the rights file (m_file_rights) from the build folder; a build whose rights file
    ''' cannot be read is skipped.
    ''' </summary>
    Private Sub fct_get_folder_files(ByVal t_buildfolder As String, ByVal t_build As String, ByVal t_folder As String, ByVal t_version As String, ByVal t_entry As globalfunctions.m_updatetype)
        '----------------------------------------------------------------------------------------------------------

        Try
            'Webpage holen
            Dim webresponse As String = fct_downloadfile(t_entry.URL & t_folder & "/" & m_file_rights)
            If webresponse = "" Then
                'Fehler bereits in Funktion gehandelt dah verschieden
            Else
                fct_parse_folder_builds_rights(webresponse, t_build, t_folder, t_version, t_entry)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Decides whether a build is released for this client and, if so, records it in m_updates,
    ''' keeping the newest candidate for each type.
    ''' </summary>
    Private Sub fct_parse_folder_builds_rights(ByVal t_webresponse As String, ByVal t_build As String, ByVal t_folder As String, ByVal t_version As String, ByVal t_entry As globalfunctions.m_updatetype)
        '----------------------------------------------------------------------------------------------------------
        Dim t_updatetype As globalfunctions.m_updatetype = t_entry


        Try
            'webresponse auswerten
            Dim start As Integer = 0
            Dim ende As Integer = 0

            ' The rights file counts as a release when it contains ">all<" or the client number in
            ' one of these forms, shown for client 4711 and short user MA: ">4711<", ">4711(MA)",
            ' ">4711(prod)<" or ">4711(MA,prod)<". A build listed only for other clients is logged
            ' as not relevant.
            If InStr(t_webresponse, ">all<") > 0 Or InStr(t_webresponse, ">" & m_clientid & "<") > 0 Or InStr(t_webresponse, ">" & m_clientid & "(" & m_user_short & ")") > 0 Or InStr(t_webresponse, ">" & m_clientid & "(" & m_testsystem & ")<") > 0 Or InStr(t_webresponse, ">" & m_clientid & "(" & m_user_short & "," & m_testsystem & ")<") > 0 Then
                'hier wird das Update angelegt
                'hier prüfen, ob der folder größer als build ist

                Dim m_build_date = t_build
                ' The date part after the underscore also replaces t_build, so the stored build is
                ' the date only; "3_15.03.2023" becomes "15.03.2023".
                If InStr(m_build_date, "_") Then
                    Dim m_buildpart() As String = t_build.Split("_")
                    m_build_date = m_buildpart(1)
                    t_build = m_buildpart(1)
                End If

                Dim m_build_date_numeric As Integer = fct_get_date_numeric(m_build_date)

                Dim add As Boolean = True
                'Hinzufügen das Updates in selbe version aber neueres datum

                'prüfen ob updatetype schon vorhanden
                Dim m_update_list = m_updates.Find(Function(p)
                                                       Return p.type = t_updatetype.type
                                                   End Function)
                ' An update of this type may already be listed while fct_compare_Version accepts
                ' its version against the installed one. In that case the build date decides: an
                ' equal or later new date replaces the listed entry, and an earlier one is
                ' dropped. If the version check fails, add stays True and the build is appended
                ' next to the listed one.
                If Not m_update_list Is Nothing Then
                    'prüfen, ob neue version vorliegt
                    If fct_compare_Version(t_updatetype.version, m_update_list.version) = True And m_update_list.build_date_numeric <= m_build_date_numeric Then
                        m_updates.Remove(m_update_list)
                        add = True
                    ElseIf fct_compare_Version(t_updatetype.version, m_update_list.version) = True And m_update_list.build_date_numeric > m_build_date_numeric Then
                        add = False
                    End If
                Else
                    'I update typlist
                    If fct_compare_Version(t_updatetype.version, t_version) = True And t_updatetype.build_date_numeric > m_build_date_numeric Then
                        add = False
                    End If
                End If

                If add Then
                    Dim m_update As New globalfunctions.m_update

                    m_update.type = t_updatetype.type
                    m_update.title = t_updatetype.title
                    m_update.version = t_version
                    m_update.build = t_build
                    m_update.build_date_numeric = m_build_date_numeric
                    ' build_date_numeric is read as eight digits, year, month, day. 20230315
                    ' becomes "15.03.2023" by taking characters 7-8, 5-6 and 1-4.
                    m_update.filedate = Mid(m_build_date_numeric.ToString, 7, 2) & "." & Mid(m_build_date_numeric.ToString, 5, 2) & "." & Mid(m_build_date_numeric.ToString, 1, 4)

                    ' The download URL is the category URL, then "<version>/<Build_...>/", then
                    ' the category's ZIP file name. The status file from the same folder supplies
                    ' the text shown in the grid.
                    m_update.URL = t_updatetype.URL & t_folder & "/" & t_updatetype.ZIPFile

                    m_update.updateinfo = fct_get_update_info(t_updatetype.URL & t_folder & "/" & m_file_state)

                    m_updates.Add(m_update)
                    fct_write_to_file(m_protfile, " -> added " & t_updatetype.type & " " & t_version & " " & t_build, True)

                End If

            Else
                fct_write_to_file(m_protfile, " -> not relevant", True)

            End If

        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Reads the status file of a build, whose content is a series of tags such as Titel or Link.
    ''' Wrapping it in a state root with an XML declaration makes a document that XmlDocument can
    ''' load. Each field is optional, and line feeds become CR/LF so the text displays correctly in
    ''' Windows controls. An empty download returns an info object with no fields set, and any
    ''' error, including malformed content, returns a new empty one.
    ''' </summary>
    Private Function fct_get_update_info(ByVal t_file As String) As m_updateinfo
        Try
            'local infoseite download
            Dim ret As New m_updateinfo

            Dim webresponse As String = fct_downloadfile(t_file)
            If webresponse <> "" Then

                ''' In XML umwandeln
                Dim doc As New XmlDocument
                webresponse = "<?xml version='1.0'?><state>" & webresponse
                webresponse &= "</state>"
                ''' Den string in einen Stream umwandeln
                doc.Load(StringToStream(webresponse, System.Text.Encoding.UTF8))
                Dim xnodes As XmlNodeList
                xnodes = doc.SelectNodes("//state")
                If xnodes.Count > 0 Then

                    Dim node As XmlNode

                    'Typ
                    node = doc.SelectSingleNode("//state/Typ")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.type = node.InnerText.Replace(vbLf, vbNewLine)
                    End If

                    'Klassifikation
                    node = doc.SelectSingleNode("//state/Klassifikation")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.classification = node.InnerText.Replace(vbLf, vbNewLine)
                    End If

                    'Titel
                    node = doc.SelectSingleNode("//state/Titel")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.title = node.InnerText.Replace(vbLf, vbNewLine)
                    End If

                    'Kurzbeschreibung
                    node = doc.SelectSingleNode("//state/Kurzbeschreibung")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.description_long = node.InnerText.Replace(vbLf, vbNewLine)
                    End If

                    'Beschreibung
                    node = doc.SelectSingleNode("//state/Beschreibung")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.description = node.InnerText.Replace(vbLf, vbNewLine)
                    End If

                    'Link
                    node = doc.SelectSingleNode("//state/Link")
                    If node IsNot Nothing AndAlso node.InnerText <> "" Then
                        ret.URL = node.InnerText
                    End If

                End If
            Else
                'Fehler bereits in Funktion gehandelt dah verschieden
            End If

            Return ret

        Catch ex As Exception
            Return New m_updateinfo
        End Try

    End Function


    ''' <summary>
    ''' Button state after a search: abort off, search on; install keeps whatever the search set.
    ''' </summary>
    Private Sub state_normal()
        'Aufruf nach ownload wenn gleich klar ist, ob die Version aktuell ist oder nicht

        RB_abort.Enabled = False
        RB_search.Enabled = True

    End Sub

    ''' <summary>
    ''' During a search only abort is usable, so neither an install nor a second search can start
    ''' midway.
    ''' </summary>
    Private Sub state_search()
        'Aufruf, wenn Download startet, um Internetseite zu checken

        RB_install.Enabled = False
        RB_abort.Enabled = True
        RB_search.Enabled = False

    End Sub


    ''' <summary>
    ''' Builds the fixed list of update categories in the order UM, main program, AT, BACKUP, HELP.
    ''' For each one, the local file in m_path supplies the date (last write time in m_dateformat)
    ''' and the version. A missing file or an empty value falls back to "1.0.0" and "01.01.1900", so
    ''' any later build date counts as newer. The numeric build date is computed last, from the
    ''' final filedate.
    ''' </summary>
    Public Sub fct_set_updatelist()

        'here the update categories are created
        '------------------------------------------------------------------------------------------------------------
        Try
            ' Cleared first so that repeated searches do not add the categories twice.
            m_updatetypelist.Clear()
            Dim newCategory As New m_updatetype

            newCategory.type = "UM"
            newCategory.title = "Updatemanager"
            newCategory.URL = m_URLServer & "download/DORDARO/"
            newCategory.filename = "DORDARO.EXE"
            If IO.File.Exists(m_path & newCategory.filename) Then
                newCategory.filedate = IO.File.GetLastWriteTime(m_path & newCategory.filename).ToString(m_dateformat)
                newCategory.version = get_File_Version(m_path & newCategory.filename)
            Else
                newCategory.filedate = "01.01.1900"
                newCategory.version = "1.0.0"
            End If
            If newCategory.filedate = "" Then newCategory.filedate = "01.01.1900"
            If newCategory.version = "" Then newCategory.version = "1.0.0"

            'vor dem durchsuchen, das build datum numeraisch machen
            newCategory.build_date_numeric = fct_get_date_numeric(newCategory.filedate)

            newCategory.ZIPFile = "DORDARO.zip"

            ' Categories are searched in list order, so "UM" candidates end up at the front of
            ' m_updates and the grid; only this entry has prio set.
            newCategory.prio = True
            m_updatetypelist.Add(newCategory)

            newCategory = New m_updatetype
            newCategory.type = "JALNODOR"
            newCategory.title = "JALNODOR"
            newCategory.URL = m_URLServer & "download/JALNODOR/"
            newCategory.filename = "JALNODOR.EXE"
            If IO.File.Exists(m_path & newCategory.filename) Then
                newCategory.filedate = IO.File.GetLastWriteTime(m_path & newCategory.filename).ToString(m_dateformat)
                newCategory.version = get_File_Version(m_path & newCategory.filename)
            Else
                newCategory.filedate = "01.01.1900"
                newCategory.version = "1.0.0"
            End If
            If newCategory.filedate = "" Then newCategory.filedate = "01.01.1900"
            If newCategory.version = "" Then newCategory.version = "1.0.0"

            'vor dem durchsuchen, das build datum numeraisch machen
            newCategory.build_date_numeric = fct_get_date_numeric(newCategory.filedate)

            newCategory.ZIPFile = "JALNODOR.zip"

            newCategory.prio = False
            m_updatetypelist.Add(newCategory)

            newCategory = New m_updatetype
            newCategory.type = "AT"
            newCategory.title = "Admintool"
            newCategory.URL = m_URLServer & "download/JALNODOR_ADMINTOOL/"
            newCategory.filename = "JALNODOR ADMINTOOL.EXE"
            If IO.File.Exists(m_path & newCategory.filename) Then
                newCategory.filedate = IO.File.GetLastWriteTime(m_path & newCategory.filename).ToString(m_dateformat)
                newCategory.version = get_File_Version(m_path & newCategory.filename)
            Else
                newCategory.filedate = "01.01.1900"
                newCategory.version = "1.0.0"
            End If
            If newCategory.filedate = "" Then newCategory.filedate = "01.01.1900"
            If newCategory.version = "" Then newCategory.version = "1.0.0"

            'vor dem durchsuchen, das build datum numeraisch machen
            newCategory.build_date_numeric = fct_get_date_numeric(newCategory.filedate)

            newCategory.ZIPFile = "JALNODOR_ADMINTOOL.zip"

            newCategory.prio = False
            m_updatetypelist.Add(newCategory)

            newCategory = New m_updatetype
            newCategory.type = "BACKUP"
            newCategory.title = "Backup"
            newCategory.URL = m_URLServer & "download/JALNODOR_BACKUP/"
            newCategory.filename = "JALNODOR_BACKUP.EXE"
            If IO.File.Exists(m_path & newCategory.filename) Then
                newCategory.filedate = IO.File.GetLastWriteTime(m_path & newCategory.filename).ToString(m_dateformat)
                newCategory.version = get_File_Version(m_path & newCategory.filename)
            Else
                newCategory.filedate = "01.01.1900"
                newCategory.version = "1.0.0"
            End If
            If newCategory.filedate = "" Then newCategory.filedate = "01.01.1900"
            If newCategory.version = "" Then newCategory.version = "1.0.0"

            'vor dem durchsuchen, das build datum numeraisch machen
            newCategory.build_date_numeric = fct_get_date_numeric(newCategory.filedate)

            newCategory.ZIPFile = "JALNODOR_BACKUP.zip"

            newCategory.prio = False
            m_updatetypelist.Add(newCategory)

            newCategory = New m_updatetype
            newCategory.type = "HELP"
            newCategory.title = "Hilfe"
            newCategory.URL = m_URLServer & "download/JALNODOR_ONLINEHILFE/"
            newCategory.filename = "KS1HELP.CHM"
            If IO.File.Exists(m_path & newCategory.filename) Then
                newCategory.filedate = IO.File.GetLastWriteTime(m_path & newCategory.filename).ToString(m_dateformat)
                newCategory.version = get_File_Version(m_path & newCategory.filename)
            Else
                newCategory.filedate = "01.01.1900"
                newCategory.version = "1.0.0"
            End If
            If newCategory.filedate = "" Then newCategory.filedate = "01.01.1900"
            If newCategory.version = "" Then newCategory.version = "1.0.0"

            'vor dem durchsuchen, das build datum numeraisch machen
            newCategory.build_date_numeric = fct_get_date_numeric(newCategory.filedate)

            newCategory.ZIPFile = "JALNODOR_HELP.zip"
            newCategory.prio = False

            m_updatetypelist.Add(newCategory)

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Creates the grid columns by name, because the search and install code read cells through
    ''' these names. "type" and "url" are hidden but still carry the category key and download
    ''' address for the install loop.
    ''' </summary>
    Private Sub DGV_initialize()

        Dim CField As New DataGridViewCheckBoxColumn
        CField.Name = "check"
        CField.HeaderText = "aktiv" : DGV.Columns.Add(CField)

        Dim TField As New DataGridViewTextBoxColumn
        TField.Name = "type" : TField.HeaderText = "Typ" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "title" : TField.HeaderText = "Programm" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "old_build" : TField.HeaderText = "Aktuelle Version" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "new_build" : TField.HeaderText = "Neue Version" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "description" : TField.HeaderText = "Info" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "url" : TField.HeaderText = "URL" : DGV.Columns.Add(TField)
        TField = New DataGridViewTextBoxColumn
        TField.Name = "infolink" : TField.HeaderText = "Infolink" : DGV.Columns.Add(TField)

        With DGV
            .Columns.Item("type").Visible = False
            .Columns.Item("url").Visible = False

            .Columns.Item("check").Width = 40
            .Columns.Item("title").Width = 200
            .Columns.Item("description").Width = 200
            .Columns.Item("old_build").Width = 110
            .Columns.Item("new_build").Width = 110
        End With

    End Sub

    ''' <summary>
    ''' Opens the context menu at screen coordinates offset from the window's top-left corner, next
    ''' to the orb.
    ''' </summary>
    Private Sub Ribbon1_Orb_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles Ribbon1.OrbClicked
        Dim pos As New Point
        pos.X = Me.Location.X + 8
        pos.Y = Me.Location.Y + 50

        ContextMenuStrip1.Show(pos)
    End Sub

    ''' <summary>
    ''' Clicking the tray icon restores and shows the hidden form and closes the update popup if it
    ''' is open.
    ''' </summary>
    Private Sub NotifyIcon1_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles NotifyIcon1.Click
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                Me.WindowState = FormWindowState.Normal
            End If

            Me.Show()
            Me.Refresh()

            Me.BringToFront()
            Me.Focus()

            Try
                JALNODOR_popup.Close()
            Catch ex As Exception
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ends the process only when no search or install is running.
    ''' </summary>
    Private Sub TSPM_close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPM_close.Click
        Try
            If Not m_close_ok Then Exit Sub

            End
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the vendor homepage in the default browser.
    ''' </summary>
    Private Sub TSPM_Homepage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPM_Homepage.Click
        Try
            System.Diagnostics.Process.Start("https://vendor.example")
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Clicks on the header row (RowIndex -1) are ignored; a click in the infolink column passes
    ''' the cell's link to the shell.
    ''' </summary>
    Private Sub DGV_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV.CellClick
        Try

            If e.RowIndex < 0 Then
                Exit Sub
            End If

            If e.ColumnIndex = DGV.Columns("infolink").Index Then
                Process.Start(DGV.Rows(e.RowIndex).Cells("infolink").Value)
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Shows the current protocol file in FormProt; read errors such as a missing file are ignored.
    ''' </summary>
    Private Sub TSPM_showprot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPM_showprot.Click
        Try

            FormProt.RTB.Text = System.IO.File.ReadAllText(m_path & m_protfile)
            FormProt.Show()


        Catch ex As Exception

        End Try
    End Sub


End Class

End Namespace
