' Stand-in for DevComponents' DotNetBar (not served): only what frmAtz.Designer.vb uses.
' GroupPanel paints its Style's gradient and border; ReflectionLabel draws its markup Text without the tags.
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

Namespace DevComponents.DotNetBar

    Public Enum eDotNetBarStyle
        Office2007
    End Enum

    Public Enum eStyleBorderType
        None
        Solid
    End Enum

    Public Enum eColorSchemePart
        None
        PanelBorder
        PanelText
    End Enum

    Public Enum eCornerType
        Square
        Rounded
    End Enum

    Public Enum eStyleTextAlignment
        Near
        Center
        Far
    End Enum

    Public Class ElementStyle
        Public Property BackColor As Color = Color.Empty
        Public Property BackColor2 As Color = Color.Empty
        Public Property BackColorGradientAngle As Integer
        Public Property BorderBottom As eStyleBorderType
        Public Property BorderBottomWidth As Integer
        Public Property BorderLeft As eStyleBorderType
        Public Property BorderLeftWidth As Integer
        Public Property BorderRight As eStyleBorderType
        Public Property BorderRightWidth As Integer
        Public Property BorderTop As eStyleBorderType
        Public Property BorderTopWidth As Integer
        Public Property BorderColorSchemePart As eColorSchemePart
        Public Property [Class] As String = ""
        Public Property CornerDiameter As Integer
        Public Property CornerType As eCornerType
        Public Property TextAlignment As eStyleTextAlignment
        Public Property TextColorSchemePart As eColorSchemePart
        Public Property TextLineAlignment As eStyleTextAlignment
    End Class

End Namespace

Namespace DevComponents.DotNetBar.Controls

    Public Class GroupPanel
        Inherits Panel

        Public Property CanvasColor As Color = SystemColors.Control
        Public Property ColorSchemeStyle As eDotNetBarStyle
        Public ReadOnly Property Style As New ElementStyle
        Public ReadOnly Property StyleMouseDown As New ElementStyle
        Public ReadOnly Property StyleMouseOver As New ElementStyle

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            If Style.BackColor.IsEmpty OrElse Width = 0 OrElse Height = 0 Then
                MyBase.OnPaintBackground(e)
                Return
            End If
            Dim cor2 As Color = If(Style.BackColor2.IsEmpty, Style.BackColor, Style.BackColor2)
            Using pincel As New LinearGradientBrush(ClientRectangle, Style.BackColor, cor2, Style.BackColorGradientAngle)
                e.Graphics.FillRectangle(pincel, ClientRectangle)
            End Using
            ' Only BorderTop is checked, and a plain system-colored rectangle is drawn, ignoring
            ' the corner, width and color settings, unlike DotNetBar, which draws borders from the
            ' style.
            If Style.BorderTop = eStyleBorderType.Solid Then
                e.Graphics.DrawRectangle(SystemPens.ActiveBorder, 0, 0, Width - 1, Height - 1)
            End If
        End Sub
    End Class

    Public Class ReflectionLabel
        Inherits Label

        Public ReadOnly Property BackgroundStyle As New ElementStyle

        ''' <summary>
        ''' Draws the text once with its tags stripped, unlike DotNetBar, which renders the markup
        ''' with a mirrored reflection.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim texto As String = Regex.Replace(Text, "<[^>]*>", "")
            TextRenderer.DrawText(e.Graphics, texto, Font, ClientRectangle, ForeColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
        End Sub
    End Class

End Namespace
