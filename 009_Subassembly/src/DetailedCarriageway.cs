using System;
using System.IO;
using System.Windows.Forms;
using System.CodeDom.Compiler;
using System.Reflection;

namespace Subassembly
{
	internal class DetailedCarriageway
	{
		// holder of proxy subassembly class
		private static object _subassemblyProxy = null;
		
		// cache MethodInfo
		private static MethodInfo _DrawMethod = null;
		private static MethodInfo _GetLogicalNamesMethod = null;
		private static MethodInfo _GetInputParametersMethod = null;
		private static MethodInfo _GetOutputParametersMethod = null;
		
		/// <summary>
		/// Runs once per app domain before the first use of this type, so the check, rebuild and
		/// load happen at most once per process.
		/// </summary>
		static DetailedCarriageway()
		{
			string directory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
			string dllFile = Path.Combine(directory, "bf1b9d00bb3d42a28aa725045604dbb8_Proxy.dll");
			string directoryOfApplication = Path.GetDirectoryName(Application.ExecutablePath);
			string codesFile = Path.Combine(directoryOfApplication, "ProxyDllTemplate.tpl");
			
			
			bool bNeedToRecompile = false;
			if(!File.Exists(dllFile))
			{
				bNeedToRecompile = true;
			}
			else
			{
				// If the library exists but the template does not, the existing library is loaded
				// as is.
				if(File.Exists(codesFile))
				{
					//If the tpl file changed, then re-generate the dlfFile
					DateTime dllLastWriteTime = System.IO.File.GetLastWriteTime(dllFile);
					DateTime codesLastWriteTime = System.IO.File.GetLastWriteTime(codesFile);
					// Rebuild only when the template is strictly newer; equal timestamps keep the
					// existing library.
					if(dllLastWriteTime < codesLastWriteTime)
					{
						bNeedToRecompile = true;
					}
				}
				else
				{
					// If .tpl file does not exit, no need to re-generate
					InitializeMethods(dllFile);
					return;
				}
			}
			
			if(bNeedToRecompile)
			{
				// Reached only when the library is missing or stale; a missing template makes
				// ReadAllText throw, which surfaces as TypeInitializationException.
				string codesTemplate = File.ReadAllText(codesFile);
				string codes = codesTemplate.Replace("%SubassemblyClassName_Proxy%", "DetailedCarriageway");
				codes = codes.Replace("%XamlFileName_Proxy%", "bf1b9d00bb3d42a28aa725045604dbb8");
				codes = codes.Replace("%Version_Proxy%", "13.0.613.0");
				
				//Standard namespaces
				String[] references = {"System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
				
				// The old library is removed first, so if compiling fails no library is left and
				// the next start tries again.
				if(File.Exists(dllFile))
				{
					File.Delete(dllFile);
				}
				
				CompileCodes(codes, references, dllFile);
			}
			
			// Load assembly for dynamic method calling
			InitializeMethods(dllFile);
		}
		
		private static void InitializeMethods(string dllFile)
		{
			try
			{
				Assembly assembly = Assembly.LoadFrom(dllFile);
				// Passing true makes a missing type throw into the catch below, so no method or
				// instance is cached.
				Type subassembly = assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.DetailedCarriageway", true);
				
				_DrawMethod = subassembly.GetMethod("Draw");
				_GetLogicalNamesMethod = subassembly.GetMethod("GetLogicalNames");
				_GetInputParametersMethod = subassembly.GetMethod("GetInputParameters");
				_GetOutputParametersMethod = subassembly.GetMethod("GetOutputParameters");
				
				_subassemblyProxy = Activator.CreateInstance(subassembly);
			}
			catch(Exception ex)
			{
				throw new ApplicationException("Failed to load the proxy assembly!", ex);
			}
		}
		
		/// <summary>
		/// Compiles runtime codes into an assembly file
		/// </summary>
		/// <param name="sourceCodes">Input source codes</param>
		/// <param name="assembliesReferenced">Reference assemblies</param>
		/// <param name="outputDLLPath">Output assembly path and filename</param>
		private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
		{
			
			// The third argument asks for debug information; the output goes to outputDLLPath.
			CompilerParameters compilerParameters = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
			
			// Specify we don't want a .exe file
			compilerParameters.GenerateExecutable = false;            
			
			using(Microsoft.CSharp.CSharpCodeProvider csProvider = new Microsoft.CSharp.CSharpCodeProvider())
			{
				// Compile the source                                         
				CompilerResults compilerResults = csProvider.CompileAssemblyFromSource(compilerParameters, sourceCodes);
				
				// Check for failure
				if(compilerResults.Errors.HasErrors)
				{
					// Thrown from the static constructor, this leaves the type unusable for the
					// rest of the process.
					throw new ApplicationException("Failed to compile assembly from source!" + string.Join(System.Environment.NewLine, System.Linq.Enumerable.Cast<System.CodeDom.Compiler.CompilerError>(compilerResults.Errors)));
				}
			}

		}
	/// <summary>
	/// Depends on InitializeMethods having set the cached method and proxy.
	/// </summary>
	public void Draw()
	{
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
