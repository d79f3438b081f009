''' <summary>
''' The INI rules FormMain's settings rest on: reading with defaults, writing that keeps the
''' other lines, Nothing removing a key, and ON / OFF.
''' </summary>
Public Class clsCommonApiLibsTests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates the file, so the constructor deletes it, and the first read sees no
    ''' file at all.
    ''' </summary>
    Private ReadOnly api As New clsCommonApiLibs With {.strIniFileName = IO.Path.GetTempFileName()}

    Public Sub New()
        IO.File.Delete(api.strIniFileName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(api.strIniFileName)
    End Sub

    <Fact>
    Public Sub GetProfileString_MissingFileSectionOrKey_GivesDefault()
        Assert.Equal("d", api.GetProfileString("S", "K", "d"))
        IO.File.WriteAllLines(api.strIniFileName, {"[OTHER]", "K=other", "[S]", "J=j"})
        Assert.Equal("d", api.GetProfileString("NONE", "K", "d"))
        ' K under [OTHER] is not found for [S], because the search is limited to the named
        ' section.
        Assert.Equal("d", api.GetProfileString("S", "K", "d"))
        Assert.Equal("j", api.GetProfileString("S", "J", "d"))
    End Sub

    <Fact>
    Public Sub WriteProfileString_KeepsOtherLines_NothingRemovesKey()
        ' The blank line before [B] is outside A's end, so a new key in A goes after X=keep and
        ' before the blank.
        IO.File.WriteAllLines(api.strIniFileName, {"; note", "[A]", "K=1", "X=keep", "", "[B]", "K=b"})

        ' Quotes and non-ASCII text are written as they stand and read back unchanged.
        api.WriteProfileString("A", "K", "C:\写真\一.jpg"",""")
        api.WriteProfileString("A", "NEW", "n")
        api.WriteProfileString("C", "K", "c")
        ' Removing B's only key leaves the [B] header, and removing a missing key leaves the file
        ' unchanged.
        api.WriteProfileString("B", "K", Nothing)
        api.WriteProfileString("B", "MISSING", Nothing)

        Assert.Equal({"; note", "[A]", "K=C:\写真\一.jpg"",""", "X=keep", "NEW=n", "", "[B]", "[C]", "K=c"},
                     IO.File.ReadAllLines(api.strIniFileName))
        Assert.Equal("C:\写真\一.jpg"",""", api.GetProfileString("A", "K", ""))
        Assert.Equal("d", api.GetProfileString("B", "K", "d"))
    End Sub

    <Fact>
    Public Sub OnOff_ConvertBothWays_OtherTextThrows()
        Assert.Equal("ON", api.CnvBoolToString(True))
        Assert.Equal("OFF", api.CnvBoolToString(False))
        Assert.True(api.CnvBoolFromString("ON"))
        Assert.False(api.CnvBoolFromString("OFF"))
        ' The match is exact, so lower-case "on" throws.
        Assert.ThrowsAny(Of Exception)(Function() api.CnvBoolFromString("on"))
    End Sub
End Class
