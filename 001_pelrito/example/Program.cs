/*
 * Converts a command-line latitude and longitude, at zero altitude, to grid E, N, Z and prints
 * them; exit code 2 means too few arguments, 1 a refused grid or conversion.
 */
using System;
using System.Globalization;

// Prints grid E, N, Z for a latitude and longitude: UKCoordExample <grid 1|2|3> <lat> <lng> [shift file]
class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 3)
        {
            Console.Error.WriteLine("usage: UKCoordExample <grid 1|2|3> <lat> <lng> [shift file]");
            return 2;
        }
        // Invariant culture keeps '.' as the decimal separator for both parsing and printing.
        var ci = CultureInfo.InvariantCulture;
        var sys = new pelrito.UKCoordSys();
        double e, n, z;
        if (!sys.SetCoordSystem(int.Parse(args[0]), args.Length > 3 ? args[3] : "")
            || !sys.LatLngAltToENZ(double.Parse(args[1], ci), double.Parse(args[2], ci), 0, out e, out n, out z))
        {
            Console.Error.WriteLine("refused: grid " + args[0]);
            return 1;
        }
        Console.WriteLine(string.Format(ci, "E={0:0.000} N={1:0.000} Z={2:0.000}", e, n, z));
        return 0;
    }
}
