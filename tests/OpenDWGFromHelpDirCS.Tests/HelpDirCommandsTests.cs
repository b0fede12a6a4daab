/*
 * Runs the host as a separate mono process: it loads the OpenDWGFromHelpDirCS part with NETLOAD,
 * then reads commands and prompt answers from standard input. Each test gets its own temporary
 * tree whose help folder holds Sample.dwg, with a drawing and a plain file placed outside it. The
 * checks rest on the prompt naming the active drawing and on counting how often the refusal text
 * appears.
 */
using System.Diagnostics;
using System.IO;
using Xunit;

namespace OpenDWGFromHelpDirCS.Tests
{
    /// <summary>The two commands as the host runs them: NETLOAD, the command, its prompt's answer.</summary>
    public class HelpDirCommandsTests
    {
        /// <summary>
        /// The text the commands print when they refuse a name; the tests count how often it
        /// appears.
        /// </summary>
        private const string Refused = "Hiba: nem megfelelõ fájlnév vagy nem létezõ fájl!";
        private readonly string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        private readonly string help;

        public HelpDirCommandsTests()
        {
            // help lies two levels below root (root/a/help), so ..\..\x from it names root/x.
            help = Directory.CreateDirectory(Path.Combine(root, "a", "help")).FullName;
            File.WriteAllText(Path.Combine(help, "Sample.dwg"), "LayerTableRecord | Handle=10 | Name=0\n");
            // A real file outside the help folder, so only the folder check can refuse it.
            File.WriteAllText(Path.Combine(root, "x.dwg"), "LayerTableRecord | Handle=10 | Name=0\n");
            File.WriteAllText(Path.Combine(root, "x"), "");
        }

        private string Host(params string[] lines)
        {
            string dir = System.AppDomain.CurrentDomain.BaseDirectory;
            // --help hands the host the folder the commands are to look in.
            var start = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "Host.exe") + "\" --help \"" + help + "\"")
            {
                UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, RedirectStandardError = true,
            };
            using (Process host = Process.Start(start))
            {
                host.StandardInput.WriteLine("NETLOAD " + Path.Combine(dir, "OpenDWGFromHelpDirCS.dll"));
                foreach (string line in lines) host.StandardInput.WriteLine(line);
                // Closing standard input ends the session, so ReadToEnd returns once the host
                // exits. Standard error is read after exit and appended to the output.
                host.StandardInput.Close();
                string output = host.StandardOutput.ReadToEnd();
                host.WaitForExit(); output += host.StandardError.ReadToEnd();
                return output;
            }
        }

        [Fact]
        public void OpenDWGFromHelpDir_OpensTheDrawingAndMakesItActive()
        {
            // Answering Sample opens help/Sample.dwg, and the next prompt shows it as the active
            // drawing.
            string output = Host("OpenDWGFromHelpDir", "Sample");
            Assert.Contains("[Sample.dwg] Command:", output);
            Assert.DoesNotContain(Refused, output);
        }

        [Fact]
        public void NamesClimbingOutOfTheHelpFolder_AreRefused()
        {
            string output = Host("OpenDWGFromHelpDir", @"..\..\x", "OpenVideoFromHelpDir", @"..\..\x");
            // Each of the two commands refuses once, so the text appears twice, and x.dwg never
            // becomes active.
            Assert.Equal(2, output.Split(new[] { Refused }, System.StringSplitOptions.None).Length - 1);
            Assert.DoesNotContain("[x.dwg]", output);
        }

        [Fact]
        public void MissingFile_IsReported_AndEmptyName_DoesNothing()
        {
            string output = Host("OpenDWGFromHelpDir", "Nope", "OpenDWGFromHelpDir", "");
            Assert.Equal(1, output.Split(new[] { Refused }, System.StringSplitOptions.None).Length - 1);
            Assert.DoesNotContain("[Nope.dwg]", output);
            // "Nope" is refused once. The empty answer prints nothing, so the session ends at the
            // prompt of the default drawing.
            Assert.EndsWith("[Drawing1.dwg] Command: \n", output);
        }
    }
}
