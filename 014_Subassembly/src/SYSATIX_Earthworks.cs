using System;
using System.Reflection;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using Microsoft.CSharp;
using System.IO;
// This source file represents a proxy class of "SYSATIX_Earthworks" that redirects all subassembly functions to 
// the compiled one in "4c9acbab59d0446d8962c0b89d5468ff_Proxy.dll" located in the same folder.

namespace Subassembly
{
    class SYSATIX_Earthworks
    {
        static object _subassemblyProxy = null;
        static MethodInfo _DrawMethod = null;
        static MethodInfo _GetLogicalNamesMethod = null;
        static MethodInfo _GetInputParametersMethod = null;
        static MethodInfo _GetOutputParametersMethod = null;

        static SYSATIX_Earthworks()
        {
            // The proxy library sits beside this assembly, while the template sits beside the host
            // executable, so the two can be in different folders.
            string codeFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string dllFilePath = Path.Combine(codeFolder, "4c9acbab59d0446d8962c0b89d5468ff_Proxy.dll");
            string appFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFilePath = Path.Combine(appFolder, "ProxyDllTemplate.tpl");
            bool needToCompile = false;

            // Whether the compiled DLL exists
            if (!File.Exists(dllFilePath)) needToCompile = true;
            else if (File.Exists(templateFilePath))
            {
                // Or the DLL has expired compared with the template, 
                var dllFileTime = File.GetLastWriteTime(dllFilePath);
                var templateFileTime = File.GetLastWriteTime(templateFilePath);
                // A library last written before the template is rebuilt, so editing the template
                // forces every proxy to regenerate on its next load.
                if (dllFileTime < templateFileTime) needToCompile = true;
            }
            else // the template does not exist
            {
                // When the proxy library exists but the template does not, no rebuild can happen,
                // and the existing library is loaded as is.
                InitializeMethods(dllFilePath);
                return;
            }

            if (needToCompile)
            {
                // Xaml file name is used as both the ProxyDLL file name and internal calling method for proxy dll, make sure they match
                string templateContent = File.ReadAllText(templateFilePath);
                // The three placeholders must match the template's tokens exactly, because any
                // token left unreplaced stays in the source that gets compiled.
                string newCodeContent = templateContent.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_Earthworks");
                newCodeContent = newCodeContent.Replace("%XamlFileName_Proxy%", "4c9acbab59d0446d8962c0b89d5468ff");
                newCodeContent = newCodeContent.Replace("%Version_Proxy%", "13.2.1758.0");

                string[] assemblyFileNames = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Temporarily remove the dll before compiling new one
                if (File.Exists(dllFilePath)) File.Delete(dllFilePath);
                // A compile error throws out of the static constructor, so this type cannot be
                // used for the rest of the application domain.
                CompileCodes(newCodeContent, assemblyFileNames, dllFilePath);
            }

            InitializeMethods(dllFilePath);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly dll = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type throw here rather than return null, and that
                // exception is caught below.
                Type classType = dll.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_Earthworks", true);
                _DrawMethod = classType.GetMethod("Draw");
                _GetLogicalNamesMethod = classType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = classType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = classType.GetMethod("GetOutputParameters");
                // One shared instance serves every SYSATIX_Earthworks object, because the fields it
                // is stored in are static.
                _subassemblyProxy = Activator.CreateInstance(classType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // Passing true keeps the compiled assembly on disk at the output path, which the
            // timestamp check reads on later loads.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            parameters.GenerateExecutable = false;
            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                var results = provider.CompileAssemblyFromSource(parameters, sourceCodes);
                if (results.Errors.HasErrors)
                {
                    throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
                }
            }
        }

        public void Draw()
        {
            // Each forwarding call passes no arguments, so the proxy's methods must take none.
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
