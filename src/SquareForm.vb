''' <summary>
''' The guide frame: a borderless window above the others and outside the taskbar, drawn like the
''' tray icon. Dragging inside it moves it, dragging its edges resizes it, and each finished move
''' or resize is saved under its id at once.
''' </summary>
Public Class SquareForm
    Inherits Form

    Private Shared ReadOnly FRAME_COLOR As Color = Color.FromArgb(230, 180, 80)
    ' Width in pixels of the band along each side that resizes instead of moving.
    Private Const GRIP = 8

    Private ReadOnly _id As String
    Private ReadOnly _settings As SettingsManager
    Private _dragging As Boolean = False
    Private _dragEdges As AnchorStyles
    Private _dragStart As Point
    Private _startBounds As Rectangle
    Private _closed As Boolean = False

    Sub New(id As String, settings As SettingsManager)
        _id = id
        _settings = settings

        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        TopMost = True
        BackColor = Color.White
        Opacity = 0.6
        MinimumSize = New Size(GRIP * 3, GRIP * 3)
        ResizeRedraw = True

        ContextMenuStrip = New ContextMenuStrip()
        Dim closeItem = New ToolStripMenuItem("閉じる")
        AddHandler closeItem.Click, Sub(s, e) Close()
        ContextMenuStrip.Items.Add(closeItem)
    End Sub

    Public Sub LoadSquareData(data As SquareData)
        SetBounds(data.X, data.Y, data.Width, data.Height)
    End Sub

    Public Function GetSquareData() As SquareData
        Return New SquareData() With {
            .Id = _id, .X = Left, .Y = Top, .Width = Width, .Height = Height,
            .IsVisible = Visible AndAlso Not _closed}
    End Function

    Public Sub BringGuideToTop()
        BringToFront()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Visible is still True here, so the flag tells GetSquareData that the frame is gone.
        _closed = True
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Using fill As New SolidBrush(Color.FromArgb(100, FRAME_COLOR))
            e.Graphics.FillRectangle(fill, ClientRectangle)
        End Using
        Using pen As New Pen(FRAME_COLOR, 2)
            e.Graphics.DrawRectangle(pen, 1, 1, ClientSize.Width - 2, ClientSize.Height - 2)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return

        _dragging = True
        _dragStart = New Point(Left + e.X, Top + e.Y)
        _startBounds = Bounds
        ' A press inside the edge bands resizes those sides; elsewhere it moves the frame.
        _dragEdges = AnchorStyles.None
        If e.X < GRIP Then _dragEdges = _dragEdges Or AnchorStyles.Left
        If e.X >= Width - GRIP Then _dragEdges = _dragEdges Or AnchorStyles.Right
        If e.Y < GRIP Then _dragEdges = _dragEdges Or AnchorStyles.Top
        If e.Y >= Height - GRIP Then _dragEdges = _dragEdges Or AnchorStyles.Bottom
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _dragging Then Return

        ' Screen coordinates, since the frame itself moves under the mouse.
        Dim dx = Left + e.X - _dragStart.X
        Dim dy = Top + e.Y - _dragStart.Y
        Dim r = _startBounds
        If _dragEdges = AnchorStyles.None Then
            r.Offset(dx, dy)
        Else
            If _dragEdges.HasFlag(AnchorStyles.Left) Then r.X += dx : r.Width -= dx
            If _dragEdges.HasFlag(AnchorStyles.Right) Then r.Width += dx
            If _dragEdges.HasFlag(AnchorStyles.Top) Then r.Y += dy : r.Height -= dy
            If _dragEdges.HasFlag(AnchorStyles.Bottom) Then r.Height += dy
        End If
        Bounds = r
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not _dragging Then Return

        _dragging = False
        _settings.SaveSquare(_id, GetSquareData())
    End Sub
End Class
