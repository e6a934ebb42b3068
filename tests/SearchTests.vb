Imports System.Text

'Search, abort, install, background mode, closing, against the update server stand-in on a tree
'each test lays out
Public Class SearchTests
    Private Shared Function Bytes(ByVal text As String) As Byte()
        ' UTF-8 bytes used as ZIP contents.
        Return Encoding.UTF8.GetBytes(text)
    End Function

    Private Shared Function Recorder() As Byte()
        ' The stub program. The tests await JALNODOR_args.txt after it starts, where it writes the
        ' arguments it was given.
        Return File.ReadAllBytes(Path.Combine(Install.Build, "stubs/JALNODOR.exe"))
    End Function

    'An installation whose server holds an update in each of the five categories, so that a search
    'runs long enough to be acted on while it runs
    Private Shared Function ServedInAllCategories() As Install
        Dim i As New Install
        For Each category In {"DORDARO", "JALNODOR", "JALNODOR_ADMINTOOL", "JALNODOR_BACKUP", "JALNODOR_ONLINEHILFE"}
            ' Each category gets a release for all clients, so the search visits every category.
            i.AddUpdate(category, "9.0.0", "Build_01.12.2026", "<p>all</p>", "x.zip", "x", Bytes("x"))
        Next
        i.Serve()
        Return i
    End Function

    <Fact>
    Public Sub The_search_lists_the_updates_released_to_the_client()
        Dim i As New Install
        ' An empty JALNODOR.EXE stands in for the installed program. Its write time is the date
        ' shown after 1.0.0 in the first row.
        File.WriteAllText(Path.Combine(i.Dir, "JALNODOR.EXE"), "")
        File.SetLastWriteTime(Path.Combine(i.Dir, "JALNODOR.EXE"), New Date(2026, 11, 15))
        i.AddUpdate("JALNODOR", "5.2.0", "Build_01.12.2026", "<p>all</p>", "JALNODOR.zip", "JALNODOR.exe", Bytes("x"))
        ' Of two builds of 5.2.0 only the newer one is listed. The 0.9.0 below is found in the
        ' protocol but gets no row.
        i.AddUpdate("JALNODOR", "5.2.0", "Build_01.11.2026", "<p>all</p>", "JALNODOR.zip", "JALNODOR.exe", Bytes("x"))
        i.AddUpdate("JALNODOR", "0.9.0", "Build_03.12.2026", "<p>all</p>", "JALNODOR.zip", "JALNODOR.exe", Bytes("x"))
        ' Released only to other ids, so client 12345 gets no row. The id 123456 does not count as
        ' 12345.
        i.AddUpdate("JALNODOR_ADMINTOOL", "2.0.0", "Build_01.12.2026", "<p>99999</p><p>123456</p>", "JALNODOR_ADMINTOOL.zip", "a.exe", Bytes("x"))
        ' A build folder with "Test_" in its name still yields its date.
        i.AddUpdate("JALNODOR_BACKUP", "1.5.0", "Build_Test_02.12.2026", "<p>12345(AW)</p>", "JALNODOR_BACKUP.zip", "b.exe", Bytes("x"))
        i.AddUpdate("JALNODOR_ONLINEHILFE", "1.1", "Build_04.12.2026", "<p>12345(AW,prod)</p>", "JALNODOR_HELP.zip", "KS1HELP.CHM", Bytes("x"))
        'Infos with only some of their elements, and infos that are no XML, still list the update
        File.WriteAllText(Path.Combine(i.Dir, "server/download/JALNODOR_BACKUP/1.5.0/Build_Test_02.12.2026/Status.txt"), "<Typ>Sicherung</Typ>")
        File.WriteAllText(Path.Combine(i.Dir, "server/download/JALNODOR_ONLINEHILFE/1.1/Build_04.12.2026/Status.txt"), "<Typ>Hilfe & Handbuch</Typ>")
        i.Serve()
        ' The wait step keeps the dump until the search has finished.
        Dim log = i.Host("DORDARO.exe", Install.Args(), "wait:Updates found", "dump", "exit")
        i.StopServer()

        Dim rows = log.Where(Function(l) l.StartsWith("ROW ")).ToArray
        ' The three rows are JALNODOR, BACKUP and HELP.
        Assert.Equal(3, rows.Length)
        Assert.StartsWith("ROW True|JALNODOR|JALNODOR|1.0.0 (15.11.2026)|5.2.0 (01.12.2026)|Update 5.2.0\nNeu in 5.2.0|http://127.0.0.1:", rows(0))
        ' The URL column ends with the ZIP's path and is followed by the info link. back=0 is an
        ' unset colour.
        Assert.EndsWith("/download/JALNODOR/5.2.0/Build_01.12.2026/JALNODOR.zip|http://info.example/JALNODOR back=0", rows(0))
        ' "nicht vorhanden" stands for a program that is not installed. A Typ without a
        ' Kurzbeschreibung leaves the part after \n empty.
        Assert.StartsWith("ROW True|BACKUP|Backup|nicht vorhanden|1.5.0 (02.12.2026)|Sicherung\n|http", rows(1))
        ' The help's Status.txt has a bare "&", so it is not XML and the description stays empty.
        Assert.StartsWith("ROW True|HELP|Hilfe|nicht vorhanden|1.1 (04.12.2026)|\n|http", rows(2))
        Assert.Contains("ITEM Installieren enabled=True", log)
        Dim prot = i.Text("DORDARO_Prot.txt")
        ' The vbCrLf ties the match to the version 0.9.0 line and to no longer version.
        Assert.Contains("Found Update: 0.9.0" & vbCrLf, prot)
        Assert.Contains("Updates found: 3", prot)
        'The only error: the server holds no folder for the Updatemanager's category
        Assert.Single(RegularExpressions.Regex.Matches(prot, "ERROR: The remote server returned an error: \(404\)"))
    End Sub

    <Fact>
    Public Sub Abbrechen_confirmed_stops_the_search()
        Dim i = ServedInAllCategories()
        ' busy waits until the search starts, and "!" lets the click run while it is still
        ' running. The wait then lets the search end before the dump.
        Dim log = i.Host("DORDARO.exe", Install.Args(), "busy", "!click:Abbrechen", "wait:Updates found", "dump", "exit")
        i.StopServer()
        Assert.Contains("MSG Möchten Sie wirklich abbrechen?", log)
        ' Relies on HELP being searched after the other categories.
        Assert.DoesNotContain("Searching in Category HELP", i.Text("DORDARO_Prot.txt"))
    End Sub

    <Fact>
    Public Sub Installieren_backs_up_installs_reports_and_starts_JALNODOR()
        Dim i As New Install
        ' This file must show up in the backup ZIP.
        File.WriteAllText(Path.Combine(i.Dir, "JALNODOR.dat"), "alt")
        ' The ZIP carries the stub as JALNODOR.exe, so starting the installed program records its
        ' arguments.
        i.AddUpdate("JALNODOR", "5.2.0", "Build_01.12.2026", "<p>12345</p>", "JALNODOR.zip", "JALNODOR.exe", Recorder())
        'An update whose download fails is not installed
        i.AddUpdate("JALNODOR_ADMINTOOL", "2.0.0", "Build_01.12.2026", "<p>all</p>", "JALNODOR_ADMINTOOL.zip", "a.exe", Bytes("x"))
        ' Without the ZIP, the server answers the download with 404.
        File.Delete(Path.Combine(i.Dir, "server/download/JALNODOR_ADMINTOOL/2.0.0/Build_01.12.2026/JALNODOR_ADMINTOOL.zip"))
        i.Serve()
        ' There is no exit step, so this run has to end through the program itself.
        i.Host("DORDARO.exe", Install.Args(), "wait:Updates found", "click:Installieren", "wait:Install OK")
        i.StopServer()
        Assert.Equal("-kunde", i.Await("JALNODOR_args.txt"))
        ' Backups are kept in a folder named by today's date as yyyyMMdd, and this one holds a
        ' single ZIP.
        Dim backup = Directory.GetFiles(Path.Combine(i.Dir, "Update/Backup", Date.Now.ToString("yyyyMMdd"))).Single
        Assert.Matches("JALNODOR_Backup_\d{8}_\d{6}\.zip$", backup)
        Using zip = IO.Compression.ZipFile.OpenRead(backup)
            Assert.Contains(zip.Entries, Function(e) e.FullName = "JALNODOR.dat")
        End Using
        Assert.True(File.Exists(Path.Combine(i.Dir, "Update/Download/JALNODOR.zip")))
        Dim report = File.ReadAllText(Path.Combine(i.Dir, "server/check_um.log"))
        Assert.StartsWith("id=12345&name=Musterkunde%20GmbH&version_id=JALNODOR&version_old=1.0.0%20/%2001.01.1900&version_new=5.2.0%20/%2001.12.2026&computer=", report)
        Assert.Contains("&user=Anwender&updatemanager_version=", report)
        Dim prot = i.Text("DORDARO_Prot.txt")
        Assert.Contains("ERROR Download: The remote server returned an error: (404)", prot)
        ' Only the JALNODOR update gets installed.
        Assert.Single(RegularExpressions.Regex.Matches(prot, "Install Update"))
    End Sub

    <Fact>
    Public Sub An_Updatemanager_update_is_chosen_alone_installed_and_restarted_through_DORDAROStart()
        Dim i As New Install
        Directory.CreateDirectory(Path.Combine(i.Dir, "Update"))
        ' On a case-sensitive file system the link makes UPDATE and Update the same folder.
        i.Exec("ln", "-s Update UPDATE", Nothing)
        ' The entry lies under UPDATE/, where DORDAROStart expects the new DORDARO.exe.
        i.AddUpdate("DORDARO", "1.0.1", "Build_01.12.2026", "<p>12345</p>", "DORDARO.zip", "UPDATE/DORDARO.exe", Recorder())
        i.AddUpdate("JALNODOR", "5.2.0", "Build_01.12.2026", "<p>all</p>", "JALNODOR.zip", "JALNODOR.exe", Bytes("x"))
        i.Serve()
        Dim log = i.Host("DORDARO.exe", Install.Args(), "wait:Updates found", "dump", "click:Installieren")
        ' The new DORDARO, the stub, is started with the second field replaced by the installation
        ' folder and every other field kept.
        Assert.Equal("12345@" & i.Dir & "@y@1@DE@0@-kunde@Musterkunde GmbH@Anwender@AW", i.Await("JALNODOR_args.txt"))
        i.StopServer()
        Assert.StartsWith("ROW True|UM|Updatemanager|", log.First(Function(l) l.StartsWith("ROW ")))
        ' The JALNODOR row is left unchecked and greyed, because the Updatemanager update is
        ' chosen alone.
        Assert.StartsWith("ROW False|JALNODOR|", log.Last(Function(l) l.StartsWith("ROW ")))
        Assert.EndsWith("back=LightGray", log.Last(Function(l) l.StartsWith("ROW ")))
        Assert.Equal(Recorder(), File.ReadAllBytes(Path.Combine(i.Dir, "DORDARO.exe")))
        ' The unchosen update is never downloaded.
        Assert.False(File.Exists(Path.Combine(i.Dir, "Update/Download/JALNODOR.zip")))
    End Sub

    <Fact>
    Public Sub In_the_background_DORDARO_ends_without_updates_and_shows_the_popup_with_updates()
        Dim i As New Install
        ' Mode 0 with no steps: the program must end by itself while the URL still points at the
        ' closed port.
        i.Host("DORDARO.exe", Install.Args(mode:="0"))
        Assert.Contains("Updates found: 0", i.Text("DORDARO_Prot.txt"))

        i.AddUpdate("JALNODOR", "5.2.0", "Build_01.12.2026", "<p>all</p>", "JALNODOR.zip", "JALNODOR.exe", Bytes("x"))
        i.Serve()
        Dim log = i.Host("DORDARO.exe", Install.Args(mode:="0"), "wait:Updates found", "dump", "exit")
        i.StopServer()
        ' In the background the main form exists but stays hidden.
        Assert.Contains("FORM DORDARO visible=False text=JALNODOR Updatemanager", log.First(Function(l) l.StartsWith("FORM DORDARO")))
        Assert.Contains("FORM m_JALNODOR_popup text=JALNODOR Updatemanager rtb=\nEs sind Updates für Ihre JALNODOR Installation verfügbar.", log)
    End Sub

    <Fact>
    Public Sub Closing_is_refused_while_the_search_runs_and_Beenden_ends_afterwards()
        Dim i = ServedInAllCategories()
        ' Closing and Beenden are both tried while the search runs, and Beenden is tried again
        ' after it ends.
        Dim log = i.Host("DORDARO.exe", Install.Args(), "busy", "!close", "!menu:Beenden", "wait:Updates found", "dump", "menu:Beenden", "dump")
        i.StopServer()
        ' Only the first dump shows the window, and END is missing. So the first attempts were
        ' refused, and the later Beenden ended the process before the queued dump ran and before
        ' Main returned.
        Assert.Single(log.Where(Function(l) l.StartsWith("FORM DORDARO visible=True")))
        Assert.DoesNotContain("END", log)
    End Sub

End Class
