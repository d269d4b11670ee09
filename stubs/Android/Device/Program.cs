// The Device: a console program that stands in for the phone's screen and its user. It launches
// the app's MainLauncher activity, then reads one command a line from standard input and prints
// what appeared (see Session and GUIDE "Build and start").
using System;

namespace Device
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string data = null;
            bool echo = false;
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--data" && i + 1 < args.Length) data = args[++i];
                else if (args[i] == "--echo") echo = true;
                else
                {
                    Console.Error.WriteLine("usage: Device [--data DIR] [--echo]");
                    return 2;
                }
            }
            var session = new Session(data);
            Console.Out.Write(session.Start());
            Console.Out.Flush();
            string line;
            while ((line = Console.In.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0 || line.StartsWith("//")) continue;
                if (echo) Console.Out.WriteLine("> " + line);
                if (line == "quit") break;
                Console.Out.Write(session.Run(line));
                Console.Out.Flush();
            }
            return 0;
        }
    }
}
