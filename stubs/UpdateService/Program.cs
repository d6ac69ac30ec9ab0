// Stand-in for the package update web service: runs UpdateServer until the input ends.
//   mono UpdateService.exe <port> <package>=<build> ...   e.g. 8731 ZenneNia=1205_20112345
using System;
using System.Collections.Generic;

namespace UpdateService
{
  public static class Program
  {
    public static int Main(string[] args)
    {
      int port;
      if (args.Length == 0 || !int.TryParse(args[0], out port))
      {
        Console.Error.WriteLine("usage: UpdateService <port> <package>=<build> ...");
        return 2;
      }
      var builds = new Dictionary<string, string>();
      for (int i = 1; i < args.Length; i++)
      {
        int split = args[i].IndexOf('=');
        if (split > 0)
          builds[args[i].Substring(0, split)] = args[i].Substring(split + 1);
      }
      using (new UpdateServer(port, builds))
      {
        Console.WriteLine("Answering GetLatestBuildVersion at http://127.0.0.1:" + port + "/ (end the input to stop)");
        while (Console.ReadLine() != null) { }
      }
      return 0;
    }
  }
}
