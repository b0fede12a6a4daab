using System;

namespace Subassembly
{
    class SYSATIX_DetailedFootpath
    {
        // Static object to hold actual underlying implementation instance
        private static object _subassemblyProxy = null;
        private static System.Reflection.MethodInfo _DrawMethod = null;
        private static System.Reflection.MethodInfo _GetLogicalNamesMethod = null;
        private static System.Reflection.MethodInfo _GetInputParametersMethod = null;
        private static System.Reflection.MethodInfo _GetOutputParametersMethod = null;

        /// <summary>
        /// The static constructor runs once per AppDomain. An exception thrown by CompileCodes
        /// surfaces as a TypeInitializationException, and the type then stays unusable for the rest
        /// of the process.
        /// </summary>
        static SYSATIX_DetailedFootpath()
        {
            // Find out the proxy DLL and its implementation template
            string location = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            // The proxy DLL is looked for beside this assembly, but the template is looked for
            // beside the host executable, so the two can live in different folders.
            string proxyDLL = System.IO.Path.Combine(location, "2f9400779a354cd89b39b641f0daeea0_Proxy.dll");
            string installationFolder = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string codeTemplateFilePath = System.IO.Path.Combine(installationFolder, "ProxyDllTemplate.tpl");
            
            bool bCompilationRequired = false; // This flag indicates different cases when current implementation needs to be recompiled

            if (System.IO.File.Exists(proxyDLL) == false)  // No proxy DLL, need to compile it
                bCompilationRequired = true;
            else if (System.IO.File.Exists(codeTemplateFilePath))
            {
                // Proxy DLL might be outdated - we need to check it's last update timestamp - and take the existing one only when it's more fresh than template code
                DateTime proxyDLLFileModificationTimestamp = System.IO.File.GetLastWriteTime(proxyDLL);
                DateTime codeTemplateFileTimestamp = System.IO.File.GetLastWriteTime(codeTemplateFilePath);

                // Recompile only when the template is strictly newer. Equal timestamps keep the
                // existing DLL.
                if(proxyDLLFileModificationTimestamp < codeTemplateFileTimestamp)  // That means that proxy DLL is older than the template - indicating that dev has updated it - we have to recompile
                    bCompilationRequired = true;
            }
            else // There is no template file to compile compileed proxy from
            {
                InitializeMethods(proxyDLL); // Load the existing proxy DLL as it is
                return;
            }

            // OK - if we got to this point - we need to recompile the proxy
            if(bCompilationRequired)
            {
                string proxyDLLCode = System.IO.File.ReadAllText(codeTemplateFilePath);
                // The substituted class name must match the type name InitializeMethods looks up,
                // or GetType throws.
                string subassemblyClass = proxyDLLCode.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_DetailedFootpath"); // Set binding to user selected class
                subassemblyClass = subassemblyClass.Replace("%XamlFileName_Proxy%", "2f9400779a354cd89b39b641f0daeea0");
                subassemblyClass = subassemblyClass.Replace("%Version_Proxy%", "13.0.613.0"); // Set user selected version

                // Provide minimal set of input data
                // The template has to compile against only these three references.
                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // The old DLL is removed before compiling. If compilation then fails, no proxy
                // remains, so the next load takes the missing-DLL branch and compiles again.
                if(System.IO.File.Exists(proxyDLL))
                    System.IO.File.Delete(proxyDLL);
                CompileCodes(subassemblyClass, assembliesReferenced, proxyDLL);
            }
            
            InitializeMethods(proxyDLL);
        }

        /// <summary>
        /// Any failure to load, find the type or create the instance is thrown on with its cause.
        /// </summary>
        private static void InitializeMethods(string dllFile)
        {
            try
            {
                // Dynamically load exact version of the assembly proxy implements
                System.Reflection.Assembly subassemblyAssembly = System.Reflection.Assembly.LoadFrom(dllFile);

                // Get the type to use
                System.Type subassemblyType = subassemblyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_DetailedFootpath", true);

                // Get the methodInfos for each method
                _DrawMethod = subassemblyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyType.GetMethod("GetOutputParameters");
                
                // Create an object instance of this proxy type
                _subassemblyProxy = System.Activator.CreateInstance(subassemblyType);
            }
            catch (System.Exception ex)
            {
                throw new System.ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        /// <summary>
        /// The template text is compiled into an assembly written to outputDLLPath. Any compiler
        /// error throws, so a successful return means the assembly was produced.
        /// </summary>
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // Setup compilation parameters
            System.CodeDom.Compiler.CompilerParameters parms = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parms.GenerateExecutable = false;

            // Get a Code Provider object for CSharp
            using(Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                // Compile the DLL
                System.CodeDom.Compiler.CompilerResults results = provider.CompileAssemblyFromSource(parms, sourceCodes);

                if(results.Errors.HasErrors)
                {
                    // The whole build will be aborted                     
                    throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
                }
            }
        }

        public void Draw()
        {
            // All wrapper instances share the one static proxy object. Exceptions raised inside
            // the proxy reach the caller wrapped in TargetInvocationException.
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
