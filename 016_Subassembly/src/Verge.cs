using System;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;
using System.CodeDom.Compiler;

namespace Subassembly
{
    class Verge
    {
        // Create the inner instance of object of the class Subassembly.Verge
        // -> which will has the acutal functionality of the Subassembly
        private static object _subassemblyProxy = null;

        // The methods used for invoking calculation functions and some of data retreival functions in the inner instance
        private static MethodInfo _DrawMethod = null;

        private static MethodInfo _GetLogicalNamesMethod = null;

        private static MethodInfo _GetInputParametersMethod = null;

        private static MethodInfo _GetOutputParametersMethod = null;

        // Static constructor:
        // -> Initialize the Proxy object's internal mechanism
        // -> Including the acutal object which will execute the functionality of the SubAssembly
        // -> Loading or regenerate the dll assembly, initialize inner compiled object's methods
        static Verge()
        {
            // Finding the dll path location for the proxy dll
            string assemblyDirectory = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            string dllPath = Path.Combine(assemblyDirectory, "98d3d750f4fc4eaa93e8956e68b624ee_Proxy.dll");

            // The template sits beside the host executable, while the DLL sits beside this
            // assembly, so the two folders can differ.
            string exePath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string proxyDllTplFile = Path.Combine(exePath, "ProxyDllTemplate.tpl");
            bool isRegenerationRequired = false;

            // if the .dll file is not exist
            if (!File.Exists(dllPath))
            {
                isRegenerationRequired = true;
            }
            else
            {
                // if the .tpl file is not found in the application data folder, just use the existing .dll file
                // -> in case the user deleted the template file in the program data folder
                if (File.Exists(proxyDllTplFile))
                {
                    // if the .dll file is older than the tpl file, need to regenerate the codes
                    if (File.GetLastWriteTime(dllPath) < File.GetLastWriteTime(proxyDllTplFile))
                    {
                        isRegenerationRequired = true;
                    }
                }
            }

            // Compile to a .dll file from the template
            if (isRegenerationRequired)
            {
                string proxyDllTemplateCodes = File.ReadAllText(proxyDllTplFile);
                // Replace substitutes every occurrence of each placeholder, matched exactly and
                // case-sensitively.
                string proxyDllCodes = proxyDllTemplateCodes.Replace("%SubassemblyClassName_Proxy%", "Verge");
                proxyDllCodes = proxyDllCodes.Replace("%XamlFileName_Proxy%", "98d3d750f4fc4eaa93e8956e68b624ee");
                proxyDllCodes = proxyDllCodes.Replace("%Version_Proxy%", "11.0.656.0");
                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
                if (File.Exists(dllPath))
                {
                    // Deleting first means that if compilation then fails, no DLL remains, so the
                    // next load of this class sees it missing and tries to regenerate.
                    File.Delete(dllPath);
                }
                CompileCodes(proxyDllCodes, assembliesReferenced, dllPath);
            }

            // Create the inner proxy object
            InitializeMethods(dllPath);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly assembly = Assembly.LoadFrom(dllFile);
                // The lookup throws when the type is missing, so it falls into the catch, which
                // throws on with its cause.
                Type objType = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.Verge", true);
                _DrawMethod = objType.GetMethod("Draw");
                _GetLogicalNamesMethod = objType.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = objType.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = objType.GetMethod("GetOutputParameters");
                // The instance is created last, so it is set only after all four method lookups
                // have run without an exception.
                _subassemblyProxy = Activator.CreateInstance(objType);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information, and the DLL is written to the given
            // output path.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            cp.GenerateExecutable = false;
            using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
            {
                CompilerResults res = codeProvider.CompileAssemblyFromSource(cp, sourceCodes);
                if (res.Errors.HasErrors)
                {
                    // Thrown inside the static constructor, this surfaces as a
                    // TypeInitializationException on every later use of Verge in the same process.
                    throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(res.Errors)));
                }
            }
        }

        // Use the computational methods invoked from inner object, instead of implementing the actual functionalty in the proxy dll
        public void Draw()
        {
            // The inner object and the method handles are static, so every Verge instance forwards
            // to the same single inner object.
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
