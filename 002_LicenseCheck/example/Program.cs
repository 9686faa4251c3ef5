/*
 * Ends other running copies of the process, then checks the licence of a product in a folder for a
 * user count, and prints the version text and licinfo.
 */
using System;

// Usage: LicenseCheckExample.exe <licence folder> <product name> <user count>
class Program
{
    static void Main(string[] args)
    {
        LicenseCheck.LicenseCheck.DualProcessKill();
        var check = new LicenseCheck.LicenseCheck();
        // Arguments are passed in a different order: args[2] is the count, args[0] the folder,
        // args[1] the product.
        string version = check.CheckServer(int.Parse(args[2]), args[0], args[1]);
        Console.WriteLine("Version: " + version);
        Console.WriteLine("licinfo: " + check.licinfo);
    }
}
