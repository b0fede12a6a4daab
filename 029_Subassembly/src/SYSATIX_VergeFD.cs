/*
 * Wraps one instance of a class that is compiled at runtime from a text template and reached only
 * through reflection. The static constructor finds the compiled library beside the executing
 * assembly and the template beside the application's executable. It rebuilds the library from the
 * template when the library is absent or older than the template. It then loads the library and
 * caches one instance and four method handles in static fields. The public instance methods only
 * forward to those cached handles, so every instance of this class shares the same underlying
 * object.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;
using System.CodeDom.Compiler;

namespace Subassembly
{
    internal class SYSATIX_VergeFD
    {
        static object _subassemblyProxy = null;
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;

        static SYSATIX_VergeFD()
        {
            // Check mtime of %XamlFileName_Proxy%_Proxy.dll and ProxyDllTemplate.tpl. Regenerate %XamlFileName_Proxy%_Proxy.dll if the tpl file's mtime is newer.
            string location = Assembly.GetExecutingAssembly().Location;
            var directory = Path.GetDirectoryName(location);
            // The library file name is fixed and matches the value substituted for the file-name
            // placeholder below.
            var subassemblyProxyDllFile = Path.Combine(directory, "4702b1bbb6894a52a800982c99683bbe" + "_Proxy.dll");
            var applicationDir = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            var templateFile = Path.Combine(applicationDir, "ProxyDllTemplate.tpl");
            bool needToRegenerateProxyDll = false;
            if (File.Exists(subassemblyProxyDllFile))
            {
                if (File.Exists(templateFile))
                {
                    DateTime proxyDllWriteTime = File.GetLastWriteTime(subassemblyProxyDllFile);
                    DateTime templateWriteTime = File.GetLastWriteTime(templateFile);
                    // Example: a library written before the template was last saved has an earlier
                    // time, so it is rebuilt; equal times keep the existing library.
                    if (proxyDllWriteTime < templateWriteTime)
                        needToRegenerateProxyDll = true;
                }
                else
                {
                    // When the compiled library exists but the template is missing, the
                    // existing library is loaded as is.
                    InitializeMethods(subassemblyProxyDllFile);
                    return;
                }
            }
            else
            {
                needToRegenerateProxyDll = true;
            }

            if (needToRegenerateProxyDll)
            {
                var tpl = File.ReadAllText(templateFile);
                // Plain string replacement substitutes every occurrence of each token anywhere in
                // the template text.
                var codes = tpl.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_VergeFD");
                codes = codes.Replace("%XamlFileName_Proxy%", "4702b1bbb6894a52a800982c99683bbe");
                codes = codes.Replace("%Version_Proxy%", "13.2.1758.0");

                var referencedAssemblies = new string[3] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Deleting the old library first means a failed compile leaves no file behind, so
                // the next run rebuilds instead of trusting a stale library.
                if (File.Exists(subassemblyProxyDllFile))
                    File.Delete(subassemblyProxyDllFile);
                CompileCodes(codes, referencedAssemblies, subassemblyProxyDllFile);
            }

            // This is reached both after a rebuild and when an existing library is newer than the
            // template.
            InitializeMethods(subassemblyProxyDllFile);
        }

        static void InitializeMethods(string dllFile)
        {
            try
            {
                // Any failure while loading, finding the type or creating the instance is
                // thrown on with its cause.
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing class throw here, so that case reaches the catch
                // instead of leaving a null type.
                Type classType = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_VergeFD", true);
                _DrawMethod = classType.GetMethod("Draw");
                _GetLogicalNamesMethod = classType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = classType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = classType.GetMethod("GetOutputParameters");
                // A single instance is created with the public parameterless constructor, and all
                // forwarding methods share it.
                _subassemblyProxy = Activator.CreateInstance(classType);
            }
            catch (Exception ex)
            {
                // Because this runs inside the static constructor, callers see the exception
                // wrapped in a TypeInitializationException, and any later use of this class fails
                // again.
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument asks for debug information, and the output is a library because
            // GenerateExecutable is false.
            var compileParams = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParams.GenerateExecutable = false;

            using (var compiler = new CSharpCodeProvider())
            {
                CompilerResults results = compiler.CompileAssemblyFromSource(compileParams, sourceCodes);
                // Every compiler error is appended to the message, one per line.
                if (results.Errors.HasErrors)
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
            }
        }

        public void Draw()
        {
            // Invoking with null arguments suits only parameterless methods, and any return value
            // is discarded; the other three forwarding methods work the same way.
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
