/*
 * xUnit tests drive frmSendToCOM and CReg.UtilRegistry against a registry that is private to this
 * run. Each form test seeds the Port value under DriverKey, shows the form, finds its controls by
 * name and, after the form is disposed, reads back what was stored. Answer closes the modal boxes
 * that a click opens and records their captions, so a test can check that a warning was raised.
 * The registry tests round-trip values, check misses and delete keys.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using SendToCOM;
using Xunit;

// Runs under Mono with the coredll stand-in (stubs/) and a display (Xvfb).
public class SendToCOMTests
{
    const string DriverKey = @"Drivers\BuiltIn\PM6000S";

    /// <summary>
    /// The Guid makes the directory unique, so values left by earlier runs never show up.
    /// </summary>
    static SendToCOMTests()
    {
        // A fresh registry for this run: Mono reads the path once, the stand-in on every call.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH",
            Path.Combine(Path.GetTempPath(), "SendToCOM.Tests." + Guid.NewGuid().ToString("N")));
    }

    static void StorePort(int? port)
    {
        // Passing false means a missing key is not an error, so every test starts with either no
        // key or exactly the given Port.
        Registry.LocalMachine.DeleteSubKeyTree(DriverKey, false);
        if (port.HasValue)
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(DriverKey)) key.SetValue("Port", port.Value);
    }

    static object ReadPort()
    {
        // Null comes back both when the key is absent and when it has no Port value; a stored int
        // comes back boxed.
        using (RegistryKey key = Registry.LocalMachine.OpenSubKey(DriverKey)) return key == null ? null : key.GetValue("Port");
    }

    static frmSendToCOM Open(out ComboBox port)
    {
        frmSendToCOM form = new frmSendToCOM();
        // Show gives the form a handle and runs its load so the combo reflects the stored port
        // before it is read.
        form.Show();
        // The true argument also searches nested containers; a missing control makes [0] throw.
        port = (ComboBox)form.Controls.Find("cmbPort", true)[0];
        return form;
    }

    // Answers each modal box that opens on this thread with the next answer; returns their captions.
    static List<string> Answer(params DialogResult[] answers)
    {
        List<string> captions = new List<string>();
        Queue<DialogResult> queue = new Queue<DialogResult>(answers);
        // This Windows Forms timer ticks on the UI thread, and a modal box's own message loop
        // keeps it ticking while PerformClick is blocked.
        Timer timer = new Timer { Interval = 100 };
        timer.Tick += delegate
        {
            foreach (Form box in Application.OpenForms)
                if (box.Modal && box.DialogResult == DialogResult.None && queue.Count > 0)
                {
                    captions.Add(box.Text);
                    box.DialogResult = queue.Dequeue();
                    break;
                }
            if (queue.Count == 0) timer.Dispose();
        };
        timer.Start();
        // The list fills in later as boxes are answered, so it is read only after the click
        // returns.
        return captions;
    }

    [Fact]
    public void Start_SelectsTheStoredPort()
    {
        StorePort(3);
        ComboBox port;
        using (Open(out port)) Assert.Equal("3", port.Text);
    }

    [Fact]
    public void Start_WithNoStoredPort_SelectsNothing_AndSetWritesNothing()
    {
        StorePort(null);
        ComboBox port;
        using (frmSendToCOM form = Open(out port))
        {
            Assert.Equal(-1, port.SelectedIndex);
            ((Button)form.Controls.Find("btOpenCOM", true)[0]).PerformClick();
        }
        Assert.Null(ReadPort());
    }

    [Fact]
    public void Set_WritesTheChosenPort_AndAsksBeforeTheFlush()
    {
        StorePort(1);
        ComboBox port;
        using (frmSendToCOM form = Open(out port))
        {
            // The test expects index 3 to be stored as Port 4.
            port.SelectedIndex = 3;
            List<string> captions = Answer(DialogResult.Yes);
            ((Button)form.Controls.Find("btOpenCOM", true)[0]).PerformClick();
            Assert.Equal(new[] { "Warning !" }, captions);
        }
        Assert.Equal(4, ReadPort());
    }

    [Fact]
    public void UtilRegistry_RoundTripsStringIntAndBool()
    {
        string text = null;
        int number = 0;
        bool flag = false;
        Assert.True(CReg.UtilRegistry.SetValue(@"Software\Test", "Text", "COM 12"));
        Assert.True(CReg.UtilRegistry.SetValue(@"Software\Test", "Number", -7));
        Assert.True(CReg.UtilRegistry.SetValue(@"Software\Test", "Flag", true));
        Assert.True(CReg.UtilRegistry.GetValue(@"Software\Test", "Text", ref text));
        Assert.True(CReg.UtilRegistry.GetValue(@"Software\Test", "Number", ref number));
        Assert.True(CReg.UtilRegistry.GetValue(@"Software\Test", "Flag", ref flag));
        Assert.Equal("COM 12", text);
        Assert.Equal(-7, number);
        Assert.True(flag);
        Assert.True(CReg.UtilRegistry.RegSave());
    }

    [Fact]
    public void UtilRegistry_MissingValue_LeavesTheRefAndReturnsFalse()
    {
        string text = "kept";
        bool flag = true;
        Assert.False(CReg.UtilRegistry.GetValue(@"Software\Missing", "Text", ref text));
        Assert.False(CReg.UtilRegistry.GetValue(@"Software\Missing", "Flag", ref flag));
        Assert.Equal("kept", text);
        Assert.True(flag);
    }

    [Fact]
    public void UtilRegistry_DeleteKey_RemovesTheKeyAndFailsWhenItIsGone()
    {
        Assert.True(CReg.UtilRegistry.SetValue(@"Software\Gone\Sub", "Number", 1));
        Assert.True(CReg.UtilRegistry.DeleteKey(@"Software\Gone"));
        // Finding nothing under LocalMachine shows that UtilRegistry works in that hive and
        // removed the key with its subkey.
        Assert.Null(Registry.LocalMachine.OpenSubKey(@"Software\Gone"));
        Assert.False(CReg.UtilRegistry.DeleteKey(@"Software\Gone"));
    }
}
