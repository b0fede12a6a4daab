/*
 * Makes sure a compiled proxy assembly exists beside this assembly, then forwards calls to a
 * subassembly type inside it. The static constructor builds the DLL from a template that sits
 * beside the host executable when the DLL is missing or older than that template. It then loads
 * the DLL, creates one shared proxy instance and caches four methods by reflection. Because this
 * runs before any member is used, every instance's forwarding methods call that same proxy object.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    internal class BritishKerbs
    {
        /// <summary>
        /// Created once in InitializeMethods and shared by all instances, so state kept inside the
        /// proxy is common to every BritishKerbs object.
        /// </summary>
        private static object _subassemblyProxy = null;

        private static MethodInfo _DrawMethod = null;       
        private static MethodInfo _GetLogicalNamesMethod = null;      
        private static MethodInfo _GetInputParametersMethod = null;       
        private static MethodInfo _GetOutputParametersMethod = null;

        static BritishKerbs()
        {
            string dllPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFile = Path.Combine(dllPath, "a20bc41abe364339b6d56405ad847114_Proxy.dll");
            string templatePath = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(templatePath, "ProxyDllTemplate.tpl");

            bool needToCompile = false;
            if (!File.Exists(dllFile))
            {
                needToCompile = true;
            }
            else
            {
                // If the DLL exists but the template is absent, the existing DLL is used
                // unchanged.
                if (File.Exists(templateFile))
                {
                    DateTime proxyLastWrite = File.GetLastWriteTime(dllFile);
                    DateTime templateLastWrite = File.GetLastWriteTime(templateFile);
                    // For example, a DLL written before the template was last saved gets rebuilt,
                    // while one written after it is reused.
                    if (proxyLastWrite < templateLastWrite) //proxy is older, needing to recompile
                    {
                        needToCompile = true;
                    }
                }
            }

            if (needToCompile)
            {
                // When the DLL is missing and the template is missing too, this read throws, and
                // the failure surfaces from the static constructor.
                string sourceText = File.ReadAllText(templateFile);
                string codes = sourceText.Replace("%SubassemblyClassName_Proxy%", "BritishKerbs");
                codes = codes.Replace("%XamlFileName_Proxy%", "a20bc41abe364339b6d56405ad847114");
                codes = codes.Replace("%Version_Proxy%", "13.0.613.0");
                string[] assemblyNames = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
                if (File.Exists(dllFile))
                {
                    // Deleting first means a failed compile leaves no DLL behind, so the next
                    // start finds it missing and tries again.
                    File.Delete(dllFile);
                }
                CompileCodes(codes, assemblyNames, dllFile);
            }

            InitializeMethods(dllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly assem = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw. That exception is thrown on below
                // with its cause.
                Type subassemblyType = assem.GetType("Autodesk.SubassemblyComposer.CivilRuntime.BritishKerbs", true);
                // GetMethod returns null for a name it cannot find, and the failure then only
                // shows up when the matching forwarding method is called.
                _DrawMethod = subassemblyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyType.GetMethod("GetOutputParameters");                
                _subassemblyProxy = Activator.CreateInstance(subassemblyType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information in the generated DLL.
            System.CodeDom.Compiler.CompilerParameters cp = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;
            using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                System.CodeDom.Compiler.CompilerResults cr = provider.CompileAssemblyFromSource(cp, sourceCodes);
                if (cr.Errors.HasErrors == true)
                {
                    // The compiler errors are joined one per line and appended directly after the
                    // message text.
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(cr.Errors)));
                }
            }
        }

        public void Draw()
        {
            // Passing null arguments fits only a parameterless target, and any return value is
            // discarded.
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
