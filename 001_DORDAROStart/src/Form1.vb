Option Strict Off
Public Class Form1
    Dim m_startparam                    As String = ""

    Private Sub Form1_Load(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles Me.Load
        Try


            fct_start()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub fct_start()

        Try
            Dim startparams                 As String = ""
            For Each commandLineArg As String In My.Application.CommandLineArgs
                ' Arguments are joined with a space, so a field that the caller's command line split
                ' at its spaces ("Musterkunde GmbH") reaches the manager whole.
                If startparams <> "" Then startparams = startparams & " "
                startparams = startparams & commandLineArg
            Next
            If startparams = "" Then
                MsgBox("Der Updatemanager wurde nicht korrekt gestartet!")
                Me.Close()
                End
            End If
            m_startparam = startparams

            Dim exeName     = "DORDARO.exe"
            Dim isUpdate    = False
            Dim copyCount   As Integer = 0
            While isUpdate = False

                copyCount = copyCount + 1
                ' After 1000 failed copies the source and target paths are shown, and whatever
                ' executable is already in place is still started.
                If copyCount > 1000 Then
                    MsgBox(Application.StartupPath & "\UPDATE\" & exeName & vbNewLine & vbNewLine & Application.StartupPath & "\" & exeName)
                    Exit While
                End If

                ' A short pause between attempts gives the ending manager about ten seconds to
                ' release its file; DoEvents keeps the window painting meanwhile.
                Application.DoEvents()
                Threading.Thread.Sleep(10)

                Try
                    FileCopy(Application.StartupPath & "\UPDATE\" & exeName, _
                             Application.StartupPath & "\" & exeName)
                    isUpdate = True

                Catch ex As Exception

                End Try

            End While
            fct_start_DORDARO()
        Catch ex As Exception
        End Try
        End
    End Sub

    Public Sub fct_start_DORDARO()
        ' If the executable is missing nothing is started; the caller still ends the process.
        If IO.File.Exists(Application.StartupPath + "\DORDARO.exe") Then
            Cursor.Current = Cursors.WaitCursor

            ' Use ProcessStartInfo class
            Dim startInfo          As New ProcessStartInfo()

            startInfo.FileName      = Application.StartupPath + "\DORDARO.exe"
            startInfo.Arguments     = m_startparam

            ' Start the process.

            startInfo.WindowStyle = ProcessWindowStyle.Hidden
            Try
                Process.Start(startInfo)
            Catch mex As Exception
                MsgBox(mex.Message, MsgBoxStyle.Critical)
            End Try
            Cursor.Current = Cursors.Default

        End If
    End Sub

End Class
