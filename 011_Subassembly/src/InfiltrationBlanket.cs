/*
 * Builds, caches and loads a compiled proxy library, then forwards four parameterless calls to one
 * shared proxy instance by reflection. The static constructor runs first: it recompiles the proxy
 * from a text template when the proxy file is missing or older than the template, then loads it.
 * InitializeMethods fills the static fields that every wrapper reads.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;

namespace Subassembly
{
	class InfiltrationBlanket
	{
		/// <summary>
		/// Single proxy instance created by InitializeMethods and shared by all InfiltrationBlanket
		/// objects.
		/// </summary>
		static object _subassemblyProxy = null;
		static System.Reflection.MethodInfo _DrawMethod = null;		
		static System.Reflection.MethodInfo _GetLogicalNamesMethod = null;		
		static System.Reflection.MethodInfo _GetInputParametersMethod = null;		
		static System.Reflection.MethodInfo _GetOutputParametersMethod = null;		
		
		static InfiltrationBlanket()
		{
			
			// The proxy sits beside this assembly, while the template is looked up beside the
			// running executable, and the two folders can differ.
			string curPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			string proxyPath = Path.Combine(curPath, "93012ec2e3a444a6929a9c6189fc943b" + "_Proxy.dll");
			
			string folderPath = Path.GetDirectoryName(Application.ExecutablePath);
			string proxyTemplateFile = Path.Combine(folderPath, "ProxyDllTemplate.tpl");

			bool recompile = false;
			
			if (!File.Exists(proxyPath))
			{
				recompile = true;
			}
			else if (File.Exists(proxyTemplateFile))
			{
				// If the template was edited after the proxy was written, the proxy is rebuilt; a
				// proxy of equal or newer time is reused.
				if (File.GetLastWriteTime(proxyPath) < File.GetLastWriteTime(proxyTemplateFile))
					recompile = true;
			}
			else
			{
				// With a proxy present but no template, the existing proxy is loaded as is.
				InitializeMethods(proxyPath);
				return;
			}

			if (recompile)
			{
                string allCodes = File.ReadAllText(proxyTemplateFile);

                allCodes = allCodes.Replace("%SubassemblyClassName_Proxy%", "InfiltrationBlanket");
                allCodes = allCodes.Replace("%XamlFileName_Proxy%", "93012ec2e3a444a6929a9c6189fc943b");
                allCodes = allCodes.Replace("%Version_Proxy%", "10.4.524.0");
			
                string[] assembliesReferenced = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Removing the old proxy first means a failed compile leaves no file, so the next
                // load compiles again.
                if (File.Exists(proxyPath))
                    File.Delete(proxyPath);

                CompileCodes(allCodes, assembliesReferenced, proxyPath);
			}
			
			InitializeMethods(proxyPath);		
		}

		private static void InitializeMethods(string dllFile)
		{
			// Any load, lookup or construction failure is thrown on with its cause.
			try
			{
				System.Reflection.Assembly asm = System.Reflection.Assembly.LoadFrom(dllFile);

				// Passing true makes a missing type throw, which the catch below wraps.
				Type subassemblyProxyType = asm.GetType("Autodesk.SubassemblyComposer.CivilRuntime.InfiltrationBlanket", true);

				// GetMethod returns null for an absent name without throwing, so such a gap shows
				// only when the matching wrapper is called.
				_DrawMethod = subassemblyProxyType.GetMethod("Draw");				
				_GetLogicalNamesMethod = subassemblyProxyType.GetMethod("GetLogicalNames");				
				_GetInputParametersMethod = subassemblyProxyType.GetMethod("GetInputParameters");				
				_GetOutputParametersMethod = subassemblyProxyType.GetMethod("GetOutputParameters");				
				
				_subassemblyProxy = Activator.CreateInstance(subassemblyProxyType);

			}
			catch (System.Exception ex)
			{
				throw new ApplicationException("Failed to load the proxy assembly!", ex);
			}
		}

		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{			
            // The third argument requests debug information; GenerateExecutable false makes the
            // output a library.
            CompilerParameters cp = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            
            cp.GenerateExecutable = false;

            using (CSharpCodeProvider provider = new CSharpCodeProvider())
            {
                CompilerResults cr = provider.CompileAssemblyFromSource(cp, new string[] { sourceCodes });
                
                if (cr.Errors.HasErrors)
                {
                    // Each compiler error is appended, one per line, directly after the message.
                    throw new ApplicationException("Failed to compile assembly from source!"
                            + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(cr.Errors)));
                }
			}
		}
		
		public void Draw ()
		{
			// The proxy methods get no arguments and any return value is dropped; an exception
			// thrown inside the proxy arrives wrapped in TargetInvocationException.
			_DrawMethod.Invoke(_subassemblyProxy, null);
		}
		
		public void GetLogicalNames ()
		{
			_GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
		}
		
		public void GetOutputParameters ()
		{
			_GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
		}
		
		public void GetInputParameters ()
		{
			_GetInputParametersMethod.Invoke(_subassemblyProxy, null);
		}
		
	}
}
