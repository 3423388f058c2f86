using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;

namespace VB2010_MEWNET_Protocol.Tests {
    /// <summary>
    /// A process of the tests' own that links a pty as COM&lt;n&gt; in the working folder and stops
    /// when its standard input closes: the stand-in through its script, or a bare socat whose
    /// standard input and output are the pty's other end, for replies that the stand-in never gives.
    /// </summary>
    public class Pty : IDisposable {
        readonly Process _proc;

        public Pty(int port, params string[] args) {
            _proc = Process.Start(new ProcessStartInfo(args[0], args.Skip(1)) {
                RedirectStandardInput = true, RedirectStandardOutput = true
            });
            var sw = Stopwatch.StartNew();
            while (!File.Exists("COM" + port)) {
                if (sw.Elapsed.TotalSeconds > 60) throw new TimeoutException("COM" + port);
                Thread.Sleep(100);
            }
        }

        /// <summary>Reads the next frame up to its carriage return, and answers it unless reply is null.</summary>
        public void Answer(string reply) {
            while (_proc.StandardOutput.Read() != '\r') { }
            if (reply == null) return;
            _proc.StandardInput.Write(reply + "\r");
            _proc.StandardInput.Flush();
        }

        public void Dispose() {
            _proc.StandardInput.Close();
            _proc.WaitForExit();
        }
    }

    public class StandIn : Pty {
        public const int Port = 21;

        public StandIn() : base(Port, "bash", Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/plc-standin.sh"),
            Port.ToString(), "cat") { }
    }

    public class Peer : Pty {
        public const int Port = 22;

        public Peer() : base(Port, "socat", "pty,link=COM" + Port + ",raw,echo=0", "STDIO") { }
    }
}
