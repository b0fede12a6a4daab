/*
 * Builds and loads a proxy assembly when the type is first initialized, then forwards four
 * parameterless calls through reflection to one instance of a type inside it. The static
 * constructor looks for the proxy file beside this assembly and for a template beside the host
 * executable. It recompiles the template, with three placeholders filled in, only when the proxy
 * is missing or older than the template. InitializeMethods then loads the proxy, caches the four
 * method handles and creates the shared instance that receives the calls from every GenericUnit
 * object.
 */
using System;
using Microsoft.CSharp;
using System.CodeDom.Compiler;
using System.Reflection;

namespace Subassembly
{
	internal class GenericUnit
	{
		/// <summary>
		/// Shared by all GenericUnit instances and set once by InitializeMethods before any
		/// instance method can run.
		/// </summary>
		private static object _subassemblyProxy = null;

		private static MethodInfo _DrawMethod = null;

		private static MethodInfo _GetLogicalNamesMethod = null;

		private static MethodInfo _GetInputParametersMethod = null;

		private static MethodInfo _GetOutputParametersMethod = null;

		static GenericUnit()
		{
			// Get Proxy.dll file path, if proxy dll file is newer than template file, don't compile, just use it.
			// Otherwise Generate proxy codes and compile.

			string myLocalPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
			string proxyDLLFilePath = System.IO.Path.Combine(myLocalPath, @"f939edd61c56478984fdeb16fcfcddc3_Proxy.dll");

			string applicationPath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
			string proxyDLLTemplateFilePath = System.IO.Path.Combine(applicationPath, @"ProxyDllTemplate.tpl");

			bool isCompileNecessary = false;
			if (System.IO.File.Exists(proxyDLLFilePath))
			{
				if (System.IO.File.Exists(proxyDLLTemplateFilePath))
				{
					System.DateTime lastDLLWriteTime = System.IO.File.GetLastWriteTime(proxyDLLFilePath);
					System.DateTime lastTmplWriteTime = System.IO.File.GetLastWriteTime(proxyDLLTemplateFilePath);
					// Only a strictly older proxy triggers a rebuild, so equal timestamps keep the
					// existing proxy.
					if (lastDLLWriteTime < lastTmplWriteTime)
						isCompileNecessary = true;
				}
				else
				{
					// With the proxy present but no template, the existing proxy is loaded as is.
					InitializeMethods(proxyDLLFilePath);
					return;
				}
			}
			else
			{
			    // With no proxy file the template must exist, or ReadAllText below fails and the
			    // type cannot initialize.
			    isCompileNecessary = true;
			}

			if (isCompileNecessary)
			{
				string tmplSourceText = System.IO.File.ReadAllText(proxyDLLTemplateFilePath);

				string wholeSourceText = tmplSourceText.Replace("%SubassemblyClassName_Proxy%", @"GenericUnit");
				wholeSourceText = wholeSourceText.Replace("%XamlFileName_Proxy%", @"f939edd61c56478984fdeb16fcfcddc3");
				wholeSourceText = wholeSourceText.Replace("%Version_Proxy%", @"10.0.1111.0");

				string[] assembliesReferenced = { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

				// Compile the proxy dll, before compiling, remove the dll file first
				if (System.IO.File.Exists(proxyDLLFilePath))
					System.IO.File.Delete(proxyDLLFilePath);
				// Because the old proxy is deleted first, a failed compile leaves no proxy behind,
				// so the next run tries to compile again.
				CompileCodes(wholeSourceText, assembliesReferenced, proxyDLLFilePath);
			}

			// Finally Get the _subassemblyProxy object.
			InitializeMethods(proxyDLLFilePath);
		}

		private static void InitializeMethods(string dllFile)
		{
			// Any load or reflection failure is thrown on with its cause.
			try
			{
				Assembly proxyAssembly = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw, which the catch below throws on.
				Type proxyType = proxyAssembly.GetType(@"Autodesk.SubassemblyComposer.CivilRuntime.GenericUnit", true);
				// GetMethod returns the single public method with that name, and an overloaded
				// name makes it throw, which the catch wraps.
				GenericUnit._DrawMethod = proxyType.GetMethod(@"Draw");
				GenericUnit._GetLogicalNamesMethod = proxyType.GetMethod(@"GetLogicalNames");
				GenericUnit._GetInputParametersMethod = proxyType.GetMethod(@"GetInputParameters");
				GenericUnit._GetOutputParametersMethod = proxyType.GetMethod(@"GetOutputParameters");
				// The proxy type needs a public parameterless constructor for this call to
				// succeed.
				GenericUnit._subassemblyProxy = Activator.CreateInstance(proxyType);
			}
			catch (Exception ex)
			{
				throw new ApplicationException("Failed to load the proxy assembly!", ex);
			}
		}

		public void Draw()
		{
			// A null argument array invokes the proxy method with no parameters, and anything it
			// throws arrives wrapped in a TargetInvocationException.
			GenericUnit._DrawMethod.Invoke(GenericUnit._subassemblyProxy, null);
		}

		public void GetLogicalNames()
		{
			GenericUnit._GetLogicalNamesMethod.Invoke(GenericUnit._subassemblyProxy, null);
		}

		public void GetOutputParameters()
		{
			GenericUnit._GetOutputParametersMethod.Invoke(GenericUnit._subassemblyProxy, null);
		}

		public void GetInputParameters()
		{
			GenericUnit._GetInputParametersMethod.Invoke(GenericUnit._subassemblyProxy, null);
		}

		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{
			// The third argument requests debug information, and the assembly is written to the
			// given path rather than kept only in memory.
			CompilerParameters cParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			cParams.GenerateExecutable = false;

			using (CSharpCodeProvider codeProvider = new CSharpCodeProvider())
			{
				CompilerResults cr = codeProvider.CompileAssemblyFromSource(cParams, new string[] { sourceCodes });

				if (cr.Errors.HasErrors)
				{
					// Each compiler error is rendered by its own ToString and joined one per line
					// onto the message.
					throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(cr.Errors)));
				}
			}
		}
	}
}
