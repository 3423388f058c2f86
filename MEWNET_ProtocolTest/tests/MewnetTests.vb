' One test a job of mewnet, each through its public calls against the stand-in.
Public Class JobTests
    Implements IClassFixture(Of StandIn), IDisposable

    Private ReadOnly plc As New mewnet()

    Public Sub New(standIn As StandIn)
        plc.Serial_Open(StandIn.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        plc.Serial_Close()
    End Sub

    <Fact>
    Public Sub OpenCloseAndVer()
        plc.mbk_dt_out(7, 10, 4)
        plc.Serial_Close()
        plc.Serial_Open(StandIn.Port)
        Assert.Equal(7, plc.mbk_dt_in(10, 4))
        Assert.Equal("1.01", plc.Ver())
    End Sub

    <Fact>
    Public Sub DataRegisterSizes()
        plc.mbk_dt_out(&H1234, 20, 1)
        Assert.Equal(&H1234, plc.mbk_dt_in(20, 1))
        plc.mbk_dt_out(&HFFFF, 21, 2)
        Assert.Equal(-1, plc.mbk_dt_in(21, 2))
        Assert.Equal(65535, plc.mbk_dt_in(21, 4))
        plc.mbk_dt_out(&H12345678, 22, 8)
        Assert.Equal(&H12345678, plc.mbk_dt_in(22, 8))
        Assert.Equal(&H1234, plc.mbk_dt_in(23, 4))
    End Sub

    <Fact>
    Public Sub Text()
        plc.mbk_write_str("ABCD", 30)
        Assert.Equal("ABCD", plc.mbk_read_str(30))
        plc.mbk_write_str("XYZ", 30)
        Assert.Equal("XYZ", plc.mbk_read_str(30))
    End Sub

    <Fact>
    Public Sub Blocks()
        Dim words() As Integer = {1, &HFFFF, &H1234}
        Dim got(2) As Integer
        plc.mbk_bulkwrite(40, 3, 2, words)
        plc.mbk_bulkread(40, 3, 2, got)
        Assert.Equal(New Integer() {1, -1, &H1234}, got)
        Dim longs() As Integer = {&H12345678, -2}
        Dim gotLongs(1) As Integer
        plc.mbk_bulkwrite(50, 2, 8, longs)
        plc.mbk_bulkread(50, 2, 8, gotLongs)
        Assert.Equal(longs, gotLongs)
        Assert.Equal(&H5678, plc.mbk_dt_in(50, 4))
    End Sub

    <Fact>
    Public Sub IoPoints()
        plc.mbk_io_on(70403)
        plc.mbk_io_on(70415)
        Assert.Equal(1, plc.mbk_io_sw(70403))
        plc.mbk_io_off(70403)
        Assert.Equal(0, plc.mbk_io_sw(70403))
        Assert.Equal(1, plc.mbk_io_sw(70415))
    End Sub

    <Fact>
    Public Sub IoWords()
        plc.mbk_io_out(&H1234, 70400, 4)
        plc.mbk_io_out(&HFFFF, 70800, 2)
        Assert.Equal(&H1234, plc.mbk_io_in(70400, 4))
        Assert.Equal(-1, plc.mbk_io_in(70800, 2))
        Assert.Equal(&H1234, plc.mbk_dt_in(7904, 4))
    End Sub

    <Fact>
    Public Sub InternalRelays()
        plc.rio_on(3)
        plc.rio_on(12)
        Assert.Equal(1, plc.rio_sw(3))
        Assert.Equal(&H1008, plc.rio_in(0, 4))
        Assert.Equal(&H10, plc.rio_in(1, 1))
        plc.rio_off(3)
        Assert.Equal(0, plc.rio_sw(3))
        Assert.Equal(1, plc.rio_sw(12))
        plc.rio_out(&HA5, 5, 1)
        Assert.Equal(&HA5, plc.rio_in(5, 1))
        plc.rio_out(&H12345678, 8, 8)
        Assert.Equal(&H12345678, plc.rio_in(8, 8))
        plc.rio_out(&H12345678, 1796, 8)
        Assert.Equal(&H12345678, plc.rio_in(1796, 8))
    End Sub

    <Fact>
    Public Sub ExternalRelays()
        plc.mio_on(-1)
        plc.mio_on(-16)
        Assert.Equal(1, plc.mio_sw(-16))
        Assert.Equal(&H8001, plc.mio_in(-1, 4))
        Assert.Equal(&H80, plc.mio_in(-2, 1))
        plc.mio_off(-1)
        Assert.Equal(0, plc.mio_sw(-1))
        plc.mio_out(&H5A, -5, 1)
        Assert.Equal(&H5A, plc.mio_in(-5, 1))
    End Sub

    <Fact>
    Public Sub DeviceErrorReply()
        Dim ex = Assert.Throws(Of ApplicationException)(Function() plc.mbk_dt_in(40000, 4))
        Assert.EndsWith("-97", ex.Message)
        Assert.Throws(Of ApplicationException)(Sub() plc.mbk_dt_out(1, 40000, 4))
        Assert.Equal(2, plc.ExceptionCount_Res)
    End Sub
End Class

' The error paths that need a reply the stand-in never gives, or no port at all.
Public Class ErrorPathTests
    Implements IClassFixture(Of Peer), IDisposable

    Private ReadOnly plc As New mewnet()
    Private ReadOnly peer As Peer

    Public Sub New(peer As Peer)
        Me.peer = peer
        plc.Serial_Open(Peer.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        plc.Serial_Close()
    End Sub

    <Fact>
    Public Sub WrongChecksum()
        Dim reading = Task.Run(Function() plc.mbk_dt_in(0, 4))
        peer.Answer("%01$RD000000")
        Dim ex = Assert.Throws(Of ApplicationException)(Function() reading.GetAwaiter().GetResult())
        Assert.EndsWith("-2", ex.Message)
        Assert.Equal(1, plc.ExceptionCount_Bcc)
    End Sub

    <Fact>
    Public Sub NoReply()
        Dim reading = Task.Run(Function() plc.mbk_dt_in(0, 4))
        peer.Answer(Nothing)
        Assert.Throws(Of TimeoutException)(Function() reading.GetAwaiter().GetResult())
        Dim writing = Task.Run(Sub() plc.mbk_dt_out(1, 0, 4))
        peer.Answer(Nothing)
        Assert.Throws(Of TimeoutException)(Sub() writing.GetAwaiter().GetResult())
        Assert.Equal(2, plc.ExceptionCount_Tmout)
    End Sub

    <Fact>
    Public Sub OddAddressWithWiderSize()
        Assert.EndsWith("-3", Assert.Throws(Of ApplicationException)(Function() plc.rio_in(1, 4)).Message)
        Assert.EndsWith("-3", Assert.Throws(Of ApplicationException)(Function() plc.mio_in(-2, 2)).Message)
    End Sub

    <Fact>
    Public Sub OpenAndCloseFailures()
        Dim other As New mewnet()
        Assert.Throws(Of Exception)(Sub() other.Serial_Close())
        Assert.Throws(Of Exception)(Sub() other.Serial_Open(99))
        Assert.Equal(2, other.ExceptionCount_Misc)
    End Sub
End Class
