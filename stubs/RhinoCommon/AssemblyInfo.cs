// Stand-in for RhinoCommon (the Rhino API), not Rhino: assembly identity. The version is the release the plug-in's
// system-requirement check compares with (same major version, at least the same minor version).
using System.Reflection;
using System.Runtime.InteropServices;

[assembly: AssemblyTitle("RhinoCommon stand-in")]
[assembly: AssemblyDescription("Stand-in for RhinoCommon: an in-memory document and console host, not Rhino.")]
[assembly: AssemblyVersion("8.0.0.0")]
[assembly: AssemblyFileVersion("8.0.0.0")]
[assembly: ComVisible(false)]
