/*
 * Prints what each helper of Various returns for a path, a byte count and a product name from the
 * command line, one labelled line per call, so a caller can read the results from standard output.
 * The first call fills the folder and file parts that later calls use. The last call can show
 * dialogs and can end the process, so it runs last.
 */
using System;
using Tools;

// Usage: ToolsExample.exe <file path> <byte count> <product name>
class Program
{
    static void Main(string[] args)
    {
        // All three arguments are needed. A missing one makes the indexing throw, and a second
        // argument that is not a whole number makes long.Parse throw.
        string pathfile = args[0], path = "", file = "";
        long size = long.Parse(args[1]);
        string product = args[2];
        // SplitPath fills path and file through ref, so it has to run before the lines that print
        // or use them.
        Various.SplitPath(pathfile, ref path, ref file);
        Console.WriteLine("SplitPath: " + path + " | " + file);
        Console.WriteLine("CutPath(1): " + Various.CutPath(1, pathfile));
        Console.WriteLine("IsPath(folder): " + Various.IsPath(path));
        Console.WriteLine("IsFile: " + Various.IsFile(pathfile));
        Console.WriteLine("GetUserFile: " + Various.GetUserFile(pathfile));
        Console.WriteLine("PDF4Program: " + Various.PDF4Program(path, product));
        Console.WriteLine("DecimalBytes2String: " + Various.DecimalBytes2String(size));
        Console.WriteLine("BinaryBytes2String: " + Various.BinaryBytes2String(size));
        Console.WriteLine("Quote39: " + Various.Quote39(file));
        Console.WriteLine("DT19: " + Various.DT19(DateTime.Now));
        Console.WriteLine("GetUserName: " + Various.GetUserName());
        Console.WriteLine("GetUserLanguage: " + Various.GetUserLanguage());
        // The tests show a message box and then a folder dialog here. When the picked folder is
        // not named after the product, the process ends before this line prints.
        Console.WriteLine("GetStartFolder: " + Various.GetStartFolder("Pick the folder of " + product, product));
    }
}
