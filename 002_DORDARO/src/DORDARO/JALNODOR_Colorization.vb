' Applies a color theme to a Windows Forms control tree. LoadColor runs once per instance: it
' reads a theme name from the ks1ini settings table, or takes it from m_theme, and fills the
' private color fields plus a RibbonTheme. Ink runs LoadColor, colors the form and hands off to
' InkControl, which walks every descendant. InkControl picks colors by exact runtime type name,
' applies the ribbon theme through LoadRibbonTheme and replaces fonts. The getters and setters
' read and write the same fields, so values set after the first Ink persist, because LoadColor
' never runs again.
Imports System.Drawing
Imports System.Windows.Forms

Namespace DORDARO
Public Class JALNODOR_Colorization
    ''' <summary>
    ''' Gets the current theme. 
    ''' </summary>
    Public m_theme As String = ""

    ''' <summary>
    ''' Declares the backgroundcolor of the GUI.
    ''' </summary>
    Private lv_backgroundColor As Color
    ''' <summary>
    ''' Declares the color of the headers of the GUI.
    ''' </summary>
    Private lv_headerColor As Color
    ''' <summary>
    ''' Declares the color of controls in the GUI.
    ''' </summary>
    Private lv_backgroundControlColor As Color
    ''' <summary>
    ''' Declares the color of text in the GUI.
    ''' </summary>
    Private lv_foregroundColor As Color
    Private lv_textColor As Color
    ''' <summary>
    ''' Declares the color where to mouse is over.
    ''' </summary>
    Private lv_hoverColor As Color
    ''' <summary>
    ''' Starts as the empty Color. Every "&lt;&gt; Nothing" test compares against that empty value,
    ''' so the custom program color only takes effect once LoadColor has parsed
    ''' gv_ProgrammfarbenRGB.
    ''' </summary>
    Private lv_customColor As Color = New Color
    Private lv_DS_Colors As DataSet
    ''' <summary>
    ''' Declares the RibbonTheme that is used when coluring a Ribbon.
    ''' </summary>
    Private lv_RibbonTheme As RibbonTheme

    ''' <summary>
    ''' Declares the text color of the footerbar.
    ''' </summary>
    Private lv_footertextColor As Color
    ''' <summary>
    ''' Declares the background color of the footerbar.
    ''' </summary>
    Private lv_footerbackgroundColor As Color
    ''' <summary>
    ''' Decides if the colors are loaded from settings.
    ''' </summary>
    Public lv_colors_loaded As Boolean = False

    ''' <summary>
    ''' Shared by both settings reads in LoadColor (the theme name and the MANUELL colors).
    ''' LoadColor closes it before setting the connection string and again at the end.
    ''' </summary>
    Private lv_ADOConnection As New SOLTENIA.Database.System.OLEDB.OLEDBAccess
    Private lv_DataAdapter_Colorization As New System.Data.OleDb.OleDbDataAdapter
    Private lv_CommandBuilder_Colorization As New System.Data.OleDb.OleDbCommandBuilder


    ''' <summary>
    ''' Initiates the Colorization.
    ''' </summary>
    ''' <remarks>
    ''' Default Constructor.
    ''' </remarks>

#Region " Constructors "
    ''' <summary>
    ''' Leaves every color field empty until LoadColor or a setter fills it.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initiates the Colorization.
    ''' </summary>
    ''' <remarks>
    ''' Fast and easy setup attaching given backgroundcolor and foregroundcolor to the colorization objects.
    ''' </remarks>
    Public Sub New(ForeColor As Color, BackColor As Color)
        ' LoadColor never assigns lv_foregroundColor, so this constructor, SetColorSchema and
        ' SetForegroundcolor are the only places text color comes from. Background set here is
        ' overwritten by the first Ink under every theme except "WINDOWS STANDARD" and "JALNODOR
        ' KLASSISCH".
        lv_backgroundColor = BackColor
        lv_foregroundColor = ForeColor
    End Sub
#End Region

#Region " Public Sub "
    ''' <summary>
    ''' Changes the Colors.
    ''' </summary>
    ''' <remarks>
    ''' Useful for custom tasks that does not fit into the standards of the deployed color palette.
    ''' </remarks>
    Public Sub SetColorSchema(ForeColor As Color, BackColor As Color)
        ' Called before the first Ink, the background set here is replaced by LoadColor under most
        ' themes. Called after it, the value holds on later Ink calls, since LoadColor exits at
        ' once from then on.
        lv_backgroundColor = BackColor
        lv_foregroundColor = ForeColor
    End Sub
#End Region

#Region " Private Procedure "

    Private Sub LoadColor()
        ' The flag is set before any work. An exception further down, which Ink swallows, leaves
        ' it True, so the load is never retried and the fields keep whatever was assigned up to
        ' the failure.
        If lv_colors_loaded Then Exit Sub
        lv_colors_loaded = True
        'start 

        If m_theme = "" Then
            'hole den  theme Parameter aus den JALNODOR Parametern / JALNODOR_Config
            lv_ADOConnection.CloseDBConnection()
            ' The connection string is built only once and kept in the global, so later instances
            ' reuse it unchanged.
            If gv_Connection_String_ks1ini Is Nothing Then
                gv_Connection_String_ks1ini = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_path & gv_Name_KS1ini & ";"
            End If
            lv_ADOConnection.ConnectionString = gv_Connection_String_ks1ini
            ' An empty or unknown value falls through to Case Else below.
            m_theme = lv_ADOConnection.getvaluestring("ks1ini", "JALNODOR_Theme", "", "", True)
        End If

        ' Footer defaults set before the theme switch. Only "JALNODOR KLASSISCH" and "OFFICE 2017"
        ' replace the background, each with their header color.
        lv_footertextColor = Color.White
        lv_footerbackgroundColor = Color.FromArgb(255, 0, 114, 198)


        ' ToUpper makes the match case-insensitive, so a stored "office 2015" selects the same
        ' branch as "OFFICE 2015".
        Select Case m_theme.ToUpper
            ' Sets only the ribbon theme. Background, header and control colors keep whatever the
            ' constructor or setters gave, or stay empty.
            Case "WINDOWS STANDARD"
                'Windows-Standard
                lv_RibbonTheme = RibbonTheme.standard
            Case "JALNODOR KLASSISCH"
                'JALNODOR Standard
                lv_RibbonTheme = RibbonTheme.modern
                lv_headerColor = Color.FromArgb(&HFFFFFFFF)
                ' Rebuilding with B and R exchanged means the constant above is written in B,G,R
                ' order. For example, a value with R=&H10, G=&H20, B=&H30 comes out as R=&H30,
                ' G=&H20, B=&H10, with alpha forced to 255.
                lv_headerColor = Color.FromArgb(255, lv_headerColor.B, lv_headerColor.G, lv_headerColor.R)
                ' The background is not set in this branch, so it keeps its prior value.
                lv_footerbackgroundColor = lv_headerColor
            Case "JALNODOR BLUE"
                'Office 2007
                lv_RibbonTheme = RibbonTheme.standard
                ' The same three colors as Case Else, used as given without the channel swap.
                lv_backgroundColor = Color.FromArgb(&HFFE3EFFF)
                lv_headerColor = Color.FromArgb(&HFFBFDBFF)
                lv_backgroundControlColor = Color.FromArgb(&HFFFFFFFF)
            Case "OFFICE 2015"
                'Office 2013
                lv_RibbonTheme = RibbonTheme.modern
                lv_backgroundColor = Color.FromArgb(&HFFFFFFFF)
                ' Each color in this branch goes through the same B/R swap, so the constants are
                ' in B,G,R order.
                lv_backgroundColor = Color.FromArgb(255, lv_backgroundColor.B, lv_backgroundColor.G, lv_backgroundColor.R)
                lv_headerColor = Color.FromArgb(&HFFFFFFFF)
                lv_headerColor = Color.FromArgb(255, lv_headerColor.B, lv_headerColor.G, lv_headerColor.R)
                lv_backgroundControlColor = Color.FromArgb(&HFFFFFFFF)
                lv_backgroundControlColor = Color.FromArgb(255, lv_backgroundControlColor.B, lv_backgroundControlColor.G, lv_backgroundControlColor.R)
            Case "OFFICE 2017"
                'Office Motivational
                lv_RibbonTheme = RibbonTheme.custom
                lv_backgroundColor = Color.FromArgb(&HFFFFFFFF)
                lv_backgroundColor = Color.FromArgb(255, lv_backgroundColor.B, lv_backgroundColor.G, lv_backgroundColor.R)
                lv_headerColor = Color.FromArgb(&HFFD77800)
                lv_headerColor = Color.FromArgb(255, lv_headerColor.B, lv_headerColor.G, lv_headerColor.R)
                lv_backgroundControlColor = Color.FromArgb(&HFFFFFFFF)
                lv_backgroundControlColor = Color.FromArgb(255, lv_backgroundControlColor.B, lv_backgroundControlColor.G, lv_backgroundControlColor.R)
                lv_footertextColor = Color.White
                ' The footer shares the header color here, while footer text is forced white.
                lv_footerbackgroundColor = lv_headerColor
            Case "MANUELL"
                lv_RibbonTheme = RibbonTheme.custom
                'aus theme_backcolor
                lv_backgroundColor = Color.FromArgb(Val(lv_ADOConnection.getvaluestring("ks1ini", "JALNODOR_Theme_Backcolor", "", "", True)))
                ' An ARGB of 0, or no stored value, counts as unset and takes the fallback before
                ' the swap, so the fallback is also written in B,G,R order. Any alpha in the stored
                ' value is dropped by the swap.
                If lv_backgroundColor.ToArgb = 0 Then lv_backgroundColor = Color.FromArgb(&HFFFFEFE3)
                ' Alpha is fixed at 255 whatever the stored value carried.
                lv_backgroundColor = Color.FromArgb(255, lv_backgroundColor.B, lv_backgroundColor.G, lv_backgroundColor.R)
                'aus theme_backcolor_toolbar
                lv_headerColor = Color.FromArgb(Val(lv_ADOConnection.getvaluestring("ks1ini", "JALNODOR_Theme_Backcolor_Toolbar", "", "", True)))
                ' Same unset rule as the background: a zero or missing stored value takes this
                ' B,G,R-ordered fallback before the swap.
                If lv_headerColor.ToArgb = 0 Then lv_headerColor = Color.FromArgb(&HFFFFDBBF)
                lv_headerColor = Color.FromArgb(255, lv_headerColor.B, lv_headerColor.G, lv_headerColor.R)
                'aus theme_backcolor_control
                lv_backgroundControlColor = Color.FromArgb(Val(lv_ADOConnection.getvaluestring("ks1ini", "JALNODOR_Theme_Backcolor_Control", "", "", True)))
                ' The control color falls back the same way before being swapped.
                If lv_backgroundControlColor.ToArgb = 0 Then lv_backgroundControlColor = Color.FromArgb(&HFFFFFFFF)
                lv_backgroundControlColor = Color.FromArgb(255, lv_backgroundControlColor.B, lv_backgroundControlColor.G, lv_backgroundControlColor.R)
            Case Else
                'standard
                lv_RibbonTheme = RibbonTheme.standard
                ' Reached for an empty theme name and for any name not listed above.
                lv_backgroundColor = Color.FromArgb(&HFFE3EFFF)
                lv_headerColor = Color.FromArgb(&HFFBFDBFF)
                lv_backgroundControlColor = Color.FromArgb(&HFFFFFFFF)
        End Select

        'check if customcolor is used
        If gv_ProgrammfarbenRGB <> "" Then
            ' Expects "red,green,blue" as decimal integers. With fewer than three parts, Split
            ' indexing throws, Ink swallows the exception, lv_customColor stays empty and the
            ' connection close below is skipped.
            Dim red = CInt(gv_ProgrammfarbenRGB.Split(","c)(0))
            Dim green = CInt(gv_ProgrammfarbenRGB.Split(","c)(1))
            Dim blue = CInt(gv_ProgrammfarbenRGB.Split(","c)(2))
            ' Three-argument FromArgb makes the color opaque. Values outside 0..255 throw here.
            lv_customColor = System.Drawing.Color.FromArgb(red, green, blue)
        End If

        ' Reached only when nothing above threw.
        lv_ADOConnection.CloseDBConnection()
    End Sub
#End Region

#Region " Public Function for User "

    ''' <summary>
    ''' Converts the BackgroundColor into the given color.
    ''' </summary>
    Public Sub SetBackgroundColor(ByVal color As Color)
        lv_backgroundColor = color
    End Sub

    ''' <summary>
    ''' Fetches the BackgroundColor.
    ''' </summary>
    ''' <returns>The background color in question.</returns>
    Public Function GetBackgroundColor() As Color
        Return lv_backgroundColor
    End Function

    ''' <summary>
    ''' Converts the TextColor into the given color.
    ''' </summary>
    ''' <param name="color">Converts the Textcolor into this given color.</param>
    Public Sub SetForegroundcolor(ByVal color As Color)
        lv_foregroundColor = color
    End Sub

    ''' <summary>
    ''' Fetches the TextColor.
    ''' </summary>
    ''' <returns>The color of the text.</returns>
    Public Function GetForegroundColor() As Color
        Return lv_foregroundColor
    End Function

    ''' <summary>
    ''' Converts the HoverColor into the given color.
    ''' </summary>
    ''' <param name="color">Given color for the Hovercolor.</param>
    Public Sub SetHovercolor(ByVal color As Color)
        lv_hoverColor = color
    End Sub

    ''' <summary>
    ''' Fetches the HoverColor.
    ''' </summary>
    ''' <returns>The most recent HoverColor.</returns>
    Public Function GetHoverColor() As Color
        Return lv_hoverColor
    End Function
