// Stand-in for the AutoCAD program, not AutoCAD: the console host engine. It opens a drawing, loads the suite
// (core, GARTATRO.Common and Modules/LS.Module.*.dll), registers their [CommandMethod]s and runs commands from
// typed lines, raising the document, command and Idle events around each command.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AcStandIn
{
    public static class AcadHost
    {
        private sealed class RegisteredCommand
        {
            public string Name;
            public MethodInfo Method;
            public CommandFlags Flags;
            public string Group;
            public Action Callback;
        }

        private static readonly Dictionary<string, RegisteredCommand> _commands = new Dictionary<string, RegisteredCommand>(StringComparer.OrdinalIgnoreCase);
        private static readonly Dictionary<Type, object> _commandObjects = new Dictionary<Type, object>();
        private static readonly List<string> _pending = new List<string>();           // sent by SendStringToExecute, typed at the next command prompt
        private static readonly LinkedList<string> _typed = new LinkedList<string>();  // lines typed ahead of the reader
        private static readonly Stack<Queue<object>> _arguments = new Stack<Queue<object>>(); // answers given by Editor.Command
        private static TextReader _reader;
        private static TextWriter _output;
        private static StringBuilder _capture;
        private static bool _atLineStart = true;
        private static bool _echo = true;
        private static bool _started;
        private static bool _cancelled;
        private static string _acadFolder;
        private static int _drawingCount;

        /// <summary>out/acad of this checkout: the folder beside the one holding drabeTia.slnx, walking up from this assembly.</summary>
        public static string AcadFolder
        {
            get
            {
                if (_acadFolder != null) return _acadFolder;
                // CodeBase is where the assembly was built to, even when a test runner shadow-copies it.
                string dir = Path.GetDirectoryName(new Uri(typeof(AcadHost).Assembly.CodeBase).LocalPath);
                for (var d = dir; d != null; d = Path.GetDirectoryName(d))
                {
                    if (File.Exists(Path.Combine(d, "drabeTia.slnx"))) return _acadFolder = Path.Combine(d, "out", "acad");
                }
                return _acadFolder = dir;
            }
        }

        public static Document Document => CoreApp.DocumentManager.MdiActiveDocument;

        /// <summary>True while a command runs.</summary>
        public static bool InCommand { get; private set; }

        /// <summary>True while a command declared with CommandFlags.UsePickSet runs.</summary>
        internal static bool CommandUsesPickSet { get; private set; }

        /// <summary>Names of the registered suite commands.</summary>
        public static IEnumerable<string> CommandNames => _commands.Keys;

        // ================================================================ start

        public static void Start(string acadFolder, TextWriter output = null)
        {
            if (_started) return;
            _started = true;
            _output = output;
            _acadFolder = acadFolder ?? AcadFolder;
            AppDomain.CurrentDomain.AssemblyResolve += ResolveAssembly;
            if (Document == null) NewDrawing();

            LoadAndInitialize(Path.Combine(_acadFolder, "DrabeTia.AcadCore.dll"));
            LoadAndInitialize(Path.Combine(_acadFolder, "GARTATRO.Common.dll"));
            string modules = Path.Combine(_acadFolder, "Modules");
            if (Directory.Exists(modules))
            {
                foreach (var file in Directory.GetFiles(modules, "*.dll")
                             .Where(f => Path.GetFileName(f).StartsWith("LS.Module.", StringComparison.OrdinalIgnoreCase))
                             .OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
                    LoadAndInitialize(file);
            }
            WriteLine(_commands.Count + " commands registered.");
            RaiseIdle();
        }

        /// <summary>A fresh, empty drawing becomes the active document.</summary>
        public static void NewDrawing()
        {
            var manager = CoreApp.DocumentManager;
            var old = manager.MdiActiveDocument;
            var db = new Database(true, false);
            manager.Add(db, "Drawing" + (++_drawingCount) + ".dwg");
            if (old != null) manager.Close(old);
            _pending.Clear();
            _typed.Clear();
        }

        internal static void OpenDrawing(Database db, string name)
        {
            var manager = CoreApp.DocumentManager;
            var old = manager.MdiActiveDocument;
            manager.Add(db, name);
            if (old != null) manager.Close(old);
        }

        private static void LoadAndInitialize(string path)
        {
            if (!File.Exists(path))
            {
                WriteLine("Not found: " + path);
                return;
            }
            Assembly assembly;
            try
            {
                assembly = LoadAssembly(path);
            }
            catch (System.Exception ex)
            {
                WriteLine("Cannot load " + Path.GetFileName(path) + ": " + Describe(ex));
                return;
            }
            WriteLine("Loaded " + assembly.GetName().Name);
            Type[] types;
            try { types = assembly.GetTypes(); }
            catch (ReflectionTypeLoadException ex)
            {
                types = ex.Types.Where(t => t != null).ToArray();
                WriteLine("  " + (ex.Types.Length - types.Length) + " types of " + assembly.GetName().Name + " cannot load: "
                      + ex.LoaderExceptions.FirstOrDefault()?.Message);
            }

            types = types.Where(t => !t.Name.Contains("<")).ToArray(); // compiler-made closures hold no commands
            var usable = new List<Type>();
            foreach (var type in types)
            {
                bool isApp;
                try { isApp = typeof(IExtensionApplication).IsAssignableFrom(type) && !type.IsAbstract && !type.IsInterface; }
                catch (System.Exception ex)
                {
                    WriteLine("  " + type.FullName + " cannot load (its Initialize and commands cannot run): " + Describe(ex));
                    continue;
                }
                usable.Add(type);
                if (!isApp) continue;
                try
                {
                    var app = (IExtensionApplication)Activator.CreateInstance(type);
                    app.Initialize();
                }
                catch (System.Exception ex)
                {
                    WriteLine("  " + type.FullName + ".Initialize failed: " + Describe(ex));
                }
            }

            var commandClasses = assembly.GetCustomAttributes(typeof(CommandClassAttribute), false).Cast<CommandClassAttribute>().Select(a => a.Type).ToList();
            foreach (var type in commandClasses.Count > 0 ? commandClasses.Where(usable.Contains).ToList() : usable)
                RegisterCommands(type);
        }

        private static void RegisterCommands(Type type)
        {
            MethodInfo[] methods;
            try { methods = type.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static | BindingFlags.DeclaredOnly); }
            catch (System.Exception ex)
            {
                WriteLine("  cannot read the commands of " + type.FullName + ": " + Describe(ex));
                return;
            }
            foreach (var method in methods)
            {
                object[] attrs;
                try { attrs = method.GetCustomAttributes(typeof(CommandMethodAttribute), false); }
                catch { continue; }
                foreach (CommandMethodAttribute attr in attrs)
                {
                    if (string.IsNullOrEmpty(attr.GlobalName)) continue;
                    if (_commands.TryGetValue(attr.GlobalName, out var first))
                    {
                        WriteLine("  command " + attr.GlobalName + " declared again in " + type.FullName + "." + method.Name
                              + "; the first (" + (first.Method == null ? first.Group : first.Method.DeclaringType.FullName + "." + first.Method.Name) + ") is kept");
                        continue;
                    }
                    _commands[attr.GlobalName] = new RegisteredCommand { Name = attr.GlobalName, Method = method, Flags = attr.Flags };
                }
            }
        }

        /// <summary>A command added at run time (Internal.Utils.AddCommand); a name that is already a command is refused.</summary>
        internal static void AddCommand(string group, string name, CommandFlags flags, Action callback)
        {
            if (string.IsNullOrWhiteSpace(name)) throw new ArgumentException("A command needs a name.", nameof(name));
            if (_commands.ContainsKey(name) || BuiltIns.Find(name) != null)
                throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, "Command " + name + " exists.");
            _commands[name] = new RegisteredCommand { Name = name, Flags = flags, Group = group, Callback = callback };
        }

        internal static void RemoveCommand(string group, string name)
        {
            if (name != null && _commands.TryGetValue(name, out var command) && command.Callback != null
                && string.Equals(command.Group, group, StringComparison.OrdinalIgnoreCase))
                _commands.Remove(name);
        }

        /// <summary>Reuses an assembly of the same simple name that is already loaded, then one the application would
        /// load by that name (a test's own copy), so each assembly is loaded once; else loads the file.</summary>
        private static Assembly LoadAssembly(string path)
        {
            var name = AssemblyName.GetAssemblyName(path);
            var loaded = FindLoaded(name.Name);
            if (loaded != null) return loaded;
            try { return Assembly.Load(name); }
            catch (FileNotFoundException) { return Assembly.LoadFrom(path); }
        }

        private static Assembly FindLoaded(string simpleName)
            => AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => string.Equals(a.GetName().Name, simpleName, StringComparison.OrdinalIgnoreCase));

        private static Assembly ResolveAssembly(object sender, ResolveEventArgs args)
        {
            string name = new AssemblyName(args.Name).Name;
            var loaded = FindLoaded(name);
            if (loaded != null) return loaded;
            foreach (var dir in new[] { _acadFolder, Path.Combine(_acadFolder ?? "", "Modules") })
            {
                if (dir == null || !Directory.Exists(dir)) continue;
                var file = Directory.GetFiles(dir, "*.dll").FirstOrDefault(f =>
                    string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase));
                if (file != null)
                {
                    try { return Assembly.LoadFrom(file); } catch { }
                }
            }
            return null;
        }

        // ================================================================ running

        /// <summary>Runs the lines of the script as typed and returns what was printed meanwhile.</summary>
        public static string Run(string script)
        {
            var previous = _capture;
            _capture = new StringBuilder();
            try
            {
                RunReader(new StringReader(script ?? ""));
                return _capture.ToString();
            }
            finally
            {
                previous?.Append(_capture);
                _capture = previous;
            }
        }

        /// <summary>Runs commands from the reader until it ends (the console: standard input or a script file).
        /// Lines read are echoed after their prompts unless the terminal already shows them (echo false).</summary>
        public static void RunReader(TextReader reader, bool echo = true)
        {
            var previousReader = _reader;
            bool previousEcho = _echo;
            _reader = reader;
            _echo = echo;
            try
            {
                while (true)
                {
                    foreach (var line in _pending) _typed.AddLast(line);
                    _pending.Clear();
                    LineStart();
                    Write("Command: ");
                    object answer = NextInput();
                    if (answer == null)
                    {
                        Write("\n");
                        break;
                    }
                    string name = Convert.ToString(answer, CultureInfo.InvariantCulture).Trim();
                    EchoLine(answer, name);
                    if (name.Length == 0 || Editor.IsCancel(name)) continue;
                    Execute(name);
                }
            }
            finally
            {
                _reader = previousReader;
                _echo = previousEcho;
            }
        }

        /// <summary>Runs a command typed at the command prompt, with the lock, command and Idle events around it.</summary>
        private static void Execute(string typedName)
        {
            string name = typedName.TrimStart('_', '.', '-', '\'');
            var builtIn = BuiltIns.Find(name);
            RegisteredCommand command = null;
            if (builtIn == null && !_commands.TryGetValue(name, out command))
            {
                Write("Unknown command \"" + typedName.ToUpperInvariant() + "\".\n");
                return;
            }
            string globalName = builtIn != null ? name.ToUpperInvariant() : command.Name;
            var doc = Document;
            var manager = CoreApp.DocumentManager;
            if (command == null || (command.Flags & CommandFlags.UsePickSet) == 0)
            {
                if (!string.Equals(globalName, "SELECT", StringComparison.OrdinalIgnoreCase)) doc.Editor.ClearImpliedSelection();
            }
            if (manager.RaiseLockModeChanged(doc, DocumentLockMode.NotLocked, DocumentLockMode.Write, globalName))
            {
                LineStart();
                Write("*Command " + globalName + " vetoed*\n");
                RaiseIdle();
                return;
            }
            InCommand = true;
            CommandUsesPickSet = command != null && (command.Flags & CommandFlags.UsePickSet) != 0;
            _cancelled = false;
            bool failed = false;
            SystemVariables.SetCommandName(globalName);
            try
            {
                doc.RaiseCommandWillStart(globalName);
                if (builtIn != null) builtIn();
                else Invoke(command);
            }
            catch (System.Exception ex)
            {
                failed = true;
                LineStart();
                Write("; error in " + globalName + ": " + Describe(ex) + "\n");
            }
            finally
            {
                InCommand = false;
                CommandUsesPickSet = false;
                SystemVariables.SetCommandName("");
            }
            try
            {
                if (failed) doc.RaiseCommandFailed(globalName);
                else if (_cancelled) doc.RaiseCommandCancelled(globalName);
                else doc.RaiseCommandEnded(globalName);
                manager.RaiseLockModeChanged(doc, DocumentLockMode.Write, DocumentLockMode.NotLocked, "#" + globalName);
            }
            catch (System.Exception ex)
            {
                LineStart();
                Write("; error after " + globalName + ": " + Describe(ex) + "\n");
            }
            RaiseIdle();
        }

        private static void Invoke(RegisteredCommand command)
        {
            if (command.Callback != null)
            {
                command.Callback();
                return;
            }
            object target = null;
            if (!command.Method.IsStatic)
            {
                var type = command.Method.DeclaringType;
                if (!_commandObjects.TryGetValue(type, out target))
                {
                    target = Activator.CreateInstance(type);
                    _commandObjects[type] = target;
                }
            }
            command.Method.Invoke(target, null);
        }

        private static void RaiseIdle()
        {
            try { CoreApp.RaiseIdle(); }
            catch (System.Exception ex)
            {
                LineStart();
                Write("; error in an Idle handler: " + Describe(ex) + "\n");
            }
        }

        /// <summary>Editor.Command: runs the host command that the first argument names, answering its prompts with the others.
        /// A suite command is queued to run after the current one.</summary>
        internal static void RunCommandArguments(object[] arguments)
        {
            if (arguments == null || arguments.Length == 0) return;
            string name = Convert.ToString(arguments[0], CultureInfo.InvariantCulture).Trim().TrimStart('_', '.', '-', '\'');
            var builtIn = BuiltIns.Find(name);
            if (builtIn == null)
            {
                if (_commands.ContainsKey(name)) SendString(string.Join(" ", arguments.Select(a => Convert.ToString(a, CultureInfo.InvariantCulture))) + "\n");
                else Write("Unknown command \"" + name.ToUpperInvariant() + "\".\n");
                return;
            }
            _arguments.Push(new Queue<object>(arguments.Skip(1)));
            try
            {
                LineStart();
                Write("Command: " + name.ToUpperInvariant() + "\n");
                builtIn();
            }
            finally
            {
                _arguments.Pop();
            }
        }

        /// <summary>Document.SendStringToExecute: the string is typed at the next command prompt. "\x03" (cancel) is dropped;
        /// a space, newline or ";" ends each answer, as on the command line, except inside double quotes.</summary>
        internal static void SendString(string text)
        {
            if (string.IsNullOrEmpty(text)) return;
            text = text.Replace("\x03", "").Replace("\r\n", "\n").Replace('\r', '\n');
            var current = new StringBuilder();
            bool quoted = false;
            foreach (char c in text)
            {
                if (c == '"') { quoted = !quoted; continue; }
                if (!quoted && (c == ' ' || c == '\n' || c == ';'))
                {
                    _pending.Add(current.ToString());
                    current.Clear();
                    continue;
                }
                current.Append(c);
            }
            if (current.Length > 0) _pending.Add(current.ToString());
        }

        // ================================================================ input and output

        /// <summary>Prints the prompt and reads its answer: a line (string) or a value given by Editor.Command.
        /// Null when the input has ended (taken as a cancel).</summary>
        internal static object ReadAnswer(string prompt)
        {
            LineStart();
            Write(prompt);
            object answer = NextInput();
            EchoLine(answer, answer == null ? "*cancel*" : Echo(answer));
            if (Editor.IsCancel(answer)) _cancelled = true;
            return answer;
        }

        /// <summary>Ends the prompt's line with the answer; a line typed on the console is already shown there.</summary>
        private static void EchoLine(object answer, string text)
        {
            bool typed = _lastFromReader;
            if (_echo || !typed) Write(text + "\n");
            else _atLineStart = true;
        }

        private static bool _lastFromReader;

        private static object NextInput()
        {
            if (_arguments.Count > 0)
            {
                var args = _arguments.Peek();
                _lastFromReader = false;
                return args.Count > 0 ? args.Dequeue() : null;
            }
            if (_typed.Count > 0)
            {
                string line = _typed.First.Value;
                _typed.RemoveFirst();
                _lastFromReader = false;
                return line;
            }
            string read = _reader?.ReadLine();
            _lastFromReader = read != null;
            return read?.TrimEnd('\r');
        }

        private static string Echo(object answer)
        {
            switch (answer)
            {
                case string s: return s;
                case SelectionSet ss: return "(" + ss.Count + " objects)";
                case Point3d p: return FormatPoint(p);
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                default: return Convert.ToString(answer, CultureInfo.InvariantCulture);
            }
        }

        private static readonly object _writeLock = new object();

        /// <summary>Prints to the host's output and to what Run returns (messages may come from other threads).</summary>
        internal static void Write(string text)
        {
            if (string.IsNullOrEmpty(text)) return;
            lock (_writeLock)
            {
                _capture?.Append(text);
                _output?.Write(text);
                _output?.Flush();
                _atLineStart = text.EndsWith("\n");
            }
        }

        /// <summary>The text on a line of its own.</summary>
        internal static void WriteLine(string text)
        {
            LineStart();
            Write(text + "\n");
        }

        private static void LineStart()
        {
            if (!_atLineStart) Write("\n");
        }

        internal static string Describe(System.Exception ex)
        {
            while ((ex is TargetInvocationException || ex is TypeInitializationException) && ex.InnerException != null) ex = ex.InnerException;
            return ex.GetType().Name + ": " + ex.Message;
        }

        internal static bool TryParsePoint(string text, out Point3d point)
        {
            point = Point3d.Origin;
            var parts = text.Split(',');
            if (parts.Length < 2 || parts.Length > 3) return false;
            var values = new double[3];
            for (int i = 0; i < parts.Length; i++)
            {
                if (!double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out values[i])) return false;
            }
            point = new Point3d(values[0], values[1], values[2]);
            return true;
        }

        internal static string FormatPoint(Point3d p)
            => Num(p.X) + "," + Num(p.Y) + (p.Z == 0 ? "" : "," + Num(p.Z));

        internal static string Num(double v) => Math.Round(v, 4).ToString("0.####", CultureInfo.InvariantCulture);
    }
}
