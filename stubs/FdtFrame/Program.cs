// Stand-in for an FDT frame application: FdtFrame.exe <ProgId> [--user <level>] [call ...] starts the driver with
// that ProgId and makes the calls given, printing each result and each frame event.
using System;
using System.IO;
using System.Windows.Forms;
using Jigfdt.Fdt100;
using Microsoft.Win32;

namespace FdtFrame
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: FdtFrame.exe <ProgId> [--user <level>] [info | functions | get <path> | set <path> <xml-file> | doc | invoke <functionId> | gui [functionId] | register | unregister | save <file> | load <file> | release] ...");
                return 2;
            }
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            string user = "planningEngineer";
            int next = 1;
            if (args.Length > 2 && args[1] == "--user")
            {
                user = args[2];
                next = 3;
            }
            CFrame frame = new CFrame(Console.Out);
            object dtm = CFrame.CreateDtm(args[0], folder);
            Console.WriteLine("start: " + frame.Start(dtm, "TAG1", user));
            for (int i = next; i < args.Length; i++)
            {
                string call = args[i];
                switch (call)
                {
                    case "info":
                        Console.WriteLine("info: " + ((IDtmInformation)dtm).GetInformation());
                        break;
                    case "functions":
                        Console.WriteLine("functions: " + ((IDtm)dtm).GetFunctions(CFrame.OperationPhase()));
                        break;
                    case "get":
                        Console.WriteLine("get: " + ((IDtmParameter)dtm).GetParameters(args[++i]));
                        break;
                    case "set":
                        string path = args[++i];
                        Console.WriteLine("set: " + ((IDtmParameter)dtm).SetParameters(path, File.ReadAllText(args[++i])));
                        break;
                    case "doc":
                        Console.WriteLine("doc: " + ((IDtmDocumentation)dtm).GetDocumentation(CFrame.FunctionCall("1")));
                        break;
                    case "invoke":
                        Console.WriteLine("invoke: " + ((IDtm)dtm).InvokeFunctionRequest(Guid.NewGuid().ToString(), CFrame.FunctionCall(args[++i])));
                        break;
                    case "gui":
                        int id;
                        Application.Run(frame.OpenGui(dtm, i + 1 < args.Length && int.TryParse(args[i + 1], out id) ? args[++i] : "1"));
                        break;
                    case "save":
                        frame.SaveFile = args[++i];
                        File.WriteAllBytes(frame.SaveFile, CFrame.Save(dtm));
                        Console.WriteLine("save: " + frame.SaveFile);
                        break;
                    case "load":
                        frame.SaveFile = args[++i];
                        dtm = CFrame.CreateDtm(args[0], folder);
                        Console.WriteLine("load: " + frame.Start(dtm, "TAG1", user, File.ReadAllBytes(frame.SaveFile)));
                        break;
                    case "register":
                    case "unregister":
                        // The COM registration's part (class key), then the classes' own register functions.
                        foreach (Type type in dtm.GetType().Assembly.GetTypes())
                        {
                            string key = "CLSID\\" + type.GUID.ToString("B");
                            if (type.GetMethod("RegisterFunction") == null)
                                continue;
                            if (call == "register")
                                Registry.ClassesRoot.CreateSubKey(key).Close();
                            type.GetMethod(call == "register" ? "RegisterFunction" : "UnregisterFunction").Invoke(null, new object[] { type });
                            RegistryKey registered = Registry.ClassesRoot.OpenSubKey(key + "\\Implemented Categories");
                            Console.WriteLine(call + " " + type.FullName + ": " + (registered == null ? "-" : string.Join(" ", registered.GetSubKeyNames())));
                        }
                        break;
                    case "release":
                        Console.WriteLine("release: " + ((IDtm)dtm).PrepareToRelease());
                        break;
                    default:
                        Console.WriteLine("unknown call " + call);
                        return 2;
                }
            }
            return 0;
        }
    }
}
