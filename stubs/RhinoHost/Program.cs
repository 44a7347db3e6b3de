// Stand-in for the Rhino program, not Rhino: a console that loads the plug-in and runs its commands from typed input.
// Usage: mono out/rhino/RhinoHost.exe [--plugin <assembly>] [script file]   (no script file: standard input)
using System;
using System.IO;
using RhinoStandIn;

namespace RhinoHostConsole
{
    internal static class Program
    {
        static int Main(string[] args)
        {
            string plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "drabeTia.dll"), script = null;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--plugin" && i + 1 < args.Length) plugin = args[++i];
                else if (args[i] == "--no-plugin") plugin = null;
                else if (args[i] == "--help" || args[i] == "-h")
                {
                    Console.WriteLine("RhinoHost [--plugin <assembly> | --no-plugin] [script file]: a console standing in for Rhino.");
                    Console.WriteLine("Lines: a command name (leading '-' runs it scripted, '_' is ignored), then its answers:");
                    Console.WriteLine("x,y[,z] points, numbers, option names (Name=value), #<guid> ids, all, w/c x,y x,y windows, '' for Enter, *cancel*.");
                    return 0;
                }
                else script = args[i];
            }
            if (plugin != null && !File.Exists(plugin)) { Console.Error.WriteLine("Plug-in not found: " + plugin); plugin = null; }
            RhinoHost.Start(plugin, Console.Out);
            if (script != null)
                using (var r = new StreamReader(script)) RhinoHost.RunReader(r);
            else RhinoHost.RunReader(Console.In);
            RhinoHost.Shutdown();
            return 0;
        }
    }
}
