/*
 * Forwards four calls to a subassembly object that lives in a library built at run time from a
 * text template. On first use the static constructor decides whether the library must be rebuilt,
 * compiles it with the placeholders filled in if so, then loads it and caches the proxy type's
 * methods and one instance of it. Every instance of this class shares that single object.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    internal class SYSATIX_BritishKerbs
    {
        /// <summary>
        /// Created once by InitializeMethods and shared by every instance; the method fields below
        /// are invoked on it.
        /// </summary>
        private static object _subassemblyProxy;
        private static MethodInfo _DrawMethod;
        private static MethodInfo _GetLogicalNamesMethod;
        private static MethodInfo _GetInputParametersMethod;
        private static MethodInfo _GetOutputParametersMethod;

        static SYSATIX_BritishKerbs()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The library is written beside this assembly, while the template is looked up beside
            // the host executable, so the two folders may differ.
            string assemblyFolder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string outputFile = Path.Combine(assemblyFolder, "0616ae1de39b4757a70b28f5afdb076b_Proxy.dll");

            string applicationFolder = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(applicationFolder, "ProxyDllTemplate.tpl");
            bool shouldCreateDll = false;
            // The library is rebuilt when it is missing or its write time is earlier than the
            // template's. If it exists and the template is absent, it is loaded as is.
            if (!File.Exists(outputFile)) shouldCreateDll = true;
            else if (File.Exists(templateFile))
            {
                DateTime dtDll = File.GetLastWriteTime(outputFile);
                DateTime dtTemplate = File.GetLastWriteTime(templateFile);

                if (dtDll < dtTemplate) shouldCreateDll = true;
            }
            else
            {
                InitializeMethods(outputFile);
                return;
            }

            // When the library is missing the template must exist, since ReadAllText throws
            // otherwise and the static constructor fails, leaving this class unusable for the rest
            // of the process.
            if (shouldCreateDll)
            {
                string codes = File.ReadAllText(templateFile);
                codes = codes.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_BritishKerbs");
                codes = codes.Replace("%XamlFileName_Proxy%", "0616ae1de39b4757a70b28f5afdb076b");
                codes = codes.Replace("%Version_Proxy%", "13.2.1758.0");
                string[] assemblies = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // If compilation then fails, no old library remains, so the next start rebuilds
                // it.
                if (File.Exists(outputFile)) File.Delete(outputFile);
                CompileCodes(codes, assemblies, outputFile);
            }

            InitializeMethods(outputFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                Assembly assm = Assembly.LoadFrom(dllFile);
                // Passing true makes GetType throw when the type is absent, which the catch below
                // throws on with its cause.
                Type type = assm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_BritishKerbs", true);

                // A missing name leaves its field null, and an overloaded name throws, which the
                // catch turns into an ApplicationException.
                _DrawMethod = type.GetMethod("Draw");
                _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = type.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");

                _subassemblyProxy = Activator.CreateInstance(type);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly!", ex);
            }
        }

        #region Compile source codes to DLL 
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The true argument requests debug information, and GenerateExecutable set to false
            // makes the output a library.
            System.CodeDom.Compiler.CompilerParameters cp =
                            new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);

            cp.GenerateExecutable = false;

            using (Microsoft.CSharp.CSharpCodeProvider csp = new Microsoft.CSharp.CSharpCodeProvider())
            {
                System.CodeDom.Compiler.CompilerResults result = csp.CompileAssemblyFromSource(cp, new string[] { sourceCodes });
                // The message gets each error's ToString text, joined by newlines.
                if (result.Errors.HasErrors) { throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(result.Errors))); }
            }
        }
        #endregion

        #region Proxy Methods
        /// <summary>
        /// Invokes with no arguments, so each proxy method must take no parameters; any return
        /// value is discarded, and an exception from the proxy arrives wrapped in a
        /// TargetInvocationException.
        /// </summary>
        public void Draw()
        {
            _DrawMethod.Invoke(_subassemblyProxy,null);
        }
        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy,null);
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
