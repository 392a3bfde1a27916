// Stand-in for an FDT frame application: FdtFrame.exe <ProgId> [--user <level>] [call ...] starts the driver with
// that ProgId and makes the calls given, printing each result and each frame event.
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Jigfdt.Fdt100;
using Microsoft.Win32;

namespace FdtFrame
{
    /// <summary>
    /// Reads the leading --user and --lack option pairs, then creates the driver and starts it as
    /// TAG1. It treats the remaining arguments as calls, some of which take the following argument,
    /// and returns 2 on an unknown call or, with usage, when no arguments are given. Connect builds
    /// the simulated device from Device.xml in a folder named after the driver's class, with two
    /// preset values and with the --lack index removed. Upload and download wait for their finished
    /// and offline events unless the next call is cancel. Load replaces the driver with a new one
    /// started from the saved bytes.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: FdtFrame.exe <ProgId> [--user <level>] [--lack <device index>] [info | functions | get <path> | set <path> <xml-file> | doc | invoke <functionId> | gui [functionId] | language <languageId> | register | unregister | save <file> | load <file> | connect | upload [path] | download [path] | cancel | disconnect | release] ...");
                return 2;
            }
            string folder = AppDomain.CurrentDomain.BaseDirectory;
            string user = "planningEngineer";
            int next = 1;
            int lack = -1;
            for (; next + 1 < args.Length && args[next].StartsWith("--"); next += 2)
                if (args[next] == "--user")
                    user = args[next + 1];
                else if (args[next] == "--lack")
                    lack = int.Parse(args[next + 1]);
            CFdtChannel channel = null;
            string invokeId = null;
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
                    case "language":
                        Console.WriteLine("language: " + ((IDtm)dtm).SetLanguage(int.Parse(args[++i])));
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
                    case "connect":
                        CFFDevice device = new CFFDevice(Path.Combine(Path.Combine(folder, dtm.GetType().Name), "Device.xml"),
                            new Dictionary<string, string> { { "RATED_TRAVEL", "30" }, { "TAG_DESC", "FV-101" } });
                        device.Store.Remove(lack);
                        channel = new CFdtChannel(device);
                        Console.WriteLine("connect: " + ((IDtm)dtm).SetCommunication(channel));
                        break;
                    case "upload":
                    case "download":
                        string upPath = i + 1 < args.Length && args[i + 1].StartsWith("/") ? args[++i] : "/";
                        int from = frame.Events.Count;
                        invokeId = Guid.NewGuid().ToString();
                        bool started = call == "upload" ? ((IDtmOnlineParameter)dtm).UploadRequest(invokeId, upPath) : ((IDtmOnlineParameter)dtm).DownloadRequest(invokeId, upPath);
                        Console.WriteLine(call + ": " + started);
                        if (started && !(i + 1 < args.Length && args[i + 1] == "cancel"))
                        {
                            frame.WaitFor(call == "upload" ? "OnUploadFinished" : "OnDownloadFinished", from);
                            frame.WaitFor("OnOnlineStateChanged(False)", from);
                        }
                        break;
                    case "cancel":
                        from = frame.Events.Count;
                        Console.WriteLine("cancel: " + ((IDtmOnlineParameter)dtm).CancelAction(invokeId));
                        frame.WaitFor("OnOnlineStateChanged(False)", from, 2000);
                        break;
                    case "disconnect":
                        from = frame.Events.Count;
                        Console.WriteLine("disconnect: " + ((IDtm)dtm).PrepareToReleaseCommunication());
                        frame.WaitFor("OnPreparedToReleaseCommunication", from);
                        Console.WriteLine("disconnect: " + ((IDtm)dtm).ReleaseCommunication());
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
