// Stand-in for the host's corridor engine: runs one subassembly at one station.
using System;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.Roadway.DatabaseServices;
using Autodesk.Civil.Runtime;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Host
{
    public static class SubassemblyRun
    {
        /// <summary>Makes a new active drawing, with a fresh corridor state, creates the class and
        /// calls its four methods in the engine's order; the Name=Value inputs (args[3..]) are set
        /// once the class has published its own. Then prints what was drawn, the errors recorded
        /// and the inputs. An exception that reaches the host is printed and fails the run.</summary>
        public static int Run(string dll, string className, string[] args)
        {
            try
            {
                DocumentCollection manager = Application.DocumentManager;
                manager.MdiActiveDocument = manager.AddNew();
                CorridorState corridor = CivilApplication.ActiveDocument.CorridorState;
                Type type = Assembly.LoadFrom(dll).GetType(className, true);
                object subassembly = Activator.CreateInstance(type, true);
                Call(subassembly, "GetLogicalNames");
                Call(subassembly, "GetInputParameters");
                foreach (string input in args.Skip(3)) SetInput(corridor, input);
                Call(subassembly, "GetOutputParameters");
                Call(subassembly, "Draw");
                Print(corridor);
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

        /// <summary>Sets an input as a user does in the subassembly's properties: the collection
        /// that holds the name decides how the value is read; an enum input takes its number.</summary>
        private static void SetInput(CorridorState corridor, string input)
        {
            int eq = input.IndexOf('=');
            if (eq < 1) throw new ArgumentException("Expected Name=Value: " + input);
            string name = input.Substring(0, eq), value = input.Substring(eq + 1);
            if (corridor.ParamsLong.Contains(name)) corridor.ParamsLong.Add(name, int.Parse(value, CultureInfo.InvariantCulture));
            else if (corridor.ParamsDouble.Contains(name)) corridor.ParamsDouble.Add(name, double.Parse(value, CultureInfo.InvariantCulture));
            else if (corridor.ParamsString.Contains(name)) corridor.ParamsString.Add(name, value);
            else throw new ArgumentException("The subassembly has no input " + name);
        }

        private static void Print(CorridorState corridor)
        {
            foreach (Point p in corridor.Points)
                Console.WriteLine("Point " + p.Index + ": " + Number(p.X) + ", " + Number(p.Y) + " [" + string.Join(",", p.Codes) + "]");
            foreach (Link l in corridor.Links)
                Console.WriteLine("Link " + l.Index + ": " + l.StartPoint.Index + " - " + l.EndPoint.Index + " [" + string.Join(",", l.Codes) + "]");
            foreach (Shape s in corridor.Shapes)
                Console.WriteLine("Shape " + s.Code + ": links " + string.Join(", ", s.Links.Select(l => l.Index)));
            foreach (RecordedError e in corridor.Errors)
                Console.WriteLine(e.Level + " " + e.Error + ": " + e.Message + " (" + e.Source + ")");
            foreach (var input in corridor.ParamsLong) Console.WriteLine("Input " + input.Key + " = " + input.Value);
            foreach (var input in corridor.ParamsDouble) Console.WriteLine("Input " + input.Key + " = " + Number(input.Value));
            foreach (var input in corridor.ParamsString) Console.WriteLine("Input " + input.Key + " = " + input.Value);
        }

        /// <summary>Invariant, and with no minus sign on a mirrored zero.</summary>
        private static string Number(double value) => (value + 0.0).ToString(CultureInfo.InvariantCulture);
    }
}
