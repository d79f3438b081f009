' Runs a borderless or titled full-screen window that shows a background colour and a background
' image, and can rotate through several images. Load fills two settings structures with defaults,
' reads the INI file next to the executable through clsApi, places the window on the cursor's
' monitor and builds the right-click menu. The menu handlers, drag-and-drop, the timer and
' SizeChanged all change the same structures. FormClosing writes them back under the same section
' and key names that Load reads. Load must finish before anything else, because the other handlers
' depend on clsApi, ColorDlg and the menu items it creates.
Imports System.Runtime.InteropServices

Public Class FormMain
    ''' <summary>
    ''' Created only once, in Load. Because it stays Nothing until then, it also works as the guard
    ''' against Load running its work twice. If Load exits early for a second instance,
    ''' FormClosing's use of it throws and the Try there swallows the error, so nothing is written.
    ''' </summary>
    Private clsApi As clsCommonApiLibs

    ''' <summary>
    ''' Runtime state that is not a user choice. Only BackgroundImageArrayPos from here is saved on
    ''' close.
    ''' </summary>
    Private Structure myProcValues
        Dim filePath As String '設定ファイルパス
        Dim flgMaximize As Boolean '全画面状態
        Dim flgMovie As Boolean '画像表示中にムービー再生中によりclose問い合わせをキャンセルするオペレーションに使っているフラグ
        ''' <summary>
        ''' Counts timer ticks since the last image switch. The tick handler and the three interval
        ''' menu items reset it to 0.
        ''' </summary>
        Dim iNowInterval As Integer '経過時間計数
        ''' <summary>
        ''' Index into myEnv.BackgroundImageFile of the image now shown. It is saved as
        ''' IMAGE_ARRAY_POS and wrapped to 0 when it runs past the list.
        ''' </summary>
        Dim BackgroundImageArrayPos As Integer 'BackgroundImageFile配列現在位置
        ''' <summary>
        ''' Set by SizeChanged only while the title bar is shown. cmsTbA_Click uses it to restore
        ''' Normal or Maximized when the title bar comes back.
        ''' </summary>
        Dim flgShowTitleBarMaximizedState As Boolean 'タイトルバーありモードの最大化状態を記録するフラグ
    End Structure
    Private myVal As myProcValues

    ''' <summary>
    ''' User settings that FormClosing saves to the INI file and Load reads back.
    ''' </summary>
    Private Structure myProperties
        Dim flgRightMenuTitleBar As Boolean
        Dim flgTitleBarShow As Boolean
        ''' <summary>
        ''' Image paths in rotation order. It stays Nothing until Load finds a settings file or
        ''' files are dropped.
        ''' </summary>
        Dim BackgroundImageFile As String()
        ''' <summary>
        ''' Layout code "1" to "4", mapped to Stretch, Zoom, Tile and Center in both Load and the
        ''' cmsBg handlers. Any other value falls back to Stretch in Load.
        ''' </summary>
        Dim strLayout As String
        ''' <summary>
        ''' Number of timer ticks between image switches. The menu sets 5, 15 or 30, and Load also
        ''' keeps 1.
        ''' </summary>
        Dim iBgInterval As Integer
        ''' <summary>
        ''' Kept for the whole session, so the last picked colour is preselected the next time the
        ''' dialog opens.
        ''' </summary>
        Dim ColorDlg As ColorDialog
    End Structure
    Private myEnv As myProperties

    ''' <summary>
    ''' Load sets AutoClose to False, so the menu stays open until code closes it. That is why every
    ''' menu handler, mouse click and Esc/Enter calls cmsR.Close.
    ''' </summary>
    Private cmsR As New ContextMenuStrip
    Private cmsBackImage As ToolStripMenuItem
    Private cmsBgA As ToolStripMenuItem
    Private cmsBgB As ToolStripMenuItem
    Private cmsBgC As ToolStripMenuItem
    Private cmsBgD As ToolStripMenuItem
    Private cmsBackColor As ToolStripMenuItem
    Private cmsTitleBar As ToolStripMenuItem
    Private cmsTbA As ToolStripMenuItem
    Private cmsTbB As ToolStripMenuItem
    Private cmsBgImgInterval As ToolStripMenuItem
    Private cmsBgImgIntA As ToolStripMenuItem
    Private cmsBgImgIntB As ToolStripMenuItem
    Private cmsBgImgIntC As ToolStripMenuItem

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sPath() As String
        Dim iImgFileCount As Integer = 0
        Dim iCurPos As Integer
        Dim flgImgDisplayed As Boolean = False

        ' Mono raises Load again when it re-creates the window (ShowInTaskbar changes); the work
        ' below is done once per form, and clsApi is Nothing only the first time.
        If clsApi IsNot Nothing Then Exit Sub
        Me.Text = Application.ProductName & " Ver" & Application.ProductVersion
        Me.Icon = My.Resources.MagDesktopCover

        ' すでに起動済みかどうか調べて多重起動なら終了する
        If System.Diagnostics.Process.GetProcessesByName(Application.ProductName).Length > 1 Then
            ' The count includes this process, so a value above 1 means another process with the
            ' product name is already running. This one then closes before creating clsApi.
            Me.Close()
            Exit Sub
        End If
        '初期化
        SetDefaultValues(myVal)
        ' Both overloads must run before clsApi is created: filePath is handed to clsApi next, and
        ' ColorDlg is used a few lines later.
        SetDefaultValues(myEnv)

        Try
            clsApi = New clsCommonApiLibs
            clsApi.strIniFileName = myVal.filePath
            Me.StartPosition = FormStartPosition.Manual
            Me.WindowState = FormWindowState.Normal

            Dim pt As Point
            ' If the cursor position cannot be read, the window is placed using the screen origin
            ' instead.
            If clsCommonApiLibs.GetCursorPos(pt) = False Then pt = New Point(0, 0)
            Dim hMon As IntPtr = clsCommonApiLibs.MonitorFromPoint(pt, 2L)

            ' Moving the still-Normal window into the work area of the monitor under the cursor
            ' makes the following maximize happen on that monitor. A zero handle skips the move.
            If hMon <> IntPtr.Zero Then
                Dim mi As New clsCommonApiLibs.LPMONITORINFO
                ' cbSize has to hold the structure's size before GetMonitorInfo is called, as the
                ' Win32 API requires.
                mi.cbSize = CUInt(Marshal.SizeOf(GetType(clsCommonApiLibs.LPMONITORINFO)))
                If clsCommonApiLibs.GetMonitorInfo(hMon, mi) Then
                    Me.Location = New Point(mi.rcWork.left, mi.rcWork.top)
                End If
            End If
            Me.WindowState = FormWindowState.Maximized
            myVal.flgShowTitleBarMaximizedState = True
            Me.BackColor = Color.FromArgb(30, 30, 30)
            ' Rebuilt from R, G and B only, so the dialog gets an opaque colour of the same shade.
            myEnv.ColorDlg.Color = Color.FromArgb(Me.BackColor.R, Me.BackColor.G, Me.BackColor.B)

            '基本形
            cmsR.AutoSize = True
            cmsR.AutoClose = False
            Me.BackgroundImageLayout = ImageLayout.Stretch
            Me.WindowState = FormWindowState.Maximized
            TimerBackGround.Enabled = False
            '背景色設定
            cmsBackColor = New ToolStripMenuItem
            cmsBackColor.Text = "背景色設定"
            cmsBackColor.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBackColor.Click, AddressOf cmsBackColor_Click
            cmsR.Items.Add(cmsBackColor)

            '背景画像を引き延ばして表示
            cmsBackImage = New ToolStripMenuItem
            cmsBackImage.Text = "背景表示方法"
            cmsBackImage.Font = New Font("Yu Gothic UI", 12)
            cmsR.Items.Add(cmsBackImage)

            cmsBgA = New ToolStripMenuItem
            cmsBgA.Text = "フィット"
            cmsBgA.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgA.Click, AddressOf cmsBgA_Click
            cmsBackImage.DropDownItems.Add(cmsBgA)

            cmsBgB = New ToolStripMenuItem
            cmsBgB.Text = "ズーム"
            cmsBgB.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgB.Click, AddressOf cmsBgB_Click
            cmsBackImage.DropDownItems.Add(cmsBgB)

            cmsBgC = New ToolStripMenuItem
            cmsBgC.Text = "タイル"
            cmsBgC.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgC.Click, AddressOf cmsBgC_Click
            cmsBackImage.DropDownItems.Add(cmsBgC)

            cmsBgD = New ToolStripMenuItem
            cmsBgD.Text = "センター"
            cmsBgD.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgD.Click, AddressOf cmsBgD_Click
            cmsBackImage.DropDownItems.Add(cmsBgD)


            cmsBgImgInterval = New ToolStripMenuItem
            cmsBgImgInterval.Text = "背景画像切替間隔"
            cmsBgImgInterval.Font = New Font("Yu Gothic UI", 12)
            cmsR.Items.Add(cmsBgImgInterval)

            cmsBgImgIntA = New ToolStripMenuItem
            cmsBgImgIntA.Text = "5分"
            cmsBgImgIntA.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgImgIntA.Click, AddressOf cmsBgImgIntA_Click
            cmsBgImgInterval.DropDownItems.Add(cmsBgImgIntA)

            cmsBgImgIntB = New ToolStripMenuItem
            cmsBgImgIntB.Text = "15分"
            cmsBgImgIntB.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgImgIntB.Click, AddressOf cmsBgImgIntB_Click
            cmsBgImgInterval.DropDownItems.Add(cmsBgImgIntB)

            cmsBgImgIntC = New ToolStripMenuItem
            cmsBgImgIntC.Text = "30分"
            cmsBgImgIntC.Font = New Font("Yu Gothic UI", 12)
            AddHandler cmsBgImgIntC.Click, AddressOf cmsBgImgIntC_Click
            cmsBgImgInterval.DropDownItems.Add(cmsBgImgIntC)

            '設定情報ロード
            If Not String.IsNullOrEmpty(myVal.filePath) Then
                If System.IO.File.Exists(myVal.filePath) Then

                    Try
                        Try
                            ' A missing or non-numeric stored position makes CInt throw, and the
                            ' position falls back to 0.
                            myVal.BackgroundImageArrayPos = CInt(clsApi.GetProfileString("BACKGROUND_SETTING", "IMAGE_ARRAY_POS", "0"))
                        Catch ex As Exception
                            myVal.BackgroundImageArrayPos = 0
                        End Try

                        '背景画像ファイル取得
                        sPath = Split(clsApi.GetProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_FILES", ""), """,""")

                        ' The array is sized for every split element, then packed with only the
                        ' paths whose files exist.
                        ReDim myEnv.BackgroundImageFile(sPath.Length - 1)

                        For i = 0 To sPath.Length - 1
                            If Not String.IsNullOrEmpty(sPath(i)) Then
                                If System.IO.File.Exists(sPath(i)) Then
                                    Try
                                        myEnv.BackgroundImageFile(iImgFileCount) = sPath(i)
                                        iImgFileCount += 1
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Next
                        ' When no file exists, the array keeps its first size with Nothing
                        ' entries, and the timer stays off below.
                        If iImgFileCount > 0 Then
                            ReDim Preserve myEnv.BackgroundImageFile(iImgFileCount - 1)
                        End If


                        ' Only the first pass does any work, because the flag is set right after
                        ' the image is shown. The image shown is the one at the saved position, or
                        ' index 0 if that position is past the end. For example, a saved position
                        ' of 5 with 3 files becomes 0. If Image.FromFile throws, the outer Catch
                        ' ends the whole block, so no other file is tried.
                        For i = 0 To iImgFileCount - 1

                            If flgImgDisplayed = False Then
                                iCurPos = myVal.BackgroundImageArrayPos + i
                                If iCurPos > iImgFileCount - 1 Then
                                    iCurPos = 0
                                    myVal.BackgroundImageArrayPos = 0
                                End If
                                Me.BackgroundImage = Image.FromFile(myEnv.BackgroundImageFile(iCurPos))
                                flgImgDisplayed = True
                            End If

                        Next
                    Catch ex As Exception

                    End Try

                    ' Rotation only makes sense with two or more images, so the timer runs only
                    ' then.
                    If iImgFileCount > 1 Then
                        TimerBackGround.Enabled = True
                    Else
                        TimerBackGround.Enabled = False
                    End If


                    Try
                        myEnv.flgRightMenuTitleBar = clsApi.CnvBoolFromString(clsApi.GetProfileString("APP_SETTING", "RMENU_TITLEBAR_VISIBLE", "ON"))
                    Catch ex As Exception
                        myEnv.flgRightMenuTitleBar = True
                    End Try
                    Try
                        myEnv.flgTitleBarShow = clsApi.CnvBoolFromString(clsApi.GetProfileString("APP_SETTING", "TITLEBAR_VISIBLE", "ON"))
                    Catch ex As Exception
                        myEnv.flgTitleBarShow = True
                    End Try
                    Try
                        myEnv.strLayout = clsApi.GetProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_LAYOUT", "1")
                    Catch ex As Exception
                        ' The integer 1 is converted to the string "1", which is the Stretch code.
                        myEnv.strLayout = 1
                    End Try
                    Try
                        myEnv.iBgInterval = Integer.Parse(clsApi.GetProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_INTERVAL", "5"))
                    Catch ex As Exception
                        myEnv.iBgInterval = 5
                    End Try

                    ReDim sPath(3)
                    ' The fallback is the current colour in "R,G,B" form, for example "30,30,30".
                    sPath = Split(clsApi.GetProfileString("BACKGROUND_SETTING", "BACKGROUND_COLOR", Me.BackColor.R & "," & Me.BackColor.G & "," & Me.BackColor.B), ",")
                    Dim flg As Boolean = True
                    Try
                        ' Each of the first three parts must be a number from 0 to 255. A stored
                        ' value with fewer than three parts, such as "10,20", throws
                        ' IndexOutOfRange, and the Catch rejects it like any other bad value.
                        For i As Integer = 0 To 2

                            If String.IsNullOrEmpty(sPath(i)) Then
                                flg = False
                            Else
                                If Not IsNumeric(sPath(i)) Then
                                    flg = False
                                Else
                                    If Integer.Parse(sPath(i)) > 255 Or Integer.Parse(sPath(i)) < 0 Then
                                        flg = False
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception
                        flg = False
                    End Try
                    If flg Then
                        ' The three strings are converted to integers implicitly. This is safe
                        ' here only because the check above passed.
                        Me.BackColor = Color.FromArgb(sPath(0), sPath(1), sPath(2))
                        myEnv.ColorDlg.Color = Me.BackColor
                    Else
                        myEnv.ColorDlg.Color = Color.FromArgb(Me.BackColor.R, Me.BackColor.G, Me.BackColor.B)
                    End If

                End If
            End If

            '設定情報展開
            If myEnv.flgRightMenuTitleBar = True Then

                'タイトルバー
                cmsTitleBar = New ToolStripMenuItem
                ' This submenu exists only when RMENU_TITLEBAR_VISIBLE is on. Otherwise
                ' cmsTitleBar, cmsTbA and cmsTbB stay Nothing.
                cmsTitleBar.Text = "タイトルバー"
                cmsTitleBar.Font = New Font("Yu Gothic UI", 12)
                cmsR.Items.Add(cmsTitleBar)

                cmsTbA = New ToolStripMenuItem
                cmsTbA.Text = "表示"
                cmsTbA.Font = New Font("Yu Gothic UI", 12)
                AddHandler cmsTbA.Click, AddressOf cmsTbA_Click
                cmsTitleBar.DropDownItems.Add(cmsTbA)
                cmsTbB = New ToolStripMenuItem
                cmsTbB.Text = "非表示"
                cmsTbB.Font = New Font("Yu Gothic UI", 12)
                AddHandler cmsTbB.Click, AddressOf cmsTbB_Click
                cmsTitleBar.DropDownItems.Add(cmsTbB)

            End If

            ' An empty layout code or an unknown one both end up as Stretch.
            If Not String.IsNullOrEmpty(myEnv.strLayout) Then
                Select Case myEnv.strLayout
                    Case "1"
                        Me.BackgroundImageLayout = ImageLayout.Stretch
                    Case "2"
                        Me.BackgroundImageLayout = ImageLayout.Zoom
                    Case "3"
                        Me.BackgroundImageLayout = ImageLayout.Tile
                    Case "4"
                        Me.BackgroundImageLayout = ImageLayout.Center
                    Case Else
                        Me.BackgroundImageLayout = ImageLayout.Stretch
                End Select
            Else
                Me.BackgroundImageLayout = ImageLayout.Stretch
            End If

            ' Without the title bar the window is borderless and hidden from the taskbar.
            ' SizeChanged then keeps it maximized.
            If myEnv.flgTitleBarShow = False Then
                Me.ShowInTaskbar = False
                Me.FormBorderStyle = FormBorderStyle.None
            Else
                Me.ShowInTaskbar = True
                Me.FormBorderStyle = FormBorderStyle.Sizable
            End If
            ' 1 is kept unchanged. Every other value outside 5, 15 and 30 is replaced by 5; for
            ' example, a stored 10 becomes 5.
            If myEnv.iBgInterval = 1 Then
                '開発者モード
            Else
                Select Case myEnv.iBgInterval
                    Case 5
                        myEnv.iBgInterval = 5
                    Case 15
                        myEnv.iBgInterval = 15
                    Case 30
                        myEnv.iBgInterval = 30
                    Case Else
                        myEnv.iBgInterval = 5
                End Select
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The menu is closed first so it does not stay on top of the modal dialog. The picked colour
    ''' is applied only on OK and is saved on close from BackColor.
    ''' </summary>
    Private Sub cmsBackColor_Click(sender As Object, e As EventArgs)
        Me.cmsR.Close()
        If Me.myEnv.ColorDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.BackColor = Me.myEnv.ColorDlg.Color
        End If
    End Sub
    ''' <summary>
    ''' Each layout item applies the layout at once and stores its code, so FormClosing saves the
    ''' same choice.
    ''' </summary>
    Private Sub cmsBgA_Click(sender As Object, e As EventArgs)
        Me.BackgroundImageLayout = ImageLayout.Stretch
        myEnv.strLayout = "1"
        cmsR.Close()
    End Sub
    Private Sub cmsBgB_Click(sender As Object, e As EventArgs)
        Me.BackgroundImageLayout = ImageLayout.Zoom
        myEnv.strLayout = "2"
        cmsR.Close()
    End Sub
    Private Sub cmsBgC_Click(sender As Object, e As EventArgs)
        Me.BackgroundImageLayout = ImageLayout.Tile
        myEnv.strLayout = "3"
        cmsR.Close()
    End Sub
    Private Sub cmsBgD_Click(sender As Object, e As EventArgs)
        Me.BackgroundImageLayout = ImageLayout.Center
        myEnv.strLayout = "4"
        cmsR.Close()
    End Sub
    ''' <summary>
    ''' Resetting the tick count makes the new interval start counting from the moment it is chosen.
    ''' </summary>
    Private Sub cmsBgImgIntA_Click(sender As Object, e As EventArgs)
        myEnv.iBgInterval = 5
        myVal.iNowInterval = 0
        cmsR.Close()
    End Sub
    Private Sub cmsBgImgIntB_Click(sender As Object, e As EventArgs)
        myEnv.iBgInterval = 15
        myVal.iNowInterval = 0
        cmsR.Close()
    End Sub
    Private Sub cmsBgImgIntC_Click(sender As Object, e As EventArgs)
        myEnv.iBgInterval = 30
        myVal.iNowInterval = 0
        cmsR.Close()
    End Sub
    Private Sub cmsTbA_Click(sender As Object, e As EventArgs)

        Try
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            Me.ShowInTaskbar = True
            myEnv.flgTitleBarShow = True
            ' Brings back the Normal or Maximized state that the titled window last had, as
            ' recorded by SizeChanged.
            If myVal.flgShowTitleBarMaximizedState = False Then
                Me.WindowState = FormWindowState.Normal
            Else
                Me.WindowState = FormWindowState.Maximized
            End If
            cmsR.Close()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub cmsTbB_Click(sender As Object, e As EventArgs)
        Try
            Me.FormBorderStyle = FormBorderStyle.None
            Me.ShowInTaskbar = False
            ' The flag is cleared before the WindowState changes below. That way SizeChanged
            ' already treats the window as borderless and forces it back to maximized.
            myEnv.flgTitleBarShow = False
            cmsR.Close()
            ' Going to Normal and back to Maximized makes the window take the maximized size again
            ' with the new borderless style.
            Me.WindowState = FormWindowState.Normal
            Me.WindowState = FormWindowState.Maximized
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each tick adds one to the counter. Once the counter reaches iBgInterval, the position moves
    ''' forward with wrap-around to the next path whose file exists and can be loaded, and the
    ''' counter restarts from 0.
    ''' </summary>
    Private Sub TimerBackGround_Tick(sender As Object, e As EventArgs) Handles TimerBackGround.Tick
        Dim flgImgDisplayed As Boolean = False
        myVal.iNowInterval += 1
        Try

            If myVal.iNowInterval >= myEnv.iBgInterval Then
                ' At most one attempt per list entry. If no file can be shown, the position
                ' advances Length times and ends up back where it started.
                For i = 0 To myEnv.BackgroundImageFile.Length - 1

                    Try
                        ' Advance with wrap-around. With 3 files, position 2 becomes 0, and
                        ' position 0 becomes 1.
                        If myEnv.BackgroundImageFile.Length - 1 > myVal.BackgroundImageArrayPos Then
                            myVal.BackgroundImageArrayPos += 1
                        Else
                            myVal.BackgroundImageArrayPos = 0
                        End If
                        If IO.File.Exists(myEnv.BackgroundImageFile(myVal.BackgroundImageArrayPos)) = False Then
                            Continue For
                        Else
                            If flgImgDisplayed = False Then
                                Dim imgOld As Image = Me.BackgroundImage
                                Me.BackgroundImage = Image.FromFile(myEnv.BackgroundImageFile(myVal.BackgroundImageArrayPos))
                                ' The old image is disposed only after the form holds the new one,
                                ' so the form never points at a disposed image. A failed load
                                ' leaves the old one in place and moves on to the next entry.
                                If imgOld IsNot Nothing Then imgOld.Dispose()
                                flgImgDisplayed = True
                                Exit For
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' The counter is reset even when no image could be shown, so the next attempt
                ' waits a full interval.
                myVal.iNowInterval = 0
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub FormMain_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick
        If e.Button = MouseButtons.Right Then
            ' MousePosition is in screen coordinates, which is what Show expects. Any other button
            ' closes the menu, because it does not close by itself.
            cmsR.Show(MousePosition)
        Else
            cmsR.Close()
        End If
    End Sub

    Private Sub FormMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Keyboard way to close the menu, which is needed because AutoClose is off.
        If e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Enter Then
            cmsR.Close()
        End If

    End Sub

    Private Sub FormMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Only file drops are accepted. Everything else shows the no-drop cursor, and DragDrop
            ' checks the format again.
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub

    Private Sub FormMain_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        Dim strPath() As String
        Dim iFileCount As Integer = 0
        Dim flgImgDisplayed = False
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                strPath = e.Data.GetData(DataFormats.FileDrop, False)
                ' The dropped files replace the whole rotation list.
                ReDim myEnv.BackgroundImageFile(strPath.Length - 1)
                For i = 0 To strPath.Length - 1
                    Try
                        ' Only paths up to and including the first one that loads are opened here.
                        ' A path that fails before that is left out of the list. Paths after it
                        ' are stored without being opened and are checked only when the timer
                        ' reaches them.
                        If flgImgDisplayed = False Then
                            Dim imgOld As Image = Me.BackgroundImage
                            Me.BackgroundImage = Image.FromFile(strPath(i))
                            If imgOld IsNot Nothing Then imgOld.Dispose()
                            flgImgDisplayed = True
                        End If
                        myEnv.BackgroundImageFile(iFileCount) = strPath(i)
                        iFileCount += 1
                    Catch ex As Exception

                    End Try
                Next
                ' If nothing loaded, the count is 0 and the array becomes empty.
                ReDim Preserve myEnv.BackgroundImageFile(iFileCount - 1)

                ' Index 0 is the image just shown, because any earlier failed paths were not
                ' stored.
                myVal.BackgroundImageArrayPos = 0
                If iFileCount > 1 Then
                    TimerBackGround.Enabled = True
                Else
                    TimerBackGround.Enabled = False
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub FormMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim sImageFiles As String

            ' Every value is written on each close, including values Load never changed, so the
            ' file always holds the full set of keys.
            sImageFiles = ""
            clsApi.WriteProfileString("APP_SETTING", "RMENU_TITLEBAR_VISIBLE", clsApi.CnvBoolToString(myEnv.flgRightMenuTitleBar))
            clsApi.WriteProfileString("APP_SETTING", "TITLEBAR_VISIBLE", clsApi.CnvBoolToString(myEnv.flgTitleBarShow))
            clsApi.WriteProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_LAYOUT", myEnv.strLayout)
            clsApi.WriteProfileString("BACKGROUND_SETTING", "BACKGROUND_COLOR", Me.BackColor.R & "," & Me.BackColor.G & "," & Me.BackColor.B)
            clsApi.WriteProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_INTERVAL", myEnv.iBgInterval.ToString())
            clsApi.WriteProfileString("BACKGROUND_SETTING", "IMAGE_ARRAY_POS", myVal.BackgroundImageArrayPos.ToString())
            If Not IsNothing(myEnv.BackgroundImageFile) Then
                For i = 0 To myEnv.BackgroundImageFile.Length - 1
                    If IO.File.Exists(myEnv.BackgroundImageFile(i)) Then
                        ' Each existing path is followed by the quote-comma-quote separator, the
                        ' exact form that Load splits on. Missing files are left out of the saved
                        ' list.
                        sImageFiles = sImageFiles & myEnv.BackgroundImageFile(i) & ""","""
                    End If
                Next
                clsApi.WriteProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_FILES", sImageFiles)
            Else
                ' With no list at all, the key is written with Nothing, so Load reads no paths
                ' next time.
                clsApi.WriteProfileString("BACKGROUND_SETTING", "BACKGROUND_IMAGE_FILES", Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs after every size or state change, including the ones this form makes itself.
    ''' </summary>
    Private Sub FormMain_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        '最大化されたかサイズがかわるような操作があったとき
        '縮小化/タイトルバーがない状態の時(strTitleBarVisible=OFF) 強制的に全画面状態に保つ。
        Try
            ' In borderless mode, minimizing or restoring is undone at once. In titled mode, the
            ' maximized state is only recorded for cmsTbA_Click.
            If myEnv.flgTitleBarShow = False Then
                Me.WindowState = FormWindowState.Maximized
            Else
                If Me.WindowState = FormWindowState.Maximized Then
                    myVal.flgShowTitleBarMaximizedState = True
                Else
                    myVal.flgShowTitleBarMaximizedState = False
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub SetDefaultValues(ByRef retVal As myProcValues)
        '初期化
        Try
            ' The settings file sits in the executable's folder and is joined with a backslash
            ' separator.
            retVal.filePath = System.IO.Path.GetDirectoryName(Application.ExecutablePath) & "\MagDesktopCover.ini"
            retVal.flgMaximize = False '全画面状態
            retVal.flgMovie = False
            retVal.iNowInterval = 0
            retVal.BackgroundImageArrayPos = 0
        Catch ex As Exception

        End Try

    End Sub
    Private Sub SetDefaultValues(ByRef retVal As myProperties)
        Try
            retVal.strLayout = "1"
            retVal.flgTitleBarShow = True
            retVal.iBgInterval = 5
            retVal.flgRightMenuTitleBar = True
            ' The dialog is created here. Its first colour is whatever BackColor the form has
            ' before Load sets its own, and Load overwrites it afterwards.
            retVal.ColorDlg = New ColorDialog
            retVal.ColorDlg.Color = Me.BackColor
        Catch ex As Exception

        End Try

    End Sub
End Class
