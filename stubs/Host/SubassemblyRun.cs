// Stand-in for the host's corridor engine: runs one subassembly at one station.
using System;
using System.Reflection;

namespace Host
{
    public static class SubassemblyRun
    {
        /// <summary>Creates the class and calls its four methods in the engine's order; an
        /// exception that reaches the host is printed and fails the run.</summary>
        public static int Run(string dll, string className, string[] args)
        {
            try
            {
                Type type = Assembly.LoadFrom(dll).GetType(className, true);
                object subassembly = Activator.CreateInstance(type, true);
                foreach (string call in new[] { "GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw" })
                    Call(subassembly, call);
                return 0;
            }
            catch (Exception ex)
            {
                while (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
                Console.WriteLine("Error: " + ex.GetType().FullName + ": " + ex.Message);
                return 1;
            }
        }

        private static void Call(object subassembly, string name)
        {
            subassembly.GetType().GetMethod(name, BindingFlags.Instance | BindingFlags.Public).Invoke(subassembly, null);
        }
    }
}
