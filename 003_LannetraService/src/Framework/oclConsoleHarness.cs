using System;
using System.Collections.Generic;

namespace Lannetra.Service.Framework
{
	/// <summary>
	/// Contains methods and behavior to assist with running as a console application.
	/// </summary>
	public class oclConsoleHarness
    {
        /// <summary>
        /// HandleConsoleInput removes and adds these entries by value, so the menu text must match
        /// exactly.
        /// </summary>
        private const string CHOICE_Pause = "[P]ause";
        private const string CHOICE_Continue = "[C]ontinue";

        /// <summary>
        ///  Entry point when you run from the console.
        /// </summary>
        /// <param name="args">Service-specific command-line arguments</param>
        /// <param name="service">IWindowsService instance specifying service entry points.</param>
        public static void Run(string[] args, IWindowsService service)
        {
            // exit is true while the loop should keep going. HandleConsoleInput returns false only
            // for Q.
            bool exit = true;
            // A service type without the attribute gets a default one, so the flags below can be
            // read without a null check.
            oclWindowsServiceAttribute oService = oclServiceHelper.GetAttribute<oclWindowsServiceAttribute>(service.GetType()) ?? new oclWindowsServiceAttribute(string.Empty);

            // OnStart runs before the menu appears, so the service is working while input is
            // awaited.
            service.OnStart(args);

            var listChoices = new List<string>();

            // Q is listed only when the attribute allows shutdown, though HandleConsoleInput
            // accepts it either way.
            if (oService.CanShutdown)
                listChoices.Add("[Q]uit");

            if (oService.CanPauseAndContinue)
                listChoices.Add(CHOICE_Pause);

            // A null line from Console.ReadLine means input has ended, so the loop stops as for Q.
            while (exit)
            {
                // Print the control commands
                WriteToConsole(ConsoleColor.Yellow, string.Format("{0} : ", string.Join(", ", listChoices.ToArray())));

                // Read it again
                string line = Console.ReadLine();
                exit = line != null && HandleConsoleInput(service, line, oService.CanPauseAndContinue, ref listChoices);
            }

            // Quitting calls both OnStop and OnShutdown, in that order.
            service.OnStop();
            service.OnShutdown();
        }//Run


        /// <summary>
        /// Handle a console command; returns false when the console should quit.
        /// </summary>
        /// <param name="service"></param>
        /// <param name="line"></param>
        /// <param name="fCanPauseAndContinue"></param>
        /// <param name="listChoices"></param>
        /// <returns></returns>
        private static bool HandleConsoleInput(IWindowsService service, string line, bool fCanPauseAndContinue, ref List<string> listChoices)
        {
            var exit = true;

            if (line != null)
            {
                // Input is upper-cased, so lower-case letters work too. The whole line is
                // compared, so extra spaces make it unknown.
                switch (line.ToUpper())
                {
                    case "Q":
                        exit = false;
                        break;
                    case "P":
                        // When the service cannot pause, P and C fall through to the unknown-input
                        // message. Otherwise the menu swaps Pause and Continue.
                        if (fCanPauseAndContinue)
                        {
                            service.OnPause();
                            listChoices.Remove(CHOICE_Pause);
                            listChoices.Add(CHOICE_Continue);
                        }
                        else goto default;
                        break;
                    case "C":
                        if (fCanPauseAndContinue)
                        {
                            service.OnContinue();
                            listChoices.Add(CHOICE_Pause);
                            listChoices.Remove(CHOICE_Continue);
                        }
                        else goto default;
                        break;
                    // 1 to 4 are passed on as custom command numbers without checking any
                    // attribute flag.
                    case "1":
                        service.OnCustomCommand(1);
                        break;
                    case "2":
                        service.OnCustomCommand(2);
                        break;
                    case "3":
                        service.OnCustomCommand(3);
                        break;
                    case "4":
                        service.OnCustomCommand(4);
                        break;
                    default:
                        WriteToConsole(ConsoleColor.Red, "Did not understand that input, try again.");
                        break;
                }
            }

            return exit;
        }//HandleConsoleInput

        /// <summary>
        /// Write a line to the console in the given colour.
        /// </summary>
        /// <param name="foregroundColor"></param>
        /// <param name="format"></param>
        /// <param name="formatArguments"></param>
        internal static void WriteToConsole(ConsoleColor foregroundColor, string format, params object[] formatArguments)
        {
            ConsoleColor previousForegroundColor = Console.ForegroundColor;
            // Flushed before switching colour, so output that is already buffered keeps the
            // previous colour.
            Console.Out.Flush();
            Console.ForegroundColor = foregroundColor;
            Console.WriteLine(format, formatArguments);
            Console.Out.Flush();
            // Restored after the write, so later output returns to the caller's colour.
            Console.ForegroundColor = previousForegroundColor;
        }//WriteToConsole

    }//oclConsoleHarness

}//Pmg.Service.Framework
