/*
 * Prints how many command-line arguments arrived, then pauses for a number of seconds: the sum of
 * the first two arguments when at least two are given, otherwise three.
 */
using System;

namespace Processors
{
    class Program
    {
        static void Main(string[] args)
        {
            Console.WriteLine("this process has " + args.Length + " parameters");
            if (args.Length >= 2)
            {
                // Only the first two arguments count, and each must parse as an integer or
                // int.Parse throws; for example "2" and "5" give 7, so the thread sleeps 7000 ms.
                int waitTime = int.Parse(args[0]) + int.Parse(args[1]);
                Console.WriteLine("the process will wait " + waitTime + " seconds");
                System.Threading.Thread.Sleep(waitTime * 1000);
            }
            else
            {
                Console.WriteLine("the process will wait 3 seconds");
                System.Threading.Thread.Sleep(3000);
            }
        }
    }
}
