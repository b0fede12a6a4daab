/*
 * Builds a proxy assembly from a text template when the class is first used, loads it, and
 * forwards four instance calls to one object created from it. The static constructor decides
 * whether the DLL must be regenerated, fills the template placeholders, compiles the result with
 * the C# code provider, and then resolves the proxy type's methods by name. All instances share
 * the one proxy object and the cached MethodInfo fields, so every forwarded call reaches the same
 * target.
 */
namespace Subassembly
{
    using System;
    using System.CodeDom.Compiler;
    using System.IO;
    using System.Reflection;
    using System.Windows.Forms;

    using Microsoft.CSharp;

    internal class SYSATIX_BritishChannel
    {
        /// <summary>
        /// Runs once per process, before the class is first used. If it throws, later uses of the
        /// type fail with TypeInitializationException.
        /// </summary>
        static SYSATIX_BritishChannel()
        {
            // The DLL is looked for beside the executing assembly, but the template is looked for
            // beside the host executable, and these can be different folders.
            string assemblyDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(assemblyDir, "b03c4e1ce43541349fcfb4dbd53e53a7_Proxy.dll");
            
            string executableDir = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(executableDir, "ProxyDllTemplate.tpl");

            // A missing DLL forces a rebuild, and so does a DLL older than the template: for
            // example, a DLL written at 10:00 with a template edited at 10:05. If the template is
            // absent, the existing DLL is reused as it is.
            bool outOfDate = false;
            if (!File.Exists(dllFile))
            {
                outOfDate = true;
            }
            else
            {
                if (File.Exists(templateFile))
                {
                    DateTime proxyDLLModified = File.GetLastWriteTime(dllFile);
                    DateTime templateModified = File.GetLastWriteTime(templateFile);
                    if (proxyDLLModified < templateModified)
                        outOfDate = true;
                }
                else
                {
                    // use the existing dll if template file doesn't exist
                    InitializeMethods(dllFile);
                    return;
                }
            }   

            if (outOfDate)
            {
                string sourceCodes = File.ReadAllText(templateFile);
                sourceCodes = sourceCodes.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_BritishChannel");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "b03c4e1ce43541349fcfb4dbd53e53a7");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.0.613.0");

                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                if (File.Exists(dllFile))
                    File.Delete(dllFile);
                CompileCodes(sourceCodes, assembliesReferenced, dllFile);
            }

            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any load, lookup or construction failure is thrown on with its cause.
            try
            {
                Assembly subassemblyDllAssembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw instead of returning null. GetMethod
                // returns null for an absent name, and that surfaces only later, when the matching
                // forwarding method is called.
                Type _subassemblyProxyType = subassemblyDllAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_BritishChannel", true);
                _DrawMethod = _subassemblyProxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = _subassemblyProxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = _subassemblyProxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = _subassemblyProxyType.GetMethod("GetOutputParameters");

                _subassemblyProxy = Activator.CreateInstance(_subassemblyProxyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument requests debug information, and GenerateExecutable set to false
            // produces a library rather than an executable.
            CompilerParameters compileParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParameters.GenerateExecutable = false;

            using (CSharpCodeProvider compiler = new CSharpCodeProvider())
            {
                CompilerResults compileResult = compiler.CompileAssemblyFromSource(compileParameters, sourceCodes);
                // Warnings alone do not stop the build. On errors, the message appends every
                // compiler error, one per line.
                if (compileResult.Errors.HasErrors)
                {
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compileResult.Errors)));
                }
            }
        }

        /// <summary>
        /// These fields are set only by InitializeMethods and stay null if it fails.
        /// </summary>
        static object _subassemblyProxy = null;
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;

        /// <summary>
        /// Invoke passes no arguments, so the proxy method must take no parameters. Any return
        /// value is discarded, and exceptions from the proxy arrive wrapped in
        /// TargetInvocationException.
        /// </summary>
        public void Draw()
        {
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
