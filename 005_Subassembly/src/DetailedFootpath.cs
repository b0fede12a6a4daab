/*
 * Builds a library at run time from a text template beside the application, then reaches it
 * through reflection. The static constructor rebuilds the library beside this assembly when it is
 * absent or older than the template. To rebuild, it fills the template's placeholders, deletes any
 * old file and compiles the source to that path. It then loads the library and caches four method
 * handles and one instance of the loaded type in static fields. The public methods forward to
 * those handles, so every instance shares one proxy.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.CSharp;

namespace Subassembly
{
   internal class DetailedFootpath
   {
      /// <summary>
      /// Shared by all instances; set once in InitializeMethods and used as the target of every
      /// forwarded call.
      /// </summary>
      private static object _subassemblyProxy;
      private static MethodInfo _DrawMethod;
      private static MethodInfo _GetLogicalNamesMethod;
      private static MethodInfo _GetInputParametersMethod;
      private static MethodInfo _GetOutputParametersMethod;

      static DetailedFootpath()
      {
         _subassemblyProxy = null;
         _DrawMethod = null;
         _GetLogicalNamesMethod = null;
         _GetInputParametersMethod = null;
         _GetOutputParametersMethod = null;

         string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
         string proxyDllPath = Path.Combine(assemblyDirectory, "114d7af69654433fa40b79fa18068f85_Proxy.dll");
         string applicationDirectory = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
         string templatePath = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");

         bool needsCompile = false;
         if (!File.Exists(proxyDllPath))
         {
            needsCompile = true;
         }
         else
         {
            if (!File.Exists(templatePath))
            {
               // A library exists but its template is gone, so the existing library is loaded as is.
               InitializeMethods(proxyDllPath);
               return;
            }

            DateTime proxyWriteTime = File.GetLastWriteTime(proxyDllPath);
            DateTime templateWriteTime = File.GetLastWriteTime(templatePath);
            // Strict comparison: equal timestamps keep the existing library, and only a newer
            // template forces a rebuild.
            if (proxyWriteTime < templateWriteTime)
            {
               needsCompile = true;
            }
         }

         if (needsCompile)
         {
            // Also reached when no library exists, so the template must then be present or reading
            // it throws and the type fails to initialise.
            string template = File.ReadAllText(templatePath);
            string sourceCode = template.Replace("%SubassemblyClassName_Proxy%", "DetailedFootpath");
            sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "114d7af69654433fa40b79fa18068f85");
            sourceCode = sourceCode.Replace("%Version_Proxy%", "13.0.613.0");

            string[] references = new string[]
            {
               "System.Windows.Forms.dll",
               "Microsoft.CSharp.dll",
               "System.dll"
            };

            // Because the file is removed before compiling, a failed compile leaves no library, so
            // the next start compiles again rather than loading the outdated one.
            if (File.Exists(proxyDllPath))
            {
               File.Delete(proxyDllPath);
            }

            CompileCodes(sourceCode, references, proxyDllPath);
         }

         InitializeMethods(proxyDllPath);
      }

      private static void InitializeMethods(string dllFile)
      {
         try
         {
            Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
            // Passing true makes GetType throw when the type is missing; like any other load
            // failure it is wrapped in ApplicationException, which escapes the static constructor
            // as a type-initialisation failure.
            Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.DetailedFootpath", true);
            _DrawMethod = proxyType.GetMethod("Draw");
            _GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
            _GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
            _GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
            _subassemblyProxy = Activator.CreateInstance(proxyType);
         }
         catch (Exception ex)
         {
            throw new ApplicationException("Failed to load the proxy assembly!", ex);
         }
      }

      private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
      {
         // The third argument asks for debug information, and GenerateExecutable set to false
         // makes the output a library rather than a program.
         CompilerParameters parameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
         parameters.GenerateExecutable = false;

         using (CSharpCodeProvider provider = new CSharpCodeProvider())
         {
            CompilerResults results = provider.CompileAssemblyFromSource(parameters, new string[] { sourceCodes });
            if (results.Errors.HasErrors)
            {
               // All diagnostics are joined one per line and appended directly after the message
               // text.
               string errors = string.Join(Environment.NewLine,
                  results.Errors.Cast<CompilerError>().Select(error => error.ToString()));
               throw new ApplicationException("Failed to compile assembly from source!" + errors);
            }
         }
      }

      public void Draw()
      {
         // Null arguments call the proxy method with no parameters, and its return value is
         // discarded.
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
