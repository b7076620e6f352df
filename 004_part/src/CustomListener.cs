/*
 * Formats trace output for the console or a file, gated by a "DiagLevel" TraceSwitch. Text writes
 * get a timestamp prefix and are flushed at once. Byte arrays become hex lines sent through
 * WriteLine, and exceptions are dumped as source, message and stack lines.
 */
using System;
using System.Diagnostics;


public class CustomListener : TextWriterTraceListener {   
    /// <summary>
    /// Levels of Info or above enable text and hex output; Error or above enables exception dumps.
    /// </summary>
    internal TraceSwitch LevelSwitch;

    public CustomListener() : base(Console.Out) {
        LevelSwitch = new TraceSwitch("DiagLevel", "Custom TraceListener Switch");
    }

    public CustomListener(string path) : base(path) {
        LevelSwitch = new TraceSwitch("DiagLevel", "Custom TraceListener Switch");
    }

    /// <summary>
    /// Writes the string into the listener with the time in front
    /// </summary>
    public override void WriteLine(string message) {
        if (LevelSwitch.Level >= System.Diagnostics.TraceLevel.Info) {
            // The format "ss:fffffff" gives only seconds and seven fractional digits, so a line
            // may start "07:1234567>>> ".
            base.Write(DateTime.Now.ToString("ss:fffffff") + ">>> ");
            base.WriteLine(message);
            base.Flush();
        }
    }

    /// <summary>
    /// Writes the string into the listener with the time in front
    /// </summary>
    public override void Write(string message) {
        if (LevelSwitch.Level >= System.Diagnostics.TraceLevel.Info) {
            base.Write(DateTime.Now.ToString("ss:fffffff") + ">>> ");
            base.Write(message);
            base.Flush();
        }
    }

    /// <summary>
    /// Only byte arrays produce output, and all other values are ignored. For example, {0x0A, 0xFF}
    /// with prefix "rx" becomes "rx: 0A FF". That line goes through WriteLine above, so it gets the
    /// timestamp and the Info check.
    /// </summary>
    public override void Write(object val, string prefix) {
        if (val is byte[]) {
            byte[] arr = (byte[])val;
            string wrt = prefix + ": ";
            for (int i = 0; i < arr.Length; i++) {
                wrt += arr[i].ToString("X2");
                if (i < arr.Length - 1) {
                    wrt += " ";
                }
            }
            WriteLine(wrt);
            base.Flush();
        }
    }

    /// <summary>
    /// Writes the formatted content of an Exception
    /// </summary>
    public override void Write(object val) {
        // Any value that is not an exception is ignored.
        if (val is Exception && LevelSwitch.Level >= System.Diagnostics.TraceLevel.Error) {
            // dump error
            Exception ex = (Exception)val;
            base.WriteLine("");
            base.Write(DateTime.Now.ToString("ss:fffffff") + ">>> ");
            base.WriteLine("EXCEPTION!!!");
            base.WriteIndent();
            base.WriteLine("Source: " + ex.Source);
            base.WriteIndent();
            base.WriteLine("Message: " + ex.Message);
            base.WriteIndent();
            base.WriteLine("Stack: " + ex.StackTrace);
            base.Flush();
        }
    }
}
