Imports System.IO
Imports Microsoft.Win32
Imports Uninstall_Serial_Penmount
Imports Xunit

' Runs under Mono with MONO_IOMAP=all, the coredll stand-in (stubs/) and a display (Xvfb).
Public Class UninstallTests
    Implements IDisposable

    ''' <summary>
    ''' Builtin driver key that the tests install and load, and that the uninstaller must empty. Its
    ''' Prefix "SRM" yields the active name "SRM1:" when no Index value is set.
    ''' </summary>
    Private Const DriverKey As String = "Drivers\Builtin\PM6000S"
    Private Const DriverDll As String = "\System_Disk\LANNOTRA\System\PM6000S.dll"
    ''' <summary>
    ''' The same Serial_TOUCH\PenMount folder under four parent folders. PrepareDevice puts a file
    ''' in each one, and the Yes test expects every one of them to be gone.
    ''' </summary>
    Private Shared ReadOnly DriverFolders() As String = {"\System_Disk\Drivers\Serial_TOUCH\PenMount",
        "\Windows\Programs\Serial_TOUCH\PenMount", "\Windows\程式集\Serial_TOUCH\PenMount", "\Windows\程序\Serial_TOUCH\PenMount"}
    ' The device's folders that this test makes, removed again after each test.
    Private ReadOnly madeFolders As New List(Of String)

    ''' <summary>
    ''' Runs once before the first test, so all tests in a run share one registry. Each instance
    ''' constructor therefore clears Drivers itself.
    ''' </summary>
    Shared Sub New()
        ' A fresh registry for this run: Mono reads the path once, the stand-in on every call.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH",
            Path.Combine(Path.GetTempPath(), "Uninstall.Tests." & Guid.NewGuid().ToString("N")))
    End Sub

    ''' <summary>
    ''' Records only the root folders that are missing now, so Dispose removes those and leaves
    ''' roots that already existed.
    ''' </summary>
    Public Sub New()
        For Each folder As String In {"\System_Disk", "\Windows", "\Temp"}
            If Not Directory.Exists(folder) Then madeFolders.Add(folder)
        Next
        Directory.CreateDirectory("\Temp")
        ' False means no error when Drivers is absent. This clears builtin and active keys left by
        ' earlier tests in the shared registry.
        Registry.LocalMachine.DeleteSubKeyTree("Drivers", False)
    End Sub

    ''' <summary>
    ''' Recursively deletes each root this test created, along with everything written beneath it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each folder As String In madeFolders
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    ' Answers each message box that opens on this thread: with the given answers in order, then Cancel.
    Private Class Boxes
        Implements IDisposable
        ''' <summary>
        ''' Captions in the order the boxes were answered; the tests compare them as a whole list.
        ''' </summary>
        Public ReadOnly Captions As New List(Of String)
        Private ReadOnly answers As Queue(Of DialogResult)
        ''' <summary>
        ''' A Windows Forms timer ticks through the thread's message loop. That loop keeps running
        ''' while a modal box is shown, so the tick fires about every 100 ms even while Module1.main
        ''' blocks.
        ''' </summary>
        Private WithEvents timer As New Timer With {.Interval = 100, .Enabled = True}

        Public Sub New(ParamArray answers() As DialogResult)
            Me.answers = New Queue(Of DialogResult)(answers)
        End Sub

        ''' <summary>
        ''' Answers at most one box per tick: the first modal form still without a result. Setting
        ''' DialogResult closes it. Once the queue is empty, Cancel still closes any extra box, and
        ''' its caption still shows up in Captions.
        ''' </summary>
        Private Sub Answer(sender As Object, e As EventArgs) Handles timer.Tick
            For Each box As Form In Application.OpenForms
                If box.Modal AndAlso box.DialogResult = DialogResult.None Then
                    Captions.Add(box.Text)
                    box.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.Cancel)
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Stops the timer so that boxes opened by later code are not answered by this instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            timer.Dispose()
        End Sub
    End Class

    ' A device with the driver installed and running, beside another driver that is not this one.
    Private Shared Sub PrepareDevice()
        ' Installs this driver and a second "COM" driver that must survive. Each key gets a
        ' Prefix, and LoadDriver must return a non-zero handle.
        For Each driver As String() In {New String() {DriverKey, "SRM"}, New String() {"Drivers\Builtin\Serial", "COM"}}
            Assert.Equal(0, CReg.CreateKey(CReg.HKLM, driver(0)))
            CReg.CreateValueString(CReg.HKLM, driver(0), "Prefix", driver(1))
            Assert.NotEqual(0, CReg.LoadDriver(driver(0)))
        Next
        ' A second value, so the Yes test proves that every value under DriverKey is removed, not
        ' only Prefix.
        CReg.CreateValueDWORD(CReg.HKLM, DriverKey, "Port", 1)
        CReg.CreateKey(CReg.HKLM, "Software\PenMount\Calibrate")
        CReg.CreateKey(CReg.HKLM, "SOFTWARE\Apps\LANNOTRA Serial PenMount")
        ' The DLL and one file per folder give the uninstaller real files to delete.
        Directory.CreateDirectory(Path.GetDirectoryName(DriverDll))
        File.WriteAllText(DriverDll, "")
        For Each folder As String In DriverFolders
            Directory.CreateDirectory(folder)
            File.WriteAllText(folder & "\PenMount.txt", "")
        Next
    End Sub

    ''' <summary>
    ''' Reads the Name of every key under Drivers\Active and sorts the list so that subkey order
    ''' doesn't matter. A key without Name contributes Nothing, which sorts first.
    ''' </summary>
    Private Shared Function ActiveDriverNames() As List(Of String)
        Dim names As New List(Of String)
        Using active As RegistryKey = Registry.LocalMachine.OpenSubKey("Drivers\Active")
            For Each keyName As String In active.GetSubKeyNames()
                Using key As RegistryKey = active.OpenSubKey(keyName)
                    names.Add(CStr(key.GetValue("Name")))
                End Using
            Next
        End Using
        names.Sort()
        Return names
    End Function

    ''' <summary>
    ''' OpenSubKey gives Nothing for a missing key, and Using accepts Nothing, so the result is just
    ''' whether the key opened.
    ''' </summary>
    Private Shared Function KeyExists(keyName As String) As Boolean
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(keyName)
            Return key IsNot Nothing
        End Using
    End Function

    <Fact>
    Public Sub Main_AnsweringNo_ChangesNothing()
        PrepareDevice()
        ' A single No: only the first box may appear, and everything installed must remain.
        Using boxes As New Boxes(DialogResult.No)
            Module1.main()
            Assert.Equal({"Uninstall Drivers(V107)"}, boxes.Captions)
        End Using
        Assert.Equal({"COM1:", "SRM1:"}, ActiveDriverNames())
        Assert.True(File.Exists(DriverDll))
        Assert.True(KeyExists("Software\PenMount\Calibrate"))
    End Sub

    <Fact>
    Public Sub Main_AnsweringYes_StopsTheDriverAndRemovesItsFilesAndRegistry()
        PrepareDevice()
        ' Two Yes answers: the confirmation and then a second box captioned "Uninstall Drivers".
        ' Afterwards only the SRM driver is stopped and COM1: stays active.
        Using boxes As New Boxes(DialogResult.Yes, DialogResult.Yes)
            Module1.main()
            Assert.Equal({"Uninstall Drivers(V107)", "Uninstall Drivers"}, boxes.Captions)
        End Using
        Assert.Equal({"COM1:"}, ActiveDriverNames())
        Assert.False(File.Exists(DriverDll))
        ' The Drivers parent must go too, since removing the PenMount folder leaves it empty.
        Assert.False(Directory.Exists("\System_Disk\Drivers"))
        Assert.All(DriverFolders, Sub(folder) Assert.False(Directory.Exists(folder)))
        ' The key itself must still exist, or OpenSubKey returns Nothing and this line throws;
        ' only its values are gone.
        Assert.Equal(0, Registry.LocalMachine.OpenSubKey(DriverKey).ValueCount)
        ' The whole Software\PenMount tree is removed, not just Calibrate.
        Assert.False(KeyExists("Software\PenMount"))
        Assert.False(KeyExists("SOFTWARE\Apps\LANNOTRA Serial PenMount"))
    End Sub

    <Fact>
    Public Sub ResetPocketPC_ReachesTheRebootControlCode()
        ' Only a non-zero return is checked.
        Assert.NotEqual(0, Reset.ResetPocketPC())
    End Sub

    <Fact>
    Public Sub LoadDriver_ActivatesTheKey_AndUnLoadDriverStopsIt()
        CReg.CreateKey(CReg.HKLM, DriverKey)
        CReg.CreateValueString(CReg.HKLM, DriverKey, "Prefix", "SRM")
        CReg.CreateValueDWORD(CReg.HKLM, DriverKey, "Index", 2)
        ' Index 2 with Prefix "SRM" gives the active name "SRM2:", and the active key's Hnd must
        ' equal this handle.
        Dim handle As Integer = CReg.LoadDriver(DriverKey)
        Dim activeKey As String
        Dim hnd As Integer
        Dim name As String = Nothing
        Using active As RegistryKey = Registry.LocalMachine.OpenSubKey("Drivers\Active")
            ' Single() also asserts that exactly one active key exists, which holds because the
            ' constructor cleared Drivers.
            activeKey = "Drivers\Active\" & active.GetSubKeyNames().Single()
        End Using
        Assert.Equal(0, CReg.GetDWORDValue(CReg.HKLM, activeKey, "Hnd", hnd))
        Assert.Equal(handle, hnd)
        Assert.Equal(0, CReg.GetStringValue(CReg.HKLM, activeKey, "Name", name))
        Assert.Equal("SRM2:", name)
        ' UnLoadDriver takes the active key path, not the builtin key.
        CReg.UnLoadDriver(activeKey)
        Assert.Empty(ActiveDriverNames())
    End Sub

    <Fact>
    Public Sub DeleteFiles_KeepsAParentThatHoldsAnotherSubfolder()
        ' With Other beside PenMount, DeleteFiles must remove PenMount but keep Serial_TOUCH.
        Directory.CreateDirectory(DriverFolders(0))
        Directory.CreateDirectory("\System_Disk\Drivers\Serial_TOUCH\Other")
        Module1.DeleteFiles()
        Assert.False(Directory.Exists(DriverFolders(0)))
        Assert.True(Directory.Exists("\System_Disk\Drivers\Serial_TOUCH\Other"))
    End Sub

    <Fact>
    Public Sub CReg_RoundTripsStringsAndDwords_AndDeletesValues()
        Dim text As String = Nothing
        Dim number As Integer
        Assert.Equal(0, CReg.CreateKey(CReg.HKLM, "Drivers\Test"))
        Assert.Equal(0, CReg.CreateValueString(CReg.HKLM, "Drivers\Test", "Text", "COM 12"))
        ' -7 must come back as -7, so the signed Integer survives the DWORD round trip.
        Assert.Equal(0, CReg.CreateValueDWORD(CReg.HKLM, "Drivers\Test", "Number", -7))
        Assert.Equal(0, CReg.GetStringValue(CReg.HKLM, "Drivers\Test", "Text", text))
        Assert.Equal(0, CReg.GetDWORDValue(CReg.HKLM, "Drivers\Test", "Number", number))
        Assert.Equal("COM 12", text)
        Assert.Equal(-7, number)
        Assert.Equal(0, CReg.DeleteValue(CReg.HKLM, "Drivers\Test", "Text"))
        ' 2, the Win32 "file not found" code, is returned once the value is deleted, the same code
        ' a missing key gives below.
        Assert.Equal(2, CReg.GetStringValue(CReg.HKLM, "Drivers\Test", "Text", text))
    End Sub

    <Fact>
    Public Sub DeActiveDevice_PassesOverAnActiveKeyWithoutName()
        ' A nameless active key placed before the device is set up. DeActiveDevice must skip it
        ' and still stop SRM1: while keeping COM1:.
        Registry.LocalMachine.CreateSubKey("Drivers\Active\00").Close()
        PrepareDevice()
        Module1.DeActiveDevice("SRM")
        Assert.Equal({Nothing, "COM1:"}, ActiveDriverNames())
    End Sub

    <Fact>
    Public Sub CReg_EnumKey_ListsTheSubkeyNames_UpToOneTooLongForItsBuffer()
        ' Fifty-one slots. The 120-character subkey is too long for the buffer EnumKey uses.
        Dim names(50) As String
        For Each subkey As String In {"a", "bb", "c", New String("l"c, 120)}
            CReg.CreateKey(CReg.HKLM, "Drivers\Test\" & subkey)
        Next
        ' The count is 3: the three short names fill the first slots and the long name isn't
        ' counted.
        Assert.Equal(3, CReg.EnumKey(CReg.HKLM, "Drivers\Test", names))
        Assert.Equal({"a", "bb", "c"}, names.Take(3))
    End Sub

    <Fact>
    Public Sub CReg_MissingKey_GivesTheErrorCode_AndNoDriver()
        Dim text As String = Nothing
        Assert.Equal(2, CReg.GetStringValue(CReg.HKLM, "Drivers\Missing", "Text", text))
        ' A missing key gives 2 instead of a count, and LoadDriver gives handle 0 rather than
        ' failing another way.
        Assert.Equal(2, CReg.EnumKey(CReg.HKLM, "Drivers\Missing", New String(50) {}))
        Assert.Equal(0, CReg.LoadDriver("Drivers\Missing"))
    End Sub
End Class
