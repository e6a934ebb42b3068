Imports DORDARO

'The backup zip of the installation and the unzip of an update into it
Public Class ZipTests

    <Fact>
    Public Sub A_backup_leaves_out_the_Update_folder_and_an_unzip_replaces_installed_files()
        ' A GUID-named temp folder keeps separate runs from sharing files.
        Dim dir = Path.Combine(Path.GetTempPath(), "zip_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        Directory.CreateDirectory(Path.Combine(dir, "Update/Backup"))
        File.WriteAllText(Path.Combine(dir, "a.txt"), "old")
        File.WriteAllText(Path.Combine(dir, "sub/b.txt"), "b")
        ' A file already under Update/Backup lets the entry check below show that the backup skips
        ' that folder.
        File.WriteAllText(Path.Combine(dir, "Update/Backup/old.zip"), "x")

        ' The backup is written inside the very folder being zipped.
        Assert.True(dhmodZipFiles.fct_create_zip(dir & "\", dir & "\Update\Backup\backup.zip"))
        ' Changing one file and deleting another gives the unzip an overwrite and a recreate to
        ' do.
        File.WriteAllText(Path.Combine(dir, "a.txt"), "new")
        File.Delete(Path.Combine(dir, "sub/b.txt"))

        Assert.True(dhmodZipFiles.fct_unzip(dir & "\Update\Backup\backup.zip", dir & "\"))
        Assert.Equal("old", File.ReadAllText(Path.Combine(dir, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(dir, "sub/b.txt")))
        Using zip = IO.Compression.ZipFile.OpenRead(Path.Combine(dir, "Update/Backup/backup.zip"))
            ' Sorting the entry names makes the comparison independent of archive order.
            Assert.Equal({"a.txt", "sub/b.txt"}, zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n))
        End Using
        ' A missing archive must give False rather than throw.
        Assert.False(dhmodZipFiles.fct_unzip(dir & "\missing.zip", dir & "\"))
    End Sub

End Class
