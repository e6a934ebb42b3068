Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text
Imports DORDARO.dhmodZipFiles

Namespace DORDARO
Module globalfunctions


    Public Declare Function GetAsyncKeyState Lib "user32.dll" (
    ByVal nVirtKey As System.Windows.Forms.Keys) As Short
    Public Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal flag As Integer) As IntPtr
    Public Declare Auto Function SetWindowPos Lib "user32.dll" (ByVal hWnd As Integer,
ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer,
ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean

    Public m_url_user As String = "<USERNAME>"
    Public m_url_pass As String = "<PASSWORD>"
    Public m_URLServer As String = ""
    Public m_version_date As String = ""
    ''' <summary>
    ''' Ends with a backslash so that file names such as m_protfile can be appended directly, which
    ''' fct_write_to_file does when t_defaultpath is True.
    ''' </summary>
    Public m_path As String = Application.StartupPath + "\"
    Public m_path_backup As String = Application.StartupPath + "\Update\Backup\"
    Public m_path_download As String = Application.StartupPath + "\Update\Download\"
    Public m_protfile As String = "DORDARO_Prot.txt"
    Public m_dateformat = "dd.MM.yyyy"
    Public gv_ProgrammfarbenRGB As String
    Public m_abort As Boolean = False
    Public m_close_ok As Boolean = True

    ' commandline parameter
    Public m_clientid As String = ""
    Public m_user As String = ""
    Public m_user_short As String = ""
    Public m_testsystem As String = ""
    Public m_mode As String = ""
    Public m_language As String = ""
    Public m_clientname As String = ""
    Public m_datapath As String = ""
    Public m_startparam As String = ""

    ''' <summary>
    ''' Win32 ShowWindow and SetWindowPos values used by fct_show_popup: SW_SHOWNOACTIVATE shows a
    ''' window without taking focus, HWND_TOPMOST keeps it above non-topmost windows, and
    ''' SWP_NOACTIVATE stops SetWindowPos from activating it.
    ''' </summary>
    Public Const SW_MAXIMIZE As Integer = 3
    Public Const SW_NORMAL As Integer = 1
    Public Const SW_SHOWNOACTIVATE As Integer = 4
    Public Const HWND_TOPMOST As Integer = -1
    Public Const SWP_NOACTIVATE As UInteger = &H10

    Public m_file_state As String = ""
    Public m_file_rights As String = ""

    Public m_current_download_title As String = ""

    Public gv_CustomColors As New JALNODOR_Colorization
    Public gv_Connection_String As String
    Public gv_Connection_String_ks1ini As String
    Public gv_Name_KS1ini As String = "KS1ini.mdb"

    ''' <summary>
    ''' One module-wide client serves every asynchronous download, so its progress and completion
    ''' handlers below report on whichever download fct_downloadfile_async started last.
    ''' </summary>
    Private WithEvents WC_Async As New WebClient
    ''' <summary>
    ''' The progress handler reads the elapsed time from this stopwatch, but nothing in this module
    ''' starts or resets it, so the caller must do that around each download.
    ''' </summary>
    Public m_stopwatch As New Stopwatch()
    Private m_bytesreceived As Integer = 0

    ''' <summary>
    ''' Handshake for the asynchronous download: fct_downloadfile_async clears both flags, and
    ''' WC_Async_DownloadFileCompleted sets m_download_ready and records any error, so callers poll
    ''' these flags.
    ''' </summary>
    Public m_download_ready As Boolean = True
    Public m_download_error As Boolean = False

    Public m_updatetypelist As New List(Of m_updatetype)
    Public m_updates As New List(Of m_update)

    ''' <summary>
    ''' One entry of m_updatetypelist, holding where an update of a given type is fetched from and
    ''' which ZIP file it unpacks.
    ''' </summary>
    Public Class m_updatetype
        Public type As String = ""
        Public URL As String = ""
        Public title As String = ""
        Public filename As String = ""
        Public filedate As String = ""
        Public version As String = ""
        Public build_date_numeric As Integer = 0
        Public ZIPFile As String = ""
        Public prio As Boolean = False

    End Class

    ''' <summary>
    ''' One entry of m_updates, with its descriptive texts kept in the nested m_updateinfo, which
    ''' exists from construction and so is never Nothing.
    ''' </summary>
    Public Class m_update
        Public type As String = ""
        Public version As String = ""
        Public build As String = ""
        Public build_date_numeric As Integer = 0
        Public filedate As String = ""
        Public title As String = ""
        Public prio As Boolean = False
        Public URL As String = ""
        Public updateinfo As m_updateinfo = New m_updateinfo

    End Class

    Public Class m_updateinfo
        Public type As String = ""
        Public URL As String = ""
        Public title As String = ""
        Public description As String = ""
        Public description_long As String = ""
        Public classification As String = ""

    End Class

    ''' <summary>
    ''' Returns the file's product version with each dot-separated part reduced to a plain integer,
    ''' so "1.05.0003" becomes "1.5.3"; a part Val cannot read becomes 0, and any failure returns
    ''' "".
    ''' </summary>
    Public Function get_File_Version(ByVal t_file As String) As String
        Dim t_vers = ""

        Try
            Dim FileData As FileVersionInfo = FileVersionInfo.GetVersionInfo(t_file)

            If FileData.ProductVersion <> "" Then
                t_vers = FileData.ProductVersion
                If t_vers <> "" Then
                    ' A version without a dot is returned exactly as the file reports it.
                    If InStr(t_vers, ".") <> 0 Then
                        Dim substrings() As String = t_vers.Split(".")
                        t_vers = ""
                        For Each substring As String In substrings
                            If t_vers = "" Then
                                t_vers = CLng(Val(substring)).ToString
                            Else
                                t_vers += "." + CLng(Val(substring)).ToString
                            End If
                        Next

                    End If

                End If

            End If

        Catch ex As Exception

        End Try

        Return t_vers
    End Function

    ''' <summary>
    ''' Turns a dd.MM.yyyy string into a sortable yyyyMMdd integer: removing the dots gives
    ''' ddMMyyyy, whose year, month and day slices are put back together in reverse order.
    ''' </summary>
    Public Function fct_get_date_numeric(ByVal t_date As String) As Integer
        Dim t_number = 19000101

        Try
            t_date = t_date.Replace(".", "")
            ' Mid is 1-based, so position 5 takes four year digits, 3 the month and 1 the day; any
            ' input that fails CInt keeps the default 19000101.
            t_number = CInt(Mid(t_date, 5, 4) + Mid(t_date, 3, 2) + Mid(t_date, 1, 2))

        Catch ex As Exception

        End Try

        Return t_number
    End Function

    ''' <summary>
    ''' Returns True when sNew is equal to or higher than sCurrent, comparing the dot-separated
    ''' parts numerically from left to right; an empty or blank input, or any exception, gives
    ''' False.
    ''' </summary>
    Function fct_compare_Version(sCurrent As String, sNew As String) As Boolean
        fct_compare_Version = False

        Try
            If sCurrent.Trim = "" Or sNew.Trim = "" Then
                Exit Function
            End If

            If sCurrent = sNew Then
                fct_compare_Version = True
                Exit Function
            End If

            Dim sCurrentDigits() As String = sCurrent.Split(".")
            Dim sNewDigits() As String = sNew.Split(".")

            ' Insert blank ".0 behind last number if there is a difference in digits
            '
            ' 1) Korrekte Feststellung derselben Stellenanzahl in sCurrent und sNew
            '    Z.B. 1.17.1.0 VS 1.17.2 dann muss es 1.17.1.0 und 1.17.2.0 sein, weil es sonst mit lastNewnummbers wieder falsch laufen würde
            '    2) Vergleich ob dieselbe Anzahl von Zahlen
            '        Wenn die Zahlenanzahl sich nicht unterscheidet wie 1.17.1.0 und 1.17.2.0 weitermachen.
            '        Wenn die Zahlenanzahl sich unterscheidet (1.17 und 1.17.2) dann hat z.B. sNew eine Zahl mehr.
            '          = Zahlen __auffüllen__ und dann nochmal FIND_DIGITS(sCurrentDigits, sNewDigits)

            Dim count_sNew As Integer
            Dim count_sCurrent As Integer

            ' The shorter string is padded with ".0" parts, so "1.17" against "1.17.2" becomes
            ' "1.17.0" against "1.17.2", and "1.17" against "1.17.0" then matches on the string
            ' test below.
            If sNewDigits.Length <> sCurrentDigits.Length Then
                If sNewDigits.Length > sCurrentDigits.Length Then
                    For i = sCurrentDigits.Length To sNewDigits.Length - 1
                        sCurrent += ".0"
                    Next
                Else
                    For i = sNewDigits.Length To sCurrentDigits.Length - 1
                        sNew += ".0"
                    Next
                End If

                sCurrentDigits = sCurrent.Split(".")
                sNewDigits = sNew.Split(".")

            End If

            If sNewDigits.Length <> sCurrentDigits.Length Then
                Exit Function
            End If

            If sCurrent = sNew Then
                fct_compare_Version = True
                Exit Function
            End If

            Dim lastNewNumber As Double

            ' The first part that differs decides: a lower new part leaves the loop with False, a
            ' higher one returns True, so "1.17.2" against "1.18.0" is True at the second part.
            For i = 0 To sCurrentDigits.Length - 1
                lastNewNumber = Val(sNewDigits(i)) - Val(sCurrentDigits(i))
                If lastNewNumber < 0 Then
                    Exit For
                ElseIf lastNewNumber = 0 Then
                    Continue For
                ElseIf lastNewNumber > 0 Then
                    fct_compare_Version = True
                    Exit Function
                End If
            Next

        Catch ex As Exception

        End Try
    End Function

    Public Function fct_downloadfile(ByVal t_path As String) As String
        Dim t_content As String
        ' The TLS setting applies to the whole process and so also covers the asynchronous client.
        Try
            ' Security-Bug in VB.NET fixen
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or
            SecurityProtocolType.Tls11 Or
            SecurityProtocolType.Tls12

            Dim wc As WebClient = New WebClient()
            wc.Credentials = New System.Net.NetworkCredential(m_url_user, m_url_pass)
            With wc
                ' NoCacheNoStore forces every request to the server, so a changed file on the
                ' server is never hidden by a cached copy.
                .CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
            End With

            ' Returns Nothing when the download fails, after showing the message in the status
            ' strip and appending it to the protocol file.
            t_content = wc.DownloadString(t_path)

        Catch ex As Exception
            DORDARO.TSP_Main.Text = ex.Message
            fct_write_to_file(m_protfile, vbCrLf + "ERROR: " + ex.Message, True)
        End Try

        Return t_content
    End Function

    ''' <summary>
    ''' Starts a download in the background and returns at once; completion is signalled only
    ''' through m_download_ready and m_download_error, and an exception while starting is swallowed
    ''' and leaves m_download_ready False.
    ''' </summary>
    Public Function fct_downloadfile_async(ByVal t_path As String, t_savefile As String) As String
        Try
            DORDARO.ProgressBar1.Value = 0
            DORDARO.ProgressBar1.Maximum = 100

            ' The flags are reset before the download starts, so a poll cannot see the result of
            ' an earlier download.
            m_download_ready = False
            m_download_error = False
            m_bytesreceived = 0
            ' Security-Bug in VB.NET fixen
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or
            SecurityProtocolType.Tls11 Or
            SecurityProtocolType.Tls12


            With WC_Async
                .CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)
                .Credentials = New System.Net.NetworkCredential(m_url_user, m_url_pass)
            End With

            fct_write_to_file(m_protfile, vbCrLf + "Download " + t_savefile, True)

            WC_Async.DownloadFileAsync(New System.Uri(t_path), t_savefile)

        Catch ex As Exception

        End Try

    End Function

    Private Sub WC_Async_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles WC_Async.DownloadProgressChanged

        On Error Resume Next
        Dim m_speed_BytesPerSecond As Double = 0
        ' Bytes divided by 1024 twice and then by elapsed seconds gives the rounded figure shown
        ' as speed, which depends on m_stopwatch having been started with the download.
        m_speed_BytesPerSecond = Math.Round(e.BytesReceived / 1024 / 1024 / (m_stopwatch.ElapsedMilliseconds / 1000))
        DORDARO.Label1.Text = "Download " + m_current_download_title + ": " + e.BytesReceived.ToString + " / " + e.TotalBytesToReceive.ToString + " (" + m_speed_BytesPerSecond.ToString + " MBit/Sec) / Dauer insgesamt: " + (Math.Round(m_stopwatch.ElapsedMilliseconds / 1000)).ToString + " Sekunden"

        DORDARO.ProgressBar1.Value = e.ProgressPercentage

        DORDARO.Label1.Refresh()
        DORDARO.ProgressBar1.Refresh()
        m_bytesreceived = e.BytesReceived
    End Sub

    ''' <summary>
    ''' A failed or cancelled download still sets m_download_ready, so callers must check
    ''' m_download_error before using the saved file.
    ''' </summary>
    Private Sub WC_Async_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles WC_Async.DownloadFileCompleted
        m_download_error = e.Error IsNot Nothing
        m_download_ready = True
        fct_write_to_file(m_protfile, vbCrLf + If(m_download_error, "ERROR Download: " + e.Error.Message, "Download complete"), True)

    End Sub

    ''' <summary>
    ''' True whenever any debugger is attached, not only under an IDE.
    ''' </summary>
    Public Function RunningUnderIDE() As Boolean
        Dim iRet As Boolean = False

        Try
            iRet = System.Diagnostics.Debugger.IsAttached

        Catch ex As Exception

        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' The writer is flushed but not disposed, because disposing a StreamWriter also closes the
    ''' MemoryStream it wraps; the position is reset so readers start at the first byte, and a
    ''' failure returns Nothing.
    ''' </summary>
    Function StringToStream(input As String, enc As Encoding) As Stream

        Try
            Dim mstream As New MemoryStream()
            Dim writer As New StreamWriter(mstream, enc)
            writer.Write(input)
            writer.Flush()
            mstream.Position = 0

            Return (mstream)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Errors while creating the folder are ignored; the result is whatever fct_create_zip returns
    ''' for the joined path, so t_zipfolder must end with a separator, as m_path_backup does.
    ''' </summary>
    Public Function fct_create_backup(ByVal t_path As String, ByVal t_zipfolder As String, ByVal t_zipname As String) As Boolean
        fct_create_backup = False
        Try
            Try
                Directory.CreateDirectory(t_zipfolder)
            Catch ex As Exception

            End Try
            fct_create_backup = fct_create_zip(t_path, t_zipfolder + t_zipname)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Starts DORDAROStart.exe hidden with the current session passed as a single @-separated
    ''' argument; nothing happens when that file is missing.
    ''' </summary>
    Public Sub fct_restart()
        Dim t_path As String = Application.StartupPath + "\DORDAROStart.exe"

        If System.IO.File.Exists(t_path) Then
            Dim t_login As String = ""

            Cursor.Current = Cursors.WaitCursor

            Try
                ' The fields are client id, startup path, data path, a fixed 1, language, a fixed
                ' 0, start parameter, client name, user and short user; "@" in the last three is
                ' replaced by "_" so their text cannot add extra fields.
                t_login = m_clientid + "@" + Application.StartupPath + "@" + m_datapath + "@1" + "@" + m_language + "@0" + "@" + m_startparam + "@" + m_clientname.Replace("@", "_") + "@" + m_user.Replace("@", "_") + "@" + m_user_short.Replace("@", "_")
            Catch ex As Exception

            End Try

            Dim psi As ProcessStartInfo = New ProcessStartInfo()
            psi.FileName = t_path
            psi.Arguments = t_login
            psi.WindowStyle = ProcessWindowStyle.Hidden

            Try
                System.Diagnostics.Process.Start(psi)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try

            Cursor.Current = Cursors.Default

        Else

        End If

    End Sub

    ''' <summary>
    ''' Starts JALNODOR.exe hidden, passing the start parameter unchanged; nothing happens when the
    ''' executable is missing.
    ''' </summary>
    Public Sub fct_start_JALNODOR()
        Dim t_path As String = Application.StartupPath + "\JALNODOR.exe"

        If System.IO.File.Exists(t_path) Then
            Cursor.Current = Cursors.WaitCursor

            Dim psi As ProcessStartInfo = New ProcessStartInfo()
            psi.FileName = t_path
            psi.Arguments = m_startparam
            psi.WindowStyle = ProcessWindowStyle.Hidden

            Try
                System.Diagnostics.Process.Start(psi)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical)
            End Try

            Cursor.Current = Cursors.Default

        Else

        End If

    End Sub

    ''' <summary>
    ''' Both lookups return Nothing if reading the environment fails.
    ''' </summary>
    Public Function fct_get_windows_User() As String
        Dim t_user As String

        Try
            t_user = Environment.UserName

        Catch ex As Exception

        End Try

        Return t_user
    End Function

    Public Function fct_get_windows_Computername() As String
        Dim t_comp As String

        Try
            t_comp = Environment.MachineName

        Catch ex As Exception

        End Try

        Return t_comp
    End Function

    ''' <summary>
    ''' Places the popup in the bottom-right corner of the primary screen's working area, then shows
    ''' it and makes it topmost without activating it, so it does not take focus from the user's
    ''' current window.
    ''' </summary>
    Public Sub fct_show_popup()
        Try
            With JALNODOR_popup
                ' Where To Place The Window
                .Top = Screen.PrimaryScreen.WorkingArea.Height - (.Height)
                .Left = Screen.PrimaryScreen.WorkingArea.Width - (.Width)
                .Icon = DORDARO.Icon
                .Text = "JALNODOR Updatemanager"
                .RTB.ReadOnly = True
                .m_type = "update"
                .RTB.Text = "Es sind Updates für Ihre JALNODOR Installation verfügbar."
                .RTB.Text = vbCrLf + .RTB.Text
                ShowWindow(.Handle, SW_SHOWNOACTIVATE)
                globalfunctions.SetWindowPos(.Handle.ToInt32, HWND_TOPMOST, .Left, .Top, .Width, .Height, SWP_NOACTIVATE)
            End With

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends one timestamped line, prefixed with the user and m_version_date cut to 50
    ''' characters, creating a missing folder first; errors from the append itself are not caught
    ''' and reach the caller.
    ''' </summary>
    Public Sub fct_write_to_file(ByVal t_filename As String, ByVal t_text As String, Optional ByVal t_defaultpath As Boolean = False)

        If t_defaultpath Then
            t_filename = m_path + t_filename
        End If

        Dim t_write_text As String = ""

        Dim t_dir As String = Path.GetDirectoryName(t_filename)

        Try

            If Not Directory.Exists(t_dir) Then
                Directory.CreateDirectory(t_dir)
            End If

        Catch ex As Exception

        End Try

        t_write_text = get_actual_date_string() + " " + Format(Now, "HH:mm:ss") + " " + Microsoft.VisualBasic.Left(m_user + " (DORDARO " + m_version_date + ")", 50) + ": " + t_text + vbCrLf

        ' AppendAllText creates the file when it does not exist yet.
        System.IO.File.AppendAllText(t_filename, t_write_text)

    End Sub

    ''' <summary>
    ''' The date pattern comes from the current thread culture, so the result is dd.MM.yyyy only
    ''' under cultures whose short date pattern is that.
    ''' </summary>
    Public Function get_actual_date_string() As String
        ' datum liefern Format: dd.MM.yyyy
        Dim t_date As String

        Dim cu As CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim cu_temp As String = cu.DateTimeFormat.ShortDatePattern

        t_date = Format(Now, cu_temp)

        Return t_date

    End Function

    ''' <summary>
    ''' Maps each character to one digit by the table below, where three characters share each
    ''' digit; a character outside the table ends the function early and returns Nothing instead of
    ''' the partial digits.
    ''' </summary>
    Function decrypt_license_key(ByVal license_key As String) As String
        ' decrypt_license_key: Lizenzschlüssel entschlüsseln
        On Error Resume Next
        Dim t_lkey As String
        Dim t_item As String
        Dim t_new As String = ""
        Dim t_function As String = "decrypt_license_key"

        For i = 0 To Len(license_key) - 1
            t_item = license_key.Substring(i, 1)
            Select Case t_item
                Case "K", "B", "4" : t_new += "0"
                Case "W", "L", "1" : t_new += "1"
                Case "A", "C", "6" : t_new += "2"
                Case "7", "G", "H" : t_new += "3"
                Case "J", "Q", "5" : t_new += "4"
                Case "D", "Z", "9" : t_new += "5"
                Case "3", "Y", "E" : t_new += "6"
                Case "M", "S", "8" : t_new += "7"
                Case "2", "P", "U" : t_new += "8"
                Case "R", "T", "F" : t_new += "9"
                Case Else : Exit Function
            End Select

        Next
        Return t_new

    End Function

    ''' <summary>
    ''' Removes the characters at indexes 5 and 22 and keeps the rest, so a 30-character key becomes
    ''' 28 characters; any part that cannot be cut from a shorter key stays Nothing and adds
    ''' nothing.
    ''' </summary>
    Public Function cut_checkdigit(ByVal license_key As String) As String
        ' cut_checkdigit: Prüfziffer herausschneiden
        On Error Resume Next
        Dim first_part As String = license_key.Substring(0, 5)
        Dim second_part As String = license_key.Substring(6, 16)
        Dim third_part As String = license_key.Substring(23)

        Return first_part + second_part + third_part

    End Function

    ''' <summary>
    ''' Keys shorter than 22 characters yield 0, or 1000 when a debugger is attached.
    ''' </summary>
    Function get_lkey_clientnumber(ByVal LKey As String) As Long
        ' get_lkey_clientnumber: Mandantennummer aus dem Lizenzschlüssel extrahieren
        On Error Resume Next
        Dim s_client_number As Long = 0
        If Len(LKey) < 22 Then
            If Debugger.IsAttached Then
                ' Software uses Developer license in IDE
                s_client_number = 1000
            End If
        Else
            ' Takes the five characters at 1-based positions 28 to 32; when the key is too short
            ' for them, the conversion fails, On Error Resume Next skips it, and the result stays
            ' 0.
            s_client_number = CLng(Mid(LKey, 28, 5))
        End If

        Return s_client_number
    End Function

End Module
End Namespace
