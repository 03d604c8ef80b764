Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' What a user does, run through AppController as Sub Main starts it, and the rules of
''' squares.json. Each test gets its own application data folder ($XDG_CONFIG_HOME under Mono), and
''' every program a test starts is ended through its 終了 item.
''' </summary>
Public Class SquareGuideTests
    Implements IDisposable

    ''' <summary>
    ''' A random folder name per test instance, so each test starts with no squares.json of its own;
    ''' test 300 relies on this.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _apps As New List(Of AppController)

    Sub New()
        ' Set in the constructor so the folder is in place before any test body starts a program
        ' or reads the saved file.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A program already ended through 終了 has its tray icon hidden, so only the programs still
        ' running are ended here.
        For Each app In _apps
            If Tray(app).Visible Then Click(app, "終了")
        Next
        Directory.Delete(_folder, True)
    End Sub

    Private Function Start() As AppController
        Dim app = New AppController()
        _apps.Add(app)
        Return app
    End Function

    Private Shared Function Tray(app As AppController) As NotifyIcon
        Return CType(GetType(AppController).GetField("_trayIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), NotifyIcon)
    End Function

    Private Shared Sub Click(app As AppController, text As String)
        ' Clicks the first top-level tray menu item whose text matches exactly; First throws if
        ' there is none, which fails the test.
        Tray(app).ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = text).PerformClick()
    End Sub

    ''' <summary>The shown guide frame, or Nothing.</summary>
    Private Shared Function Guide() As SquareForm
        ' A closed frame, or one not yet shown, does not count, so Nothing means no frame is on
        ' screen.
        Return Application.OpenForms.OfType(Of SquareForm)().FirstOrDefault(Function(f) f.Visible)
    End Function

    Private Function Saved() As Dictionary(Of String, SquareData)
        ' Reads back through a new SettingsManager, keyed by id, so the asserts check the stored
        ' squares rather than the running program's own object.
        Return New SettingsManager().LoadAllSquares()
    End Function

    Private Sub WriteFile(json As String)
        ' The same SquareGuide/squares.json location the program reads; CreateDirectory does
        ' nothing if the folder already exists.
        Directory.CreateDirectory(Path.Combine(_folder, "SquareGuide"))
        File.WriteAllText(Path.Combine(_folder, "SquareGuide", "squares.json"), json)
    End Sub

    Private Shared Function DefaultBounds() As Rectangle
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' Centres a 300×200 frame with integer division; for a working area of (0, 0, 1920, 1040)
        ' this gives (810, 420, 300, 200).
        Return New Rectangle(area.X + area.Width \ 2 - 150, area.Y + area.Height \ 2 - 100, 300, 200)
    End Function

    Private Shared Function BoundsOf(data As SquareData) As Rectangle
        Return New Rectangle(data.X, data.Y, data.Width, data.Height)
    End Function

    ''' <summary>Presses the left button at (x, y) inside the frame, moves it by (dx, dy) and lets go.</summary>
    Private Shared Sub Drag(form As SquareForm, x As Integer, y As Integer, dx As Integer, dy As Integer)
        ' Only one move happens per drag, so the frame has not moved yet when the move arrives,
        ' and the screen delta SquareForm computes is exactly (dx, dy).
        Mouse(form, "OnMouseDown", x, y)
        Mouse(form, "OnMouseMove", x + dx, y + dy)
        Mouse(form, "OnMouseUp", x + dx, y + dy)
    End Sub

    Private Shared Sub Mouse(form As SquareForm, name As String, x As Integer, y As Integer)
        ' The protected handler is looked up on Control, and Invoke still dispatches to
        ' SquareForm's override; the button is always Left, so every call counts as a drag.
        Dim handler = GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        handler.Invoke(form, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    <Fact>
    Public Sub FirstStartShowsCentredFrameAndStoresIt()
        Dim app = Start()

        Assert.True(Tray(app).Visible)
        Assert.Equal("SquareGuide", Tray(app).Text)
        Assert.NotNull(Tray(app).Icon)
        Assert.Equal(DefaultBounds(), Guide().Bounds)
        Dim entry = Assert.Single(Saved()).Value
        Assert.Equal("main", entry.Id)
        Assert.True(entry.IsVisible)
        Assert.Equal(DefaultBounds(), BoundsOf(entry))
    End Sub

    <Fact>
    Public Sub StartPrefersMainElseAdoptsFirstEntry()
        WriteFile("[{""Id"":""a"",""X"":1,""Y"":2,""Width"":50,""Height"":60,""IsVisible"":true}," &
                  "{""Id"":""main"",""X"":30,""Y"":40,""Width"":120,""Height"":90,""IsVisible"":true}]")
        Dim app = Start()
        Assert.Equal(New Rectangle(30, 40, 120, 90), Guide().Bounds)
        ' Only main is kept; once main is chosen, the other entry is no longer stored.
        Assert.Equal({"main"}, Saved().Keys)
        Click(app, "終了")

        ' With no main entry, the first entry, old, is adopted as main with its hidden state and
        ' bounds, so no frame is shown.
        WriteFile("[{""Id"":""old"",""X"":100,""Y"":120,""Width"":250,""Height"":150,""IsVisible"":false}," &
                  "{""Id"":""other"",""X"":5,""Y"":5,""Width"":50,""Height"":50,""IsVisible"":true}]")
        Start()
        Assert.Null(Guide())
        Dim entry = Assert.Single(Saved()).Value
        Assert.Equal("main", entry.Id)
        Assert.False(entry.IsVisible)
        Assert.Equal(New Rectangle(100, 120, 250, 150), BoundsOf(entry))
    End Sub

    <Fact>
    Public Sub TrayLeftClickShowsHiddenFrame()
        WriteFile("[{""Id"":""main"",""X"":100,""Y"":120,""Width"":250,""Height"":150,""IsVisible"":false}]")
        Dim app = Start()
        Dim trayClick = GetType(AppController).GetMethod("TrayIcon_MouseClick", BindingFlags.NonPublic Or BindingFlags.Instance)

        ' A right click must leave the frame hidden; only the left click shows it.
        trayClick.Invoke(app, {Tray(app), New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)})
        Assert.Null(Guide())
        trayClick.Invoke(app, {Tray(app), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        Assert.Equal(New Rectangle(100, 120, 250, 150), Guide().Bounds)
        Assert.True(Saved()("main").IsVisible)
    End Sub

    <Fact>
    Public Sub ExitSavesFrameAndRemovesIcon()
        Dim app = Start()
        ' SetBounds does not save by itself, so the stored bounds below can only come from the
        ' save that 終了 makes.
        Guide().SetBounds(10, 20, 200, 100)

        Click(app, "終了")

        Assert.False(Tray(app).Visible)
        Assert.Null(Guide())
        Dim entry = Saved()("main")
        Assert.True(entry.IsVisible)
        Assert.Equal(New Rectangle(10, 20, 200, 100), BoundsOf(entry))
    End Sub

    <Fact>
    Public Sub DraggingMovesAndResizesAndSavesAtOnce()
        Start()
        Dim form = Guide()
        form.SetBounds(100, 100, 300, 200)

        ' (150, 100) lies outside every 8-pixel edge band, so the frame moves: (100, 100) becomes
        ' (130, 120), and the size stays 300×200.
        Drag(form, 150, 100, 30, 20)
        Assert.Equal(New Rectangle(130, 120, 300, 200), BoundsOf(Saved()("main")))
        ' x 298 ≥ 300−8 and y 198 ≥ 200−8, so the right and bottom edges resize: width 300+40=340,
        ' height 200+10=210.
        Drag(form, 298, 198, 40, 10)
        Assert.Equal(New Rectangle(130, 120, 340, 210), BoundsOf(Saved()("main")))
        ' (1, 1) falls in the left and top bands: X 130+20=150, width 340−20=320, Y 120+30=150,
        ' height 210−30=180.
        Drag(form, 1, 1, 20, 30)
        Assert.Equal(New Rectangle(150, 150, 320, 180), BoundsOf(Saved()("main")))
    End Sub

    <Fact>
    Public Sub FrameClosedFromItsMenuStaysHidden()
        Dim app = Start()
        Guide().SetBounds(10, 20, 200, 100)
        ' Items(0) is the frame's 閉じる item; closing the frame leaves the program and its tray icon
        ' running.
        Guide().ContextMenuStrip.Items(0).PerformClick()
        Assert.Null(Guide())
        Assert.True(Tray(app).Visible)
        Assert.False(Saved()("main").IsVisible)

        Click(app, "SquareGuideを開く")
        ' The reopened frame appears at the default bounds, not at the (10, 20, 200, 100) it had
        ' before it was closed.
        Assert.Equal(DefaultBounds(), Guide().Bounds)

        Guide().ContextMenuStrip.Items(0).PerformClick()
        Click(app, "終了")
        ' The frame closed before 終了 is still saved as hidden when the program exits.
        Assert.False(Saved()("main").IsVisible)
    End Sub

    <Fact>
    Public Sub LoadAllSquaresIsEmptyWithoutFileOrForUnreadableFile()
        Assert.Empty(Saved())
        ' Content that is not JSON gives an empty result instead of an exception.
        WriteFile("not json")
        Assert.Empty(Saved())
    End Sub

    <Fact>
    Public Sub LoadAllSquaresDropsEmptyIdsKeepsLaterDuplicateAndIgnoresCase()
        ' Property names match whatever their case; the entry with an empty id is dropped, and the
        ' second "a" replaces the first, which is why X is 3.
        WriteFile("[{""id"":"""",""x"":1},{""ID"":""a"",""X"":2},{""iD"":""a"",""x"":3,""isvisible"":true}]")

        Dim entry = Assert.Single(Saved()).Value

        Assert.Equal("a", entry.Id)
        Assert.Equal(3, entry.X)
        Assert.True(entry.IsVisible)
    End Sub

    <Fact>
    Public Sub RemoveSquareRemovesOnlyItsId()
        Dim settings = New SettingsManager()
        ' Each call writes to the file at once, so the second save must keep a while adding b.
        settings.SaveSquare("a", New SquareData() With {.Id = "a"})
        settings.SaveSquare("b", New SquareData() With {.Id = "b"})

        settings.RemoveSquare("a")

        Assert.Equal({"b"}, settings.LoadAllSquares().Keys)
    End Sub
End Class
