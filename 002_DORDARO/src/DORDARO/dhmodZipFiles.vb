Imports System.IO
Imports System.IO.Compression

Namespace DORDARO
''' <summary>
''' Both functions return True only when every step succeeded; any exception is caught, its message
''' is written to m_protfile with fct_write_to_file, and the caller gets False instead of an error.
''' </summary>
Module dhmodZipFiles

    'Packt den Ordner t_folder mit Unterordnern in die ZIP-Datei t_zipfile
    'Der Ordner Update (Backups und Downloads) wird nicht mitgesichert
    '------------------------------------------------------------------------------------------------------------
    Public Function fct_create_zip(ByVal t_folder As String, ByVal t_zipfile As String) As Boolean
        fct_create_zip = False
        Try
            ' Backslashes become the platform separator first, so a path written with backslashes
            ' also resolves where the separator is '/'. The trailing separator is trimmed so that
            ' the Substring below cuts exactly the root plus one separator.
            Dim t_root As String = Path.GetFullPath(t_folder.Replace("\"c, Path.DirectorySeparatorChar)).TrimEnd(Path.DirectorySeparatorChar)
            ' The closing separator means only files below the folder Update are skipped, not a
            ' sibling file Update.txt or a folder Updates. An Update folder deeper in the tree is
            ' packed.
            Dim t_skip As String = t_root & Path.DirectorySeparatorChar & "Update" & Path.DirectorySeparatorChar

            ' Create mode opens the target as a new file, so an existing ZIP at t_zipfile makes
            ' the call fail and return False.
            Using t_zip As ZipArchive = ZipFile.Open(t_zipfile, ZipArchiveMode.Create)
                For Each t_file As String In Directory.GetFiles(t_root, "*", SearchOption.AllDirectories)
                    If Not t_file.StartsWith(t_skip, StringComparison.OrdinalIgnoreCase) Then
                        ' Entry names are relative to the root with '/' separators: root /app and
                        ' file /app/sub/a.txt give sub/a.txt.
                        t_zip.CreateEntryFromFile(t_file, t_file.Substring(t_root.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c))
                    End If
                Next
            End Using
            fct_create_zip = True

        Catch ex As Exception
            ' Entries added before the error stay in the archive file on disk.
            fct_write_to_file(m_protfile, "ERROR: " & ex.Message, True)
        End Try

    End Function

    'Entpackt alle Einträge der ZIP-Datei t_zipfile in den Ordner t_folder, vorhandene Dateien werden ersetzt
    '------------------------------------------------------------------------------------------------------------
    Public Function fct_unzip(ByVal t_zipfile As String, ByVal t_folder As String) As Boolean
        fct_unzip = False
        Try
            Dim t_root As String = Path.GetFullPath(t_folder.Replace("\"c, Path.DirectorySeparatorChar))

            Using t_zip As ZipArchive = ZipFile.OpenRead(t_zipfile)
                For Each t_entry As ZipArchiveEntry In t_zip.Entries
                    ' Both separators in the entry name are mapped to the platform one, so names
                    ' written with backslashes still unpack into subfolders.
                    Dim t_target As String = Path.Combine(t_root, t_entry.FullName.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar))
                    ' An entry with an empty Name has a FullName ending in a slash, so it stands
                    ' for a folder and only that folder is created.
                    If t_entry.Name = "" Then
                        Directory.CreateDirectory(t_target)
                    Else
                        ' The parent folder is created first because ExtractToFile does not create
                        ' it. The argument True lets an existing file be overwritten.
                        Directory.CreateDirectory(Path.GetDirectoryName(t_target))
                        t_entry.ExtractToFile(t_target, True)
                    End If
                Next
            End Using
            fct_unzip = True

        Catch ex As Exception
            fct_write_to_file(m_protfile, "ERROR: " & ex.Message, True)
        End Try

    End Function

End Module
End Namespace
