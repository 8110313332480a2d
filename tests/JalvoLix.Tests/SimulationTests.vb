''' <summary>
''' JalvoLix's simulated master (clsOnlineSimulation, the master of a simulation project): the
''' distance sensors on its ports move one step a read, and output bit 7 teaches a port's basing
''' point.
''' </summary>
Public Class SimulationTests

    <Fact>
    Public Sub Teach_HeldOnOnePort_TakesTheBasingPointOnceWhileAnotherPortIsRead()
        Dim sim As New clsOnlineSimulation
        sim.GetConfig(0)
        ONLINE = True
        Try
            ' port 0 holds teach: its first distance (10) becomes the basing point, then ports 2
            ' and 0 are read in turn
            sim.WriteProcessOutputs(0, {&H80, 0})
            sim.ReadProcessInputs(0, 4)
            For i As Integer = 1 To 3
                sim.ReadProcessInputs(2, 4)
                sim.ReadProcessInputs(0, 4)
            Next
            Assert.Equal(New Byte() {0, 10}, sim.ReadParameter(0, 210, 0))
        Finally
            ONLINE = False
        End Try
    End Sub
End Class
