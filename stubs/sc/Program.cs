// Stand-in for Windows' sc.exe: the four calls the service's installer makes, on the store of
// services that stubs/ServiceProcess reads (one file a service, lines Key=Value).
//   sc.exe create "<name>" binpath= "<path>"     a new, stopped service, start type demand
//     (binpath= "\"<path>\"" stores the path in quotes. Mono's Shell passes no quote: each \" reaches this
//     program as a lone backslash, and a space in the path splits it, so the parts are joined again and
//     a backslash at either end is read as the quote it stands for.)
//   sc.exe description "<name>" "<text>"
//   sc.exe config "<name>" start= demand|auto
//   sc.exe start "<name>"
using System;
using System.IO;
using System.Linq;
using System.ServiceProcess;

static class Program
{
    static int Main(string[] args)
    {
        string file = Path.Combine(ServiceController.Store, args[1]);
        if (args[0] != "create" && !File.Exists(file))
        {
            Console.WriteLine("[SC] OpenService FAILED 1060: The specified service does not exist as an installed service.");
            return 1060;
        }
        switch (args[0])
        {
            case "create":
                if (File.Exists(file))
                {
                    Console.WriteLine("[SC] CreateService FAILED 1073: The specified service already exists.");
                    return 1073;
                }
                string binPath = string.Join(" ", args.Skip(3));
                if (binPath.Length > 1 && binPath.StartsWith("\\") && binPath.EndsWith("\\"))
                {
                    binPath = "\"" + binPath.Substring(1, binPath.Length - 2) + "\"";
                }
                Directory.CreateDirectory(ServiceController.Store);
                File.WriteAllLines(file, new[] { "Status=Stopped", "StartType=demand", "BinPath=" + binPath });
                break;
            case "description":
                Set(file, "Description", args[2]);
                break;
            case "config":
                Set(file, "StartType", args[3]);
                break;
            case "start":
                new ServiceController(args[1]).Start();
                break;
        }
        Console.WriteLine("[SC] " + args[0] + " SUCCESS");
        return 0;
    }

    static void Set(string file, string key, string value)
    {
        File.WriteAllLines(file, File.ReadAllLines(file).Where(l => !l.StartsWith(key + "=")).Concat(new[] { key + "=" + value }));
    }
}
