/*
 * Builds, when needed, and loads a proxy assembly from a text template, then forwards Draw and the
 * parameter queries to it through reflection. The static constructor rebuilds the proxy when it is
 * missing or older than the template, by filling in placeholders and compiling the result. It then
 * loads the type, caches its four methods and creates one shared instance. Each public method
 * invokes the matching cached method on that instance.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.CodeDom.Compiler;
using System.Windows.Forms;

using Microsoft.CSharp;

namespace Subassembly
{	
	internal class SYSATIX_CarriagewayV2
	{
		/// <summary>
		/// Static state set once by the type initializer and shared by all instances.
		/// </summary>
		private static object _subassemblyProxy = null;
		private static MethodInfo _DrawMethod = null;
		private static MethodInfo _GetLogicalNamesMethod = null;
		private static MethodInfo _GetInputParametersMethod = null;
		private static MethodInfo _GetOutputParametersMethod = null;
		
		static SYSATIX_CarriagewayV2()
		{
			string directoryOfThisAssembly = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			// The proxy sits beside this assembly, while the template sits beside the host
			// executable.
			string proxyFilePath = Path.Combine(directoryOfThisAssembly, "6d9fb1563cbc4704a4822835b0606bc6" + "_Proxy.dll");
			
			string destPath = Path.GetDirectoryName(Application.ExecutablePath);
			string templateFilePath = Path.Combine(destPath, "ProxyDllTemplate.tpl");
			
			bool needToCompile = false;
			
			// If neither the proxy nor the template exists, reading the template later throws, so
			// the type fails to initialize.
			if(!File.Exists(proxyFilePath))
				needToCompile = true;
			else
			{
				if(File.Exists(templateFilePath))
				{
					DateTime LastdllTime = File.GetLastWriteTime(proxyFilePath);
					DateTime LasttemplateFileModifyTime = File.GetLastWriteTime(templateFilePath);
					
					// A proxy written before the template's last change is stale, so it is
					// rebuilt.
					if(LastdllTime < LasttemplateFileModifyTime)
						needToCompile = true;
				}
				else
				{
					// Proxy exists but the template is gone: nothing can be rebuilt, so
					// the existing proxy is loaded as is.
					InitializeMethods(proxyFilePath);
					return;
				}					
			}
			
			if(needToCompile)
			{
				// Load the file as a single string.
				string tplString = File.ReadAllText(templateFilePath);
				
				// Replace the placehold in the template file
				string sourceCodes = tplString.Replace("%SubassemblyClassName_Proxy%", "SYSATIX_CarriagewayV2");
				sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "6d9fb1563cbc4704a4822835b0606bc6");
				sourceCodes = sourceCodes.Replace("%Version_Proxy%", "13.2.1758.0");

				// Compile code
				string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
				
				// The stale proxy is removed before the compiler writes a new one to the same
				// path.
				if(File.Exists(proxyFilePath))
					File.Delete(proxyFilePath);

				CompileCodes(sourceCodes, assembliesReferenced, proxyFilePath);
			}
			
			// Initialize the proxy methods
			InitializeMethods(proxyFilePath);
		}

		private static void InitializeMethods(string dllFile)
		{
			// Any load, lookup or construction failure is thrown on with its cause here.
			try
			{
				// load the proxy assembly
				var assembly = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw, which the catch below wraps.
				Type proxyType = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.SYSATIX_CarriagewayV2", true);
				// GetMethod returns null for a name the proxy type lacks, so the forwarding call
				// for it would fail only when used.
				_DrawMethod = proxyType.GetMethod("Draw");
				_GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");

				_subassemblyProxy = Activator.CreateInstance(proxyType);
			}
			catch(Exception ex)
			{
				throw new System.ApplicationException("Failed to load the proxy assembly!", ex);
			}
		}
		
		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{
			// Use the C# compiler to generate the .dll
			var options = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			options.GenerateExecutable = false;
			
			using (CSharpCodeProvider provider = new CSharpCodeProvider())
			{
				CompilerResults cr = provider.CompileAssemblyFromSource(options, new string[] { sourceCodes });
				if (cr.Errors.HasErrors)
				{
					// Each compiler error is written on its own line after the message.
					throw new System.ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(cr.Errors)));
				}
			}
		}
		
		public void Draw()
		{
			// The proxy method takes no arguments, and its return value is discarded.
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
