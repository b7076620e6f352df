/*
 * Checks a CustomListener writing to a file: text and byte arrays are written only at Info or
 * Verbose, exceptions from Error up, and each entry carries a stamp ending in >>>.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

public class CustomListenerTests
{
    // Writes through a listener on a new file with DiagLevel at the given level, and returns the file's text.
    static string Written(TraceLevel level, Action<CustomListener> write)
    {
        string path = Path.GetTempFileName();
        using (CustomListener listener = new CustomListener(path))
        {
            listener.LevelSwitch.Level = level;
            write(listener);
        }
        return File.ReadAllText(path);
    }

    [Fact]
    public void TextIsStampedFromInfoAndHeldBackBelow()
    {
        // The stamp is two digits, a colon and seven digits; WriteLine adds a newline, Write does
        // not.
        Assert.Matches(@"^\d\d:\d{7}>>> hello\r?\n$", Written(TraceLevel.Info, l => l.WriteLine("hello")));
        Assert.Matches(@"^\d\d:\d{7}>>> part$", Written(TraceLevel.Verbose, l => l.Write("part")));
        Assert.Equal("", Written(TraceLevel.Warning, l => { l.WriteLine("hello"); l.Write("part"); }));
    }

    [Fact]
    public void ExceptionIsWrittenAsItsBlockFromError()
    {
        // At Error the exception is written but the next line is held back; the exception is never
        // thrown, so Source and Stack are empty.
        string block = Written(TraceLevel.Error, l => { l.Write(new InvalidOperationException("boom")); l.WriteLine("held back"); });
        Assert.Matches(@"^\r?\n\d\d:\d{7}>>> EXCEPTION!!!\r?\nSource: \r?\nMessage: boom\r?\nStack: \r?\n$", block);
        Assert.Equal("", Written(TraceLevel.Off, l => l.Write(new InvalidOperationException("boom"))));
        // Only exceptions get the block; another object writes nothing even at Verbose.
        Assert.Equal("", Written(TraceLevel.Verbose, l => l.Write((object)"not an exception")));
    }

    [Fact]
    public void ByteArrayBecomesItsHexLine()
    {
        // Bytes 10 and 255 print as upper-case hex 0A FF after the label k.
        Assert.EndsWith(">>> k: 0A FF" + Environment.NewLine, Written(TraceLevel.Info, l => l.Write(new byte[] { 10, 255 }, "k")));
        Assert.Equal("", Written(TraceLevel.Warning, l => l.Write(new byte[] { 10, 255 }, "k")));
    }
}
