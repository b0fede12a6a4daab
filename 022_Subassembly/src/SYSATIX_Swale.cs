/*
 * Builds or reuses a proxy DLL, loads it, and forwards four parameterless calls by reflection to
 * one proxy instance shared by all objects of this class. The static constructor chooses the path.
 * With no DLL, it compiles one from a template file. With a DLL but no template, it loads the DLL
 * as is. With both, it recompiles only when the template was written later than the DLL. Any
 * failure escapes the type initializer, which leaves the class unusable for the rest of the
 * application domain.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Reflection;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class SYSATIX_Swale
    {
        /// <summary>
        /// Shared by every instance.
        /// </summary>
        private static object _subassemblyProxy;

        /// <summary>
        /// Set once by InitializeMethods; each wrapper below invokes one of these on
        /// _subassemblyProxy and discards any return value.
        /// </summary>
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static SYSATIX_Swale()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The DLL path uses this assembly's folder, while the template is looked up beside the
            // host executable, so the two may lie in different directories.
            string currentExecDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string proxyDllFile = Path.Combine(currentExecDir, "c94fb99626ba475ebcc901a367a74ef6_Proxy.dll");
			string applicationDir = Path.GetDirectoryName(Application.ExecutablePath);
			string proxyDLLTemplateFile = Path.Combine(applicationDir, "ProxyDllTemplate.tpl");

            bool compileProxyDLL = false;

            // If neither file exists, the template read below throws, and the type initializer
            // fails.
            if (!File.Exists(proxyDllFile))
                compileProxyDLL = true;
            else if (File.Exists(proxyDLLTemplateFile))
            {
                DateTime dllLastWriteTime = File.GetLastWriteTime(proxyDllFile);
                DateTime templateFileLastWriteTime = File.GetLastWriteTime(proxyDLLTemplateFile);

                // A template written after the DLL gives true and a rebuild; equal timestamps keep
                // the existing DLL.
                if (dllLastWriteTime < templateFileLastWriteTime) //Dll is older than template, then should recompile;
                    compileProxyDLL = true;
            }
            else
            {
                // Returning here skips the compile block, so the DLL is loaded without any check
                // against the template.
                InitializeMethods(proxyDllFile); //Directly load dll file
                return;
            }

            if (compileProxyDLL)
            {
                string sourceCodeTemplate = File.ReadAllText(proxyDLLTemplateFile);

                //Replace Tokens embedded in ProxyDllTemplate.tpl
                string sourceCodes = sourceCodeTemplate.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_Swale");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "c94fb99626ba475ebcc901a367a74ef6");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.0.613.0");

                // dependency assemblies referenced 
				string[] dependencyAssemblies = new string[]{"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};
                
                //First, Delete  *_Proxy.DLL
                if (File.Exists(proxyDllFile))
                    File.Delete(proxyDllFile);

                // CompileCodes throws on any compiler error, so InitializeMethods below runs only
                // after a successful build.
                CompileCodes(sourceCodes, dependencyAssemblies, proxyDllFile);
            }

            InitializeMethods(proxyDllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly subAssemblyProxyDLL = Assembly.LoadFrom(dllFile);
                // The type name must match the namespace and class produced from the template
                // after token replacement. Passing true makes a mismatch throw, and the
                // catch below then throws it on with its cause.
                Type subAssemblyProxyType = subAssemblyProxyDLL.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_Swale", true);

                // GetMethod returns null when no public method has that name, and the matching
                // wrapper then fails with NullReferenceException when it is called.
                _DrawMethod = subAssemblyProxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subAssemblyProxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subAssemblyProxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subAssemblyProxyType.GetMethod("GetOutputParameters");

                // Needs a public parameterless constructor; this single instance serves every
                // SYSATIX_Swale object.
                _subassemblyProxy = Activator.CreateInstance(subAssemblyProxyType);
            }
            catch(System.Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument asks for debug information; together with GenerateExecutable
            // false, the output is a library at outputDLLPath.
            CompilerParameters compilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compilerParameters.GenerateExecutable = false;

			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				CompilerResults compilerResults = provider.CompileAssemblyFromSource(compilerParameters, sourceCodes);
				if (compilerResults.Errors.HasErrors)
				{
					// Appends the text of every compiler error, one per line, directly after the
					// fixed sentence.
					throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResults.Errors)));
				}
			}
        }

        public void Draw()
        {
            // Passing null for the arguments suits only a parameterless method; an exception
            // thrown inside the proxy arrives wrapped in TargetInvocationException.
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
