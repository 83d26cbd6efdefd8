/*
 * Validates the serial given as the first argument, stores it, registers the Excel add-in, then
 * prints the stored serial, trial state, remaining days and four product flags. Each step runs
 * only after the previous one succeeds, and any failure prints a message and returns exit code 1.
 */
using System;

namespace UltraPressure
{
    /// <summary>
    /// Stands where the setup program would: registers a serial and the Excel add-in, then reports the licence.
    /// Usage: UltraPressure.Example SERIAL
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            SerialNum serial = new SerialNum();
            string digits = null;
            // CheckSerialNum runs first so a bad entry is rejected before anything is written; the
            // digits it hands back are not used here.
            if (args.Length < 1 || !serial.CheckSerialNum(args[0], ref digits))
            {
                Console.WriteLine("invalid serial: " + (args.Length < 1 ? "(none)" : args[0]));
                return 1;
            }
            if (!serial.SetSerialNum(args[0]))
            {
                Console.WriteLine("SetSerialNum failed: " + serial.ErrorMessage);
                return 1;
            }
            if (!serial.SetRegAddin())
            {
                Console.WriteLine("SetRegAddin failed: " + serial.ErrorMessage);
                return 1;
            }

            bool 圧力容器 = false, ボイラ = false, クラッチ = false, 金属面接触F = false;
            serial.GetDataType(ref 圧力容器, ref ボイラ, ref クラッチ, ref 金属面接触F);
            Console.WriteLine("serial: " + serial.GetSerialNum());
            Console.WriteLine("trial: " + serial.IsTrialVersion());
            Console.WriteLine("remaining days: " + serial.GetRemainingDays());
            Console.WriteLine("圧力容器: " + 圧力容器 + ", ボイラ: " + ボイラ + ", クラッチ: " + クラッチ + ", 金属面接触F: " + 金属面接触F);
            return 0;
        }
    }
}
