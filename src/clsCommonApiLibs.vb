''' <summary>
''' 共通処理: INIファイルの読み書きと、カーソル位置・モニター情報の取得。
''' The monitor calls carry the names of the Win32 calls but work through Windows Forms'
''' Cursor and Screen, and the INI file is read and written as plain UTF-8 text, so that
''' both run on Windows and under Mono.
''' </summary>
Public Class clsCommonApiLibs
    Public strIniFileName As String

    Public Structure RECT
        Dim left As Integer
        Dim top As Integer
        Dim right As Integer
        Dim bottom As Integer
    End Structure

    Public Structure LPMONITORINFO
        Dim cbSize As UInteger
        Dim rcMonitor As RECT
        Dim rcWork As RECT
        Dim dwFlags As UInteger
    End Structure

    ''' <summary>[section] の key の値。ファイル・セクション・キーが無ければ strDefault。</summary>
    Public Function GetProfileString(section As String, key As String, strDefault As String) As String
        Dim lines As List(Of String) = ReadIniLines()
        Dim iEnd As Integer
        Dim iKey As Integer = FindKey(lines, section, key, iEnd)
        If iKey < 0 Then Return strDefault
        Return lines(iKey).Substring(lines(iKey).IndexOf("="c) + 1).Trim()
    End Function

    ''' <summary>[section] に key=value を書く。value が Nothing ならキーを削除する。</summary>
    Public Sub WriteProfileString(section As String, key As String, value As String)
        Dim lines As List(Of String) = ReadIniLines()
        Dim iEnd As Integer
        Dim iKey As Integer = FindKey(lines, section, key, iEnd)
        If value Is Nothing Then
            If iKey < 0 Then Exit Sub
            lines.RemoveAt(iKey)
        ElseIf iKey >= 0 Then
            lines(iKey) = key & "=" & value
        ElseIf iEnd >= 0 Then
            lines.Insert(iEnd, key & "=" & value)
        Else
            lines.Add("[" & section & "]")
            lines.Add(key & "=" & value)
        End If
        IO.File.WriteAllLines(strIniFileName, lines, Text.Encoding.UTF8)
    End Sub

    Private Function ReadIniLines() As List(Of String)
        If Not IO.File.Exists(strIniFileName) Then Return New List(Of String)
        Return New List(Of String)(IO.File.ReadAllLines(strIniFileName, Text.Encoding.UTF8))
    End Function

    ' Returns the line of key under [section], or -1. iEnd gets the line after the section's
    ' last non-blank line, or -1 when there is no such section.
    Private Function FindKey(lines As List(Of String), section As String, key As String, ByRef iEnd As Integer) As Integer
        Dim flgInSection As Boolean = False
        iEnd = -1
        For i As Integer = 0 To lines.Count - 1
            Dim s As String = lines(i).Trim()
            If s.StartsWith("[") AndAlso s.EndsWith("]") Then
                If flgInSection Then Exit For
                flgInSection = String.Equals(s.Substring(1, s.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase)
                If flgInSection Then iEnd = i + 1
            ElseIf flgInSection AndAlso s.Length > 0 Then
                iEnd = i + 1
                Dim p As Integer = s.IndexOf("="c)
                If p > 0 AndAlso String.Equals(s.Substring(0, p).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    Public Function CnvBoolToString(flg As Boolean) As String
        Return If(flg, "ON", "OFF")
    End Function

    ''' <summary>"ON" は True、"OFF" は False。それ以外は例外 (呼び出し側の既定値を使わせる)。</summary>
    Public Function CnvBoolFromString(text As String) As Boolean
        Select Case text
            Case "ON"
                Return True
            Case "OFF"
                Return False
        End Select
        Throw New FormatException("ON or OFF expected: " & text)
    End Function

    Public Shared Function GetCursorPos(ByRef pt As Point) As Boolean
        pt = Cursor.Position
        Return True
    End Function

    ''' <summary>The handle is the index in Screen.AllScreens plus one, so that zero means none.
    ''' It names the screen under pt (FormMain asks for the nearest, flags 2).</summary>
    Public Shared Function MonitorFromPoint(pt As Point, flags As Long) As IntPtr
        Return New IntPtr(Array.IndexOf(Screen.AllScreens, Screen.FromPoint(pt)) + 1)
    End Function

    Public Shared Function GetMonitorInfo(hMonitor As IntPtr, ByRef info As LPMONITORINFO) As Boolean
        Dim i As Integer = hMonitor.ToInt32() - 1
        If i < 0 OrElse i >= Screen.AllScreens.Length Then Return False
        Dim scr As Screen = Screen.AllScreens(i)
        info.rcMonitor = ToRect(scr.Bounds)
        info.rcWork = ToRect(scr.WorkingArea)
        Return True
    End Function

    Private Shared Function ToRect(r As Rectangle) As RECT
        Dim rc As RECT
        rc.left = r.Left
        rc.top = r.Top
        rc.right = r.Right
        rc.bottom = r.Bottom
        Return rc
    End Function
End Class
