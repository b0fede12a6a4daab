/*
 * Builds or reuses a proxy assembly on disk and forwards four calls to it through reflection. The
 * static constructor decides from file timestamps whether to regenerate the proxy. To regenerate,
 * it fills placeholders in a text template and compiles the result with the C# code provider. It
 * then loads the assembly and caches the type's methods and one instance in static fields. The
 * instance methods only invoke those cached members, so they depend on the static constructor
 * having finished, and a failure there leaves the type unusable for the rest of the process.
 */
using System;
using System.IO;
using System.Reflection;
using System.CodeDom.Compiler;
using Microsoft.CSharp;
using System.Windows.Forms;

namespace Subassembly
{
    internal class BritishEdging
    {

        /// <summary>
        /// One shared instance of the loaded proxy type; every instance of this class forwards to
        /// it.
        /// </summary>
        static object _subassemblyProxy = null;
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;
        /// <summary>
        /// Runs once before the type is first used; an exception thrown here reaches callers
        /// wrapped in a TypeInitializationException.
        /// </summary>
        static BritishEdging()
        {
                // The proxy is kept beside this assembly, while the template is looked up beside
                // the host executable, so the two directories can differ.
                string assemblyDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
                string proxyDLLFile = System.IO.Path.Combine(assemblyDirectory, "001ea46fc7114b2197c2f869b2c4c055_Proxy.dll");
                string applicationPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath);
                string templateFileForProxyDLL = System.IO.Path.Combine(applicationPath, "ProxyDllTemplate.tpl");
                bool reCreateProxy = false;
                   
                // The proxy is rebuilt when it is missing, or when the template was saved after
                // the proxy was last written; if the proxy exists but the template does not, the
                // existing proxy is kept.
                if (!File.Exists(proxyDLLFile))
                {
                    reCreateProxy = true;
                }
                else if (File.Exists(templateFileForProxyDLL))
                {
                    DateTime proxyDllTime = File.GetLastWriteTime(proxyDLLFile);
                    DateTime templateTime = File.GetLastWriteTime(templateFileForProxyDLL);
                    if (proxyDllTime < templateTime)
                    {
                        reCreateProxy = true;
                    }
                }
               

                if (reCreateProxy)
                {
                    string codesTemplate = File.ReadAllText(templateFileForProxyDLL);
                    // Placeholder tokens are replaced literally, and any token not listed here
                    // stays in the source handed to the compiler.
                    string codes = codesTemplate.Replace("%SubassemblyClassName_Proxy%", "BritishEdging");
                    codes = codes.Replace("%XamlFileName_Proxy%", "001ea46fc7114b2197c2f869b2c4c055");
                    codes = codes.Replace("%Version_Proxy%", "13.0.613.0");

                    string[] assemblies = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                    //There is a bug that Compile will fail to compile if the file is exist.
                    if (File.Exists(proxyDLLFile))
                    {
                        File.Delete(proxyDLLFile);
                    }
                    CompileCodes(codes, assemblies, proxyDLLFile);
                }

                // Any load or reflection failure is thrown on with its cause.
                InitializeMethods(proxyDLLFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly asm = Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent instead of returning
                // null, so the catch below wraps that case too.
                Type type = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.BritishEdging", true);
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
                // The instance is created last, after every method lookup has run.
                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch(Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            //Properties for the assembly to be compiled
            CompilerParameters compilerParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            // The third constructor argument requests debug information, and GenerateExecutable
            // false makes the output a library.
            compilerParams.GenerateExecutable = false;

            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                // The provider reports compile errors in Errors rather than throwing them, and
                // HasErrors ignores warnings, so a build with only warnings is written and later
                // loaded.
                CompilerResults compilerResults = provider.CompileAssemblyFromSource(compilerParams, sourceCodes);
                if (compilerResults.Errors.HasErrors)
                {
                    //If there is error throw ex
                    throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResults.Errors)));
                }
            }
        }

        /// <summary>
        /// Calls the proxy's Draw on the shared instance with no arguments and discards any return
        /// value; exceptions from the target arrive wrapped in TargetInvocationException.
        /// </summary>
        public void Draw()
        {
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            // Forwards to the proxy like Draw, discarding any result.
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetOutputParameters()
        {
            // Forwards to the proxy like Draw, discarding any result.
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetInputParameters()
        {
            // Forwards to the proxy like Draw, discarding any result.
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        
    }
}
