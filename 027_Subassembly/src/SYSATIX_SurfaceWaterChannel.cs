/*
 * Builds, loads and forwards calls to a helper library compiled at run time from a text template.
 * The static constructor runs once before first use, decides whether the library beside this
 * assembly must be rebuilt, and compiles it with the C# CodeDOM provider if so. InitializeMethods
 * then loads it, creates one instance of its type and caches four MethodInfo handles. The public
 * instance methods only invoke those handles on that shared instance, so nothing works unless the
 * static constructor finished without throwing.
 */
using System;
using System.Reflection;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;

namespace Subassembly
{
    internal class SYSATIX_SurfaceWaterChannel
    {
        /// <summary>
        /// The proxy instance and the method handles are static, so every instance of this class
        /// forwards to the same single proxy object.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        static SYSATIX_SurfaceWaterChannel()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The library lives beside this assembly, while the template is looked up beside the
            // host executable, so the two directories can differ.
            string fileDir = System.IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDllFile = System.IO.Path.Combine(fileDir, "2b3e54284aea4b069e6d381e5d13758a" + "_Proxy.dll");
            string appDir = System.IO.Path.GetDirectoryName(Application.ExecutablePath);
            string proxyDllTemplateFile = System.IO.Path.Combine(appDir, "ProxyDllTemplate.tpl");
            bool needToRebuildProxy = false;
            // Rebuild when the library is missing, or when both files exist and the template is
            // newer. If neither file exists, reading the template below throws inside the static
            // constructor.
            if (System.IO.File.Exists(proxyDllFile) == false)
            {
                needToRebuildProxy = true;
            }
            else
            {
                if (System.IO.File.Exists(proxyDllTemplateFile) == true)
                {
                    System.DateTime lastBuiltTime = System.IO.File.GetLastWriteTime(proxyDllFile);
                    System.DateTime lastTemplateTime = System.IO.File.GetLastWriteTime(proxyDllTemplateFile);
                    // For example, a library written at 10:00 and a template saved at 10:05 give
                    // 10:00 < 10:05, so the library is rebuilt. Equal times keep the existing
                    // library.
                    if (lastBuiltTime < lastTemplateTime)
                        needToRebuildProxy = true;
                }
                else
                {
                    // With the helper library present but no template to rebuild from, the static
                    // constructor loads it as it is and returns here.
                    InitializeMethods(proxyDllFile);
                    return;
                }
            }

            if (needToRebuildProxy == true)
            {
                // read in the client template file, and fill out the
                // necessary information to build a new client
                string templateText = System.IO.File.ReadAllText(proxyDllTemplateFile);

                // Replace swaps every occurrence of each token. A token missing from the template
                // leaves the text unchanged, without error.
                string sourceCodes = templateText.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_SurfaceWaterChannel");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "2b3e54284aea4b069e6d381e5d13758a");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.0.613.0");

                // declare the references that are needed for the compiling
                string[] assembliesReferenced = new string[] {"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};

                // Deleting first means a failed compile leaves no library behind, so the next
                // start sees it missing and tries to rebuild again.
                if (System.IO.File.Exists(proxyDllFile) == true)
                    System.IO.File.Delete(proxyDllFile);

                CompileCodes(sourceCodes, assembliesReferenced, proxyDllFile);
            }

            // Reached after a rebuild, or when the existing library is up to date.
            InitializeMethods(proxyDllFile);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        private static void InitializeMethods(string dllFile)
        {
            // Every load or activation failure is thrown on with its cause here.
            try
            {
                Assembly proxyDllAssembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw, which the catch below throws on with its
                // cause.
                Type subassemblyProxyType = proxyDllAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_SurfaceWaterChannel", true);
                // GetMethod returns null rather than throwing when no public method has the name.
                _DrawMethod = subassemblyProxyType.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyProxyType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyProxyType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyProxyType.GetMethod("GetOutputParameters");

                // create the underlying instance of the subassembly
                _subassemblyProxy = Activator.CreateInstance(subassemblyProxyType);
            }
            catch (System.Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        /// <summary>
        /// Compiles the source text into a class library at outputDLLPath with the given
        /// references. It throws ApplicationException listing every compiler error when compilation
        /// fails.
        /// </summary>
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // compile parameters
            System.CodeDom.Compiler.CompilerParameters cp = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            // False makes the output a DLL rather than an executable.
            cp.GenerateExecutable = false;

            CSharpCodeProvider provider = new CSharpCodeProvider();

            System.CodeDom.Compiler.CompilerResults results;
            try
            {
                results = provider.CompileAssemblyFromSource(cp, sourceCodes);
            }
            finally
            {
                // The provider is disposed even when compilation throws, in which case that
                // exception propagates and results is never read.
                if (provider != null)
                    provider.Dispose();
            }

            // check for compiling errors
            if (results.Errors.HasErrors)
            {
                // The error texts are joined by newlines and appended directly after the
                // exclamation mark, with no separator before the first one.
                throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
            }
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        public void Draw()
        {
            // The null argument array fits a parameterless target. Any return value is discarded,
            // and an exception thrown by the target arrives wrapped in TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")]
        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
    }
}
