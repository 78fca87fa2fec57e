Imports Xunit
Imports Agilent.RALVITRA.EldaLor.FIFO

Public Class FifoDoubleTests
    <Fact>
    Public Sub KeepsOnlyTheNewestValuesInArrivalOrder()
        ' With room for 3 values, adding 1 to 4 pushes out 1, and GetArray returns the rest oldest
        ' first.
        Dim oFifo As New fifoDouble(3)
        For Each dValue As Double In {1.0, 2.0, 3.0, 4.0}
            oFifo.Add(dValue)
        Next
        Assert.Equal(New Double() {2.0, 3.0, 4.0}, oFifo.GetArray())
    End Sub
End Class
