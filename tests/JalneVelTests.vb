''' <summary>
''' Checks that HotKeys.Reg holds every key in HotKeys.Keys until ReMove, and that
''' Ascii85Decoder.Decode handles full, z and short groups and refuses bad input.
''' </summary>
Public Class JalneVelTests
    <Fact>
    Public Sub RegTakesEveryKeyAndReMoveFreesThemAll()
        HotKeys.Reg()
        For Each key In HotKeys.Keys
            Assert.ThrowsAny(Of Exception)(Sub() HotKeys.HotkeyListener.Add(New WK.Libraries.HotkeyListenerNS.Hotkey(key)))
        Next
        HotKeys.ReMove()
        HotKeys.Reg()
        HotKeys.ReMove()
    End Sub

    <Fact>
    Public Sub DecodesFullGroupsZeroGroupsAndAShortLastGroup()
        ' Five characters give four bytes, z gives four zero bytes, and the last three characters
        ' give two bytes, ten bytes in all.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("Man " & New String(ChrW(0), 4) & "is"), Ascii85Decoder.Decode("9jqo^zBla"))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("9jqo^9")>
    <InlineData("9jqo^ ")>
    Public Sub RefusesNothingALoneLastCharacterAndCharactersOutsideTheAlphabet(s As String)
        Assert.ThrowsAny(Of Exception)(Function() Ascii85Decoder.Decode(s))
    End Sub
End Class
