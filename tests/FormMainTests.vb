''' <summary>
''' FormMain as the program runs it: created and shown (Load), then driven through its events
''' and its menu items. Private members are reached by reflection.
''' </summary>
Public Class FormMainTests
    Implements IDisposable

    ''' <summary>
    ''' Instance, NonPublic and Public together let reflection reach FormMain's private fields and
    ''' the protected On* methods that raise events on forms and timers.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    ' The same path FormMain.SetDefaultValues gives the settings file.
    Private ReadOnly iniPath As String = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\MagDesktopCover.ini"
    ''' <summary>
    ''' A fresh folder under the temp path for the test pictures and the copied runtime; Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' Every form Start creates is kept here so Dispose can dispose it, and no window or timer
    ''' outlives the test.
    ''' </summary>
    Private ReadOnly forms As New List(Of FormMain)

    Public Sub New()
        IO.Directory.CreateDirectory(dir)
        ' Each test starts without a settings file, so FormMain loads its defaults unless the test
        ' writes the file first.
        IO.File.Delete(iniPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As FormMain In forms
            f.Dispose()
        Next
        ' Closing a form saves its settings, so the file is removed again to keep them from
        ' reaching the next test.
        IO.File.Delete(iniPath)
        IO.Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Showing the form runs Load, which reads the settings; the pump lets that finish before any
    ''' assertion.
    ''' </summary>
    Private Function Start() As FormMain
        Dim f As New FormMain()
        forms.Add(f)
        f.Show()
        Pump()
        Return f
    End Function

    ' Lets the window manager and the form handle what is pending.
    Private Shared Sub Pump()
        ' Ten rounds of DoEvents with 30 ms pauses give about 300 ms for pending messages.
        For i As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(30)
        Next
    End Sub

    Private Shared Function Field(f As FormMain, name As String) As Object
        ' The name must match a FormMain field exactly; otherwise GetField returns Nothing and the
        ' call fails.
        Return GetType(FormMain).GetField(name, Flags).GetValue(f)
    End Function

    Private Shared Sub Raise(target As Object, method As String, e As EventArgs)
        ' Calling the protected OnXxx method raises the event as user input would, so FormMain's
        ' handlers run.
        target.GetType().GetMethod(method, Flags).Invoke(target, {e})
    End Sub

    Private Shared Sub Choose(f As FormMain, item As String)
        ' PerformClick raises the item's Click as if it were chosen; the pump then lets any resize
        ' or border change settle.
        CType(Field(f, item), ToolStripMenuItem).PerformClick()
        Pump()
    End Sub

    Private Shared Function TimerOf(f As FormMain) As Timer
        ' TimerBackGround is read as a property, unlike the menu items, which Field reads as
        ' fields.
        Return CType(GetType(FormMain).GetProperty("TimerBackGround", Flags).GetValue(f), Timer)
    End Function

    Private Shared Sub Tick(f As FormMain, count As Integer)
        For i As Integer = 1 To count
            ' Each call stands for one timer period, so tests move the picture cycle by counts,
            ' not by real time.
            Raise(TimerOf(f), "OnTick", EventArgs.Empty)
        Next
    End Sub

    Private Shared Sub Drop(f As FormMain, ParamArray files() As String)
        Dim data As New DataObject(DataFormats.FileDrop, files)
        ' A file drop at 0,0 with no keys held, where Copy is both allowed and chosen.
        Raise(f, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ' A picture whose width tells it apart; Shown gives the width of the one shown.
    Private Function Picture(name As String, width As Integer) As String
        Dim path As String = IO.Path.Combine(dir, name)
        ' Only the width differs between pictures, so the height is fixed at 8.
        Using bmp As New Bitmap(width, 8)
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    Private Shared Function Shown(f As FormMain) As Integer
        ' Fails when no picture is shown, because BackgroundImage is then Nothing.
        Return f.BackgroundImage.Width
    End Function

    ' The picture stays for count - 1 ticks and changes on the next.
    Private Shared Sub ChangesAfter(f As FormMain, count As Integer)
        ' For count 5, four ticks leave the width unchanged and the fifth changes it; only the
        ' change is checked, not which picture follows.
        Dim before As Integer = Shown(f)
        Tick(f, count - 1)
        Assert.Equal(before, Shown(f))
        Tick(f, 1)
        Assert.NotEqual(before, Shown(f))
    End Sub

    Private Shared Function Menu(f As FormMain) As ContextMenuStrip
        Return CType(Field(f, "cmsR"), ContextMenuStrip)
    End Function

    Private Shared Function MenuTexts(f As FormMain) As String
        ' Builds "Text(sub,sub)" for each top item, e.g. "タイトルバー(表示,非表示)"; the cast needs every
        ' top item to be a menu item.
        Return String.Join(" ", Menu(f).Items.Cast(Of ToolStripMenuItem)().Select(
            Function(m) m.Text & "(" & String.Join(",", m.DropDownItems.Cast(Of ToolStripItem)().Select(Function(s) s.Text)) & ")"))
    End Function

    ''' <summary>
    ''' Four top items, and the colour item has no sub-items.
    ''' </summary>
    Private Const FullMenu As String = "背景色設定() 背景表示方法(フィット,ズーム,タイル,センター) 背景画像切替間隔(5分,15分,30分) タイトルバー(表示,非表示)"
    ''' <summary>
    ''' Colours are compared as ARGB integers, because Color equality also compares names.
    ''' </summary>
    Private Shared ReadOnly Dark As Integer = Color.FromArgb(30, 30, 30).ToArgb()
    Private Shared ReadOnly RightClick As New MouseEventArgs(MouseButtons.Right, 1, 10, 10, 0)

    <Fact>
    Public Sub Start_ShowsTitleBackgroundAndMenu()
        Dim f As FormMain = Start()

        ' For example "MagDesktopCover Ver1.2.3": at least two dotted numbers.
        Assert.Matches("^MagDesktopCover Ver\d+(\.\d+)+$", f.Text)
        Assert.Equal(Dark, f.BackColor.ToArgb())
        Assert.Equal(FullMenu, MenuTexts(f))
        ' The form opens on the monitor under the cursor, inside its working area.
        Assert.True(Screen.FromPoint(Cursor.Position).WorkingArea.Contains(f.Location))
    End Sub

    ' Mono names another process by its runtime's file, so the first instance runs under a copy of
    ' the runtime (/proc/self/exe) named MagDesktopCover, as the exe is on Windows. The second,
    ' started as the README does, finds it and closes.
    <Fact>
    Public Sub Start_SecondInstanceCloses()
        ' The exe beside the runner (xunit shadow-copies the one it loads, without its config).
        Dim exe As String = """" & IO.Path.Combine(Application.StartupPath, "MagDesktopCover.exe") & """"
        Dim runtime As String = IO.Path.Combine(dir, "MagDesktopCover")
        ' Under this name, the first instance looks to the second like a running MagDesktopCover.
        IO.File.Copy("/proc/self/exe", runtime)
        Using first As Process = Process.Start(runtime, exe)
            Try
                Using second As Process = Process.Start("mono", exe)
                    ' Passes only if the second instance exits by itself within 30 seconds.
                    Assert.True(second.WaitForExit(30000))
                End Using
            Finally
                ' Runs even when the assertion fails, so the first instance never stays behind.
                first.Kill()
                first.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RightClick_OpensMenu_LeftClickEscEnterCloseIt()
        Dim f As FormMain = Start()

        Raise(f, "OnMouseClick", RightClick)
        Assert.True(Menu(f).Visible)
        ' A left click on the form closes the open menu.
        Raise(f, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Assert.False(Menu(f).Visible)
        For Each key As Keys In {Keys.Escape, Keys.Enter}
            Raise(f, "OnMouseClick", RightClick)
            ' A key other than Esc or Enter leaves the menu open.
            Raise(f, "OnKeyDown", New KeyEventArgs(Keys.A))
            Assert.True(Menu(f).Visible)
            Raise(f, "OnKeyDown", New KeyEventArgs(key))
            Assert.False(Menu(f).Visible)
        Next
    End Sub

    ' Stands for the user: notes the colour the dialog opens on and picks the next one.
    Private Class PickingColorDialog
        Inherits ColorDialog
        Public OpenedOn As New List(Of Color)
        ''' <summary>
        ''' Dequeue throws if the dialog is run more times than colours were queued.
        ''' </summary>
        Public Picks As New Queue(Of Color)

        Protected Overrides Function RunDialog(hwndOwner As IntPtr) As Boolean
            OpenedOn.Add(Color)
            Color = Picks.Dequeue()
            ' Under Mono the dialog's own window is then shown modally: answer it with OK.
            Dim t As New Timer With {.Interval = 50, .Enabled = True}
            AddHandler t.Tick, Sub()
                                   Dim w As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal)
                                   If w IsNot Nothing Then t.Stop() : w.DialogResult = DialogResult.OK
                               End Sub
            ' Returning True makes ShowDialog report OK, so FormMain takes the new Color.
            Return True
        End Function
    End Class

    <Fact>
    Public Sub BackColorMenu_SetsChosenColour_DialogOpensOnCurrentColour()
        Dim f As FormMain = Start()
        ' As ValueType, not Object: VB copies a boxed structure held in an Object.
        Dim env As ValueType = CType(Field(f, "myEnv"), ValueType)
        Dim envDlg As FieldInfo = env.GetType().GetField("ColorDlg", Flags)
        ' Before the replacement, FormMain's own dialog already holds Dark, the starting
        ' background.
        Assert.Equal(Dark, CType(envDlg.GetValue(env), ColorDialog).Color.ToArgb())
        ' Starts on Dark, as FormMain's own dialog does.
        Dim dlg As New PickingColorDialog With {.Color = Color.FromArgb(30, 30, 30)}
        dlg.Picks.Enqueue(Color.FromArgb(0, 0, 128))
        dlg.Picks.Enqueue(Color.FromArgb(200, 10, 10))
        envDlg.SetValue(env, dlg)
        ' GetValue returned a boxed copy of myEnv, so the changed copy must be written back for
        ' FormMain to use the new dialog.
        GetType(FormMain).GetField("myEnv", Flags).SetValue(f, env)

        Choose(f, "cmsBackColor")
        Assert.Equal(Color.FromArgb(0, 0, 128).ToArgb(), f.BackColor.ToArgb())
        Choose(f, "cmsBackColor")
        Assert.Equal(Color.FromArgb(200, 10, 10).ToArgb(), f.BackColor.ToArgb())
        ' The second opening shows navy, so the dialog opens on the colour last picked.
        Assert.Equal({Dark, Color.FromArgb(0, 0, 128).ToArgb()}, dlg.OpenedOn.Select(Function(c) c.ToArgb()))
    End Sub

    <Fact>
    Public Sub LayoutMenu_SetsEachLayout()
        Dim f As FormMain = Start()
        ' The menu is opened first so the next steps can check that choosing a layout closes it.
        Raise(f, "OnMouseClick", RightClick)

        Choose(f, "cmsBgB")
        Assert.Equal(ImageLayout.Zoom, f.BackgroundImageLayout)
        Assert.False(Menu(f).Visible)
        Choose(f, "cmsBgC")
        Assert.Equal(ImageLayout.Tile, f.BackgroundImageLayout)
        Choose(f, "cmsBgD")
        Assert.Equal(ImageLayout.Center, f.BackgroundImageLayout)
        Choose(f, "cmsBgA")
        ' Item A (フィット) maps to Stretch, not Fit.
        Assert.Equal(ImageLayout.Stretch, f.BackgroundImageLayout)
    End Sub

    <Fact>
    Public Sub DroppingFiles_ShowsFirstPicture_LeavesOutOthers_StartsTimerForTwo()
        Dim f As FormMain = Start()
        Dim text As String = IO.Path.Combine(dir, "memo.txt")
        IO.File.WriteAllText(text, "not a picture")
        Dim enter As New DragEventArgs(New DataObject(DataFormats.FileDrop, {text}), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        Raise(f, "OnDragEnter", enter)
        ' Any file drop is accepted on enter, even a text file; unsuitable files are left out only
        ' at the drop.
        Assert.Equal(DragDropEffects.Copy, enter.Effect)
        enter = New DragEventArgs(New DataObject(DataFormats.Text, "x"), 0, 0, 0, DragDropEffects.All, DragDropEffects.Copy)
        Raise(f, "OnDragEnter", enter)
        ' Data that is not a file drop is refused.
        Assert.Equal(DragDropEffects.None, enter.Effect)

        Drop(f, Picture("one.png", 11))
        Assert.Equal(11, Shown(f))
        ' With a single picture there is nothing to cycle, so the timer stays off.
        Assert.False(TimerOf(f).Enabled)

        Drop(f, text, Picture("a.png", 21), Picture("b.png", 22))
        Assert.Equal(21, Shown(f))
        Assert.True(TimerOf(f).Enabled)
        ' The text file was left out: the two pictures take turns.
        ChangesAfter(f, 5)
        ChangesAfter(f, 5)
        ' With 21 and 22 taking turns, two changes lead back to 21.
        Assert.Equal(21, Shown(f))
    End Sub

    <Fact>
    Public Sub Ticks_ShowNextExistingPicture_AtChosenInterval()
        Dim f As FormMain = Start()
        Dim gone As String = Picture("p2.png", 12)
        Drop(f, Picture("p1.png", 11), gone, Picture("p3.png", 13))
        ' Deleted after the drop, so the cycle must skip a path that no longer exists.
        IO.File.Delete(gone)

        ChangesAfter(f, 5)
        ' Goes from 11 straight to 13, skipping the missing 12.
        Assert.Equal(13, Shown(f))
        Tick(f, 3)
        Choose(f, "cmsBgImgIntB")
        ' Choosing an interval restarts the count: the three earlier ticks plus fifteen make
        ' eighteen, yet the change comes only on the fifteenth tick after the choice.
        ChangesAfter(f, 15)
        ' After the last picture the cycle wraps to the first.
        Assert.Equal(11, Shown(f))
        Choose(f, "cmsBgImgIntC")
        ChangesAfter(f, 30)
        Tick(f, 10)
        Choose(f, "cmsBgImgIntA")
        ' The ten ticks under 30分 are dropped as well; 5分 changes on the fifth tick after the
        ' choice.
        ChangesAfter(f, 5)
    End Sub

    <Fact>
    Public Sub TitleBarMenu_HidesAndShowsTitleBar_KeepsMenuAndChoices()
        Dim f As FormMain = Start()
        Choose(f, "cmsBgB")
        ' Layout and colour are set before the title bar is hidden, to check that hiding and
        ' showing keep them.
        f.BackColor = Color.FromArgb(0, 0, 128)

        Choose(f, "cmsTbB")
        Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
        Assert.False(f.ShowInTaskbar)
        ' Maximized without borders, it covers the monitor (Mono's WindowState keeps a stale value).
        Assert.Equal(Screen.FromControl(f).Bounds, f.Bounds)
        Choose(f, "cmsTbA")
        Assert.Equal(FormBorderStyle.Sizable, f.FormBorderStyle)
        Assert.True(f.ShowInTaskbar)
        Assert.Equal(FullMenu, MenuTexts(f))
        Assert.Equal(ImageLayout.Zoom, f.BackgroundImageLayout)
        Assert.Equal(Color.FromArgb(0, 0, 128).ToArgb(), f.BackColor.ToArgb())

        ' Hidden at close, it starts borderless.
        Choose(f, "cmsTbB")
        ' Closing saves the hidden title bar, and the next Start reads it.
        f.Close()
        f = Start()
        Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
        Assert.Equal(FullMenu, MenuTexts(f))
    End Sub

    <Fact>
    Public Sub Closing_SavesSettings_NextStartReadsThem()
        Dim f As FormMain = Start()
        Choose(f, "cmsBgC")
        Choose(f, "cmsBgImgIntB")
        f.BackColor = Color.FromArgb(1, 2, 3)
        ' The non-ASCII file names check that the paths come back unchanged from the UTF-8
        ' settings file.
        Drop(f, Picture("写真1.png", 11), Picture("写真2.png", 12))
        ' Fifteen ticks at 15分 move the display to 12, which is saved at close.
        Tick(f, 15)
        f.Close()

        f = Start()
        Assert.Equal(Color.FromArgb(1, 2, 3).ToArgb(), f.BackColor.ToArgb())
        Assert.Equal(ImageLayout.Tile, f.BackgroundImageLayout)
        ' The next start shows the picture shown at close, not the first in the list, and keeps
        ' counting at 15.
        Assert.Equal(12, Shown(f))
        ChangesAfter(f, 15)
    End Sub

    <Fact>
    Public Sub Load_FallsBackOnBadColourLayoutAndInterval()
        ' Each path is followed by ",", the form the image list takes in the settings file.
        Dim files As String = "BACKGROUND_IMAGE_FILES=" & Picture("x.png", 11) & """,""" & Picture("y.png", 12) & ""","""
        ' Red 300 is out of range, and layout 9 and interval 7 are not accepted, so Dark, Stretch
        ' and a change after five ticks follow.
        IO.File.WriteAllLines(iniPath, {"[BACKGROUND_SETTING]", "BACKGROUND_COLOR=300,0,0", "BACKGROUND_IMAGE_LAYOUT=9", "BACKGROUND_IMAGE_INTERVAL=7", files})
        Dim f As FormMain = Start()
        Assert.Equal(Dark, f.BackColor.ToArgb())
        Assert.Equal(ImageLayout.Stretch, f.BackgroundImageLayout)
        ChangesAfter(f, 5)
        f.Dispose()

        ' A colour with two parts also falls back to Dark, while layout 2 gives Zoom and interval
        ' 1 gives a change on the first tick.
        IO.File.WriteAllLines(iniPath, {"[BACKGROUND_SETTING]", "BACKGROUND_COLOR=10,20", "BACKGROUND_IMAGE_LAYOUT=2", "BACKGROUND_IMAGE_INTERVAL=1", files})
        f = Start()
        Assert.Equal(Dark, f.BackColor.ToArgb())
        Assert.Equal(ImageLayout.Zoom, f.BackgroundImageLayout)
        ChangesAfter(f, 1)
    End Sub
End Class
