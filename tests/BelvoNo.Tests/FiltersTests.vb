Imports Xunit

Public Class FiltersTests

    ' ProcessRealNum answers True when the typed character is refused.

    <Fact>
    Public Sub DigitsAndBackspacePassAndOtherCharactersAreRefused()
        Assert.False(Filters.ProcessRealNum("12", "7", 3, True, False))
        Assert.False(Filters.ProcessRealNum("12", ChrW(8), 3, True, False))
        ' The letter is refused even with the last argument True, so that flag opens nothing but
        ' the minus sign.
        Assert.True(Filters.ProcessRealNum("12", "a", 3, True, True))
    End Sub

    <Fact>
    Public Sub MinusPassesOnlyFirstAndOnlyWhenAllowed()
        Assert.False(Filters.ProcessRealNum("", "-", 1, True, True))
        Assert.True(Filters.ProcessRealNum("", "-", 1, True, False))
        ' After "12" the minus at position 3 is refused even though allowed; only position 1
        ' accepts it.
        Assert.True(Filters.ProcessRealNum("12", "-", 3, True, True))
    End Sub

    <Fact>
    Public Sub KeyPressAllowsOnePeriod()
        Assert.False(Filters.ProcessRealNum("12", ".", 3, True, False))
        ' Text already holding a period makes a second one refused.
        Assert.True(Filters.ProcessRealNum("12.5", ".", 5, True, False))
    End Sub

    <Fact>
    Public Sub ValidatingWantsExactlyOnePeriod()
        ' With the fourth argument False the whole text is checked: "12.5" passes, while "125" and
        ' "1.2.5", with zero and two periods, are refused.
        Assert.False(Filters.ProcessRealNum("12.5", ".", 1, False, False))
        Assert.True(Filters.ProcessRealNum("125", ".", 1, False, False))
        Assert.True(Filters.ProcessRealNum("1.2.5", ".", 1, False, False))
    End Sub

    <Fact>
    Public Sub DashesAndMinusStayCoupled()
        Dim f As New Filters
        f.AllowMinus = True
        f.AllowDashes = False
        ' Clearing AllowDashes also clears AllowMinus, and setting AllowMinus restores
        ' AllowDashes.
        Assert.False(f.AllowMinus)
        f.AllowMinus = True
        Assert.True(f.AllowDashes)
    End Sub

    <Fact>
    Public Sub NegativeDecimalCountsAreIgnored()
        Dim f As New Filters
        f.NumLeftDecimal = -1
        f.NumRightDecimal = -3
        ' Both negative assignments are dropped, leaving a new instance's 10 and 2.
        Assert.Equal(10, f.NumLeftDecimal)
        Assert.Equal(2, f.NumRightDecimal)
    End Sub
End Class
