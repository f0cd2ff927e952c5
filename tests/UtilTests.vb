Imports System.Globalization
Imports NorvaVo

''' <summary>The Util module's calls.</summary>
Public Class UtilTests
    <Fact>
    Public Sub BetweenLimitAndStringValue()
        ' Between takes the value in the middle and the limits around it, and both limits count as
        ' inside, so 1 and 10 pass for 1..10.
        Assert.True(Between(1, 1, 10) AndAlso Between(1, 10, 10))
        ' With the limits given high first, 5 is not inside 10..1. A True fourth argument accepts
        ' the limits in either order, yet 11 still falls outside 1..10.
        Assert.False(Between(10, 5, 1))
        Assert.True(Between(10, 5, 1, True))
        Assert.False(Between(1, 11, 10, True))
        ' Limit clamps the middle value into first..third: -5 becomes 0, 1600.5 becomes 1500, and
        ' 400.5 keeps its fraction.
        Assert.Equal(0, Limit(0, -5, 1500))
        Assert.Equal(1500, Limit(0, 1600.5, 1500))
        Assert.Equal(400.5, Limit(0, 400.5, 1500))
        ' StringValue's decimal separator follows the thread culture. The culture is fixed to
        ' invariant here and put back in Finally, so later code on this thread keeps its own.
        Dim Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            ' One decimal by default, so 5399.96 rounds up to 5400.0. The second argument asks for
            ' three decimals: -0.0906 becomes -0.091.
            Assert.Equal("5400.0", StringValue(5399.96))
            Assert.Equal("-0.091", StringValue(-0.0906, 3))
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub RunThreadRunsAtThePriorityGiven()
        ' Seen starts at Normal, so only the thread's own write can make it BelowNormal. Join
        ' waits for the returned thread before Seen is read.
        Dim Seen As ThreadPriority = ThreadPriority.Normal
        RunThread(ThreadPriority.BelowNormal, Sub() Seen = Thread.CurrentThread.Priority).Join()
        Assert.Equal(ThreadPriority.BelowNormal, Seen)
        Dim Ran As Boolean = False
        RunThread(Sub() Ran = True).Join()
        Assert.True(Ran)
    End Sub

    <Fact>
    Public Sub MovingAverageKeepsTheNewestSamples()
        Dim A As New SimpleMovingAverage(3)
        ' An empty average reads 0. After one sample of 3 it is 1, because the sum is divided by
        ' the window of 3: 3/3.
        Assert.Equal(0, A.Average)
        A.AddSample(3)
        Assert.Equal(1, A.Average)
        ' NaN and infinity do not enter the window. The newest three kept values are 6, 9 and 12,
        ' and 27/3 gives 9.
        For Each V As Single In {6, 9, Single.NaN, Single.PositiveInfinity, 12}
            A.AddSample(V)
        Next
        Assert.Equal(9, A.Average)
        ' Raising numSamples after samples are held leaves the average at 9.
        A.numSamples = 6
        Assert.Equal(9, A.Average)
        A.ClearSamples()
        ' After ClearSamples, reading Average throws where a new instance gave 0. One sample then
        ' averages 4, not 4/3.
        Assert.Throws(Of ApplicationException)(Function() A.Average)
        A.AddSample(4)
        Assert.Equal(4, A.Average)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New SimpleMovingAverage(0))
    End Sub

    <Fact>
    Public Sub CircularListWrapsAndEnumeratesWhatItHolds()
        ' A list of capacity 3 with two values written, each followed by Next.
        Dim L As New SimpleMovingAverage.CircularList(Of Integer)(3)
        For Each V As Integer In {1, 2}
            L.Value = V
            L.Next()
        Next
        Dim Seen As New List(Of Integer)
        ' Enumerating twice yields only the two written slots, 1 and 2, each time, so enumeration
        ' starts over on every pass.
        For Each V As Integer In L
            Seen.Add(V)
        Next
        For Each V As Integer In L
            Seen.Add(V)
        Next
        Assert.Equal({1, 2, 1, 2}, Seen)
        ' The third write fills the capacity, and Next wraps Index back to 0.
        L.Value = 3
        L.Next()
        Assert.Equal(0, L.Index)
        Assert.Equal(3, L.Count)
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() L(3))
    End Sub

    <Fact>
    Public Sub OnDelayTimerIsUpOnlyWhileTheInputHoldsPastThePreset()
        ' PresetTime 100 is passed by the 150 ms sleep below.
        Dim T As New OnDelayTimer With {.PresetTime = 100}
        Assert.False(T.UpdateInput(False))
        Assert.False(T.Input)
        ' The rising input starts the timing, so the result is still False.
        Assert.False(T.UpdateInput(True))
        Thread.Sleep(150)
        Assert.True(T.UpdateInput(True))
        ' IsTimeUp with a larger preset of 1000 is not yet up, though the input is held.
        Assert.False(T.IsTimeUp(1000))
        ' Dropping the input gives False whatever the preset.
        Assert.False(T.UpdateInput(False, 100))
    End Sub

    <Fact>
    Public Sub IndexedDictionaryKeepsKeysByPosition()
        ' Add appends and AddAt inserts at a position. Assigning through a new key appends it,
        ' which gives the order a, b, c, d.
        Dim D As New IndexedDictionary(Of String, Integer)
        D.Add("b", 2)
        D.Add("c", 3)
        D.AddAt(0, "a", 1)
        D("d") = 4
        Assert.Equal({"a", "b", "c", "d"}, Enumerable.Range(0, D.Count).Select(Function(i) D.GetKeyByIndex(i)))
        ' An integer index works by position: D(2) is c's value, and writing D(2) changes c.
        Assert.Equal(3, D(2))
        D(2) = 30
        Assert.Equal(30, D("c"))
        ' Removing position 0 drops a and moves c from 2 to 1.
        D.RemoveAt(0)
        Assert.Equal(1, D.GetIndex("c"))
        ' A duplicate Add throws, while removing an absent key returns quietly.
        Assert.Throws(Of ArgumentException)(Sub() D.Add("b", 5))
        D.Remove("x")

        ' With these three True arguments, keys are kept sorted, a duplicate Add replaces the
        ' value, and removing a missing key or position throws.
        Dim S As New IndexedDictionary(Of String, Integer)(True, True, True)
        S.Add("z", 1)
        S.Add("m", 2)
        S.Add("z", 3)
        Assert.Equal({"m", "z"}, {S.GetKeyByIndex(0), S.GetKeyByIndex(1)})
        Assert.Equal(3, S(1))
        Assert.Throws(Of Exception)(Sub() S.Remove("x"))
        Assert.Throws(Of Exception)(Sub() S.RemoveAt(5))
    End Sub
End Class
