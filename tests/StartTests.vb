'DORDAROStart, and DORDARO started by JALNODOR with its arguments
Public Class StartTests

    <Fact>
    Public Sub DORDAROStart_puts_the_new_DORDARO_in_place_and_starts_it_with_the_joined_arguments()
        Dim i As New Install
        Directory.CreateDirectory(Path.Combine(i.Dir, "UPDATE"))
        ' The stub stands in for the new DORDARO.exe in UPDATE.
        File.Copy(Path.Combine(Install.Build, "stubs/JALNODOR.exe"), Path.Combine(i.Dir, "UPDATE/DORDARO.exe"))
        ' Two arguments, "12345@x@y@1" and "@DE". The awaited text shows them joined with one
        ' space.
        i.Exec("mono", "DORDAROStart.exe 12345@x@y@1 @DE", Nothing)
        Assert.Equal("12345@x@y@1 @DE", i.Await("JALNODOR_args.txt"))
        ' DORDARO.exe now holds the new program's bytes.
        Assert.Equal(File.ReadAllBytes(Path.Combine(i.Dir, "UPDATE/DORDARO.exe")), File.ReadAllBytes(Path.Combine(i.Dir, "DORDARO.exe")))

        'The copy is tried again while it fails: here the new DORDARO comes a second after the start
        Dim late As New Install
        Directory.CreateDirectory(Path.Combine(late.Dir, "UPDATE"))
        File.Copy(Path.Combine(Install.Build, "stubs/JALNODOR.exe"), Path.Combine(late.Dir, "new.exe"))
        ' The new program only reaches UPDATE after 1.5 seconds, so the earlier copy attempts
        ' fail.
        Dim comes = Threading.Tasks.Task.Run(Sub()
                                                 Threading.Thread.Sleep(1500)
                                                 File.Move(Path.Combine(late.Dir, "new.exe"), Path.Combine(late.Dir, "UPDATE/DORDARO.exe"))
                                             End Sub)
        ' No message box appears while the copy is retried.
        Assert.Empty(late.Host("DORDAROStart.exe", "12345@x").Where(Function(l) l.StartsWith("MSG ")))
        Assert.Equal("12345@x", late.Await("JALNODOR_args.txt"))
    End Sub

    <Fact>
    Public Sub DORDAROStart_without_arguments_says_it_was_not_started_correctly()
        ' An empty argument list.
        Dim log = New Install().Host("DORDAROStart.exe", "")
        Assert.Contains("MSG Der Updatemanager wurde nicht korrekt gestartet!", log)
    End Sub

    <Fact>
    Public Sub DORDARO_with_arguments_shows_its_window_and_begins_the_protocol()
        Dim i As New Install
        Dim log = i.Host("DORDARO.exe", Install.Args(), "dump", "exit")
        ' The title ends with a date in parentheses.
        Assert.Contains(log, Function(l) l.StartsWith("FORM DORDARO visible=True text=JALNODOR Updatemanager ") And l.EndsWith(" (06.11.2023)"))
        Assert.Contains("TAB Allgemein", log)
        Assert.Contains("ITEM Suchen enabled=True", log)
        Assert.Contains("ITEM Abbrechen enabled=False", log)
        Assert.Contains("ITEM Installieren enabled=False", log)
        Assert.Contains("ITEM Kunde=12345 Musterkunde GmbH (Anwender)", log)
        ' The path is the installation folder with a trailing backslash.
        Assert.Contains("ITEM Pfad=" & i.Dir & "\", log)
        Assert.Contains("COLUMN new_build=Neue Version visible=True", log)
        Assert.Contains("COLUMN url=URL visible=False", log)
        ' The line is split at its first ": " only, so whatever precedes the message is skipped.
        Assert.StartsWith("Starting JALNODOR Updatemanager", i.Text("DORDARO_Prot.txt").Split(New String() {": "}, 2, StringSplitOptions.None)(1))
    End Sub

    <Fact>
    Public Sub DORDARO_with_an_empty_client_id_says_it_was_not_started_correctly()
        Dim log = New Install().Host("DORDARO.exe", Install.Args(id:=""))
        Assert.Contains("MSG Der Updatemanager wurde nicht korrekt gestartet!", log)
    End Sub

    <Fact>
    Public Sub Protokoll_anzeigen_in_the_orb_menu_shows_the_protocol()
        Dim i As New Install
        ' The orb opens the menu that holds Protokoll anzeigen.
        Dim log = i.Host("DORDARO.exe", Install.Args(), "wait:Updates found", "orb", "menu:Protokoll anzeigen", "dump", "exit")
        Assert.Contains("FORM FormProt visible=True text=Protokoll", log)
        ' The protocol form's text box holds the protocol text.
        Dim prot = log.Single(Function(l) l.StartsWith("FORM m_FormProt"))
        Assert.Contains("Starting JALNODOR Updatemanager", prot)
        Assert.Contains("Updates found: 0", prot)
    End Sub

End Class
