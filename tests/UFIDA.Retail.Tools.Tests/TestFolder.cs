using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace UFIDA.Retail.Tools.Tests
{
    /// <summary>
    /// A folder of the test's own under the temp folder, removed afterwards; and the small steps the tests share.
    /// </summary>
    internal sealed class TestFolder : IDisposable
    {
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tools-tests-" + Guid.NewGuid().ToString("N"));

        public TestFolder()
        {
            Directory.CreateDirectory(Path);
        }

        public string Combine(params string[] parts)
        {
            string path = Path;
            foreach (string part in parts)
            {
                path = System.IO.Path.Combine(path, part);
            }
            return path;
        }

        public string Write(string text, params string[] parts)
        {
            string path = Combine(parts);
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>
        /// A file the program names by a fixed Windows path such as C:\Windows\SysWOW64\x.xml, which Mono reads
        /// relative to the working folder: the file sits in the folders C:/Windows/SysWOW64/ and a link named with
        /// the backslashed path points at it, so the program's existence check and its reads and writes meet one file.
        /// </summary>
        public string WriteWindowsFile(string windowsPath, string text)
        {
            string file = Write(text, windowsPath.Split('\\'));
            Run("ln", "-s \"" + windowsPath.Replace('\\', '/') + "\" \"" + windowsPath + "\"", Path);
            return file;
        }

        public static string Resource(string name)
        {
            using (StreamReader reader = new StreamReader(Assembly.GetExecutingAssembly().GetManifestResourceStream(name)))
            {
                return reader.ReadToEnd();
            }
        }

        /// <summary>Runs a program to its end (a program of bin/ under mono) and gives its exit code.</summary>
        public static int Run(string fileName, string arguments, string workingDirectory)
        {
            ProcessStartInfo info = new ProcessStartInfo(fileName, arguments);
            info.UseShellExecute = false;
            info.WorkingDirectory = workingDirectory;
            using (Process process = Process.Start(info))
            {
                if (!process.WaitForExit(60000))
                {
                    process.Kill();
                    throw new TimeoutException(fileName + " " + arguments);
                }
                return process.ExitCode;
            }
        }

        public static int RunProgram(string exeName, string workingDirectory)
        {
            return Run("mono", "\"" + System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exeName) + "\"", workingDirectory);
        }

        public void Dispose()
        {
            try
            {
                Directory.Delete(Path, true);
            }
            catch (IOException)
            {
            }
        }
    }
}
