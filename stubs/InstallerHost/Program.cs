// Stand-in for Windows Installer, the host of installer classes: it does Windows Installer's part
// and no more. It loads the given assembly, makes each class marked RunInstaller(true), gives it a
// Context whose Parameters hold the /Key=Value arguments, and raises BeforeInstall, AfterInstall
// and Committed (install), or BeforeUninstall (with /u). Mono's installutil can do neither.
//   mono InstallerHost.exe Service.dll [/u] /TargetDir=... /Key=Value ...
using System;
using System.Collections;
using System.ComponentModel;
using System.Configuration.Install;
using System.Linq;
using System.Reflection;

public static class InstallerHost
{
    public static int Main(string[] args)
    {
        string[] steps = args.Contains("/u")
            ? new[] { "OnBeforeUninstall" }
            : new[] { "OnBeforeInstall", "OnAfterInstall", "OnCommitted" };
        try
        {
            foreach (Type type in Assembly.LoadFrom(args[0]).GetTypes())
            {
                RunInstallerAttribute run = (RunInstallerAttribute)Attribute.GetCustomAttribute(type, typeof(RunInstallerAttribute));
                if (run == null || !run.RunInstaller)
                {
                    continue;
                }
                Installer installer = (Installer)Activator.CreateInstance(type);
                installer.Context = new InstallContext();
                foreach (string arg in args.Where(a => a.StartsWith("/") && a.Contains("=")))
                {
                    string[] pair = arg.Substring(1).Split(new[] { '=' }, 2);
                    installer.Context.Parameters[pair[0]] = pair[1];
                }
                IDictionary savedState = new Hashtable();
                foreach (string step in steps)
                {
                    typeof(Installer).GetMethod(step, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(installer, new object[] { savedState });
                }
            }
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex is TargetInvocationException ? ex.InnerException : ex);
            return 1;
        }
    }
}
