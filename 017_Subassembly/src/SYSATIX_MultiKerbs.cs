/*
 * Builds a proxy library from a text template the first time this class is used, then loads it and
 * forwards parameterless calls to it. The static constructor compiles when the library is missing
 * or older than the template. Compiling fills in three placeholders in the template and writes the
 * library beside this assembly. Loading then caches four method handles and one proxy instance in
 * static fields. The four forwarding methods invoke those handles on that single proxy, so all
 * instances share its state.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class SYSATIX_MultiKerbs
    {
        /// <summary>
        /// The one proxy object shared by every instance, created once in InitializeMethods.
        /// </summary>
        private static object _subassemblyProxy = null;
        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        static SYSATIX_MultiKerbs()
        {
            // The library sits beside this assembly, but the template is read from the host
            // executable's folder, so the two paths may be in different directories.
            string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllPath = Path.Combine(assemblyDirectory, "ae37c7636e9f44378febcffe3563531e_Proxy.dll");
            string applicationDirectory = Path.GetDirectoryName(Application.ExecutablePath);
            string templatePath = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");
            bool needsCompile = false;

            if (!File.Exists(proxyDllPath))
            {
                needsCompile = true;
            }
            else
            {
                // When the library exists but the template is absent, the existing library is
                // loaded as is.
                if (!File.Exists(templatePath))
                {
                    InitializeMethods(proxyDllPath);
                    return;
                }
                DateTime proxyTime = File.GetLastWriteTime(proxyDllPath);
                DateTime templateTime = File.GetLastWriteTime(templatePath);
                // Equal timestamps count as current, so recompiling happens only when the template
                // is strictly newer.
                if (proxyTime < templateTime)
                    needsCompile = true;
            }

            if (needsCompile)
            {
                // If neither file exists, this read throws; because it runs in a static
                // constructor, callers see a TypeInitializationException wrapping the error.
                string template = File.ReadAllText(templatePath);
                string sourceCode = template.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_MultiKerbs");
                sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "ae37c7636e9f44378febcffe3563531e");
                sourceCode = sourceCode.Replace("%Version_Proxy%", "13.2.1758.0");
                string[] references = new string[]
                {
                    "System.Windows.Forms.dll",
                    "Microsoft.CSharp.dll",
                    "System.dll"
                };
                // A stale library is deleted before compiling; if the file is locked, the delete
                // throws and no compile happens.
                if (File.Exists(proxyDllPath))
                    File.Delete(proxyDllPath);
                CompileCodes(sourceCode, references, proxyDllPath);
            }

            InitializeMethods(proxyDllPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
                // The true argument makes a missing type throw rather than return null. A missing
                // method is not caught, because GetMethod returns null and the matching forwarding
                // call throws later.
                Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_MultiKerbs", true);
                _DrawMethod = proxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
                _subassemblyProxy = Activator.CreateInstance(proxyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks the compiler to include debug information with the library.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parameters.GenerateExecutable = false;
            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults results = provider.CompileAssemblyFromSource(parameters, new string[] { sourceCodes });
                // Only errors abort the compile and warnings are ignored; every error text is
                // appended, one per line, to the exception message.
                if (results.Errors.HasErrors)
                {
                    StringBuilder messages = new StringBuilder();
                    foreach (CompilerError error in results.Errors)
                        messages.AppendLine(error.ToString());
                    throw new ApplicationException("Failed to compile assembly from source!" + messages.ToString());
                }
            }
        }

        public void Draw()
        {
            // A null argument array only fits a parameterless proxy method. Any return value is
            // discarded, and exceptions from the proxy arrive wrapped in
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

        public SYSATIX_MultiKerbs()
        {
        }
    }
}
