using System;
using System.Threading;
using Valvinex.ScopeConnect;

// Connects Autostar to a telescope over serial and over the network, prints what it learned,
// then slews, guides, focuses and halts. Arguments: serial port (COM1), server address (127.0.0.1).
class Program
{
    static void Main(string[] args)
    {
        string[] addresses = { args.Length > 0 ? args[0] : "COM1", args.Length > 1 ? args[1] : "127.0.0.1" };
        foreach (string address in addresses)
        {
            var scope = new Autostar { RemoteOn = true };
            if (!scope.Connect(address, ClientType.Guider, 0))
            {
                Console.WriteLine("{0}: no telescope", address);
                continue;
            }
            Console.WriteLine("{0}: {1} {2}, classic: {3}, pulse guiding: {4}", address, scope.ProdStr, scope.VerStr, scope.Classic, scope.DoesGuide);
            scope.Slew(Autostar.Direction.North, 7, 500);
            Thread.Sleep(800);
            scope.Guide(Autostar.Direction.North, 400, Autostar.Direction.East, 300);
            scope.Focus(true, 1, 0);
            scope.FocusHalt();
            scope.Slew(Autostar.Direction.West, 3, 0);
            scope.HaltMovement(Autostar.Direction.All);
            scope.DisConnect();
            Console.WriteLine("{0}: slewed, guided, focused and halted", address);
        }
    }
}
