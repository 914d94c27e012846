// Command line of the SqlCore engine (stand-in, see TSql.cs): runs a GO-separated T-SQL script into a
// SQLite file - e.g. a .vdb3 file for the VistaDB stand-in - and creates the file when it is missing.
using System;
using System.IO;

namespace SqlCore
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: SqlCore.exe <database file> <script.sql | ->");
                return 2;
            }
            try
            {
                TSqlBatch.RunScript(args[0], args[1] == "-" ? Console.In.ReadToEnd() : File.ReadAllText(args[1]));
                return 0;
            }
            catch (TSqlException e)
            {
                Console.Error.WriteLine(e.Message);
                return 1;
            }
        }
    }
}
