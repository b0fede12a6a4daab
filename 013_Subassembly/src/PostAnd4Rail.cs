using System;
using System.Linq;
using System.CodeDom.Compiler;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using Microsoft.CSharp;

// This class encapsulates the proxy code for a subassembly
namespace Subassembly
{
    /// <summary>
    /// Every instance shares one logic object held in static fields, so all instances forward to
    /// the same state.
    /// </summary>
    internal class PostAnd4Rail
    {
        // This static member stores a single instance of the subassembly logic
        private static object _subassemblyProxy;
        
        // These static members store reflection-retrieved information
        // about specific methods on the subassembly logic class.
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;
        
        // A static constructor assures that we only compile the code once per AppDomain.
        // This will happen the first time that the class is used.
        static PostAnd4Rail()
        {
            // The fields are reset first so that a failed load leaves them null rather than
            // holding partial values.
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;
            
            // Get the folder that contains the host assembly, which contains
            // the exposed Subassembly class.
            string startUpPath = 
                Path.GetDirectoryName(
                    Assembly.GetExecutingAssembly().Location);
            
            // The path to the resulting compiled,
            // dynamically "built" assembly.
            string assemblyPath = Path.Combine(startUpPath, 
                "26e29367ee4b4733b85cd35fc2f93e46_Proxy.dll");
            
            // Get the path to the folder that contains the host executable.
            // This is the Civil 3D application folder.
            string installPath = 
                Path.GetDirectoryName(
                    Application.ExecutablePath);
            
            // The subassembly template file.
            string templateFile = 
                Path.Combine(installPath, "ProxyDllTemplate.tpl");
            
            // Check to see if the source code needs to be regenerated and recompiled.
            // This compares the proxy assembly's date-time with the template file's.
            bool regenerateProxyCompileCode = false;
            // Regeneration happens only when the proxy is missing or older than the template. A
            // missing template with no proxy still reaches the read below, which then throws
            // inside the static constructor.
            if (!File.Exists(assemblyPath))
                regenerateProxyCompileCode = true;
            else
            {
                if (File.Exists(templateFile))
                {
                    DateTime proxyDLLCreated = File.GetLastWriteTime(assemblyPath);
                    DateTime templateTime = File.GetLastWriteTime(templateFile);
                    // Equal timestamps count as current. Only a template written strictly later
                    // than the proxy forces a rebuild.
                    if (proxyDLLCreated < templateTime)
                        regenerateProxyCompileCode = true;
                }
                else
                {
                    // With the proxy present but the template missing, the existing proxy is loaded
                    // as is.
                    InitializeMethods(assemblyPath);
                    return;
                }
            }
            
            if (regenerateProxyCompileCode)
            {
                // Read the code template for the subassembly
                string dllTemplateCode = File.ReadAllText(templateFile);
                
                // Substitute variables in the template code.
                string sourceCodes = dllTemplateCode.Replace("%SubassemblyClassName_Proxy%", "PostAnd4Rail");
                // These tokens must match the placeholders in the template exactly. An unmatched
                // token is left as written and will likely break the compile.
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "26e29367ee4b4733b85cd35fc2f93e46");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.0.613.0");
                
                // Build the list of referenced assemblies
                // for the proxy assembly.
                // Microsoft.CSharp.dll is listed so the template code can use dynamic.
                string[] assembliesReferenced = 
                    new string[] 
                    {
                        "System.Windows.Forms.dll",
                        "Microsoft.CSharp.dll",
                        "System.dll",
                    };
                
                // Delete any existing compiled proxy assembly because
                // it is out of date.
                if (File.Exists(assemblyPath))
                    File.Delete(assemblyPath);
                
                // Compile the proxy assembly.
                CompileCodes(sourceCodes, 
                    assembliesReferenced, assemblyPath);
                
            }
            
            // Initialize method information on each load.
            InitializeMethods(assemblyPath);
            
        }
        
        /// <summary>
        /// This method loads the compiled assembly and
        /// retrieves reflection information about certain methods.
        /// </summary>
        /// <param name="dllFile"></param>
        private static void InitializeMethods(string dllFile)
        {
            // Any load, lookup or construction failure is thrown on with its cause here.
            try
            {
                // Load the newly compiled DLL from disk
                Assembly assembly = Assembly.LoadFrom(dllFile);
                
                // Get the container logic class type
                Type proxyClass = 
                    assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.PostAnd4Rail", 
                    true);
                
                // Get MethodInfo for Draw
                _DrawMethod = proxyClass.GetMethod("Draw");
                // GetMethod returns null when a name is absent or overloaded ambiguity is not an
                // issue here. A missing method leaves its field null while the others still load.
                _GetLogicalNamesMethod = proxyClass.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = proxyClass.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = proxyClass.GetMethod("GetOutputParameters");
                
                // Instantiate a single instance of the subassembly logic class
                _subassemblyProxy = Activator.CreateInstance(proxyClass);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }
        
        /// <summary>
        /// This method will compile the proxy class that exposes methods from the 
        /// subassembly logic to the host application, including Civil 3D.
        /// </summary>
        /// <param name="sourceCodes"></param>
        /// <param name="assembliesReferenced"></param>
        /// <param name="outputDLLPath"></param>
        private static void CompileCodes(string sourceCodes, 
            string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument asks for debug information. Output goes straight to the path next
            // to the host assembly, so that folder must be writable.
            CompilerParameters parameters = new CompilerParameters(assembliesReferenced, 
                outputDLLPath, true);
            parameters.GenerateExecutable = false;
            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults results = 
                    provider.CompileAssemblyFromSource(parameters, sourceCodes);
                // Warnings are ignored. Only errors abort, and the exception escapes the static
                // constructor, leaving the type unusable for the rest of the AppDomain.
                if (results.Errors.HasErrors)
                {
                    throw new ApplicationException(
                        "Failed to compile assembly from source!" + 
                            string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(results.Errors)));
                }
            }
        }
        
        /// This method calls the Draw method on the single instance of the subassembly logic.
        public void Draw() 
        {
            // Arguments are passed as null, so the target Draw must take no parameters. Any
            // exception it throws arrives wrapped in TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        /// This method calls the GetLogicalNames method on the single instance of the subassembly logic.
        public void GetLogicalNames() 
        {
            // Like Draw, any return value is discarded. Results only come back through whatever
            // side effects the logic object has.
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        /// This method calls the GetOutputParameters method on the single instance of the subassembly logic.
        public void GetOutputParameters() 
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        /// This method calls the GetInputParameters method on the single instance of the subassembly logic.
        public void GetInputParameters() 
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
    }
}
