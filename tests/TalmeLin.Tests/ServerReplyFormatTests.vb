''' <summary>
''' The key=value format of every server reply (ModUserClient), and the group-to-privilege rule
''' that the privilege checks rest on.
''' </summary>
Public Class ServerReplyFormatTests
    <Fact>
    Public Sub PairsSplitAtTheFirstEqualsAndARepeatedKeyKeepsTheFirst()
        ' ChrW(1) separates items. The empty item between the doubled separators is skipped,
        ' "Данные=a=b" splits only at its first '=', and the second Ник is dropped.
        Dim d = getDataFromMessages("Ник=bob" & ChrW(1) & "Данные=a=b" & ChrW(1) & ChrW(1) & "Ник=alice")
        Assert.Equal(2, d.Count)
        Assert.Equal("bob", d("Ник"))
        Assert.Equal("a=b", d("Данные"))
    End Sub

    <Fact>
    Public Sub AnItemWithoutEqualsGivesAnEmptyReply()
        ' One item without '=' empties the whole reply, not just that item.
        Assert.Empty(getDataFromMessages("Ник=bob" & ChrW(1) & "broken"))
    End Sub

    <Fact>
    Public Sub RecordsSplitByChr2WithFieldsByChr3()
        ' The doubled ChrW(2) leaves an empty record, which is skipped.
        Dim blocks = getBlockFromMessages("ID=1" & ChrW(3) & "N=first" & ChrW(2) & ChrW(2) & "ID=2" & ChrW(3) & "N=second")
        Assert.Equal(2, blocks.Count)
        ' The names are sorted first because the order of the records is not fixed.
        Assert.Equal({"first", "second"}, blocks.Select(Function(b) b("N")).OrderBy(Function(s) s).ToArray())
    End Sub

    <Theory>
    <InlineData("Пользователь", 10)>
    <InlineData("МОДЕРАТОР", 30)>
    <InlineData("админ", 50)>
    <InlineData("Гость", 0)>
    Public Sub GroupNameGivesItsPrivilege(group As String, expected As Byte)
        ' The group name is matched regardless of case, and an unknown group gives 0.
        Assert.Equal(expected, getPrivilegies(group))
    End Sub
End Class
