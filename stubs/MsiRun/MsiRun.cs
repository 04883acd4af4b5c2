// Stand-in for Windows Installer running a custom action. Started as
// "MsiRun.exe ASSEMBLY ACTION [NAME=VALUE]...", it takes a session through Session.FromHandle
// (its properties and log live in the msi.dll stand-in, libmsi.so), sets the given properties,
// calls the [CustomAction] method named ACTION, and prints its ActionResult and the given
// properties as they stand after. The exit code is 0 for Success, 1 otherwise.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Microsoft.Deployment.WindowsInstaller;

static class MsiRun
{
    static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.Error.WriteLine("usage: MsiRun.exe ASSEMBLY ACTION [NAME=VALUE]...");
            return 2;
        }

        MethodInfo action = Assembly.LoadFrom(args[0]).GetTypes()
            .SelectMany(type => type.GetMethods(BindingFlags.Public | BindingFlags.Static))
            .Single(method => method.Name == args[1] && method.IsDefined(typeof(CustomActionAttribute), false));

        Session session = Session.FromHandle((IntPtr)1, false);
        var names = new List<string>();
        foreach (string pair in args.Skip(2))
        {
            names.Add(pair.Substring(0, pair.IndexOf('=')));
            session[names.Last()] = pair.Substring(pair.IndexOf('=') + 1);
        }

        var result = (ActionResult)action.Invoke(null, new object[] { session });

        Console.WriteLine("ActionResult: " + result);
        foreach (string name in names)
        {
            Console.WriteLine(name + "=" + session[name]);
        }
        return result == ActionResult.Success ? 0 : 1;
    }
}
