/*
 * Builds a helper DLL from a text template on first use, loads it, and forwards calls to it
 * through reflection. The static constructor compiles the template when the DLL is missing or
 * older than the template, then loads the DLL. Loading caches four method handles and one instance
 * of the compiled type in static fields. Every FilterDrain object then shares that single proxy
 * instance. Each public method invokes its matching proxy method with no arguments.
 */
using System;
using System.IO;
using System.Reflection;
using System.CodeDom.Compiler;
using Microsoft.CSharp;
using System.Windows;

namespace Subassembly
{
    /// <summary>
    /// INTERNAL: This is a simple proxy class to the runtime.
    /// </summary>
    internal class FilterDrain
    {
        #region Static Methods
        /// <summary>
        /// Shared by all FilterDrain objects; it holds the instance created in InitializeMethods
        /// and is the target of every Invoke call below.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;
        /// <summary>
        /// The runtime runs this once, before the class is first used; an exception here makes
        /// every later use of the type fail with TypeInitializationException.
        /// </summary>
        static FilterDrain()
        {
            // init members
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // build proxy first
            string currentDirectory = System.IO.Path.GetDirectoryName(
                System.Reflection.Assembly.GetExecutingAssembly().Location);

            // The DLL goes beside this assembly, while the template is looked up beside the host
            // executable, so the two folders can differ.
            string proxyDllPath = System.IO.Path.Combine(currentDirectory, 
                "25e3bab39fad4323be4a9ca0c272d4dd_Proxy.dll");

            string templateSrcPath = System.IO.Path.GetDirectoryName(
                System.Windows.Forms.Application.ExecutablePath);

            string templateSrcName = System.IO.Path.Combine(templateSrcPath,  "ProxyDllTemplate.tpl"); 

            // Three cases: with no DLL it rebuilds; with both files it rebuilds only if the
            // template's write time is later; with a DLL and no template it loads the DLL as is.
            bool rebuildProxy = false;
            if (!System.IO.File.Exists(proxyDllPath))
                rebuildProxy = true;
            else if (System.IO.File.Exists(templateSrcName))
            {
                DateTime proxyDllTime = System.IO.File.GetLastWriteTime(proxyDllPath);
                DateTime srcFileTime = System.IO.File.GetLastWriteTime(templateSrcName);

                if (proxyDllTime < srcFileTime) // if the template is newer than the proxy dll;
                    rebuildProxy = true;
            }
            else   // proxy dll exists. but no template. 
            {
                InitializeMethods(proxyDllPath);   // user may not have the enough knowledge about this operation, we simply load the existing one. 
                return;
            }

            if (rebuildProxy)
            {
                // With no DLL and no template, this read is still reached and throws
                // FileNotFoundException.
                string sourceCodes = System.IO.File.ReadAllText(templateSrcName);
                // Plain string replacement fills every occurrence of each placeholder before
                // compiling.
                sourceCodes = sourceCodes.Replace("%SubassemblyClassName_Proxy%", 
                    "FilterDrain");

                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", 
                    "25e3bab39fad4323be4a9ca0c272d4dd");

                sourceCodes = sourceCodes.Replace("%Version_Proxy%", 
                    "10.4.524.0");

                var references = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Deleting first means a failed compile leaves no DLL, so the next start takes the
                // rebuild path again.
                if (System.IO.File.Exists(proxyDllPath))  System.IO.File.Delete(proxyDllPath);
                CompileCodes(sourceCodes, references, proxyDllPath);
            }

            InitializeMethods(proxyDllPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            // Any load, lookup or construction failure is thrown on with its cause.
            try
            {
                Assembly assemblyLoaded = System.Reflection.Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, rather than return
                // null.
                Type classType = assemblyLoaded.GetType("Autodesk.SubassemblyComposer.CivilRuntime.FilterDrain", true);

                _DrawMethod = classType.GetMethod("Draw");
                _GetLogicalNamesMethod = classType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = classType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = classType.GetMethod("GetOutputParameters");

                // CreateInstance needs a public parameterless constructor on the compiled type.
                _subassemblyProxy = System.Activator.CreateInstance(classType);
            }
            catch (System.Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            };
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // set compiler parameters
            var objCompilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            objCompilerParameters.GenerateExecutable = false;

            using (var objCodeProvider = new CSharpCodeProvider())
            {
                // compile the assembly
                var compilerResults = objCodeProvider.CompileAssemblyFromSource(objCompilerParameters,
                    new string[] { sourceCodes });

                // check whether there's compile error.
                if (compilerResults.Errors.HasErrors)
                {
                    // Each CompilerError is converted to text and joined with line breaks, so the
                    // exception lists every error.
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResults.Errors))); 
                }
            }
        }

        #endregion

        #region Public Methods  
        /// <summary>
        /// Passing null as the argument list means the proxy method must take no parameters.
        /// </summary>
        public void Draw()
        {
            // Any return value is discarded.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetLogicalNames()
        {
            // Reflection wraps any exception thrown inside the proxy method in a
            // TargetInvocationException.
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
