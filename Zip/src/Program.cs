/*
 * Starts the program by running MyProject's application object with the command-line arguments.
 */
using System;

namespace Zip
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args) => My.MyProject.Application.Run(args);
    }
}
