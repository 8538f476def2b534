// Stand-in for a line's meter, the device ProtocolJSW polls over a serial line. It opens the device end
// of the line (e.g. a socat pty) and answers each request  STX "R" controlType,dataAddress[,...] ETX CR
// with  STX "D" v1,v2,... ETX : one value per requested dataAddress, in the order requested, each taken
// from the command line.
// Usage: dotnet Meter.dll /tmp/ttyDev0 0340=99.9 0342=99 ...   (dataAddress=value)
using System.Globalization;
using System.Text;

var values = new Dictionary<string, decimal>();
foreach (var arg in args.Skip(1))
{
    var pair = arg.Split('=', 2);
    values[pair[0]] = decimal.Parse(pair[1], CultureInfo.InvariantCulture);
}
using var line = new FileStream(args[0], FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 0);
var request = new StringBuilder();
var inFrame = false;
for (int b; (b = line.ReadByte()) >= 0;)
{
    if (b == 2) { request.Clear(); inFrame = true; }
    else if (b == 3 && inFrame)
    {
        inFrame = false;
        var text = request.ToString();
        if (!text.StartsWith('R')) continue;
        var fields = text.Substring(1).Split(',');
        var addresses = fields.Where((_, i) => i % 2 == 1).ToList();
        var missing = addresses.FirstOrDefault(a => !values.ContainsKey(a));
        if (missing != null) { Console.Error.WriteLine($"no value given for dataAddress {missing}"); continue; }
        var reply = "\u0002D" + string.Join(",", addresses.Select(a => values[a].ToString(CultureInfo.InvariantCulture))) + "\u0003";
        line.Write(Encoding.ASCII.GetBytes(reply));
        line.Flush();
    }
    else if (inFrame) request.Append((char)b);
}
