' STAND-IN for the Office-style ribbon control library that DORDARO.Designer.vb and
' JALNODOR_Colorization.vb use; no package registry serves it. Only the members those files call:
' a control that draws its tab, panels, buttons and text boxes and an orb in the colours of its
' renderer's ColorTable, and raises Click (enabled buttons) and OrbClicked on a mouse click.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Xml

Namespace System.Windows.Forms

    Public Class RibbonForm
        Inherits Form
    End Class

    Public Enum RibbonElementSizeMode
        None
        DropDown
        Compact
        Medium
        Large
        Overflow
    End Enum

    Public Class RibbonProfesionalRendererColorTable
        Public RibbonBackground As Color = Color.FromArgb(191, 219, 255)
        Public TabContentNorth As Color = Color.FromArgb(227, 239, 255)
        Public TabContentSouth As Color = Color.FromArgb(199, 216, 237)
        Public TabNorth As Color = Color.FromArgb(227, 239, 255)
        Public TabSouth As Color = Color.FromArgb(199, 216, 237)
        Public TabGlow As Color = Color.FromArgb(255, 255, 255)
        Public TabText As Color = Color.FromArgb(21, 66, 139)
        Public TabActiveText As Color = Color.FromArgb(21, 66, 139)
        Public PanelText As Color = Color.FromArgb(21, 66, 139)
        Public PanelTextBackground As Color = Color.FromArgb(194, 217, 240)
        Public PanelTextBackgroundSelected As Color = Color.FromArgb(194, 217, 240)
        Public PanelBackgroundSelected As Color = Color.FromArgb(232, 241, 252)
        Public PanelDarkBorder As Color = Color.FromArgb(141, 178, 227)
        Public PanelLightBorder As Color = Color.FromArgb(255, 255, 255)
        Public SeparatorDark As Color = Color.FromArgb(141, 178, 227)
        Public SeparatorLight As Color = Color.FromArgb(255, 255, 255)
        Public FormBorder As Color = Color.FromArgb(59, 90, 130)
        Public Text As Color = Color.Black
        Public ButtonSelectedBgOut As Color = Color.FromArgb(255, 226, 149)
        Public ButtonSelectedGlossyNorth As Color = Color.FromArgb(255, 241, 195)
        Public ButtonCheckedBgOut As Color = Color.FromArgb(255, 187, 111)
        Public ButtonCheckedBgCenter As Color = Color.FromArgb(255, 213, 150)
        Public DropDownBg As Color = Color.FromArgb(250, 250, 250)
        Public DropDownImageBg As Color = Color.FromArgb(233, 238, 238)

        'Theme text: one element per colour, named like the field, holding an HTML colour
        Public Sub ReadThemeXmlFile(ByVal theme As String)
            Dim doc As New XmlDocument
            doc.LoadXml(theme)
            For Each node As XmlNode In doc.DocumentElement.ChildNodes
                Dim field = GetType(RibbonProfesionalRendererColorTable).GetField(node.Name)
                If node.NodeType = XmlNodeType.Element AndAlso field IsNot Nothing Then
                    field.SetValue(Me, ColorTranslator.FromHtml(node.InnerText.Trim))
                End If
            Next
        End Sub
    End Class

    Public Class RibbonProfessionalRenderer
        Public Property ColorTable As New RibbonProfesionalRendererColorTable
    End Class

    Public Class RibbonItemCollection(Of T As RibbonItem)
        Inherits Collection(Of T)
        Friend Owner As RibbonItem

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
            item.Parent = Owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class RibbonItem
        Friend Parent As RibbonItem
        Friend Bounds As Rectangle
        Private _text As String

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
                Redraw()
            End Set
        End Property

        Friend Overridable Sub Redraw()
            If Parent IsNot Nothing Then Parent.Redraw()
        End Sub
    End Class

    Public Class RibbonButton
        Inherits RibbonItem
        Private _enabled As Boolean = True
        Public Property Image As Image
        Public Property SmallImage As Image
        Public Property MaxSizeMode As RibbonElementSizeMode
        Public Event Click As EventHandler

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
                Redraw()
            End Set
        End Property

        Friend Sub OnClick()
            If Enabled Then RaiseEvent Click(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class RibbonTextBox
        Inherits RibbonItem
        Private _textBoxText As String = ""
        Public Property AllowTextEdit As Boolean
        Public Property LabelWidth As Integer
        Public Property TextBoxWidth As Integer

        Public Property TextBoxText As String
            Get
                Return _textBoxText
            End Get
            Set(ByVal value As String)
                _textBoxText = value
                Redraw()
            End Set
        End Property
    End Class

    Public Class RibbonPanel
        Inherits RibbonItem
        Public ReadOnly Items As New RibbonItemCollection(Of RibbonItem) With {.Owner = Me}
    End Class

    Public Class RibbonTab
        Inherits RibbonItem
        Public ReadOnly Panels As New RibbonItemCollection(Of RibbonPanel) With {.Owner = Me}
    End Class

    ''' <summary>
    ''' Neither the items nor Visible are ever drawn. The library's ribbon shows its quick access
    ''' toolbar when it is visible.
    ''' </summary>
    Public Class RibbonQuickAccessToolbar
        Public ReadOnly Items As New Collection(Of RibbonItem)
        Public Property Visible As Boolean
    End Class

    Public Class RibbonOrbDropDown
        Public Property AutoSizeContentButtons As Boolean
        Public Property BorderRoundness As Integer
        Public Property Enabled As Boolean
        Public Property Location As Point
        Public Property Name As String
        Public Property OptionItemsPadding As Integer
        Public Property Size As Size
        Public Property TabIndex As Integer
    End Class

    Public Class Ribbon
        Inherits Control

        Private ReadOnly _root As New RibbonRoot(Me)
        Public ReadOnly Tabs As New RibbonItemCollection(Of RibbonTab) With {.Owner = _root}
        Public ReadOnly OrbDropDown As New RibbonOrbDropDown
        Public ReadOnly QuickAcessToolbar As New RibbonQuickAccessToolbar
        Public Property Renderer As New RibbonProfessionalRenderer
        ''' <summary>
        ''' Minimized is stored but never read when painting. The library collapses a minimized
        ''' ribbon to its tab row.
        ''' </summary>
        Public Property Minimized As Boolean
        Public Property OrbImage As Image
        Public Property TabsMargin As New Padding(12, 26, 20, 0)
        Public Event OrbClicked As EventHandler

        Private ReadOnly _orb As New Rectangle(4, 2, 40, 22)

        Public Sub New()
            Dock = DockStyle.Top
            DoubleBuffered = True
        End Sub

        Private Class RibbonRoot
            Inherits RibbonItem
            Private ReadOnly _ribbon As Ribbon
            Public Sub New(ByVal ribbon As Ribbon)
                _ribbon = ribbon
            End Sub
            Friend Overrides Sub Redraw()
                _ribbon.Invalidate()
            End Sub
        End Class

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim c = Renderer.ColorTable
            Dim g = e.Graphics
            g.Clear(c.RibbonBackground)
            g.FillEllipse(Brushes.SteelBlue, _orb)
            If OrbImage IsNot Nothing Then g.DrawImage(OrbImage, _orb.X + 11, _orb.Y + 2, 18, 18)
            If Tabs.Count = 0 Then Return

            ' Only the first tab is drawn and gets button bounds, and there is no tab switching.
            ' The library's ribbon shows every tab and switches between them on a click. Buttons
            ' of other tabs keep empty bounds, so the click loop never hits them.
            Dim tab = Tabs(0)
            Dim tabWidth = TextRenderer.MeasureText(tab.Text, Font).Width + 16
            Dim content As New Rectangle(2, TabsMargin.Top + 22, Width - 4, Height - TabsMargin.Top - 24)
            tab.Bounds = New Rectangle(TabsMargin.Left, TabsMargin.Top, tabWidth, 22)
            Using b As New SolidBrush(c.TabNorth)
                g.FillRectangle(b, tab.Bounds)
            End Using
            Using b As New SolidBrush(c.TabContentNorth)
                g.FillRectangle(b, content)
            End Using
            TextRenderer.DrawText(g, tab.Text, Font, tab.Bounds, c.TabActiveText)

            Dim x = content.X + 4
            For Each panel In tab.Panels
                Dim px = x
                For Each item In panel.Items
                    ' MaxSizeMode is ignored, so every button is drawn large: a 32-pixel Image
                    ' with its text below it. SmallImage is never drawn. The library picks the
                    ' button size from the size mode.
                    If TypeOf item Is RibbonButton Then
                        Dim button = CType(item, RibbonButton)
                        Dim buttonWidth = Math.Max(48, TextRenderer.MeasureText(button.Text, Font).Width + 8)
                        button.Bounds = New Rectangle(x, content.Y + 4, buttonWidth, content.Height - 8)
                        If button.Image IsNot Nothing Then
                            Dim imageBounds As New Rectangle(x + (buttonWidth - 32) \ 2, content.Y + 6, 32, 32)
                            If button.Enabled Then
                                g.DrawImage(button.Image, imageBounds)
                            Else
                                ControlPaint.DrawImageDisabled(g, button.Image, imageBounds.X, imageBounds.Y, c.TabContentNorth)
                            End If
                        End If
                        TextRenderer.DrawText(g, button.Text, Font, New Rectangle(x, content.Y + 40, buttonWidth, 20), If(button.Enabled, c.Text, SystemColors.GrayText), TextFormatFlags.HorizontalCenter)
                        x += buttonWidth + 2
                    ElseIf TypeOf item Is RibbonTextBox Then
                        Dim box = CType(item, RibbonTextBox)
                        Dim row = panel.Items.IndexOf(item)
                        box.Bounds = New Rectangle(px + 4, content.Y + 6 + row * 24, box.LabelWidth + box.TextBoxWidth, 20)
                        TextRenderer.DrawText(g, box.Text, Font, New Rectangle(box.Bounds.X, box.Bounds.Y, box.LabelWidth, 20), c.Text, TextFormatFlags.VerticalCenter)
                        Dim field As New Rectangle(box.Bounds.X + box.LabelWidth, box.Bounds.Y, box.TextBoxWidth, 20)
                        g.FillRectangle(Brushes.White, field)
                        ControlPaint.DrawBorder(g, field, c.PanelDarkBorder, ButtonBorderStyle.Solid)
                        TextRenderer.DrawText(g, box.TextBoxText, Font, field, Color.Black, TextFormatFlags.VerticalCenter)
                        x = Math.Max(x, box.Bounds.Right + 4)
                    End If
                Next
                panel.Bounds = New Rectangle(px - 2, content.Y + 2, x - px + 2, content.Height - 4)
                ControlPaint.DrawBorder(g, panel.Bounds, c.PanelDarkBorder, ButtonBorderStyle.Solid)
                x += 6
            Next
        End Sub

        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            ' A click on the orb only raises OrbClicked. OrbDropDown is never shown, whereas in
            ' the library the orb opens its drop-down menu.
            If _orb.Contains(e.Location) Then
                RaiseEvent OrbClicked(Me, EventArgs.Empty)
                Return
            End If
            For Each ribbonTab In Tabs
                For Each panel In ribbonTab.Panels
                    For Each item In panel.Items
                        If TypeOf item Is RibbonButton AndAlso item.Bounds.Contains(e.Location) Then CType(item, RibbonButton).OnClick()
                    Next
                Next
            Next
        End Sub
    End Class

End Namespace
