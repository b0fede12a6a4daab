/*
 * Makes sure a proxy library beside the executing assembly is current when the type is first used,
 * then loads it and calls into it through reflection. The static constructor compiles the library
 * from a template in the application directory if the library is missing or older than the
 * template. It then loads the library and caches four method handles and one proxy instance in
 * static fields. Every instance method forwards to that one shared proxy. An exception in the
 * static constructor surfaces as a TypeInitializationException, and the type stays unusable
 * afterwards.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Microsoft.CSharp;

namespace Subassembly
{
	internal class BritishChannel
	{
		/// <summary>
		/// Single proxy object created by InitializeMethods and shared by all BritishChannel
		/// instances.
		/// </summary>
		private static object _subassemblyProxy;
		/// <summary>
		/// GetMethod returns null when no public method of that name exists, so Invoke on that
		/// handle would then fail.
		/// </summary>
		private static MethodInfo _DrawMethod;
		private static MethodInfo _GetLogicalNamesMethod;
		private static MethodInfo _GetInputParametersMethod;
		private static MethodInfo _GetOutputParametersMethod;

		static BritishChannel()
		{
			_subassemblyProxy = null;
			_DrawMethod = null;
			_GetLogicalNamesMethod = null;
			_GetInputParametersMethod = null;
			_GetOutputParametersMethod = null;

			string assemblyDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string proxyDllPath = Path.Combine(assemblyDirectory, "43b83a52f38e46ee8340d6017f29c3bc_Proxy.dll");
			string applicationDirectory = Path.GetDirectoryName(Application.ExecutablePath);
			string templatePath = Path.Combine(applicationDirectory, "ProxyDllTemplate.tpl");
			bool rebuildProxy = false;

			//Decide whether the proxy library has to be (re)built
			if (!File.Exists(proxyDllPath))
			{
				rebuildProxy = true;
			}
			else
			{
				if (!File.Exists(templatePath))
				{
					// With the proxy present but no template, the existing proxy is loaded as is.
					InitializeMethods(proxyDllPath);
					return;
				}

				DateTime proxyWriteTime = File.GetLastWriteTime(proxyDllPath);
				DateTime templateWriteTime = File.GetLastWriteTime(templatePath);
				// A proxy written before the template's last write is rebuilt, while equal
				// timestamps keep the existing proxy.
				if (proxyWriteTime < templateWriteTime)
				{
					rebuildProxy = true;
				}
			}

			//Build the proxy library from the template
			if (rebuildProxy)
			{
				string template = File.ReadAllText(templatePath);
				// Each Replace substitutes every occurrence of its placeholder in the template
				// text.
				string sourceCode = template.Replace("%SubassemblyClassName_Proxy%", "BritishChannel");
				sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "43b83a52f38e46ee8340d6017f29c3bc");
				sourceCode = sourceCode.Replace("%Version_Proxy%", "13.0.613.0");

				string[] references = new string[]
				{
					"System.Windows.Forms.dll",
					"Microsoft.CSharp.dll",
					"System.dll"
				};

				// The stale proxy is removed so the compiler can write a fresh file to the same
				// path.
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
			// Any load or lookup failure is thrown on with its cause.
			try
			{
				Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw instead of returning null, so the catch
				// below reports it.
				Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.BritishChannel", true);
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
			// The third argument asks for debug information, and the compiled library is written
			// to outputDLLPath.
			CompilerParameters compilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			compilerParameters.GenerateExecutable = false;

			using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
			{
				CompilerResults results = codeProvider.CompileAssemblyFromSource(compilerParameters, new string[] { sourceCodes });
				if (results.Errors.HasErrors)
				{
					StringBuilder errors = new StringBuilder();
					foreach (CompilerError error in results.Errors)
					{
						// Each compiler error goes on its own line and is appended straight after
						// the exception message.
						errors.AppendLine(error.ToString());
					}
					throw new ApplicationException("Failed to compile assembly from source!" + errors.ToString());
				}
			}
		}

		public void Draw()
		{
			// Null arguments match the proxy's parameterless methods, and any return value is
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

		/// <summary>
		/// Construction does nothing, because all setup happens once in the static constructor
		/// before the first instance exists.
		/// </summary>
		public BritishChannel()
		{
		}
	}
}
