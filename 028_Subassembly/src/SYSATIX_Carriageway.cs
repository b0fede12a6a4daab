/*
 * Wraps a proxy assembly that is compiled at run time from a template and forwards four
 * parameterless calls to it. The static constructor runs once per process and decides whether to
 * rebuild the proxy DLL. When a rebuild is needed, it fills in the template, compiles it, and then
 * loads the result by reflection. The method handles and the single proxy instance are static, so
 * every SYSATIX_Carriageway object forwards to the same proxy object.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
   // This subassembly is used to pack the subassembly into a kind of library
   // It will compile and generate a DLL automatically and bind it to the subassembly class module
   
   internal class SYSATIX_Carriageway
   {
      /// <summary>
      /// One proxy instance is shared by all wrappers; it is created last in InitializeMethods,
      /// after all four method lookups have run.
      /// </summary>
      private static object _subassemblyProxy = null;
      private static MethodInfo _DrawMethod = null;
      private static MethodInfo _GetLogicalNamesMethod = null;
      private static MethodInfo _GetInputParametersMethod = null;
      private static MethodInfo _GetOutputParametersMethod = null;
      
      // constructor
      static SYSATIX_Carriageway()
      {
         string dllPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
         // The proxy DLL sits beside this assembly, while the template is read from the host
         // executable's folder, so the two folders may differ.
         string dllFile = Path.Combine(dllPath, "5e2cd271980d40c2b187fc24ded1209a_Proxy.dll");
         
         string templatesPath = Path.GetDirectoryName(Application.ExecutablePath);
         string templateFile = Path.Combine(templatesPath, "ProxyDllTemplate.tpl");
         
         bool shouldCreateDLL = false;
         
         if (!File.Exists(dllFile))
         {
            shouldCreateDLL = true;
         }
         else if (File.Exists(templateFile)) // check the time stamp
         {
            DateTime dllTime = File.GetLastWriteTime(dllFile); // for proxy dll file
            DateTime templateTime = File.GetLastWriteTime(templateFile);  // for tpl file
            
            // A template written after the DLL forces a rebuild; for example, a DLL written at
            // 10:00 and a template at 10:05 gives dllTime < templateTime.
            if (dllTime < templateTime)
            {
               shouldCreateDLL = true;
            }
         }
         else
         {
            // With a proxy file present but no template, the existing proxy is loaded as is.
            InitializeMethods(dllFile);
            return;
         }
         
         if (shouldCreateDLL)
         {
            string fileContent = File.ReadAllText(templateFile);
            // The placeholders become this class's name, the DLL's base name and a version, so the
            // generated type carries the name that InitializeMethods looks up.
            fileContent = fileContent.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_Carriageway");
            fileContent = fileContent.Replace("%XamlFileName_Proxy%", "5e2cd271980d40c2b187fc24ded1209a");
            fileContent = fileContent.Replace("%Version_Proxy%", "13.0.613.0");
            
            var assemblies = new[]{"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll"};
            
            // Removing the old DLL first means a failed compile leaves no proxy behind, so the
            // next start finds it missing and tries to build again.
            if(File.Exists(dllFile))
               File.Delete(dllFile);
            
            // Compile the target code into a DLL
            CompileCodes(fileContent, assemblies, dllFile);
         }
         
         // Load the subassembly's proxy
         InitializeMethods(dllFile);
      }
      
      private static void InitializeMethods(string dllFile)
      {
      	// Any load or lookup failure is thrown on with its cause.
      	try
      	{
      		Assembly assembly = Assembly.LoadFrom(dllFile);
            // Passing true makes a missing type throw, and the catch wraps that; GetMethod by name
            // throws when a name is overloaded, which is wrapped too.
            Type type = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_Carriageway", true);
            _DrawMethod = type.GetMethod("Draw");
            _GetLogicalNamesMethod = type.GetMethod("GetLogicalNames");
            _GetInputParametersMethod = type.GetMethod("GetInputParameters");
            _GetOutputParametersMethod = type.GetMethod("GetOutputParameters");
            _subassemblyProxy = Activator.CreateInstance(type);
      	}
         catch(Exception ex)
         {
            throw new ApplicationException("Failed to load the proxy assembly!", ex);
         }
      }
      
      private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
      {
         // The third argument requests debug information, and GenerateExecutable set to false
         // makes the output a class library rather than an executable.
         CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
         cp.GenerateExecutable = false;
         
         using(Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
         {
            CompilerResults cr = provider.CompileAssemblyFromSource(cp, sourceCodes);
            
            if(cr.Errors.HasErrors)
            {
               // Every compiler error is appended, one per line, so the exception text lists them
               // all rather than only the first.
               throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(cr.Errors)));
            }
         }
      }  
      
      public void Draw()
      {
      	// Invoke passes no arguments, so the proxy's Draw must take none, and any return value is
      	// discarded; the three forwarders below follow the same rule.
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
