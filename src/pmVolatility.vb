' Ranks each symbol by the standard deviation of its closing prices over a configurable period, as
' computed by pmLib. Symbols whose latest close is at or below a price limit are disabled for
' trading and given an extreme rank value instead. SetInitialValues registers the Period,
' PriceLimit and RankHighToLow parameters with their defaults. RecalcControlVariables reads those
' parameters back into fields and sizes the price history. When QA logging is on, GetRankingValue
' also logs a step-by-step log-return standard deviation and every bar for manual checking.
Imports pmInterface

Public Class pmVolatility : Inherits pmRankingBase

    ''' <summary>
    ''' Number of log returns in the calculation, which needs iPeriod + 1 prices.
    ''' </summary>
    Private iPeriod As Integer
    Private dPriceLimit As Double

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetRankingValue() As Double

        ' An excluded symbol keeps its previous dRankValue and returns an extreme value so it
        ' sorts to the far end whichever ranking direction applies.
        If Not AllowSymbolToBeTraded() Then
            TradingEnabled = False
            If HighValuesAreBetter Then
                Return Double.MinValue      'Stick at the bottom of the ranking list if we're not ranking low to high
            Else
                Return Double.MaxValue      'Stick at the top of the ranking list if we're ranking low to high
            End If
        End If

        dRankValue = pmLib.VolatilityStandardDeviation(Price, iPeriod, True, "CLOSE", 0)

        If QALog Then
            'Log QA information
            WriteToQALog("**** Volatility RankValue for " & InstRec.Symbol & "=" & dRankValue.ToString & " on bar " & BarNumber.ToString)
            WriteToQALog("Trading Enabled=" & bAllowTrading.ToString)
            WriteToQALog("")

            WriteToQALog("This needs to be compared to TS function to verify Volatility Standard Deviation calculated correctly.")
            
            Dim intLastBarNumber As Integer
            ' Highest index is treated as the newest bar, so the loops below walk backward from
            ' it.
            intLastBarNumber = prc.Count - 1

            'check to see if we have enough bars for the calculation
            If intLastBarNumber < iPeriod Then
                WriteToQALog("Not enough prices to calculate volatility.")
            Else
                'log prices used for calculation
                WriteToQALog("Prices for Calculation")
                ' dPrice holds iPeriod + 1 prices and dLogVal holds iPeriod returns; with iPeriod
                ' = 3, four closes give three log returns.
                Dim dLogVal(iPeriod - 1) As Double
                Dim dPrice(iPeriod) As Double
                Dim sPriceChoice As String

                ' The choice is fixed to CLOSE, so only that case runs here.
                sPriceChoice = "CLOSE"
                For i As Integer = 0 To iPeriod
                    Select Case sPriceChoice
                        Case "CLOSE"
                            dPrice(i) = prc(intLastBarNumber - i).closePrice
                        Case "OPEN"
                            dPrice(i) = prc(intLastBarNumber - i).openPrice
                        Case "HIGH"
                            dPrice(i) = prc(intLastBarNumber - i).highPrice
                        Case "LOW"
                            dPrice(i) = prc(intLastBarNumber - i).lowPrice
                        Case Else
                            'ignore...
                    End Select
                    WriteToQALog(i.ToString & vbTab & dPrice(i).ToString)
                Next i

                Dim dSquareSum As Double = 0.0
                Dim dSum As Double = 0.0
                Dim dVariance As Double = 0.0
                WriteToQALog("Log Calculation")
                For i As Integer = 0 To iPeriod - 1
                    ' Each return is the newer price over the next older one, so 101 after 100
                    ' gives about 0.00995.
                    dLogVal(i) = Math.Log(dPrice(i) / dPrice(i + 1))
                    dSum += dLogVal(i)
                    WriteToQALog("Log(" & dPrice(i).ToString & " / " & dPrice(i + 1).ToString & ")=" & vbTab & dLogVal(i).ToString)
                Next
                ' Turns the running sum into the mean log return.
                dSum /= iPeriod
                WriteToQALog("Mean=" & vbTab & dSum.ToString)

                'Calculate Variance
                For i As Integer = 0 To iPeriod - 1
                    dSquareSum += (dLogVal(i) - dSum) * (dLogVal(i) - dSum)
                Next
                ' Divides by iPeriod, not iPeriod - 1, giving the population variance.
                dVariance = dSquareSum / iPeriod
                WriteToQALog("Variance=" & vbTab & dVariance.ToString)

                Dim dStandardDev As Double
                dStandardDev = 0.0
                ' Zero variance leaves the deviation at 0 without calling Sqrt.
                If dVariance > 0 Then
                    dStandardDev = Math.Sqrt(dVariance)
                End If
                WriteToQALog("StdDev=" & vbTab & dStandardDev.ToString)

                'Adjust by sqrt(365) * (252 or 256) / 365
                Dim dVol As Double
                ' With 252 the factor is about 19.105 × 252 / 365 ≈ 13.19; it is only logged and
                ' never applied to dRankValue.
                dVol = Math.Sqrt(365) * (252) / 365
                WriteToQALog("Volatility=(" & dVol.ToString & " * " & dStandardDev.ToString & " = " & vbTab & (dVol * dStandardDev).ToString)

            End If

            WriteToQALog("")
            WriteToQALog("Prices:")

            Dim sLogLine As String
            sLogLine = ""
            ' Logs every stored bar from index 0 upward with its date and open, high, low and
            ' close.
            For i As Integer = 0 To prc.Count - 1
                sLogLine = prc(i).PriceDate.ToString("yyyyMMdd HHmm") & vbTab & prc(i).openPrice.ToString & vbTab & prc(i).highPrice.ToString & vbTab & prc(i).lowPrice.ToString & vbTab & prc(i).closePrice.ToString
                WriteToQALog(sLogLine)
            Next i
        End If

        ' Returns the pmLib value, not the figures recomputed for the log.
        Return dRankValue

    End Function
    Protected Overrides Sub RecalcControlVariables()

        iPeriod = GetParameterIntegerValue("Period")
        ' N returns need N + 1 prices, so the default Period of 252 requests 253 bars.
        HistoricalBars = iPeriod + 1
        dPriceLimit = GetParameterNumericValue("PriceLimit")
        RankHighToLow = GetParameterBooleanValue("RankHighToLow")

    End Sub
    Protected Overrides Sub SetInitialValues()
        StrategyName = My.Resources.STR_STRATEGY_NAME_VOLATILITY_STD_DEV
        StrategyDescription = My.Resources.STR_STRATEGY_DESC_VOLATILITY_STD_DEV

        LogFileName = "VolatilitySD.log"

        AddParameter("Period", pmExData.exParamType.NumericParam, My.Resources.STR_PARAM_DESC_PERIOD, "252")
        AddParameter("PriceLimit", pmExData.exParamType.NumericParam, My.Resources.STR_PARAM_DESC_PRICE_LIMIT, "2.50")
        AddParameter("RankHighToLow", pmExData.exParamType.BooleanParam, My.Resources.STR_PARAM_DESC_RANK_HIGH_TO_LOW, "True")

    End Sub
    Private Function AllowSymbolToBeTraded() As Boolean

        ' A close equal to the limit is also excluded; with the default 2.50, a close of exactly
        ' 2.50 is rejected.
        If PriceClose() <= dPriceLimit Then
            Return False
        Else
            Return True
        End If

    End Function

End Class
