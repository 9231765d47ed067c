/*
 * Tests the updater in two ways: HexParserTests drives the form's private Intel HEX parser through
 * reflection, and FlashUpdateTests runs whole processes. The parser tests write records to a temp
 * file, put the file name and a zeroed 0x80000-byte Flash buffer on a new frmMain, call FillFlash,
 * and then read Flash, FlashMin, FlashMax and the Status label back. The process tests find the
 * repository root, start the roaster stub script with a hex file, and check what the stub received
 * and whether OK.dat was written.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using CFUpdater;
using Xunit;

public class HexParserTests
{
    // The form's own parser, run as frmMain_Load runs it: file name set, buffer made, FillFlash.
    static (bool ok, frmMain form) Parse(params string[] lines)
    {
        string path = Path.GetTempFileName();
        File.WriteAllLines(path, lines);
        var form = new frmMain();
        Set(form, "FlashFileNameHex", path);
        Set(form, "Flash", new byte[0x80000]);
        // Invoke returns the bool boxed. If the method is renamed, GetMethod gives null and the
        // call throws, so the test fails loudly.
        bool ok = (bool)typeof(frmMain).GetMethod("FillFlash", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, null);
        return (ok, form);
    }

    /// <summary>
    /// Get and Set reach private instance fields by name, and a missing name throws in the same
    /// way.
    /// </summary>
    static void Set(frmMain form, string name, object value) =>
        typeof(frmMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(form, value);

    static T Get<T>(frmMain form, string name) =>
        (T)typeof(frmMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);

    [Fact]
    public void DataRecordsLandAtTheirAddressesWithType02And04Bases()
    {
        // The first record writes at 0x0010. Type 02 with 0x1000 sets a base of 0x1000*16 =
        // 0x10000, so AABB lands at 0x10000. Type 04 with 0x0002 sets a base of 0x0002<<16 =
        // 0x20000, so CC lands at 0x20020.
        var (ok, form) = Parse(":0400100001020304E2", ":020000021000EC", ":02000000AABB99",
            ":020000040002F8", ":01002000CC13", ":00000001FF");
        Assert.True(ok);
        byte[] flash = Get<byte[]>(form, "Flash");
        // The buffer starts zeroed, yet the untouched bytes at 0x0F and 0x14 are expected to read
        // 0xFF.
        Assert.Equal(new byte[] { 0xFF, 1, 2, 3, 4, 0xFF }, flash.Skip(0x0F).Take(6));
        Assert.Equal(new byte[] { 0xAA, 0xBB }, flash.Skip(0x10000).Take(2));
        Assert.Equal(0xCC, flash[0x20020]);
        // The minimum comes from the lowest record and the maximum from the 04-based byte.
        Assert.Equal(0x10, Get<int>(form, "FlashMin"));
        Assert.Equal(0x20020, Get<int>(form, "FlashMax"));
    }

    [Fact]
    public void AWrongChecksumNamesTheLineAndFails()
    {
        // The second line's bytes sum to 0x65, so its checksum should be 0x100-0x65 = 0x9B, not
        // 9C.
        var (ok, form) = Parse(":0400100001020304E2", ":0200300011229C", ":00000001FF");
        Assert.False(ok);
        // The expected number is 1 for the second line, so lines are counted from zero.
        Assert.Equal("Error in Flash Hex File 1", Get<Label>(form, "Status").Text);
    }

    [Fact]
    public void ALineWithoutColonFails()
    {
        Assert.False(Parse("0400100001020304E2").ok);
    }
}

public class FlashUpdateTests
{
    [Fact]
    public void TheDeviceReceivesTheFileByteForByteAndOkDatAppears()
    {
        // Walks up from the test assembly until the stub script is found. If none is found, root
        // becomes null and Path.Combine throws.
        string root = typeof(FlashUpdateTests).Assembly.Location;
        while (!File.Exists(Path.Combine(root, "stubs/roaster/start.sh"))) root = Path.GetDirectoryName(root);
        var rnd = new Random(7);
        // This is three 128-byte pages of 0xFF. The highest record ends at 300+16 = 316, which
        // falls inside the third page.
        byte[] expected = Enumerable.Repeat((byte)0xFF, 3 * 128).ToArray();
        var lines = new System.Collections.Generic.List<string>();
        foreach (int address in new[] { 0, 16, 32, 200, 300 })
        {
            byte[] data = new byte[16];
            rnd.NextBytes(data);
            data.CopyTo(expected, address);
            byte[] record = new byte[] { 16, (byte)(address >> 8), (byte)address, 0 }.Concat(data).ToArray();
            // This is the sum's two's complement cast to a byte. For example, a sum of 0x1E gives
            // 0xE2.
            byte checksum = (byte)(0x100 - record.Sum(b => b));
            lines.Add(":" + string.Concat(record.Concat(new[] { checksum }).Select(b => b.ToString("X2"))));
        }
        lines.Add(":00000001FF");
        string hex = Path.GetTempFileName();
        File.WriteAllLines(hex, lines);

        var start = new ProcessStartInfo("bash", $"stubs/roaster/start.sh {hex}") { WorkingDirectory = root, UseShellExecute = false };
        using (var run = Process.Start(start))
        {
            Assert.True(run.WaitForExit(60000));
            Assert.Equal(0, run.ExitCode);
        }
        // The stub must have stored every page, with the gaps still 0xFF.
        Assert.Equal(expected, File.ReadAllBytes(Path.Combine(root, "run/roaster/received.bin")));
        Assert.True(File.Exists(Path.Combine(root, "src/CFUpdater/bin/Debug/net48/OK.dat")));
    }

    [Fact]
    public void AHexFileThatFailsToParseWhenTheDeviceStartsLeavesNoOkDat()
    {
        string root = typeof(FlashUpdateTests).Assembly.Location;
        while (!File.Exists(Path.Combine(root, "stubs/roaster/start.sh"))) root = Path.GetDirectoryName(root);
        string hex = Path.GetTempFileName();
        File.WriteAllLines(hex, new[] { ":0400100001020304E2", ":0200300011229C", ":00000001FF" });

        var start = new ProcessStartInfo("bash", $"stubs/roaster/start.sh {hex}") { WorkingDirectory = root, UseShellExecute = false, RedirectStandardOutput = true };
        using (var run = Process.Start(start))
        {
            // The device asked for the transfer and got the end marker in place of a page.
            Assert.Contains("received 0 pages", run.StandardOutput.ReadToEnd());
            Assert.True(run.WaitForExit(60000));
        }
        Assert.False(File.Exists(Path.Combine(root, "src/CFUpdater/bin/Debug/net48/OK.dat")));
    }

    [Fact]
    public void APortNameWithoutComClosesTheUpdaterWithoutAnException()
    {
        string exe = Path.Combine(Path.GetDirectoryName(typeof(frmMain).Assembly.Location), "CFUpdater.exe");
        // "ttyS0" is a port name with no "COM" in it. The test checks that the process exits and
        // that neither output stream mentions an exception.
        var start = new ProcessStartInfo("mono", $"{exe} ttyS0 fw.hex") { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        using (var run = Process.Start(start))
        {
            Assert.True(run.WaitForExit(30000));
            Assert.DoesNotContain("Exception", run.StandardOutput.ReadToEnd() + run.StandardError.ReadToEnd());
        }
    }
}
