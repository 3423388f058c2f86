// Stands in for the PLC, a device that can't be had here: it answers the "%01#" frames that the
// two mewnet classes send, one frame a carriage return on standard input, from data registers
// DT 0 to 32767 and relay words R 0 to 999 held in memory. stubs/plc-standin.sh runs it behind
// a pty that socat links as COM<n>.
using System.Globalization;
using System.Text;

var dt = new int[32768];
var r = new int[1000];
var input = Console.OpenStandardInput();
var output = Console.OpenStandardOutput();
var frame = new StringBuilder();
int b;
while ((b = input.ReadByte()) >= 0) {
    if (b != '\r') {
        frame.Append((char) b);
        continue;
    }
    output.Write(Encoding.ASCII.GetBytes(Answer(frame.ToString()) + "\r"));
    output.Flush();
    frame.Clear();
}

string Answer(string f) {
    if (f.Length < 9) return Error("42");
    var body = f[..^2];
    if (Bcc(body) != f[^2..]) return Error("40");
    if (!body.StartsWith("%01#")) return Error("42");
    var p = body[7..];
    switch (body[4..7]) {
        case "RDD" when p.Length == 10 && Dec(p[..5], out var s) && Dec(p[5..], out var e) && s <= e:
            if (e >= dt.Length) return Error("61");
            return Reply("RD" + Words(dt, s, e));
        case "WDD" when p.Length >= 10 && Dec(p[..5], out var s) && Dec(p[5..10], out var e) && s <= e
                        && p.Length == 10 + (e - s + 1) * 4:
            if (e >= dt.Length) return Error("61");
            var values = new int[e - s + 1];
            for (var i = 0; i < values.Length; i++) {
                if (!Word(p.Substring(10 + i * 4, 4), out values[i])) return Error("42");
            }
            values.CopyTo(dt, s);
            return Reply("WD");
        case "RCC" when p.Length == 9 && p[0] == 'R' && Dec(p[1..5], out var s) && Dec(p[5..], out var e) && s <= e:
            if (e >= r.Length) return Error("61");
            return Reply("RC" + Words(r, s, e));
        case "WCS" when p.Length == 6:
            return SetBits(p, 1) ? Reply("WC") : Error("42");
        case "WCP" when p.Length > 1 && Dec(p[..1], out var n) && n > 0 && p.Length == 1 + n * 6:
            return SetBits(p[1..], n) ? Reply("WC") : Error("42");
    }
    return Error("42");
}

// Each entry is R, the word as 3 digits, the bit as 1 hex digit and the state 0 or 1. None is set
// unless all of them are well formed.
bool SetBits(string entries, int n) {
    var bits = new List<(int word, int bit, bool on)>();
    for (var i = 0; i < n; i++) {
        var x = entries.Substring(i * 6, 6);
        if (x[0] != 'R' || !Dec(x[1..4], out var word)
            || !int.TryParse(x[4..5], NumberStyles.AllowHexSpecifier, null, out var bit)
            || x[5] is not ('0' or '1')) return false;
        bits.Add((word, bit, x[5] == '1'));
    }
    foreach (var (word, bit, on) in bits) {
        if (on) r[word] |= 1 << bit;
        else r[word] &= ~(1 << bit);
    }
    return true;
}

static bool Dec(string s, out int v) => int.TryParse(s, NumberStyles.None, null, out v);

// A word is 4 hex digits, low byte first: "3412" is 0x1234.
static bool Word(string s, out int v) {
    v = 0;
    if (!int.TryParse(s, NumberStyles.AllowHexSpecifier, null, out var x)) return false;
    v = (x >> 8) | ((x & 0xFF) << 8);
    return true;
}

static string Words(int[] area, int s, int e) {
    var sb = new StringBuilder();
    for (var i = s; i <= e; i++) sb.Append($"{area[i] & 0xFF:X2}{area[i] >> 8 & 0xFF:X2}");
    return sb.ToString();
}

static string Bcc(string s) {
    var bcc = 0;
    foreach (var c in s) bcc ^= c;
    return (bcc & 0xFF).ToString("X2");
}

static string Reply(string data) => Frame("%01$" + data);

static string Error(string code) => Frame("%01!" + code);

static string Frame(string s) => s + Bcc(s);
