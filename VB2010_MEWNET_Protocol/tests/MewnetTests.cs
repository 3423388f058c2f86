using System;
using System.Threading.Tasks;
using Xunit;

namespace VB2010_MEWNET_Protocol.Tests {
    /// <summary>One test a job of mewnet, each through its public calls against the stand-in.</summary>
    public class JobTests : IClassFixture<StandIn>, IDisposable {
        readonly mewnet plc = new mewnet();

        public JobTests(StandIn standIn) {
            plc.Serial_Open(StandIn.Port);
        }

        public void Dispose() {
            plc.Serial_Close();
        }

        [Fact]
        public void OpenAndClose() {
            plc.mbk_dt_out(7, 10, 4);
            plc.Serial_Close();
            plc.Serial_Open(StandIn.Port);
            Assert.Equal(7, plc.mbk_dt_in(10, 4));
        }

        [Fact]
        public void DataRegisterSizes() {
            plc.mbk_dt_out(0x1234, 20, 1);
            Assert.Equal(0x1234, plc.mbk_dt_in(20, 1));
            plc.mbk_dt_out(0xFFFF, 21, 2);
            Assert.Equal(-1, plc.mbk_dt_in(21, 2));
            Assert.Equal(65535, plc.mbk_dt_in(21, 4));
            plc.mbk_dt_out(0x12345678, 22, 8);
            Assert.Equal(0x12345678, plc.mbk_dt_in(22, 8));
            Assert.Equal(0x1234, plc.mbk_dt_in(23, 4));
        }

        [Fact]
        public void Text() {
            plc.mbk_write_str("ABCD", 30);
            Assert.Equal("ABCD", plc.mbk_read_str(30));
            plc.mbk_write_str("XYZ", 30);
            Assert.Equal("XYZ", plc.mbk_read_str(30));
        }

        [Fact]
        public void Blocks() {
            int[] words = { 1, 0xFFFF, 0x1234 }, got = new int[3];
            plc.mbk_bulkwrite(40, 3, 2, ref words);
            plc.mbk_bulkread(40, 3, 2, ref got);
            Assert.Equal(new[] { 1, -1, 0x1234 }, got);
            int[] longs = { 0x12345678, -2 }, gotLongs = new int[2];
            plc.mbk_bulkwrite(50, 2, 8, ref longs);
            plc.mbk_bulkread(50, 2, 8, ref gotLongs);
            Assert.Equal(longs, gotLongs);
            Assert.Equal(0x5678, plc.mbk_dt_in(50, 4));
        }

        [Fact]
        public void IoPoints() {
            plc.mbk_io_on(70403);
            plc.mbk_io_on(70415);
            Assert.Equal(1, plc.mbk_io_sw(70403));
            plc.mbk_io_off(70403);
            Assert.Equal(0, plc.mbk_io_sw(70403));
            Assert.Equal(1, plc.mbk_io_sw(70415));
        }

        [Fact]
        public void IoWords() {
            plc.mbk_io_out(0x1234, 70400, 4);
            plc.mbk_io_out(0xFFFF, 70800, 2);
            Assert.Equal(0x1234, plc.mbk_io_in(70400, 4));
            Assert.Equal(-1, plc.mbk_io_in(70800, 2));
            Assert.Equal(0x1234, plc.mbk_dt_in(7904, 4));
        }

        [Fact]
        public void InternalRelays() {
            plc.rio_on(3);
            plc.rio_on(12);
            Assert.Equal(1, plc.rio_sw(3));
            Assert.Equal(0x1008, plc.rio_in(0, 4));
            Assert.Equal(0x10, plc.rio_in(1, 1));
            plc.rio_off(3);
            Assert.Equal(0, plc.rio_sw(3));
            Assert.Equal(1, plc.rio_sw(12));
            plc.rio_on(14384);
            Assert.Equal(0x10000, plc.rio_in(1796, 8));
        }

        [Fact]
        public void ExternalRelays() {
            plc.mio_on(-1);
            plc.mio_on(-16);
            Assert.Equal(1, plc.mio_sw(-16));
            Assert.Equal(0x8001, plc.mio_in(-1, 4));
            Assert.Equal(0x80, plc.mio_in(-2, 1));
            plc.mio_off(-1);
            Assert.Equal(0, plc.mio_sw(-1));
        }

        [Fact]
        public void DeviceErrorReply() {
            var ex = Assert.Throws<ApplicationException>(() => plc.mbk_dt_in(40000, 4));
            Assert.EndsWith("-97", ex.Message);
            Assert.Throws<ApplicationException>(() => plc.mbk_dt_out(1, 40000, 4));
            Assert.Equal(2, plc.ExceptionCount_Res);
        }
    }

    /// <summary>The error paths that need a reply the stand-in never gives, or no port at all.</summary>
    public class ErrorPathTests : IClassFixture<Peer>, IDisposable {
        readonly mewnet plc = new mewnet();
        readonly Peer peer;

        public ErrorPathTests(Peer peer) {
            this.peer = peer;
            plc.Serial_Open(Peer.Port);
        }

        public void Dispose() {
            plc.Serial_Close();
        }

        [Fact]
        public void WrongChecksum() {
            var reading = Task.Run(() => plc.mbk_dt_in(0, 4));
            peer.Answer("%01$RD000000");
            var ex = Assert.Throws<ApplicationException>(() => reading.GetAwaiter().GetResult());
            Assert.EndsWith("-2", ex.Message);
            Assert.Equal(1, plc.ExceptionCount_Bcc);
        }

        [Fact]
        public void NoReply() {
            var reading = Task.Run(() => plc.mbk_dt_in(0, 4));
            peer.Answer(null);
            Assert.Throws<TimeoutException>(() => reading.GetAwaiter().GetResult());
            var writing = Task.Run(() => plc.mbk_dt_out(1, 0, 4));
            peer.Answer(null);
            Assert.Throws<TimeoutException>(() => writing.GetAwaiter().GetResult());
            var relay = Task.Run(() => plc.rio_sw(0));
            peer.Answer(null);
            Assert.Throws<TimeoutException>(() => relay.GetAwaiter().GetResult());
            Assert.Equal(3, plc.ExceptionCount_Tmout);
        }

        [Fact]
        public void ShortRelayReply() {
            var relay = Task.Run(() => plc.rio_sw(0));
            peer.Answer("%01$RC11");
            Assert.Throws<Exception>(() => relay.GetAwaiter().GetResult());
            relay = Task.Run(() => plc.mio_sw(-1));
            peer.Answer("%01$RC11");
            Assert.Throws<Exception>(() => relay.GetAwaiter().GetResult());
            Assert.Equal(2, plc.ExceptionCount_Misc);
        }

        [Fact]
        public void OddAddressWithWiderSize() {
            Assert.EndsWith("-3", Assert.Throws<ApplicationException>(() => plc.rio_in(1, 4)).Message);
            Assert.EndsWith("-3", Assert.Throws<ApplicationException>(() => plc.mio_in(-2, 2)).Message);
        }

        [Fact]
        public void OpenAndCloseFailures() {
            var other = new mewnet();
            Assert.StartsWith("Serial_Close", Assert.Throws<Exception>(() => other.Serial_Close()).Message);
            Assert.Throws<Exception>(() => other.Serial_Open(99));
            Assert.Equal(2, other.ExceptionCount_Misc);
        }
    }
}
