/*
 * Main builds a PrintPlugin with a two-rate SearchTrace and calls it through IPlugin, so Execute
 * prints the CIO, offline flag and trace.
 */
using System;
using LANNOTRA;

// An add-on that prints what the host hands it.
class PrintPlugin : IPlugin
{
    public SearchTrace Trace;

    public void Execute(CIO io, bool ifOffline)
    {
        // Trace must be set before this call; the sample prints baud "9600,19200" and protocol
        // "1".
        Console.WriteLine("io: {0}, offline: {1}, baud: {2}, protocol: {3}, n81: {4}", io, ifOffline,
            string.Join(",", Trace.baud), string.Join(",", Trace.protocol), Trace.n81);
    }

    static void Main()
    {
        IPlugin plugin = new PrintPlugin { Trace = new SearchTrace { baud = new short[] { 9600, 19200 }, protocol = new short[] { 1 }, n81 = true } };
        plugin.Execute(new CIO(), false);
    }
}
