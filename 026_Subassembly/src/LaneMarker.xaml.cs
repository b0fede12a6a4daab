/*
 * Builds, loads and forwards calls to a helper assembly compiled at run time from a text template.
 * The static constructor runs once per application domain and decides whether the DLL beside this
 * assembly must be rebuilt. If so, it fills the template's three placeholders and compiles it with
 * the C# CodeDOM provider. It then loads the DLL and caches one instance of the generated class
 * plus four method handles in static fields. The public instance methods only pass through to
 * those handles, so all LaneMarker objects share one proxy instance, and any failure in setup
 * surfaces as a TypeInitializationException when the class is first used.
 */
namespace Subassembly
{
    using System;
    using System.CodeDom.Compiler;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Windows.Forms;
    using Microsoft.CSharp;

    /// <summary>
    /// This Proxy class is to deliver subassembly's draw/logical names/input&output parameter calls to
    /// the generated proxy assembly.
    /// </summary>
    internal class LaneMarker
    {
        /// <summary>
        /// Shared by every instance.
        /// </summary>
        private static object _subassemblyProxy = null;
        /// <summary>
        /// Set inside the static constructor before any instance can exist; if that constructor
        /// throws, the class cannot be used at all, so callers never see these null.
        /// </summary>
        private static System.Reflection.MethodInfo _DrawMethod = null;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod = null;
        private static System.Reflection.MethodInfo _GetInputParametersMethod = null;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod = null;
        /// <summary>
        /// The DLL is rebuilt when it is missing, or when both files exist and its last write time
        /// is earlier than the template's; a DLL written at 10:00 with a template saved at 10:05 is
        /// rebuilt, while one from 10:10 is loaded as is.
        /// </summary>
        static LaneMarker()
        {
            // The generated DLL lives beside this assembly, whereas the template is looked up
            // beside the host executable, so the two folders can differ.
            string curDllFolder = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            string proxyDLLFile = System.IO.Path.Combine(curDllFolder, "1d95b3cdfb4e49ca93b5db29c4668687_Proxy.dll");
            //
            //Check whether the ProxyDll needs to be generated
            //
            string exePath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templatePath = System.IO.Path.Combine(exePath, "ProxyDllTemplate.tpl");
            bool needToGenerateProxy = false;
            if (System.IO.File.Exists(proxyDLLFile) == false)
            {
                needToGenerateProxy = true;
            }
            else if (System.IO.File.Exists(templatePath) == true)
            {
                System.DateTime proxyTime = System.IO.File.GetLastWriteTime(proxyDLLFile);
                System.DateTime templateTime = System.IO.File.GetLastWriteTime(templatePath);
                if (proxyTime < templateTime)
                {
                    needToGenerateProxy = true;
                }
            }
            else
            {
                // Reached only when the DLL exists and no template is present, so the existing DLL
                // is loaded with no staleness check.
                InitializeMethods(proxyDLLFile);
                return;
            }
            //
            //if the ProxyDll file not exist or is outdated, re-generate it.
            //
            if (needToGenerateProxy == true)
            {
                string template = System.IO.File.ReadAllText(templatePath);
                // Only these three tokens are replaced; the class name must match the type name
                // InitializeMethods looks up.
                string proxyCodes = template.Replace("%SubassemblyClassName_Proxy%", "LaneMarker");
                proxyCodes = proxyCodes.Replace("%XamlFileName_Proxy%", "1d95b3cdfb4e49ca93b5db29c4668687");
                proxyCodes = proxyCodes.Replace("%Version_Proxy%", "13.2.1758.0");
                //
                //Referenced dlls
                //
                string[] refDlls = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};
                //
                //compile this new Proxy code
                //
                if (System.IO.File.Exists(proxyDLLFile) == true)
                {
                    // The existing DLL is removed before compiling, so the compiler writes a new
                    // file at the same path.
                    System.IO.File.Delete(proxyDLLFile);
                }
                CompileCodes(proxyCodes, refDlls, proxyDLLFile);
            }

            //
            //re-build methods
            //
            InitializeMethods(proxyDLLFile);
        }

        /// <summary>
        /// Any load or lookup failure is thrown on with its cause.
        /// </summary>
        private static void InitializeMethods(string dllFile)
        {
            try
            {
                System.Reflection.Assembly assembly = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw here instead of returning null; the
                // catch throws it on with its cause.
                Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.LaneMarker", true);
                // GetMethod returns null when no public method has that name, and throws
                // AmbiguousMatchException, wrapped by the catch, when several overloads share it.
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                // Requires a public parameterless constructor on the generated type; this one
                // object serves every later call.
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information; with GenerateExecutable false the
            // output is a class library written to outputDLLPath.
            CompilerParameters compilerPara = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerPara.GenerateExecutable = false;

            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults results = provider.CompileAssemblyFromSource(compilerPara, new string[] { sourceCodes });
                if (results.Errors.HasErrors)
                {
                     // Each CompilerError's text, giving file, line, error number and message, is
                     // joined one per line after the fixed message.
                     throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
                }
            }
        }

        /// <summary>
        /// Exceptions raised inside the helper library reach the caller wrapped in
        /// TargetInvocationException.
        /// </summary>
        public void Draw()
        {
            // A null argument array means the generated Draw must take no parameters; any value it
            // returns is dropped.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        /// <summary>
        /// Like Draw, this discards the generated method's result, so the call matters only for
        /// what that code does itself.
        /// </summary>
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
