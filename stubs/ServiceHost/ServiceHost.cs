// Stand-in for the Windows service manager, which Mono does not have. It plays its part and no
// more: it points HKLM Software\Solvetra\JMS PathNornedexRoot at a root folder, creates the service
// class of a program, calls its OnStart, and calls OnStop when told to stop (Enter or SIGTERM).
//
//   mono ServiceHost.exe <program.exe> <service class> <root folder>
using System;
using System.Reflection;
using System.ServiceProcess;
using System.Threading;
using Microsoft.Win32;
using Mono.Unix;
using Mono.Unix.Native;

namespace ServiceHost
{
    public static class ServiceManager
    {
        public static ServiceBase Start(Type serviceClass, string root)
        {
            RegistryKey key = Registry.LocalMachine.CreateSubKey(@"Software\Solvetra\JMS");
            key.SetValue("PathNornedexRoot", root);
            key.Close();
            ServiceBase service = (ServiceBase)Activator.CreateInstance(serviceClass);
            Call(service, "OnStart", new object[] { new string[0] });
            return service;
        }

        public static void Stop(ServiceBase service)
        {
            Call(service, "OnStop", new object[0]);
        }

        private static void Call(ServiceBase service, string name, object[] args)
        {
            typeof(ServiceBase).GetMethod(name, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(service, args);
        }

        private static void Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("usage: ServiceHost.exe <program.exe> <service class> <root folder>");
                Environment.Exit(2);
            }
            Type serviceClass = Assembly.LoadFrom(args[0]).GetType(args[1], true);
            ServiceBase service = Start(serviceClass, args[2]);
            Console.WriteLine(service.ServiceName + " started; Enter or SIGTERM stops it");

            ManualResetEvent stop = new ManualResetEvent(false);
            new Thread(() => { UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGTERM) }); stop.Set(); }) { IsBackground = true }.Start();
            new Thread(() => { if (Console.ReadLine() != null) stop.Set(); }) { IsBackground = true }.Start();
            stop.WaitOne();

            Stop(service);
            Console.WriteLine(service.ServiceName + " stopped");
        }
    }
}
