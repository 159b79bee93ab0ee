''' <summary>
''' Checks pmVolatility with xUnit through the members the host calls. NewRanker gives a ranker for
''' symbol TEST with Period 2, so it keeps Period + 1 = 3 bars, and it feeds bars whose four prices
''' all equal the given close. The tests cover the construction defaults, SetParameterValue taking
''' effect through the recalc, the annualised rank value, exclusion at PriceLimit, and the QA log
''' output. The log test deletes VolatilitySD.log in the working directory before reading it, so it
''' reads only the lines that test writes.
''' </summary>
Public Class pmVolatilityTests

    ' Closes 100, 110, 99 with Period 2: Log(1.1) and Log(0.9) each lie (Log(1.1) - Log(0.9)) / 2 from their mean.
    Private ReadOnly dExpected As Double = (Math.Log(1.1) - Math.Log(0.9)) / 2 * Math.Sqrt(365) * 252 / 365

    Private Function NewRanker(ParamArray dCloses() As Double) As pmVolatility.pmVolatility
        Dim oRanker As New pmVolatility.pmVolatility
        oRanker.InstRec.Symbol = "TEST"
        oRanker.SetParameterValue("Period", "2")
        For Each dClose As Double In dCloses
            oRanker.AddBar(Date.Today, dClose, dClose, dClose, dClose)
        Next
        Return oRanker
    End Function

    <Fact>
    Public Sub Setup_HasNameDescriptionLogFileAndDefaults()
        Dim oRanker As New pmVolatility.pmVolatility
        Assert.Equal("Volatility Standard Deviation", oRanker.StrategyName)
        Assert.NotEmpty(oRanker.StrategyDescription)
        Assert.Equal("VolatilitySD.log", oRanker.LogFileName)
        Assert.Equal({"Period", "PriceLimit", "RankHighToLow"}, oRanker.Parameters.Keys)
        Assert.Equal({"252", "2.50", "True"}, oRanker.Parameters.Values.Select(Function(p) p.Value))
        Assert.All(oRanker.Parameters.Values, Sub(p) Assert.NotEmpty(p.Description))
        Assert.Equal(253, oRanker.HistoricalBars)
        Assert.True(oRanker.HighValuesAreBetter)
    End Sub

    <Fact>
    Public Sub Parameters_TakeEffectThroughRecalc()
        Dim oRanker As pmVolatility.pmVolatility = NewRanker()
        oRanker.SetParameterValue("RankHighToLow", "False")
        Assert.Equal(3, oRanker.HistoricalBars)
        Assert.False(oRanker.HighValuesAreBetter)
    End Sub

    <Fact>
    Public Sub RankValue_IsAnnualisedVolatilityOverPeriod()
        ' The first close drops out: only Period + 1 bars are kept and used.
        Assert.Equal(dExpected, NewRanker(50, 100, 110, 99).GetRankingValue(), 12)
    End Sub

    <Fact>
    Public Sub Exclusion_AtPriceLimitSortsLastInBothDirections()
        Dim oRanker As pmVolatility.pmVolatility = NewRanker(100, 110, 2.5)
        ' A close of 2.5 equals the default PriceLimit of 2.50, so the symbol is excluded with
        ' Double.MinValue, which is last when high values rank first.
        Assert.Equal(Double.MinValue, oRanker.GetRankingValue())
        Assert.False(oRanker.TradingEnabled)
        oRanker = NewRanker(100, 110, 2.5)
        oRanker.SetParameterValue("RankHighToLow", "False")
        ' Ranking low to high turns the excluded value into Double.MaxValue, which is last in
        ' ascending order.
        Assert.Equal(Double.MaxValue, oRanker.GetRankingValue())
        oRanker.SetParameterValue("PriceLimit", "2.49")
        ' A limit of 2.49 lies below the close, so the exclusion lifts.
        Assert.NotEqual(Double.MaxValue, oRanker.GetRankingValue())
    End Sub

    <Fact>
    Public Sub QALog_WritesVerificationLinesOrTooFewPrices()
        IO.File.Delete("VolatilitySD.log")
        Dim oRanker As pmVolatility.pmVolatility = NewRanker(100, 110, 99)
        oRanker.QALog = True
        Dim dRank As Double = oRanker.GetRankingValue()
        Dim sLog As String = IO.File.ReadAllText("VolatilitySD.log")
        ' Bar 3 is the count of AddBar calls.
        Assert.Contains("**** Volatility RankValue for TEST=" & dRank.ToString & " on bar 3", sLog)
        Assert.Contains("Log(110 / 100)=" & vbTab & Math.Log(1.1).ToString, sLog)
        Assert.Contains(" = " & vbTab & dRank.ToString, sLog)
        IO.File.Delete("VolatilitySD.log")
        ' Two closes give one return, fewer than Period 2 needs, so the shortage line is logged.
        oRanker = NewRanker(100, 110)
        oRanker.QALog = True
        oRanker.GetRankingValue()
        Assert.Contains("Not enough prices to calculate volatility.", IO.File.ReadAllText("VolatilitySD.log"))
    End Sub

End Class
