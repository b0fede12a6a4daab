/*
 * Wraps a class that lives in a separately built proxy library and is reached only through
 * reflection. The static constructor decides whether to compile that library from a text template
 * beside the host executable. It then loads the library, creates one proxy instance and caches
 * four of its methods. Each public method forwards to its cached method with no arguments, so all
 * instances of this class share the one proxy object.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class SurfaceWaterChannel
    {
        /// <summary>
        /// Set once, by InitializeMethods during static construction, and shared by every instance.
        /// </summary>
        private static object _subassemblyProxy;
        /// <summary>
        /// GetMethod leaves each of these null when the proxy type has no public method of that
        /// name.
        /// </summary>
        private static System.Reflection.MethodInfo _DrawMethod;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod;
        private static System.Reflection.MethodInfo _GetInputParametersMethod;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod;

        static SurfaceWaterChannel()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The library is looked for beside this assembly, but the template is looked for
            // beside the host executable; the two folders can differ.
            string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(path, "006ff676ba2245c28519d081df4f02b0_Proxy.dll");

            string exePath = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(exePath, "ProxyDllTemplate.tpl");

            bool compileProxyDll = false;
            // The library is rebuilt when it is missing, or when the template was written later
            // than it. For example, a template saved after the library's last build triggers a
            // recompile.
            if (!File.Exists(dllFile))
                compileProxyDll = true;
            else if (File.Exists(templateFile))
            {
                DateTime dllDate = File.GetLastWriteTime(dllFile);
                DateTime templateDate = File.GetLastWriteTime(templateFile);
                if (dllDate < templateDate)
                    compileProxyDll = true;
            }
            else
            {
                // With a library present but no template, the existing library is loaded as is.
                InitializeMethods(dllFile);
                return;
            }

            if (compileProxyDll)
            {
                // If neither file exists, this read throws, and the static constructor surfaces it
                // as a TypeInitializationException.
                string sourceCodes = File.ReadAllText(templateFile);
                // Fills the template's placeholders with the class name, the library's base name
                // and a version string before compiling.
                sourceCodes = sourceCodes.Replace(@"%SubassemblyClassName_Proxy%", "SurfaceWaterChannel");
                sourceCodes = sourceCodes.Replace(@"%XamlFileName_Proxy%", "006ff676ba2245c28519d081df4f02b0");
                sourceCodes = sourceCodes.Replace(@"%Version_Proxy%", "13.0.613.0");

                string[] assembliesReferenced = new string[] {"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};

                // Removes the stale library so the compiler can write its output to the same path.
                if (File.Exists(dllFile))
                    File.Delete(dllFile);

                CompileCodes(sourceCodes, assembliesReferenced, dllFile);
            }

            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any load or lookup failure is thrown on with its cause.
            try
            {
                Assembly assembly = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, so the catch below
                // wraps that case instead of leaving type null.
                Type type = assembly.GetType(@"Autodesk.SubassemblyComposer.CivilRuntime.SurfaceWaterChannel", true);

                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information, and the library is written to
            // outputDLLPath.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parameters.GenerateExecutable = false;

            using (CSharpCodeProvider csharpCP = new CSharpCodeProvider())
            {
                CompilerResults results = csharpCP.CompileAssemblyFromSource(parameters, sourceCodes);

                if (results.Errors.HasErrors)
                {
                    // Joins every compiler error into the message, one per line.
                    throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
                }
            }
        }

        public void Draw()
        {
            // Passing null means the proxy's method must take no parameters. Any return value is
            // discarded, and exceptions from the proxy arrive wrapped in a
            // TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }

    }
}
