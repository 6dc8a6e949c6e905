''' <summary>
''' Runs the jobs against a fresh temporary folder that acts as the bus. bFailed holds the
''' callback's value and stays Nothing if no callback came, which Assert.False rejects.
''' </summary>
Public Class JobTests
    ReadOnly sBus As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Dim bFailed As Boolean?

    <Fact>
    Public Sub ReadWaitsUntilTheDeviceAnswers()
        Dim ReadSerialNumberObj As New ReadSerialNumberClass({0, &HFA, &H12, &H34, &H56, &H78}, Me.sBus, "guid", Sub(b) Me.bFailed = b)
        Dim oThread As New Threading.Thread(AddressOf ReadSerialNumberObj.Read)
        Call oThread.Start()
        ' After five seconds the read must still be waiting, and the file named by the serial
        ' bytes then answers it.
        Call Threading.Thread.Sleep(5000)
        Assert.True(oThread.IsAlive)
        IO.File.WriteAllText(IO.Path.Combine(Me.sBus, "00FA12345678"), "1.1.5")
        Assert.True(oThread.Join(10000))
        Assert.False(Me.bFailed)
    End Sub

    <Fact>
    Public Sub VerifiedWriteStoresTheBytesAtTheAddress()
        ' Writing {1, 2} at address 3 of a new memory file leaves zeros in bytes 0 to 2.
        Call New UserMemoryAccessClass(frmMain.OpenMemory(Me.sBus, "guid"), 3, New Byte() {1, 2}, True, Sub(b) Me.bFailed = b).Write()
        Assert.False(Me.bFailed)
        Assert.Equal(New Byte() {0, 0, 0, 1, 2}, IO.File.ReadAllBytes(IO.Path.Combine(Me.sBus, "memory")))
    End Sub

    <Fact>
    Public Sub WriteToAMissingBusCallsBackTrue()
        ' The folder does not exist, so the write fails and must report True instead of throwing.
        Call New UserMemoryAccessClass(frmMain.OpenMemory(Me.sBus + "missing", "guid"), 0, New Byte() {1}, False, Sub(b) Me.bFailed = b).Write()
        Assert.True(Me.bFailed)
    End Sub
End Class
