/*
 * Integration tests that run the installer as a child process against a temporary directory
 * holding a fake home and registry, then check its output, its exit code and the Maya.env files it
 * leaves. The constructor builds fresh state for each test, Run executes the program once and
 * stores its exit code, and Dispose deletes the whole tree.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace PostInstaller.Tests
{
    // Starts the built PostInstaller.exe under Mono with a home and a file-backed registry of the test's own.
    public class ProgramTests : IDisposable
    {
        /// <summary>
        /// A random folder name per instance keeps tests from sharing or overwriting each other's
        /// files.
        /// </summary>
        private readonly string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private string Home => Path.Combine(root, "home");
        private string Env(string version) => Path.Combine(Home, "maya", version, "Maya.env");
        private int exitCode;

        public ProgramTests()
        {
            foreach (string version in new[] { "2017", "2016" })
            {
                // Mono's file-backed registry keeps each key as a directory with its values in
                // values.xml, so this registers install location /opt/maya<version> for both
                // versions.
                string key = Path.Combine(root, "registry", "LocalMachine", "software", "autodesk", "maya", version, "setup", "installpath");
                Directory.CreateDirectory(key);
                File.WriteAllText(Path.Combine(key, "values.xml"),
                    "<values><value name=\"MAYA_INSTALL_LOCATION\" type=\"string\">/opt/maya" + version + "</value></values>");
                // Both version folders exist, but only 2016 gets a Maya.env beforehand, so 2017
                // covers creating a new file.
                Directory.CreateDirectory(Path.GetDirectoryName(Env(version)));
            }
            File.WriteAllText(Env("2016"), "MAYA_A = 1\nMAYA_B = 2\n");
        }

        public void Dispose() => Directory.Delete(root, true);

        private string Run()
        {
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PostInstaller.exe") + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables["HOME"] = Home;
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(root, "registry");
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process process = Process.Start(start))
            {
                // Reading stdout to the end before WaitForExit avoids a deadlock if the redirected
                // pipe fills.
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                exitCode = process.ExitCode;
                return output;
            }
        }

        [Fact]
        public void EachRegisteredVersionGetsThePythonPathLine()
        {
            string output = Run();

            Assert.Contains("/opt/maya2017", output);
            Assert.Contains("/opt/maya2016", output);
            string[] created = File.ReadAllLines(Env("2017"));
            Assert.Single(created);
            // The expected prefix mixes Home's separators with backslashes, matching how the
            // program builds the path.
            Assert.StartsWith("PYTHONPATH = " + Home + @"\maya\", created[0]);
            // The existing lines must stay in order, with the same PYTHONPATH line appended after
            // them.
            Assert.Equal(new[] { "MAYA_A = 1", "MAYA_B = 2", created[0] }, File.ReadAllLines(Env("2016")));
        }

        [Fact]
        public void ASecondRunAddsNoSecondLine()
        {
            Run();
            string first = File.ReadAllText(Env("2016"));

            Run();

            Assert.Equal(first, File.ReadAllText(Env("2016")));
            Assert.Single(File.ReadAllLines(Env("2017")));
        }

        [Fact]
        public void AMissingVersionFolderIsReportedAndLaterVersionsAreStillDone()
        {
            // With the 2017 folder gone, 2016 must still end with its two original lines plus the
            // added one.
            Directory.Delete(Path.GetDirectoryName(Env("2017")));

            Run();

            Assert.NotEqual(0, exitCode);
            Assert.Equal(3, File.ReadAllLines(Env("2016")).Length);
        }
    }
}
