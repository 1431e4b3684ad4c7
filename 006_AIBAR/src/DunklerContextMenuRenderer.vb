' Paints a dark theme for Windows Forms tool strips and context menus by overriding the
' professional renderer's drawing hooks. Backgrounds, the image margin and unselected items get
' one fill colour. A hovered item gets a lighter fill and a border. Separators and the outer frame
' use the border colour. Text and submenu arrows only have their colour changed, and the base
' class still lays them out and draws them.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Rendert das Kontextmenü mit dunklem Hintergrund und hellem Text.
''' </summary>
Public Class DunklerContextMenuRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Fill for the strip, the image margin and unselected items, so these areas blend into one
    ''' surface.
    ''' </summary>
    Private ReadOnly _backColor As Color = Color.FromArgb(40, 40, 43)
    Private ReadOnly _foreColor As Color = Color.Silver
    Private ReadOnly _hoverColor As Color = Color.FromArgb(60, 60, 64)
    Private ReadOnly _borderColor As Color = Color.FromArgb(80, 80, 86)

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        Using brush As New SolidBrush(_backColor)
            e.Graphics.FillRectangle(brush, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderImageMargin(ByVal e As ToolStripRenderEventArgs)
        Using brush As New SolidBrush(_backColor)
            e.Graphics.FillRectangle(brush, e.AffectedBounds)
        End Using
    End Sub

    ''' <summary>
    ''' Fills the whole item in local coordinates, since the item's graphics origin is its own
    ''' top-left corner.
    ''' </summary>
    Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As ToolStripItemRenderEventArgs)
        Dim rect = New Rectangle(Point.Empty, e.Item.Size)
        If e.Item.Selected Then
            Using brush As New SolidBrush(_hoverColor)
                e.Graphics.FillRectangle(brush, rect)
            End Using

            Using pen As New Pen(_borderColor)
                ' DrawRectangle covers Width+1 by Height+1 pixels, so shrinking by one keeps the
                ' right and bottom edges inside the item; for a 100x22 item the outline ends at x
                ' 99 and y 21.
                rect.Width -= 1
                rect.Height -= 1
                e.Graphics.DrawRectangle(pen, rect)
            End Using
        Else
            Using brush As New SolidBrush(_backColor)
                e.Graphics.FillRectangle(brush, rect)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Sets only the colour and lets the base class measure and draw the text, so alignment and
    ''' shortcut text stay as they are.
    ''' </summary>
    Protected Overrides Sub OnRenderItemText(ByVal e As ToolStripItemTextRenderEventArgs)
        e.TextColor = _foreColor
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderArrow(ByVal e As ToolStripArrowRenderEventArgs)
        e.ArrowColor = _foreColor
        MyBase.OnRenderArrow(e)
    End Sub

    Protected Overrides Sub OnRenderSeparator(ByVal e As ToolStripSeparatorRenderEventArgs)
        Using pen As New Pen(_borderColor)
            If e.Vertical Then
                Dim middleX As Integer = e.Item.Width \ 2
                e.Graphics.DrawLine(pen, middleX, 4, middleX, e.Item.Height - 4)
            Else
                Dim middleY As Integer = e.Item.Height \ 2
                ' A horizontal separator runs from x 30 to 4 pixels before the right edge; a
                ' vertical one leaves 4 pixels at the top and bottom.
                e.Graphics.DrawLine(pen, 30, middleY, e.Item.Width - 4, middleY)
            End If
        End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
        Using pen As New Pen(_borderColor)
            ' One pixel less in each direction keeps the frame's right and bottom lines inside the
            ' strip.
            Dim rect As New Rectangle(0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub
End Class
