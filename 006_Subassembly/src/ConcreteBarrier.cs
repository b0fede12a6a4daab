/*
 * Builds a proxy assembly at run time from a C# template and calls into it by reflection. The
 * static constructor runs once before first use. It fills the template with fixed class, file and
 * version values, compiles it to a DLL beside this assembly when the DLL is missing or older than
 * the template, and then loads it. All instances share one proxy object and four cached method
 * handles. Each public method forwards to the proxy method of the same name with no arguments.
 */
namespace Subassembly {
internal class ConcreteBarrier {
/// <summary>
/// Every ConcreteBarrier instance shares this single proxy object, and all four wrappers invoke
/// their methods on it.
/// </summary>
private static object _subassemblyProxy;
private static System.Reflection.MethodInfo _DrawMethod;
private static System.Reflection.MethodInfo _GetLogicalNamesMethod;
private static System.Reflection.MethodInfo _GetInputParametersMethod;
private static System.Reflection.MethodInfo _GetOutputParametersMethod;
/// <summary>
/// An exception thrown here reaches callers as TypeInitializationException on first use of the
/// class, and the class then stays unusable for the rest of the process.
/// </summary>
static ConcreteBarrier() {
_subassemblyProxy = null;
_DrawMethod = null;
_GetLogicalNamesMethod = null;
_GetInputParametersMethod = null;
_GetOutputParametersMethod = null;
string assemblyDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
string proxyDllPath = System.IO.Path.Combine(assemblyDirectory, "d7f42408bc4e4acbbef8d609f237d04a_Proxy.dll");
// The template is looked up next to the host executable, not next to this assembly, so the two
// directories can differ.
string executableDirectory = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
string templatePath = System.IO.Path.Combine(executableDirectory, "ProxyDllTemplate.tpl");
bool rebuildProxy;
// Rebuild when the proxy is missing, or when it is older than the template; if the template is
// absent but the proxy exists, the existing proxy is loaded as is.
if (!System.IO.File.Exists(proxyDllPath)) {
rebuildProxy = true;
} else if (System.IO.File.Exists(templatePath)) {
rebuildProxy = System.IO.File.GetLastWriteTime(proxyDllPath) < System.IO.File.GetLastWriteTime(templatePath);
} else {
InitializeMethods(proxyDllPath);
return;
}
if (rebuildProxy) {
// If neither the proxy nor the template exists, ReadAllText throws here and type initialization
// fails.
string template = System.IO.File.ReadAllText(templatePath);
string sourceCode = template.Replace("%SubassemblyClassName_Proxy%", "ConcreteBarrier");
sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "d7f42408bc4e4acbbef8d609f237d04a");
sourceCode = sourceCode.Replace("%Version_Proxy%", "11.0.656.0");
string[] references = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };
// Deleting the old file first means a failed compile leaves no proxy behind, so the next run
// rebuilds again instead of loading the old one.
if (System.IO.File.Exists(proxyDllPath)) System.IO.File.Delete(proxyDllPath);
CompileCodes(sourceCode, references, proxyDllPath);
}
// Any load or lookup failure is thrown on with its cause.
InitializeMethods(proxyDllPath);
}
private static void InitializeMethods(string dllFile) {
try {
System.Reflection.Assembly proxyAssembly = System.Reflection.Assembly.LoadFrom(dllFile);
// Passing true makes a missing type throw, and the catch below wraps that error; GetMethod instead
// returns null for a missing name.
System.Type proxyType = proxyAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.ConcreteBarrier", true);
_DrawMethod = proxyType.GetMethod("Draw");
_GetLogicalNamesMethod = proxyType.GetMethod("GetLogicalNames");
_GetInputParametersMethod = proxyType.GetMethod("GetInputParameters");
_GetOutputParametersMethod = proxyType.GetMethod("GetOutputParameters");
_subassemblyProxy = System.Activator.CreateInstance(proxyType);
} catch (System.Exception ex) {
throw new System.ApplicationException("Failed to load the proxy assembly!", ex);
}
}
private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath) {
// The third argument requests debug information, and setting GenerateExecutable to false makes the
// output a class library.
System.CodeDom.Compiler.CompilerParameters parameters = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);
parameters.GenerateExecutable = false;
using (Microsoft.CSharp.CSharpCodeProvider codeProvider = new Microsoft.CSharp.CSharpCodeProvider()) {
System.CodeDom.Compiler.CompilerResults results = codeProvider.CompileAssemblyFromSource(parameters, new string[] { sourceCodes });
if (results.Errors.HasErrors) {
System.Text.StringBuilder errorText = new System.Text.StringBuilder();
foreach (System.CodeDom.Compiler.CompilerError error in results.Errors) errorText.AppendLine(error.ToString());
// Each compiler error is appended on its own line, directly after the message text.
throw new System.ApplicationException("Failed to compile assembly from source!" + errorText);
}
}
}
/// <summary>
/// Exceptions raised inside the proxy reach the caller wrapped in TargetInvocationException.
/// </summary>
public void Draw() {
// A null argument array matches a parameterless proxy method, and any return value is discarded.
_DrawMethod.Invoke(_subassemblyProxy, null);
}
public void GetLogicalNames() {
_GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
}
public void GetOutputParameters() {
_GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
}
public void GetInputParameters() {
_GetInputParametersMethod.Invoke(_subassemblyProxy, null);
}
}
}
