/*
 * Loads a proxy assembly that sits beside this assembly, first compiling it from a text template
 * in the executable's folder when the DLL is absent or older than the template. It then finds four
 * methods on a named type by reflection and forwards each public call to them. All loading happens
 * once, in the static constructor, which fills shared static fields with one proxy instance and
 * four MethodInfo handles. The public methods only invoke those handles and discard any return
 * value.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class Earthworks
    {

        #region Entry Methods

        /// <summary>
        /// Shared by all instances of this class; set only when InitializeMethods succeeds.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static Earthworks()
        {
            
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllPath = Path.Combine(assemblyDirectory, "1eda8a82b90a406384931bf3da842a1d_Proxy.dll");
            string executableDirectory = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templatePath = Path.Combine(executableDirectory, "ProxyDllTemplate.tpl");
            // If there is no DLL, it is compiled. If the DLL and the template are both present, it
            // is compiled only when the DLL is older. Compiling needs the template, so with
            // neither file present the read below throws and the type initializer fails.
            bool needToCompile = false;
            if (!File.Exists(proxyDllPath))
            {
                needToCompile = true;
            }
            else if (File.Exists(templatePath))
            {
                DateTime proxyWriteTime = File.GetLastWriteTime(proxyDllPath);
                DateTime templateWriteTime = File.GetLastWriteTime(templatePath);
                // A template saved after the DLL was last written forces a rebuild; equal times
                // keep the existing DLL.
                if (proxyWriteTime < templateWriteTime)
                {
                    needToCompile = true;
                }
            }
            else
            {
                // A proxy DLL exists but the template is missing, so the existing DLL is loaded as
                // is.
                InitializeMethods(proxyDllPath);
                return;
            }
            if (needToCompile)
            {
                string templateText = File.ReadAllText(templatePath);
                // Each Replace substitutes every occurrence of its placeholder, filling in the
                // class name, the file key and the version string.
                string sourceCodes = templateText.Replace("%SubassemblyClassName_Proxy%", "Earthworks");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "1eda8a82b90a406384931bf3da842a1d");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.0.613.0");
                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
                if (File.Exists(proxyDllPath))
                {
                    File.Delete(proxyDllPath);
                }
                CompileCodes(sourceCodes, assembliesReferenced, proxyDllPath);
            }
            InitializeMethods(proxyDllPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Every load or lookup failure is thrown on with its cause.
            try
            {
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw, and the catch below wraps that error.
                Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Earthworks", true);
                // GetMethod returns null for a name that is not found, which fails only when the
                // matching forwarding method is called.
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                // Requires a public parameterless constructor on the proxy type.
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument turns on debug information, and the output is written to
            // outputDLLPath.
            CompilerParameters compilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParameters.GenerateExecutable = false;
            using (CSharpCodeProvider cSharpCodeProvider = new CSharpCodeProvider())
            {
                CompilerResults compilerResults = cSharpCodeProvider.CompileAssemblyFromSource(compilerParameters, sourceCodes);
                if (compilerResults.Errors.HasErrors)
                {
                    // Joins the compiler errors one per line, using each CompilerError's text.
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResults.Errors)));
                }
            }
        }

        public void Draw()
        {
            // Passing null arguments means the target must take no parameters; an exception the
            // target throws arrives wrapped in a TargetInvocationException.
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

        #endregion


    }
}
