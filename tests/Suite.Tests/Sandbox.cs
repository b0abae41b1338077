using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;

namespace Suite.Tests
{
    /// <summary>A stand-in machine for one test: a sandbox folder that stubs/start runs the suite's programs in.</summary>
    public sealed class Sandbox : IDisposable
    {
        /// <summary>
        /// Static initializers run in textual order, and Bin is computed from Root, so Root must
        /// stay declared first.
        /// </summary>
        public static readonly string Root = FindRoot();
        public static readonly string Bin = Path.Combine(Root, "bin");
        public readonly string Dir;

        public Sandbox()
        {
            // A GUID in the name, formatted without dashes, keeps parallel tests from sharing a
            // folder.
            Dir = Path.Combine(Path.GetTempPath(), "suite-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Dir);
        }

        /// <summary>
        /// Backslashes become slashes so Windows-style relative paths name the same file. For
        /// example, a\b.txt gives Dir/a/b.txt.
        /// </summary>
        public string this[string relative] => Path.Combine(Dir, relative.Replace('\\', '/'));

        /// <summary>Runs a program of bin/ (or any path) through the start script; returns its exit code and output.</summary>
        public (int Code, string Output) Run(string program, params string[] args) => Start(program, args).Wait();

        public Started Start(string program, params string[] args)
        {
            // Both output streams are redirected into one buffer, so Output shows them interleaved
            // in arrival order.
            var psi = new ProcessStartInfo("bash") { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            // Each word is single-quoted by Quote, so bash hands the script, the program and every
            // argument through unchanged, spaces included.
            psi.Arguments = string.Join(" ", new[] { Path.Combine(Root, "stubs", "start"), program }.Concat(args).Select(Quote));
            psi.EnvironmentVariables["SANDBOX"] = Dir;
            var output = new StringBuilder();
            var p = new Process { StartInfo = psi };
            // The handlers can run on other threads, so the buffer is locked. A null Data marks
            // the end of a stream and is dropped.
            p.OutputDataReceived += (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            p.ErrorDataReceived += (s, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            p.Start();
            // The asynchronous reads may only begin after Start. They keep draining the pipes so a
            // program with much output cannot block.
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            return new Started(p, output);
        }

        /// <summary>Seeds the sandbox's registry from the text of a .reg file.</summary>
        public void Import(string regText)
        {
            string file = this["seed.reg"];
            File.WriteAllText(file, regText);
            var r = Run(Path.Combine(Bin, "reg.exe"), "import", file);
            if (r.Code != 0) throw new Exception(r.Output);
        }

        /// <summary>A registry value of the sandbox, or null.</summary>
        public string Reg(string key, string name)
        {
            var r = Run(Path.Combine(Bin, "reg.exe"), "query", key, "/v", name);
            // Any non-zero exit, such as for a missing key or value, yields null.
            if (r.Code != 0) return null;
            // First throws if no line begins with the name followed by a space.
            string line = r.Output.Split('\n').First(l => l.Trim().StartsWith(name + " "));
            // Fields are separated by four spaces, and the limit of three keeps later runs of
            // spaces inside the data. For example, "Path    REG_SZ    /tmp/x/" splits into name,
            // type and "/tmp/x/". A line with no data field gives an empty string.
            string[] parts = line.Trim().Split(new[] { "    " }, 3, StringSplitOptions.None);
            return parts.Length > 2 ? parts[2].TrimEnd('\r') : "";
        }

        public string Write(string relative, string text)
        {
            string path = this[relative];
            // Missing parent folders are created, so a deep relative path needs no setup.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>Starts the server stand-in on a free port of 127.0.0.1 serving a folder of the sandbox; returns "127.0.0.1:port".</summary>
        public string Serve(string relative)
        {
            var psi = new ProcessStartInfo(Path.Combine(Root, "stubs", "bin", "fileserver"), Quote(this[relative])) { UseShellExecute = false, RedirectStandardOutput = true };
            server = Process.Start(psi);
            // The first output line announces the port as its second space-separated word.
            // ReadLine blocks until the server writes that line.
            string port = server.StandardOutput.ReadLine().Split(' ')[1];
            // A background thread keeps reading the rest of the output so the server never stalls
            // on a full pipe, and the thread does not keep the test run alive.
            new System.Threading.Thread(() => server.StandardOutput.ReadToEnd()) { IsBackground = true }.Start();
            return "127.0.0.1:" + port;
        }

        /// <summary>Writes a ZIP archive (the suite's .cab files) holding one file.</summary>
        public string Zip(string relative, string entry, string text)
        {
            string path = this[relative];
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // The entry's writer is disposed before the archive, and disposing the archive then
            // finishes the ZIP.
            using (var zip = System.IO.Compression.ZipFile.Open(path, System.IO.Compression.ZipArchiveMode.Create))
            using (var w = new StreamWriter(zip.CreateEntry(entry).Open()))
                w.Write(text);
            return path;
        }

        /// <summary>The calls the stand-in programs recorded.</summary>
        public string Calls => File.Exists(this["calls.log"]) ? File.ReadAllText(this["calls.log"]) : "";

        /// <summary>
        /// Set by Serve so that Dispose can stop the server.
        /// </summary>
        Process server;

        public void Dispose()
        {
            if (server != null && !server.HasExited) server.Kill();
            // Cleanup errors, such as files still held open, are swallowed so they do not fail an
            // otherwise passing test.
            try { Directory.Delete(Dir, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }

        /// <summary>
        /// Waits for chmod to finish so the file can be run right after.
        /// </summary>
        public static void MakeExecutable(string path) => Process.Start("chmod", "+x " + Quote(path)).WaitForExit();

        /// <summary>
        /// Each embedded single quote becomes '\'' (close, escaped quote, reopen), so it's turns
        /// into 'it'\''s'.
        /// </summary>
        static string Quote(string a) => "'" + a.Replace("'", "'\\''") + "'";

        static string FindRoot()
        {
            // Trimming a trailing slash makes GetDirectoryName step up to the parent rather than
            // only drop the slash. The loop stops at the folder holding Suite.sln, or at null if
            // none is found.
            string d = AppDomain.CurrentDomain.BaseDirectory;
            while (d != null && !File.Exists(Path.Combine(d, "Suite.sln"))) d = Path.GetDirectoryName(d.TrimEnd('/'));
            return d;
        }

        /// <summary>
        /// Pairs a running program with the buffer its output handlers fill.
        /// </summary>
        public sealed class Started
        {
            readonly Process process;
            readonly StringBuilder output;
            internal Started(Process p, StringBuilder o) { process = p; output = o; }
            public (int Code, string Output) Wait(int seconds = 180)
            {
                // On timeout the program is killed and the output so far goes into the exception.
                // The default of 180 seconds is 180000 ms.
                if (!process.WaitForExit(seconds * 1000)) { process.Kill(); throw new TimeoutException(Output); }
                // The call without a timeout also waits until the redirected output has been fully
                // read, so Output is complete.
                process.WaitForExit();
                return (process.ExitCode, Output);
            }
            /// <summary>
            /// Locks the same buffer the handlers append to.
            /// </summary>
            public string Output { get { lock (output) return output.ToString(); } }
        }
    }
}
