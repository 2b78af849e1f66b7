Imports SyveDor
Imports Xunit

Public Class NetStringTests
    <Fact>
    Public Sub IgnoresCaseAndTakesNullAsEmpty()
        Dim str As New NetString()
        ' Case is ignored by default, so "abc-D" equals "ABC-d"; passing False makes case count,
        ' and Nothing compares as an empty string.
        Assert.Equal(0, str.Compare("abc-D", "ABC-d"))
        Assert.NotEqual(0, str.Compare("abc", "ABC", False))
        Assert.Equal(0, str.Compare(Nothing, ""))
        Assert.True(str.Compare(Nothing, "a") < 0)
    End Sub

    <Fact>
    Public Sub LaterDashSortsAfter()
        Dim str As New NetString()
        ' The string whose dash comes later sorts after the other, in both argument orders.
        Assert.True(str.Compare("ab-c", "a-bc") > 0)
        Assert.True(str.Compare("a-bc", "ab-c") < 0)
    End Sub
End Class
