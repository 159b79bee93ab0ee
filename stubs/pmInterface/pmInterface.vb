' Stand-in for the host's pmInterface library, which can't be had: only the members that
' pmVolatility and the host's part (example/, tests/) call.

Public Class pmExData
    Public Enum exParamType
        NumericParam
        BooleanParam
    End Enum
End Class

Public Class pmBar
    Public PriceDate As Date
    Public openPrice, highPrice, lowPrice, closePrice As Double
End Class

Public Class pmInstRec
    Public Symbol As String
End Class

Public Class pmParameter
    Public Description, Value As String
End Class

Public Module pmLib
    ' Standard deviation of the log returns of sPriceChoice over iPeriod returns, the window ending
    ' iOffset bars before the last, times Sqrt(365) * 252 / 365 when bAnnualise; 0 with too few bars.
    Public Function VolatilityStandardDeviation(lstBars As List(Of pmBar), iPeriod As Integer, bAnnualise As Boolean, sPriceChoice As String, iOffset As Integer) As Double
        Dim iLast As Integer = lstBars.Count - 1 - iOffset
        If iLast < iPeriod Then Return 0
        Dim dLogVal(iPeriod - 1) As Double
        Dim dMean As Double = 0.0
        For i As Integer = 0 To iPeriod - 1
            dLogVal(i) = Math.Log(BarPrice(lstBars(iLast - i), sPriceChoice) / BarPrice(lstBars(iLast - i - 1), sPriceChoice))
            dMean += dLogVal(i)
        Next
        dMean /= iPeriod
        Dim dSquareSum As Double = 0.0
        For Each dLog As Double In dLogVal
            dSquareSum += (dLog - dMean) * (dLog - dMean)
        Next
        Dim dVariance As Double = dSquareSum / iPeriod
        Dim dStandardDev As Double = If(dVariance > 0, Math.Sqrt(dVariance), 0.0)
        Return If(bAnnualise, Math.Sqrt(365) * (252) / 365 * dStandardDev, dStandardDev)
    End Function

    Private Function BarPrice(oBar As pmBar, sPriceChoice As String) As Double
        Select Case sPriceChoice
            Case "CLOSE" : Return oBar.closePrice
            Case "OPEN" : Return oBar.openPrice
            Case "HIGH" : Return oBar.highPrice
            Case "LOW" : Return oBar.lowPrice
            Case Else : Return 0.0
        End Select
    End Function
End Module

Public MustInherit Class pmRankingBase
    Public StrategyName, StrategyDescription, LogFileName As String
    Public HistoricalBars, BarNumber As Integer
    Public QALog As Boolean
    Public InstRec As New pmInstRec
    Public TradingEnabled As Boolean = True
    Public HighValuesAreBetter As Boolean
    Public Parameters As New Dictionary(Of String, pmParameter)
    Protected dRankValue As Double
    Protected prc As New List(Of pmBar)
    Protected Price As List(Of pmBar) = prc

    Public Sub New()
        SetInitialValues()
        RecalcControlVariables()
    End Sub

    Public MustOverride Function GetRankingValue() As Double
    Protected MustOverride Sub SetInitialValues()
    Protected MustOverride Sub RecalcControlVariables()

    Protected ReadOnly Property bAllowTrading As Boolean
        Get
            Return TradingEnabled
        End Get
    End Property

    Protected WriteOnly Property RankHighToLow As Boolean
        Set(bValue As Boolean)
            HighValuesAreBetter = bValue
        End Set
    End Property

    Protected Function PriceClose() As Double
        Return prc(prc.Count - 1).closePrice
    End Function

    Protected Sub AddParameter(sName As String, eType As pmExData.exParamType, sDescription As String, sDefault As String)
        Parameters(sName) = New pmParameter With {.Description = sDescription, .Value = sDefault}
    End Sub

    ' Val reads a dot as the decimal separator on any machine culture.
    Protected Function GetParameterIntegerValue(sName As String) As Integer
        Return CInt(Val(Parameters(sName).Value))
    End Function

    Protected Function GetParameterNumericValue(sName As String) As Double
        Return Val(Parameters(sName).Value)
    End Function

    Protected Function GetParameterBooleanValue(sName As String) As Boolean
        Return CBool(Parameters(sName).Value)
    End Function

    Protected Sub WriteToQALog(sLine As String)
        IO.File.AppendAllText(LogFileName, sLine & Environment.NewLine)
    End Sub

    ' For the host: sets a parameter's value and takes it into effect.
    Public Sub SetParameterValue(sName As String, sValue As String)
        Parameters(sName).Value = sValue
        RecalcControlVariables()
    End Sub

    ' For the host: hands on one bar, keeping no more than HistoricalBars.
    Public Sub AddBar(dtDate As Date, dOpen As Double, dHigh As Double, dLow As Double, dClose As Double)
        prc.Add(New pmBar With {.PriceDate = dtDate, .openPrice = dOpen, .highPrice = dHigh, .lowPrice = dLow, .closePrice = dClose})
        If prc.Count > HistoricalBars Then prc.RemoveAt(0)
        BarNumber += 1
    End Sub
End Class
