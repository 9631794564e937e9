using System;
using System.IO;
using ElveNix.Updater;

class Example
{
    // Prints what the updater decides: Example.exe <server answer .json> <trusted keys file> <installed version>
    static void Main(string[] args)
    {
        var answer = ReleaseCheck.ParseAnswer(File.ReadAllBytes(args[0]));
        var keys = ReleaseCheck.ParseKeys(File.ReadAllText(args[1]));
        Manifest manifest;
        string why;
        var decision = ReleaseCheck.Decide(answer, args[2], keys, out manifest, out why);
        Console.WriteLine(decision + ": " + why);
    }
}
