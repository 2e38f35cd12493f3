// Stand-in for the eye-tracker server with its device: it writes under HKLM\Software\Tobii\TETServer
// what the server writes when a product is plugged in or out.
//   mono TETServer.exe 3 "<name>" <serial> <revision>   a product connected
//   mono TETServer.exe 0|1|2                            no product / no USB or serial cable / no FireWire cable
using System;
using Microsoft.Win32;

public static class TETServer
{
    public static void Main(string[] args)
    {
        int state = int.Parse(args[0]);
        using (RegistryKey server = Registry.LocalMachine.CreateSubKey(@"Software\Tobii\TETServer"))
        using (RegistryKey product = server.CreateSubKey("ConnectedProduct"))
        {
            server.SetValue("Version", "3.2.1");
            if (server.GetValue("Installed") == null)
            {
                server.SetValue("Installed", DateTime.Now.ToString("yyyy-MM-dd HH:mm"));
            }
            product.SetValue("state", state);
            product.SetValue("serial", state == 3 ? args[2] : "");
            if (state == 3)
            {
                product.SetValue("name", args[1]);
                product.SetValue("revision", int.Parse(args[3]));
                server.CreateSubKey(args[2] + @"\Configuration").Close();
                server.CreateSubKey(args[2] + @"\Overrides").Close();
            }
        }
    }
}
