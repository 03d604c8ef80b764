''' <summary>
''' Keeps the program running from a tray icon with a single guide window stored under one fixed
''' key. The constructor builds the settings store, tray icon and menu, then restores the guide from
''' saved data. A left click or the open menu item shows the guide, recreating it if it was
''' disposed, and saves its data each time. Closing the guide saves its data unless an exit is under
''' way, and exiting saves before ending the application.
''' </summary>
Public Class AppController
    Inherits ApplicationContext

    ''' <summary>
    ''' This is the only key the guide is stored under, and RestoreGuide deletes every other key at
    ''' startup.
    ''' </summary>
    Private Const GUIDE_ID = "main"

    Private _trayIcon As NotifyIcon
    Private _guide As SquareForm
    Private _settings As SettingsManager
    ''' <summary>
    ''' Only Exit_Click sets this. Guide_Closed then skips its own save while the application shuts
    ''' down.
    ''' </summary>
    Private _exiting As Boolean = False

    Sub New()
        _settings = New SettingsManager()

        _trayIcon = New NotifyIcon()
        _trayIcon.Text = "SquareGuide"
        _trayIcon.Icon = CreateTrayIcon()
        _trayIcon.Visible = True

        _trayIcon.ContextMenuStrip = CreateContextMenu()

        AddHandler _trayIcon.MouseClick, AddressOf TrayIcon_MouseClick

        ' This runs last because restoring needs _settings and shows the guide only after the tray
        ' icon exists.
        RestoreGuide()
    End Sub

    Private Function CreateTrayIcon() As Icon
        Dim bmp = New Bitmap(16, 16)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            Using pen As New Pen(Color.FromArgb(230, 180, 80), 2)
                g.DrawRectangle(pen, 2, 2, 11, 11)
            End Using
            ' An alpha of 100 out of 255 makes the fill a translucent version of the outline
            ' colour.
            Using fill As New SolidBrush(Color.FromArgb(100, 230, 180, 80))
                g.FillRectangle(fill, 3, 3, 10, 10)
            End Using
        End Using
        Return Icon.FromHandle(bmp.GetHicon())
    End Function

    Private Function CreateContextMenu() As ContextMenuStrip
        Dim menu = New ContextMenuStrip()

        Dim openItem = New ToolStripMenuItem("SquareGuideを開く")
        AddHandler openItem.Click, Sub(s, e) ShowGuide()
        menu.Items.Add(openItem)

        menu.Items.Add(New ToolStripSeparator())

        Dim exitItem = New ToolStripMenuItem("終了")
        AddHandler exitItem.Click, AddressOf Exit_Click
        menu.Items.Add(exitItem)

        Return menu
    End Function

    Private Sub TrayIcon_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ShowGuide()
        End If
    End Sub

    Private Sub ShowGuide()
        ' A shown form is disposed when it closes, so reopening creates a fresh guide at the
        ' default centred bounds rather than from saved data.
        If _guide Is Nothing OrElse _guide.IsDisposed Then
            _guide = CreateGuide(Nothing)
        End If

        If Not _guide.Visible Then
            _guide.Show()
        End If

        _guide.BringGuideToTop()
        ' The guide's current data is saved under GUIDE_ID every time it is shown, even when it
        ' was already visible.
        _settings.SaveSquare(GUIDE_ID, _guide.GetSquareData())
    End Sub

    Private Function CreateGuide(data As SquareData) As SquareForm
        Dim guide = New SquareForm(GUIDE_ID, _settings)
        AddHandler guide.FormClosed, AddressOf Guide_Closed

        If data IsNot Nothing Then
            guide.LoadSquareData(data)
        Else
            ' For a 1920x1040 working area at 0,0, the left edge is 960-150=810 and the top is
            ' 520-100=420, which centres a 300x200 guide.
            Dim workingArea = Screen.PrimaryScreen.WorkingArea
            guide.SetBounds(
                workingArea.X + workingArea.Width \ 2 - 150,
                workingArea.Y + workingArea.Height \ 2 - 100,
                300, 200)
        End If

        Return guide
    End Function

    Private Sub Guide_Closed(sender As Object, e As FormClosedEventArgs)
        If Not _exiting Then
            Try
                ' The sender is the form that closed, and any failure is ignored so closing is
                ' never interrupted.
                _settings.SaveSquare(GUIDE_ID, CType(sender, SquareForm).GetSquareData())
            Catch
            End Try
        End If
    End Sub

    Private Sub RestoreGuide()
        Dim all = _settings.LoadAllSquares()

        Dim data As SquareData = Nothing
        ' The GUIDE_ID entry is preferred. Otherwise the first entry in enumeration order is used.
        If all.ContainsKey(GUIDE_ID) Then
            data = all(GUIDE_ID)
        ElseIf all.Count > 0 Then
            For Each kvp In all
                data = kvp.Value
                Exit For
            Next
        End If

        ' RemoveSquare reloads and rewrites the whole file, so each stray key costs one rewrite.
        For Each key In New List(Of String)(all.Keys)
            If key <> GUIDE_ID Then
                _settings.RemoveSquare(key)
            End If
        Next

        _guide = CreateGuide(data)

        ' With no saved data, which is a first run, the guide is shown. A guide saved as hidden is
        ' still created but stays hidden.
        If data Is Nothing OrElse data.IsVisible Then
            _guide.Show()
            _guide.BringGuideToTop()
        End If

        ' If a fallback entry was used, this stores its data under GUIDE_ID.
        _settings.SaveSquare(GUIDE_ID, _guide.GetSquareData())
    End Sub

    Private Sub Exit_Click(sender As Object, e As EventArgs)
        _exiting = True

        If _guide IsNot Nothing AndAlso Not _guide.IsDisposed Then
            _settings.SaveSquare(GUIDE_ID, _guide.GetSquareData())
        End If

        ' Hiding the icon first keeps it from lingering in the notification area after exit.
        _trayIcon.Visible = False
        Application.Exit()
    End Sub
End Class