#End Region


#Region "Controls"


    ''' <summary>
    ''' Entry point for coloring a whole form or container. Failures in LoadColor are ignored, so
    ''' the form is still colored from whatever the fields hold.
    ''' </summary>
    Public Sub Ink(ByVal Form As Control)
        Try
            LoadColor()
        Catch ex As Exception
        End Try

        ' Only the root's background is set here. InkControl changes the root itself only when it
        ' is a TabPage, and otherwise colors its descendants.
        Form.BackColor = lv_backgroundColor

        Try
            ' A control with no children gets nothing beyond the background above.
            If Form.HasChildren Then
                InkControl(Form)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Recursive walk. For each child it first recurses into that child's subtree, then colors the
    ''' child, so a parent's settings are applied after its descendants'.
    ''' </summary>
    Public Sub InkControl(ByVal ControlItem As Control)
        ' Any failing statement is skipped and execution continues with the next one. A property a
        ' control type rejects, or a failed cast, therefore does not stop the walk.
        On Error Resume Next
        ' Matching uses the exact full type name, so a subclass of a listed control falls to Case
        ' Else.
        Dim ControlName As String = ControlItem.GetType().ToString()
        Select Case ControlName
            ' Covers the control passed in directly. This handles a TabPage given as the root,
            ' which the loop below only reaches for children.
            Case "System.Windows.Forms.TabPage"
                ControlItem.ForeColor = lv_foregroundColor
                ControlItem.BackColor = lv_backgroundColor

                Exit Select

        End Select


        For I = 0 To ControlItem.Controls.Count - 1

            ' Always true inside the loop, so every child is descended into.
            If ControlItem.Controls.Count > 0 Then
                InkControl(ControlItem.Controls(I))

            End If

            ControlName = ControlItem.Controls(I).GetType.ToString
            Select Case ControlName

                Case "System.Windows.Forms.Ribbon"
                    ' Ribbons get their colors from the renderer's color table instead of
                    ' BackColor and ForeColor.
                    LoadRibbonTheme(ControlItem.Controls(I), lv_RibbonTheme)

                Case "System.Windows.Forms.SplitterPanel"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.SplitContainer"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.ToolStrip"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor

                    ' With a program color set, toolstrips use it darkened to 95%. For example, a
                    ' channel of 200 becomes 190 through ShadeColor.
                    If lv_customColor <> Nothing Then
                        ControlItem.Controls(I).BackColor = ShadeColor(lv_customColor, 0.95)
                    Else
                        ControlItem.Controls(I).BackColor = lv_headerColor
                    End If

                Case "System.Windows.Forms.MenuStrip"

                    ' Menus take the program color unshaded, which keeps them lighter than
                    ' toolstrips under the same color.
                    If lv_customColor <> Nothing Then
                        ControlItem.Controls(I).BackColor = lv_customColor
                    Else
                        ControlItem.Controls(I).BackColor = lv_backgroundColor
                    End If

                ' Status bars use the footer colors from LoadColor instead of the general text and
                ' background.
                Case "System.Windows.Forms.StatusStrip"
                    ControlItem.Controls(I).BackColor = lv_footerbackgroundColor
                    ControlItem.Controls(I).ForeColor = lv_footertextColor

                Case "System.Windows.Forms.TextBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor

                Case "System.Windows.Forms.RichTextBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor

                Case "System.Windows.Forms.CheckedListBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor

                Case "System.Windows.Forms.Lable"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.Button"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor
                Case "System.Windows.Forms.VScrollBar"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.DateTimePicker"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.ComboBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor
                    ' Each Ink call on the same form adds another handler. Every one only sets
                    ' Handled, so duplicates give the same result.
                    AddHandler ControlItem.Controls(I).MouseWheel, New MouseEventHandler(AddressOf ComboMouseWheelHandler)

                Case "System.Windows.Forms.Label"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.GroupBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.Panel"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.DataGridView"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                    ' DataGridView paints its empty area from BackgroundColor, not BackColor, so
                    ' that is set separately to the control color.
                    Dim DataGrid = CType(ControlItem.Controls(I), System.Windows.Forms.DataGridView)
                    DataGrid.BackgroundColor = lv_backgroundControlColor
                    DataGrid = Nothing

                Case "System.Windows.Forms.TabControl"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.TabPage"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "PresentationControls.CheckBoxComboBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor
                    AddHandler ControlItem.Controls(I).MouseWheel, New MouseEventHandler(AddressOf ComboMouseWheelHandler)

                Case "System.Windows.Forms.Calendar.MonthView"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "System.Windows.Forms.Calendar.Calendar"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case ".JALNODOR_Calendar"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundColor

                Case "DateInputControl.DateInputControl"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor

                Case "System.Windows.Forms.TreeView"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor

                Case "System.Windows.Forms.MaskedTextBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor
                    ControlItem.Controls(I).BackColor = lv_backgroundControlColor

                Case "System.Windows.Forms.CheckBox"
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor

                Case "CollapsePanel.CollapsePanel"
                    ' Assumes the first child is a Button. If the cast fails, the following lines
                    ' each fail and are skipped under Resume Next.
                    Dim Button As Button = CType(ControlItem.Controls(I).Controls(0), Button)
                    Button.FlatStyle = FlatStyle.Flat
                    Button.FlatAppearance.BorderSize = 0
                    Button.BackColor = Color.FromArgb(&HFFE6E6E6)

                Case Else
                    ' Any unlisted type, including subclasses of listed ones, gets the general
                    ' background and text colors.
                    ControlItem.Controls(I).BackColor = lv_backgroundColor
                    ControlItem.Controls(I).ForeColor = lv_foregroundColor

            End Select

            ' Keeps each child's current size except for the remaps below. A size of exactly 10
            ' becomes 8.25, and other sizes carry over as they are.
            Dim Fontsize As Single = ControlItem.Controls(I).Font.Size
            If Fontsize = 10 Then
                Fontsize = 8.25
            End If

            'Extra Behandlung
            If ControlItem.Controls(I).GetType.ToString = "System.Windows.Forms.RichTextBox" Then
                ' RichTextBox always ends at 9 and DateTimePicker at 8.25, whatever their size
                ' was.
                Fontsize = 9
            End If

            'Extra Behandlung
            If ControlItem.Controls(I).GetType.ToString = "System.Windows.Forms.DateTimePicker" Then
                Fontsize = 8.25
            End If

            'Sonderzeichen
            If ControlItem.Controls(I).Font.Name.ToLower <> "webdings" Then
                ' Tag holds "locked" only while the font is replaced. Any previous Tag value is
                ' lost, because it is reset to "" afterwards.
                ControlItem.Controls(I).Tag = "locked"
                ' Every child except Webdings ones switches to Segoe UI, keeping its style.
                ControlItem.Controls(I).Font = New Font("Segoe UI", Fontsize, ControlItem.Controls(I).Font.Style)
                ControlItem.Controls(I).Tag = ""
            End If

        Next I
        ' Clears errors skipped under Resume Next so they do not show in Err after the call
        ' returns.
        Err.Clear()

    End Sub

    ''' <summary>
    ''' Called from InkControl with lv_RibbonTheme from LoadColor. Colors are written into the
    ''' RibbonProfessionalRenderer's color table, so the ribbon's renderer must be of that type.
    ''' </summary>
    Sub LoadRibbonTheme(ByRef RibbonBar As Ribbon, ByVal Theme As RibbonTheme)

        'ordendlich zuerst die theme laden.


        Select Case Theme
            Case RibbonTheme.standard
                ' A fresh default color table discards any theme earlier Ink calls applied.
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable = New System.Windows.Forms.RibbonProfesionalRendererColorTable

            Case RibbonTheme.modern
                ' Emphasis, neutral and shade all take one fixed grey (241,241,241), so every area
                ' assigned below gets that same color.
                Dim emphasis As Color = Color.FromArgb(241, 241, 241)
                Dim neutral As Color = emphasis
                Dim shade As Color = emphasis
                ' Starts from the theme XML held in resources, then overrides single entries.
                ' Entries not named below keep the XML values.
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ReadThemeXmlFile(My.Resources.JALNODOR_White.ToString)
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ReadThemeXmlFile(My.Resources.JALNODOR_White.ToString)
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.RibbonBackground = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabContentNorth = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabContentSouth = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.SeparatorDark = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelBackgroundSelected = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackground = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelText = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelDarkBorder = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelLightBorder = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackgroundSelected = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.SeparatorLight = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabActiveText = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabGlow = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabNorth = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabSouth = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.FormBorder = shade
                ' This second assignment wins over the one above, so active tab text ends up equal
                ' to TabText from the XML.
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabActiveText = CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabText
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabNorth = emphasis
                ' Overrides the earlier TabSouth, so the tab gradient runs from emphasis to
                ' emphasis.
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabSouth = emphasis
            Case RibbonTheme.custom

                ' Every area below uses the header color, since all three names hold the same
                ' value.
                Dim emphasis As Color = lv_headerColor
                Dim neutral As Color = emphasis
                Dim shade As Color = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ReadThemeXmlFile(My.Resources.JALNODOR_White.ToString)
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.RibbonBackground = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabContentNorth = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabContentSouth = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.SeparatorDark = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelBackgroundSelected = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackground = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelText = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelDarkBorder = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelLightBorder = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackgroundSelected = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.SeparatorLight = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabActiveText = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabGlow = shade
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabNorth = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabSouth = neutral

                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.FormBorder = shade

                ' Weighted brightness on squared channels. For header (0,0,0) it gives 0, which
                ' takes white text. For (255,255,255) it gives sqrt(1.002 * 65025), about 255.3,
                ' stored as 255, which takes black text.
                Dim brightness As Integer = Math.Sqrt((0.299 * neutral.R ^ 2) + (0.589 * neutral.G ^ 2) + (0.114 * neutral.B ^ 2))
                Dim textcolor As Color
                Dim textcolor2 As Color
                ' At 135 or above the text is black, below it white.
                If brightness < 135 Then
                    textcolor = Color.White
                    textcolor2 = Color.Black
                Else
                    textcolor = Color.Black
                    textcolor2 = Color.White
                End If

                ' These later entries reset PanelText, TabActiveText and the tab gradient set
                ' above, so the brightness-based text color and a flat header-color tab win.
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.Text = textcolor
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelText = textcolor
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackground = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.PanelTextBackgroundSelected = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ButtonSelectedBgOut = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ButtonSelectedGlossyNorth = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ButtonCheckedBgOut = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.ButtonCheckedBgCenter = neutral
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.DropDownBg = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.DropDownImageBg = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabActiveText = textcolor
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabText = textcolor
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabNorth = emphasis
                CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.TabSouth = emphasis


        End Select

        'check if customcolor is used
        If lv_customColor <> Nothing Then
            ' Applied after any theme, so a program color always replaces the ribbon background,
            ' even for the standard table.
            CType(RibbonBar.Renderer, System.Windows.Forms.RibbonProfessionalRenderer).ColorTable.RibbonBackground = lv_customColor
        End If


        ' Repaints so the changed color table is visible at once.
        RibbonBar.Refresh()


    End Sub
    ''' <summary>
    ''' Multiplies each channel by Factor. Integer assignment rounds the products, and the results
    ''' are clamped to 0..255. For example, a channel of 200 with factor 0.95 gives 190, and with
    ''' factor 1.5 gives 300, clamped to 255. The alpha of C is dropped and the result is opaque.
    ''' </summary>
    Public Function ShadeColor(ByVal C As Color, ByVal Factor As Double) As Color
        Dim R As Integer = C.R * Factor
        Dim G As Integer = C.G * Factor
        Dim B As Integer = C.B * Factor
        ' avoid overflows
        If R < 0 Then R = 0 Else If R > 255 Then R = 255
        If G < 0 Then G = 0 Else If G > 255 Then G = 255
        If B < 0 Then B = 0 Else If B > 255 Then B = 255

        Return Color.FromArgb(R, G, B)
    End Function

    ' Eventhandler
    Public Sub ComboMouseWheelHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' Marking the wheel event handled stops a combo box from changing its selection while the
        ' user scrolls past it. If e is not a HandledMouseEventArgs, the cast fails and nothing
        ' happens.
        Try
            ' Mark the event as handled, so the default Mouse Wheel 
            ' handler is not invoked
            CType(e, System.Windows.Forms.HandledMouseEventArgs).Handled = True
        Catch ex As Exception

        End Try

    End Sub
    ' Eventhandler 2
    Public Sub ComboDrawItemHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Try
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' LoadColor picks the value from the theme name, and LoadRibbonTheme switches on it.
    ''' </summary>
    Public Enum RibbonTheme
        standard
        modern
        custom
    End Enum
#End Region

End Class
End Namespace
