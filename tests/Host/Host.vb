' Test helper: runs DORDARO.exe or DORDAROStart.exe in its own process as the program starts itself
' (this file's folder is the installation, its arguments are the program's), answers message boxes
' with Yes and logs their text, and works through the steps in HOST_STEPS (";"-separated) as a user:
'   click:TEXT  a ribbon button, once it is enabled     orb            a click on the ribbon's orb
'   menu:TEXT   an item of the orb menu                  cell:ROW:COL   a click in a grid cell
'   close       closes the main window                   dump           logs what the windows show
'   exit        ends the process                     wait:TEXT      until the protocol holds TEXT
'   busy        until a search or install runs
' A step waits until no search or install runs (m_close_ok), except steps that start with "!".
' Steps run from the window's message loop, so that a message box they open is answered.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Module Host
    ''' <summary>
    ''' The program's assembly, loaded into this process so that its private types and fields can be
    ''' read by reflection.
    ''' </summary>
    Private target As Assembly
    ''' <summary>
    ''' Pending steps, taken from the front in order; Tick removes a step only once Ready accepts
    ''' it.
    ''' </summary>
    Private steps As New List(Of String)
    ''' <summary>
    ''' Path of the log file. Every Write appends to it, so HOST_LOG must be set before anything
    ''' runs.
    ''' </summary>
    Private log As String

    <STAThread()>
    Sub Main(ByVal args As String())
        log = Environment.GetEnvironmentVariable("HOST_LOG")
        ' Appending "" turns an unset variable into an empty string. Its single empty entry is
        ' dropped below, and so are empty entries from ";;".
        For Each s In (Environment.GetEnvironmentVariable("HOST_STEPS") & "").Split(";"c)
            If s <> "" Then steps.Add(s)
        Next
        ' Loads the assembly by its simple name, so "DORDARO.exe" loads "DORDARO". This resolves
        ' because Host.exe is copied into the installation folder next to the programs.
        target = Assembly.Load(Path.GetFileNameWithoutExtension(Environment.GetEnvironmentVariable("HOST_TARGET")))
        ' A Windows Forms timer ticks on this thread's message loop, which the program's own entry
        ' point runs. Tick and the steps therefore run on the UI thread, and only once the program
        ' pumps messages.
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
        ' Blocks until the program's Main returns. END then marks a normal end, while the exit
        ' step writes END itself.
        target.EntryPoint.Invoke(Nothing, New Object() {args})
        Write("END")
    End Sub

    Private Sub Write(ByVal text As String)
        ' Each call opens, appends and closes the file, so logged lines survive a process that
        ' ends abruptly.
        File.AppendAllText(log, text & vbLf)
    End Sub

    Private Function Field(ByVal typeName As String, ByVal name As String, Optional ByVal instance As Object = Nothing) As Object
        ' With an instance, the field is looked up on its runtime type and typeName is ignored.
        ' Without one, typeName is resolved in the target and a static field is read.
        Dim t = If(instance Is Nothing, target.GetType(typeName), instance.GetType)
        Return t.GetField(name, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance).GetValue(instance)
    End Function

    Private Function MainForm() As Form
        ' Reads the field behind My.Forms rather than the property, which would create the form on
        ' access. A form that does not exist therefore comes back as Nothing.
        Return CType(Field("My.MyProject+MyForms", "m_DORDARO", MyForms()), Form)
    End Function

    Private Function MyForms() As Object
        Return target.GetType("My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' A message box is answered first and the tick ends there, so no step is dispatched while
        ' a box is open. The next tick handles any further box or step.
        For Each f As Form In Application.OpenForms
            If f.GetType.Name = "MessageBoxForm" Then
                Write("MSG " & CStr(Field(Nothing, "msgbox_text", f)))
                ' Setting DialogResult closes the modal box, so the program's ShowDialog returns
                ' Yes.
                f.DialogResult = DialogResult.Yes
                Return
            End If
        Next
        ' Several ready steps can be dispatched in one tick. The loop stops at the first step that
        ' is not ready, which keeps the order.
        While steps.Count > 0
            Dim stepText = steps(0)
            If Not Ready(stepText) Then Return
            steps.RemoveAt(0)
            ' "!" only affects readiness. "wait:Install OK" splits into {"wait", "Install OK"},
            ' and any further ":" would cut the text.
            Dim parts = stepText.TrimStart("!"c).Split(":"c)
            ' BeginInvoke queues the step on the form's message loop and returns at once. A
            ' message box that the step opens therefore cannot block the tick that must answer it.
            MainForm().BeginInvoke(New Action(Sub() RunStep(parts)))
        End While
    End Sub

    Private Function Busy() As Boolean
        ' When the type is absent, as in DORDAROStart.exe, nothing counts as busy and no step
        ' waits. Otherwise a false m_close_ok means a search or install is running.
        Return target.GetType("DORDARO.globalfunctions") IsNot Nothing AndAlso Not CBool(Field("DORDARO.globalfunctions", "m_close_ok"))
    End Function

    Private Function Ready(ByVal stepText As String) As Boolean
        Dim parts = stepText.TrimStart("!"c).Split(":"c)
        ' The busy step is ready exactly while Busy is true, so it waits for a search or install
        ' to start. RunStep has no action for it.
        If stepText = "busy" Then Return Busy()
        If Not stepText.StartsWith("!") AndAlso Busy() Then Return False
        If parts(0) = "wait" Then
            ' The base directory is the installation folder, because Host.exe runs from there.
            Dim prot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DORDARO_Prot.txt")
            Return File.Exists(prot) AndAlso File.ReadAllText(prot).Contains(parts(1))
        End If
        ' A click waits until its button is enabled.
        If parts(0) = "click" Then Return Button(parts(1)).Enabled
        Return True
    End Function

    Private Function Button(ByVal text As String) As RibbonButton
        Dim ribbon = CType(Field(Nothing, "_Ribbon1", MainForm()), Ribbon)
        ' Only the first panel of the first tab is searched. Every item there must be a
        ' RibbonButton, and First throws when no item has the text.
        Return ribbon.Tabs(0).Panels(0).Items.Cast(Of RibbonButton).First(Function(b) b.Text = text)
    End Function

    Private Sub RunStep(ByVal parts As String())
        Dim form = MainForm()
        Dim ribbon = If(form Is Nothing, Nothing, CType(Field(Nothing, "_Ribbon1", form), Ribbon))
        Select Case parts(0)
            Case "click"
                ' The ribbon is refreshed before the button's bounds are read, so the click point
                ' follows the current layout.
                ribbon.Refresh()
                Dim bounds = CType(Field(Nothing, "Bounds", Button(parts(1))), Drawing.Rectangle)
                ' Aims at the centre of the button, so bounds (100,10,60,40) give the point
                ' (130,30).
                ClickAt(ribbon, bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2)
            Case "orb"
                ' A fixed point near the top-left corner, where the orb is drawn.
                ClickAt(ribbon, 20, 12)
            Case "menu"
                For Each item As ToolStripItem In CType(Field(Nothing, "_ContextMenuStrip1", form), ContextMenuStrip).Items
                    ' Every item with that text is clicked, in menu order.
                    If item.Text = parts(1) Then item.PerformClick()
                Next
            Case "cell"
                Dim grid = CType(Field(Nothing, "_DGV", form), DataGridView)
                ' The column is taken by name from parts(2) and the row index from parts(1), so
                ' "cell:0:url" raises CellClick for row 0 of column url without mouse input.
                GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, New Object() {New DataGridViewCellEventArgs(grid.Columns(parts(2)).Index, CInt(parts(1)))})
            Case "close"
                ' Close runs the form's closing handlers, which can refuse it.
                form.Close()
            Case "dump"
                Dump(form, ribbon)
            Case "exit"
                Write("END")
                ' Ends the process at once, so Main never returns and END has to be written here.
                Environment.Exit(0)
        End Select
    End Sub

    Private Sub ClickAt(ByVal ribbon As Ribbon, ByVal x As Integer, ByVal y As Integer)
        ' Raises a single left click at ribbon client coordinates by calling the protected handler
        ' directly.
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ribbon, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    Private Sub Dump(ByVal form As Form, ByVal ribbon As Ribbon)
        ' Lists every open form, hidden ones included.
        For Each f As Form In Application.OpenForms
            Write("FORM " & f.Name & " visible=" & f.Visible & " text=" & f.Text)
        Next
        If form IsNot Nothing Then
            For Each t In ribbon.Tabs
                Write("TAB " & t.Text)
                For Each p In t.Panels
                    For Each item In p.Items
                        ' Items other than text boxes are cast to RibbonButton.
                        Write("ITEM " & item.Text & If(TypeOf item Is RibbonTextBox, "=" & CType(item, RibbonTextBox).TextBoxText, " enabled=" & CType(item, RibbonButton).Enabled))
                    Next
                Next
            Next
            ' Colours are logged as ARGB integers, so a theme can be compared by number.
            Write("RIBBON back=" & ribbon.Renderer.ColorTable.RibbonBackground.ToArgb & " panel=" & ribbon.Renderer.ColorTable.PanelText.ToArgb)
            Write("FORMBACK " & form.BackColor.ToArgb)
            Write("LABEL " & CType(Field(Nothing, "_Label1", form), Label).Text)
            Dim grid = CType(Field(Nothing, "_DGV", form), DataGridView)
            For Each c As DataGridViewColumn In grid.Columns
                Write("COLUMN " & c.Name & "=" & c.HeaderText & " visible=" & c.Visible)
            Next
            For Each r As DataGridViewRow In grid.Rows
                Dim cells As New List(Of String)
                For Each c As DataGridViewCell In r.Cells
                    cells.Add(CStr(c.Value))
                Next
                ' Cells are joined with "|", CR is removed and LF becomes a literal \n, so each
                ' row stays on one log line. An unset back colour is logged as its name "0".
                Write("ROW " & String.Join("|", cells).Replace(vbCr, "").Replace(vbLf, "\n") & " back=" & r.DefaultCellStyle.BackColor.Name)
            Next
        End If
        ' These forms come from My.Forms fields, so only forms that already exist are logged.
        For Each name In {"m_FormProt", "m_JALNODOR_popup"}
            Dim other = CType(Field(Nothing, name, MyForms()), Form)
            If other IsNot Nothing Then Write("FORM " & name & " text=" & other.Text & " rtb=" & CType(Field(Nothing, "_RTB", other), RichTextBox).Text.Replace(vbCr, "").Replace(vbLf, "\n"))
        Next
    End Sub

End Module
