''' <summary>
''' Starts the stand-in devices (stubs/PlcSimulator) on their shipped data file, once for every
''' test class of the "Simulator" collection.
''' </summary>
Public NotInheritable Class SimulatorFixture
    Implements IDisposable

    Private ReadOnly _simulator As New PlcSimulator(Path.Combine(AppContext.BaseDirectory, "devices.json"))

    Public Sub New()
        _simulator.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _simulator.Dispose()
    End Sub
End Class

<CollectionDefinition("Simulator")>
Public NotInheritable Class SimulatorCollection
    Implements ICollectionFixture(Of SimulatorFixture)
End Class
