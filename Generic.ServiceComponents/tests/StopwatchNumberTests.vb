Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Xunit

Public Class StopwatchNumberTests
    <Fact>
    Public Sub StopwatchTimesAndLogsLocallyAndGlobally()
        Dim oWatch As New Stopwatch
        Dim sId As String = Guid.NewGuid().ToString("N")
        ' The events log is "Events_<domain name>.TSV" in a "log" folder beside the Generic.Log
        ' assembly.
        Dim sEvents As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Generic.Log.LogSavedException).Assembly.CodeBase).LocalPath),
                                             "log", "Events_" & AppDomain.CurrentDomain.FriendlyName & ".TSV")

        ' A watch that was never started reads 0 seconds.
        Assert.Equal(0.0, oWatch.TimeInSeconds)
        oWatch.Start()
        Stopwatch.StartGlobal()
        Thread.Sleep(200)
        ' After sleeping 200 ms, elapsed time must fall between 0.2 and 5 seconds. Stop returns
        ' the same measure.
        Assert.InRange(oWatch.TimeInSeconds, 0.2, 5.0)
        Assert.InRange(oWatch.Stop(), 0.2, 5.0)
        ' The labelled Stop and StopGlobal write lines to the events log. The global timer uses
        ' shared state through StartGlobal.
        oWatch.Stop("local " & sId)
        Stopwatch.StopGlobal("global " & sId)

        ' Each line is label, tab, seconds, tab. The pattern expects 0.2 up to just under 1
        ' second, with "." as the decimal separator.
        Assert.Matches("local " & sId & "\t0\.[2-9]\d*\t", File.ReadAllText(sEvents))
        Assert.Matches("global " & sId & "\t0\.[2-9]\d*\t", File.ReadAllText(sEvents))
    End Sub

    Private Function oRoundTrip(ByVal oNumber As Number) As Number
        ' The BinaryFormatter round trip shows that Number is serializable and keeps both its
        ' value and its null state.
        Dim oFormatter As New BinaryFormatter
        Using oStream As New MemoryStream
            oFormatter.Serialize(oStream, oNumber)
            oStream.Position = 0
            Return CType(oFormatter.Deserialize(oStream), Number)
        End Using
    End Function

    <Fact>
    Public Sub NumberHoldsAValueOrNothingAndSurvivesSerialization()
        Dim oValue As Number = oRoundTrip(New Number("2.5"))
        Dim oNull As Number = oRoundTrip(New Number("null"))

        ' The value 2.5 survives with IsNothing false. ToString gives "2.5" back, and the text
        ' "null" marks the null state in both directions.
        Assert.Equal({2.5, 0}, {oValue.Value, If(oValue.IsNothing, 1, 0)})
        Assert.Equal("2.5", oValue.ToString())
        Assert.Equal("null", oNull.ToString())
        ' DBNull, Nothing and the parameterless constructor all produce a null Number.
        Assert.True(New Number(DBNull.Value).IsNothing AndAlso New Number(Nothing).IsNothing AndAlso New Number().IsNothing)
        ' Reading Value on a null Number throws InvalidOperationException. Non-numeric text fails
        ' in the constructor with InvalidCastException.
        Assert.Throws(Of InvalidOperationException)(Function() oNull.Value)
        Assert.Throws(Of InvalidCastException)(Function() New Number("abc"))
    End Sub
End Class
