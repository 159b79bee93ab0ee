' The host's part, for trying the plug-in: ranks the symbols of a bars file with pmVolatility.
' Usage: example BARS.csv [NAME=VALUE ...] [QA]
Module Program
    Sub Main(sArgs As String())
        Dim lstRanked As New List(Of (dValue As Double, oRanker As pmVolatility.pmVolatility))
        ' Skips the header row and groups rows by symbol (the first field), giving each symbol its
        ' own ranker and bar history.
        For Each grpBars In IO.File.ReadAllLines(sArgs(0)).Skip(1).Select(Function(s) s.Split(","c)).GroupBy(Function(sField) sField(0))
            Dim oRanker As New pmVolatility.pmVolatility
            oRanker.InstRec.Symbol = grpBars.Key
            oRanker.QALog = sArgs.Contains("QA")
            ' Every argument after the file name that holds "=" is taken as NAME=VALUE and applied
            ' before any bars arrive.
            For Each sArg As String In sArgs.Skip(1).Where(Function(s) s.Contains("="))
                oRanker.SetParameterValue(sArg.Split("="c)(0), sArg.Split("="c)(1))
            Next
            For Each sField As String() In grpBars
                oRanker.AddBar(CDate(sField(1)), Val(sField(2)), Val(sField(3)), Val(sField(4)), Val(sField(5)))
            Next
            lstRanked.Add((oRanker.GetRankingValue(), oRanker))
        Next

        ' The header lines come from the first ranker, which got the same arguments as every other
        ' ranker.
        Dim oFirst As pmVolatility.pmVolatility = lstRanked(0).oRanker
        Console.WriteLine(oFirst.StrategyName & ": " & oFirst.StrategyDescription)
        For Each kvParam In oFirst.Parameters
            Console.WriteLine(kvParam.Key & "=" & kvParam.Value.Value & vbTab & kvParam.Value.Description)
        Next
        ' OrderBy sorts ascending, so values are negated when high is better: ranks 0.5 and 0.3
        ' give -0.5 then -0.3, putting the 0.5 symbol first.
        Dim lstSorted = lstRanked.OrderBy(Function(t) If(oFirst.HighValuesAreBetter, -t.dValue, t.dValue)).ToList()
        For i As Integer = 0 To lstSorted.Count - 1
            Console.WriteLine((i + 1).ToString & vbTab & lstSorted(i).oRanker.InstRec.Symbol & vbTab & lstSorted(i).dValue.ToString & vbTab & "Trading Enabled=" & lstSorted(i).oRanker.TradingEnabled.ToString)
        Next
    End Sub
End Module
