// Stand-in for the AutoCAD program, not AutoCAD: the console host. It starts the suite from the exe's folder and runs
// the commands typed on standard input, or the lines of the script file given as argument.
using System;
using System.IO;
using AcStandIn;

namespace AcStandInHost
{
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length > 0 && !File.Exists(args[0]))
            {
                Console.Error.WriteLine("Script not found: " + args[0]);
                return 1;
            }
            string folder = Path.GetDirectoryName(typeof(Program).Assembly.Location);
            AcadHost.Start(folder, Console.Out);
            if (args.Length > 0)
            {
                using (var script = new StreamReader(args[0]))
                {
                    AcadHost.RunReader(script);
                }
            }
            else
            {
                AcadHost.RunReader(Console.In, Console.IsInputRedirected);
            }
            return 0;
        }
    }
}
