Imports System.Diagnostics
Imports System.IO.Compression

'A fresh installation folder with both programs, the stand-ins and the sample databases, and the
'ways to run a program in it as a user does: Run starts it directly, Host through tests/Host.
Public Class Install
    ''' <summary>
    ''' Folder above the test binaries. The programs and stubs are copied from beneath it.
    ''' </summary>
    Public Shared ReadOnly Build As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(Build, ".."))
    ''' <summary>
    ''' Each instance gets its own temporary folder, named from a new GUID, so tests running side by
    ''' side share no files.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dordaro_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Set by Serve and ended by StopServer. It is Nothing until Serve runs.
    ''' </summary>
    Public Server As Process

    Public Sub New(Optional ByVal theme As String = "JALNODOR Blue", Optional ByVal useSqlServer As String = "0")
        Directory.CreateDirectory(Dir)
        ' Host.exe is copied flat into Dir, beside the programs, so its base directory is the
        ' installation.
        For Each f In {"DORDARO.exe", "DORDAROStart.exe", "libuser32.dll.so", "Mono.Data.Sqlite.dll", "tests/Host.exe"}
            File.Copy(Path.Combine(Build, f), Path.Combine(Dir, Path.GetFileName(f)))
        Next
        ' Points the update URL at a closed local port, so a search finds nothing until Serve
        ' writes the real URL.
        Config("http://127.0.0.1:1/")
        ' The theme is quoted so that a name with spaces stays one shell argument.
        Exec("sh", Path.Combine(Repo, "stubs/sample_db.sh") & " " & Dir & " '" & theme & "' " & useSqlServer, Nothing)
    End Sub

    Public Sub Config(ByVal url As String)
        ' The download URL is replaced in the config text. Host.exe gets the same copy because it
        ' is the process that runs the program.
        Dim text = File.ReadAllText(Path.Combine(Build, "DORDARO.exe.config")).Replace("https://update.vendor.example/download/jalnodor/", url)
        File.WriteAllText(Path.Combine(Dir, "DORDARO.exe.config"), text)
        File.WriteAllText(Path.Combine(Dir, "Host.exe.config"), text)
    End Sub

    Public Shared Function Args(Optional ByVal mode As String = "1", Optional ByVal id As String = "12345") As String
        ' Fields are separated by "@": the first is the client id and the fourth the mode.
        ' Args(id:="") therefore gives an argument that starts with "@".
        Return id & "@x@y@" & mode & "@DE@0@-kunde@Musterkunde GmbH@Anwender@AW"
    End Function

    Public Function Exec(ByVal file As String, ByVal arguments As String, ByVal env As Dictionary(Of String, String), Optional ByVal seconds As Integer = 60) As Integer
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .WorkingDirectory = Dir}
        ' Makes Mono resolve paths regardless of case and backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If env IsNot Nothing Then
            For Each kv In env
                info.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Using p = Process.Start(info)
            ' A process still running after the timeout is killed and the call throws, so a hung
            ' program fails the test instead of stalling it.
            If Not p.WaitForExit(seconds * 1000) Then
                p.Kill()
                Throw New TimeoutException(file & " " & arguments)
            End If
            Return p.ExitCode
        End Using
    End Function

    'Runs the program through tests/Host with the steps, and gives the lines it logged
    Public Function Host(ByVal exe As String, ByVal arguments As String, ParamArray ByVal hostSteps As String()) As String()
        Dim logFile = Path.Combine(Dir, "host.log")
        ' Clears the log of an earlier run, so only this run's lines are returned.
        File.Delete(logFile)
        Exec("mono", "Host.exe " & arguments, New Dictionary(Of String, String) From {{"HOST_TARGET", exe}, {"HOST_LOG", logFile}, {"HOST_STEPS", String.Join(";", hostSteps)}})
        ' A run that logged nothing gives an empty array.
        Return If(File.Exists(logFile), File.ReadAllLines(logFile), New String() {})
    End Function

    'The text of a file that another process writes, once it is there
    Public Function Await(ByVal file As String) As String
        ' Polls up to 100 times at 100 ms, about ten seconds, for a non-empty file. After that
        ' Text reads anyway and throws if the file is missing.
        For n = 1 To 100
            If IO.File.Exists(Path.Combine(Dir, file)) AndAlso New FileInfo(Path.Combine(Dir, file)).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' A short extra pause lets the writer finish after its first bytes appear.
        Threading.Thread.Sleep(100)
        Return Text(file)
    End Function

    Public Function Text(ByVal file As String) As String
        Return IO.File.ReadAllText(Path.Combine(Dir, file))
    End Function

    'The update server stand-in on its own port, serving the folder tree below Dir/server
    Public Function Serve() As String
        ' A random port from 20000 to 39999 makes clashes between parallel tests unlikely.
        Dim port = 20000 + New Random().Next(20000)
        Dim info As New ProcessStartInfo("mono", Path.Combine(Build, "stubs/UpdateServer.exe") & " " & Path.Combine(Dir, "server") & " " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Server = Process.Start(info)
        ' The first output line is taken as the ready signal before the URL is handed out.
        Server.StandardOutput.ReadLine()
        Dim url = "http://127.0.0.1:" & port & "/"
        ' Later runs of the program search this server.
        Config(url)
        Return url
    End Function

    'An update of a category on the server: version/Build_date with rights, infos and its ZIP
    Public Sub AddUpdate(ByVal category As String, ByVal version As String, ByVal build As String, ByVal rights As String, ByVal zipName As String, ByVal entry As String, ByVal content As Byte())
        Dim folder = Path.Combine(Dir, "server/download", category, version, build)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "Freischaltung.txt"), rights)
        ' Status.txt holds the infos the search shows. The first test's rows show Typ and
        ' Kurzbeschreibung as the description.
        File.WriteAllText(Path.Combine(folder, "Status.txt"), "<Typ>Update " & version & "</Typ><Klassifikation>empfohlen</Klassifikation><Titel>" & category & "</Titel><Kurzbeschreibung>Neu in " & version & "</Kurzbeschreibung><Beschreibung>Details</Beschreibung><Link>http://info.example/" & category & "</Link>")
        ' The ZIP holds a single entry with the given bytes.
        Using zip = ZipFile.Open(Path.Combine(folder, zipName), ZipArchiveMode.Create)
            Using w = zip.CreateEntry(entry).Open()
                w.Write(content, 0, content.Length)
            End Using
        End Using
    End Sub

    Public Sub StopServer()
        ' Only a server that is still running is killed.
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Server.Kill()
    End Sub
End Class
