// Stand-in for the host program (the CAD application that loads the parts).
//   Host run <part.dll> <Namespace.Class> [Name=Value ...]   runs a subassembly as the corridor engine does
//   Host [--help <folder>] [--qnew <template>] [<drawing>]    the command line, read from standard input
using System;

namespace Host
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length > 0 && args[0] == "run")
            {
                if (args.Length < 3)
                {
                    Console.Error.WriteLine("usage: Host run <part.dll> <Namespace.Class> [Name=Value ...]");
                    return 2;
                }
                return SubassemblyRun.Run(args[1], args[2], args);
            }
            return CommandLine.Run(args);
        }
    }
}
