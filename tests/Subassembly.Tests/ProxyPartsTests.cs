// Each part is run as the corridor engine runs it: `mono Host.exe run <part.dll> Subassembly.<Class>`,
// with the host (and, when a test wants it, its template) and the part in folders of their own.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace Subassembly.Tests
{
    /// <summary>
    /// xUnit makes a new instance for each test, so each test has its own temporary folder with
    /// host and part subfolders, deleted in Dispose.
    /// </summary>
    public class ProxyPartsTests : IDisposable
    {
        const string TplName = "ProxyDllTemplate.tpl";
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        readonly string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sa" + Guid.NewGuid().ToString("N"))).FullName;
        /// <summary>
        /// The template used is the copy in this test's host folder, so a test can edit or remove
        /// it without touching the build output.
        /// </summary>
        string Tpl => Path.Combine(dir, "host", TplName);

        // Class, xaml file name (the proxy is <xaml>_Proxy.dll beside the part), version.
        static readonly string[][] All =
        {
            new[] { "SYSATIX_DetailedFootpath", "2f9400779a354cd89b39b641f0daeea0", "13.0.613.0" },
            new[] { "SurfaceWaterChannel", "006ff676ba2245c28519d081df4f02b0", "13.0.613.0" },
            new[] { "DetailedFootpath", "114d7af69654433fa40b79fa18068f85", "13.0.613.0" },
            new[] { "ConcreteBarrier", "d7f42408bc4e4acbbef8d609f237d04a", "11.0.656.0" },
            new[] { "FilterDrain", "25e3bab39fad4323be4a9ca0c272d4dd", "10.4.524.0" },
            new[] { "DetailedCarriageway", "bf1b9d00bb3d42a28aa725045604dbb8", "13.0.613.0" },
            new[] { "SYSATIX_BritishKerbs", "0616ae1de39b4757a70b28f5afdb076b", "13.2.1758.0" },
            new[] { "InfiltrationBlanket", "93012ec2e3a444a6929a9c6189fc943b", "10.4.524.0" },
            new[] { "SYSATIX_CarriagewayV2", "6d9fb1563cbc4704a4822835b0606bc6", "13.2.1758.0" },
            new[] { "PostAnd4Rail", "26e29367ee4b4733b85cd35fc2f93e46", "13.0.613.0" },
            new[] { "SYSATIX_Earthworks", "4c9acbab59d0446d8962c0b89d5468ff", "13.2.1758.0" },
            new[] { "GenericUnit", "f939edd61c56478984fdeb16fcfcddc3", "10.0.1111.0" },
            new[] { "Verge", "98d3d750f4fc4eaa93e8956e68b624ee", "11.0.656.0" },
            new[] { "SYSATIX_MultiKerbs", "ae37c7636e9f44378febcffe3563531e", "13.2.1758.0" },
            new[] { "BritishEdging", "001ea46fc7114b2197c2f869b2c4c055", "13.0.613.0" },
            new[] { "Earthworks", "1eda8a82b90a406384931bf3da842a1d", "13.0.613.0" },
            new[] { "SYSATIX_BritishChannel", "b03c4e1ce43541349fcfb4dbd53e53a7", "13.0.613.0" },
            new[] { "SYSATIX_Swale", "c94fb99626ba475ebcc901a367a74ef6", "13.0.613.0" },
            new[] { "BritishKerbs", "a20bc41abe364339b6d56405ad847114", "13.0.613.0" },
            new[] { "BritishChannel", "43b83a52f38e46ee8340d6017f29c3bc", "13.0.613.0" },
            new[] { "LaneMarker", "1d95b3cdfb4e49ca93b5db29c4668687", "13.2.1758.0" },
            new[] { "SYSATIX_SurfaceWaterChannel", "2b3e54284aea4b069e6d381e5d13758a", "13.0.613.0" },
            new[] { "SYSATIX_Carriageway", "5e2cd271980d40c2b187fc24ded1209a", "13.0.613.0" },
            new[] { "SYSATIX_VergeFD", "4702b1bbb6894a52a800982c99683bbe", "13.2.1758.0" },
        };

        /// <summary>
        /// Each row of All is one theory case: class, xaml name and version.
        /// </summary>
        public static IEnumerable<object[]> Parts => All;

        public ProxyPartsTests()
        {
            Directory.CreateDirectory(Path.Combine(dir, "part"));
            Directory.CreateDirectory(Path.Combine(dir, "host"));
            // The host, its API library and the template are copied next to one another, as the
            // host expects to find them.
            foreach (string f in new[] { "Host.exe", "HostApi.dll", TplName })
                File.Copy(Path.Combine(Bin, f), Path.Combine(dir, "host", f));
        }

        public void Dispose() => Directory.Delete(dir, true);

        /// <summary>
        /// The expected output: one line for each of the four calls, in the order the engine makes
        /// them, each naming the class, the xaml name and the version.
        /// </summary>
        static string[] Calls(string cls, string xaml, string version) =>
            new[] { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" }
                .Select(call => call + " " + cls + " " + xaml + " " + version).ToArray();

        string[] Run(string cls)
        {
            string part = Path.Combine(dir, "part", cls + ".dll");
            // The part is copied once per test, so later runs in the same test reuse it and any
            // proxy built beside it.
            if (!File.Exists(part)) File.Copy(Path.Combine(Bin, cls + ".dll"), part);
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(dir, "host", "Host.exe")}\" run \"{part}\" Subassembly.{cls}")
            { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process p = Process.Start(start))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                // Splitting on both \n and \r, with empty entries removed, gives the same lines
                // for LF and CRLF output.
                return output.Split(new[] { '\n', '\r' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        // Builds the proxy, then gives the template new text ("-2" after the version) written at
        // the proxy's own write time shifted by the given minutes.
        void BuildThenChangeTemplate(string cls, string xaml, int minutes)
        {
            Run(cls);
            File.WriteAllText(Tpl, File.ReadAllText(Tpl).Replace("%Version_Proxy%", "%Version_Proxy%-2"));
            // The shifted time is set after the text is written, so it decides whether the
            // template counts as newer than the proxy.
            File.SetLastWriteTime(Tpl, File.GetLastWriteTime(Path.Combine(dir, "part", xaml + "_Proxy.dll")).AddMinutes(minutes));
        }

        [Theory, MemberData(nameof(Parts))]
        public void Run_BuildsItsProxyAndTheFourCallsReachIt(string cls, string xaml, string version)
        {
            // The run prints the four calls, and the proxy now sits beside the part.
            Assert.Equal(Calls(cls, xaml, version), Run(cls));
            Assert.True(File.Exists(Path.Combine(dir, "part", xaml + "_Proxy.dll")));
        }

        [Theory, MemberData(nameof(Parts))]
        public void ProxyAsNewAsTemplate_IsLoadedAsItIs(string cls, string xaml, string version)
        {
            BuildThenChangeTemplate(cls, xaml, 0);
            // Equal times count as up to date: the existing proxy is kept, so the calls still
            // report the original version.
            Assert.Equal(Calls(cls, xaml, version), Run(cls));
        }

        [Theory, MemberData(nameof(Parts))]
        public void TemplateNewerThanProxy_RebuildsProxy(string cls, string xaml, string version)
        {
            BuildThenChangeTemplate(cls, xaml, 1);
            // A newer template rebuilds the proxy from the changed text, so each call reports the
            // version followed by -2.
            Assert.Equal(Calls(cls, xaml, version + "-2"), Run(cls));
        }

        // With no template and no proxy the class fails to initialize; then, a proxy built and the
        // template removed, returns what the next run prints.
        string[] RunWithoutTemplate(string cls)
        {
            // The template is moved aside rather than deleted, so it can be restored to build a
            // proxy.
            File.Move(Tpl, Tpl + ".away");
            // With neither template nor proxy, the run prints a single line: the type
            // initialisation error.
            Assert.StartsWith("Error: System.TypeInitializationException", Assert.Single(Run(cls)));
            File.Move(Tpl + ".away", Tpl);
            Run(cls);
            File.Delete(Tpl);
            // This run has a proxy but no template.
            return Run(cls);
        }

        [Theory, MemberData(nameof(Parts))]
        public void NoTemplate_ExistingProxyIsLoaded(string cls, string xaml, string version)
        {
            Assert.Equal(Calls(cls, xaml, version), RunWithoutTemplate(cls));
        }
    }
}
