Imports System.Drawing.Drawing2D

''' <summary>
''' A panel with a gradient caption bar; a click on the bar folds the panel down to the bar and
''' a second click opens it again.
''' </summary>
Public Class CollapsiblePanel
    Inherits Panel

    Private _caption As String = ""
    Private _headerHeight As Integer = 20
    Private _expandedHeight As Integer
    Private _collapsed As Boolean

    Public Property GradientStartColor As Color = SystemColors.ActiveCaption
    Public Property GradientEndColor As Color = SystemColors.Control
    Public Property HeaderTextColor As Color = SystemColors.ActiveCaptionText
    Public Property OutlineColor As Color = SystemColors.ControlDark
    ''' <summary>True: the panel folds towards the edge it is docked to.</summary>
    Public Property DockSide As Boolean

    Public Sub New()
        DoubleBuffered = True
        Padding = New Padding(1, _headerHeight, 1, 1)
    End Sub

    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            _caption = Value
            Invalidate()
        End Set
    End Property

    Public Property HeaderHeight() As Integer
        Get
            Return _headerHeight
        End Get
        Set(ByVal Value As Integer)
            _headerHeight = Value
            Padding = New Padding(1, Value, 1, 1)
            Invalidate()
        End Set
    End Property

    Public Property Collapsed() As Boolean
        Get
            Return _collapsed
        End Get
        Set(ByVal Value As Boolean)
            If Value = _collapsed Then Return
            _collapsed = Value
            If Value Then
                _expandedHeight = Height
                Height = _headerHeight
            Else
                Height = Math.Max(_expandedHeight, _headerHeight)
            End If
        End Set
    End Property

    Public Property Expanded() As Boolean
        Get
            Return Not Collapsed
        End Get
        Set(ByVal Value As Boolean)
            Collapsed = Not Value
        End Set
    End Property

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Y < _headerHeight Then Collapsed = Not Collapsed
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim header As New Rectangle(0, 0, Math.Max(Width, 1), _headerHeight)
        Using brush As New LinearGradientBrush(header, GradientStartColor, GradientEndColor, LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(brush, header)
        End Using
        TextRenderer.DrawText(e.Graphics, _caption, Font, header, HeaderTextColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        Using pen As New Pen(OutlineColor)
            e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1)
        End Using
    End Sub

End Class
