// Stand-in for the Windows command interpreter (cmd.exe) for where the program runs under Mono. The
// program starts "cmd.exe" and writes commands to its standard input, ending with "exit". Only the
// command the program sends is here: "taskkill [/f] /im <image>", which ends every process started
// from that executable (under Mono a program's image is the .exe that mono runs), as the touch
// keyboard's KeyboardControl.CloseKeyboard asks. Any other command is reported as unknown.
using System;
using System.Diagnostics;
using System.IO;

namespace CmdStandIn
{
    internal static class Cmd
    {
        private static int Main()
        {
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                string[] words = line.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0)
                {
                    continue;
                }
                switch (words[0].ToLowerInvariant())
                {
                    case "exit":
                        return 0;
                    case "taskkill":
                        TaskKill(words);
                        break;
                    default:
                        Console.WriteLine("'{0}' is not recognized as an internal or external command.", words[0]);
                        break;
                }
            }
            return 0;
        }

        private static void TaskKill(string[] words)
        {
            int i = Array.FindIndex(words, w => w.Equals("/im", StringComparison.OrdinalIgnoreCase));
            if (i < 0 || i + 1 >= words.Length)
            {
                Console.WriteLine("ERROR: Invalid syntax.");
                return;
            }
            string image = words[i + 1];
            int own = Process.GetCurrentProcess().Id;
            bool found = false;
            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                int pid;
                if (!int.TryParse(Path.GetFileName(dir), out pid) || pid == own)
                {
                    continue;
                }
                string name;
                try
                {
                    name = ImageName(File.ReadAllText(Path.Combine(dir, "cmdline")).Split('\0'));
                }
                catch (IOException)
                {
                    continue;
                }
                catch (UnauthorizedAccessException)
                {
                    continue;
                }
                if (image.Equals(name, StringComparison.OrdinalIgnoreCase))
                {
                    found = true;
                    try
                    {
                        Process.GetProcessById(pid).Kill();
                        Console.WriteLine("SUCCESS: The process \"{0}\" with PID {1} has been terminated.", name, pid);
                    }
                    catch (Exception ex) when (ex is ArgumentException || ex is InvalidOperationException || ex is System.ComponentModel.Win32Exception)
                    {
                        Console.WriteLine("ERROR: The process \"{0}\" with PID {1} could not be terminated: {2}", name, pid, ex.Message);
                    }
                }
            }
            if (!found)
            {
                Console.WriteLine("ERROR: The process \"{0}\" not found.", image);
            }
        }

        /// <summary>
        /// The executable's file name; for mono, that of the assembly it runs.
        /// </summary>
        private static string ImageName(string[] args)
        {
            if (args.Length == 0 || args[0].Length == 0)
            {
                return null;
            }
            string name = Path.GetFileName(args[0]);
            if (name == "mono" || name == "mono-sgen" || name == "cli")
            {
                foreach (string arg in args)
                {
                    if (arg.Length > 0 && arg != args[0] && !arg.StartsWith("-"))
                    {
                        return Path.GetFileName(arg.Replace('\\', '/'));
                    }
                }
            }
            return name;
        }
    }
}
