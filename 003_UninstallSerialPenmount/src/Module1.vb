' Uninstalls a serial touch-panel driver. After a yes/no prompt, main deactivates each active
' driver whose Name value contains "SRM", deletes the driver's files and folders, removes its
' registry data, then offers a reset. Deactivation walks Drivers\Active through CReg.EnumKey and
' GetStringValue, and CReg.UnLoadDriver reads the matching key's Hnd DWORD and passes it to
' DeactivateDevice. Registry cleanup uses both the managed Registry API and CReg.DeleteKey on
' HKLM.
Option Strict Off
Option Explicit On
Imports System.IO
Module Module1
    Public Sub main()

        Dim strVersion As String
        Dim result As System.Windows.Forms.DialogResult
        Dim result1 As System.Windows.Forms.DialogResult

        strVersion = "V107"

        result = MessageBox.Show("Are you uninstalling this drivers?", "Uninstall Drivers(" & strVersion & ")", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
        If result = DialogResult.Yes Then
            ' Deactivation runs first, while the Drivers\Active entries can still be read, and
            ' before the DLL and keys are removed.
            DeActiveDevice("SRM")
            DeleteFiles()
            removeReg()

            result1 = MessageBox.Show("The Driver is uninstalled , please reboot the system", "Uninstall Drivers", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

            If result1 = DialogResult.Yes Then
                ' Runs only if the user answers Yes to the reboot prompt; No simply ends the
                ' program.
                ResetPocketPC()
            End If
        ElseIf result = DialogResult.No Then
        End If

    End Sub

    Public Sub DeleteFiles()
        Dim strPath As String
        Dim strDrivers As String
        Dim strSRDriver As String
        Dim strSysDLL As String
        Dim strProgram_Data As String
        Dim strProgram_Other As String
        Dim strProgram_Other1 As String

        strDrivers = "\System_Disk\Drivers"
        strSRDriver = "\System_Disk\Drivers\Serial_TOUCH"
        strPath = "\System_Disk\Drivers\Serial_TOUCH\PenMount"

        strSysDLL = "\System_Disk\LANNOTRA\System\PM6000S.dll"
        strProgram_Data = "\Windows\Programs\Serial_TOUCH\PenMount"
        strProgram_Other = "\Windows\程式集\Serial_TOUCH\PenMount"
        strProgram_Other1 = "\Windows\程序\Serial_TOUCH\PenMount"

        Try
            ' The system DLL is deleted on its own, outside the driver folder tree removed below.
            If File.Exists(strSysDLL) = True Then
                File.Delete(strSysDLL)
            End If

            If Directory.Exists(strPath) = True Then
                '刪除現有目錄
                Directory.Delete(strPath, True)
            End If

            ' Parent folders are removed only when they are empty, and only after the PenMount
            ' folder below them is gone, so other subfolders and files survive.
            If Directory.Exists(strSRDriver) = True Then
                If Directory.GetFileSystemEntries(strSRDriver).Length = 0 Then
                    Directory.Delete(strSRDriver)
                End If
            End If

            If Directory.Exists(strDrivers) = True Then
                If Directory.GetFileSystemEntries(strDrivers).Length = 0 Then
                    Directory.Delete(strDrivers)
                End If
            End If

            ' The same program folder is checked under three alternative parent names, and each
            ' one found is deleted with its contents.
            If Directory.Exists(strProgram_Data) = True Then
                Directory.Delete(strProgram_Data, True)
            End If

            If Directory.Exists(strProgram_Other) = True Then
                Directory.Delete(strProgram_Other, True)
            End If
            If Directory.Exists(strProgram_Other1) = True Then
                Directory.Delete(strProgram_Other1, True)
            End If
        Catch exp As Exception
            ' One failed delete ends the method, so every path after it is skipped and only the
            ' message is shown.
            MessageBox.Show(exp.Message)
        End Try
    End Sub

    Public Sub removeReg()
        Dim intRet As Int32
        Dim strKeyPath As String
        Dim RK As Microsoft.Win32.RegistryKey
        Dim strNames() As String
        Dim nItems As Integer
        Dim i As Integer

        Try

            ' If PM6000S is missing, OpenSubKey returns Nothing and only the key deletions below
            ' are done.
            RK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Drivers\\" & "Builtin\\" & "PM6000S", True)

            If RK IsNot Nothing Then
                strNames = RK.GetValueNames()
                nItems = strNames.Length

                ' Each value is deleted inside its own Try, so one failure is logged and the loop
                ' moves on to the rest.
                For i = 0 To nItems - 1
                    Try
                        RK.DeleteValue(strNames(i))
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try
                Next

                RK.Close()
            End If

            strKeyPath = "Software\PenMount\Calibrate"
            ' The Calibrate child is deleted before its parent Software\PenMount; intRet is
            ' overwritten by each call and never checked.
            intRet = CReg.DeleteKey(CReg.HKLM, strKeyPath)
            '刪除資料
            strKeyPath = "Software\PenMount"
            intRet = CReg.DeleteKey(CReg.HKLM, strKeyPath)
            strKeyPath = "SOFTWARE\Apps\LANNOTRA Serial PenMount"
            intRet = CReg.DeleteKey(CReg.HKLM, strKeyPath)
            ' After a one-second pause, HKLM is flushed so the deletions are written to persistent
            ' storage.
            System.Threading.Thread.Sleep(1000)
            CReg.RegFlushKey(CReg.HKLM)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub ActiveDevice()
        Dim strKeyPath As String
        Dim bFlag As Int32

        strKeyPath = "Drivers\BuiltOut"

        Try
            ' LoadDriver returns the ActivateDevice handle as an Int32, so a nonzero value counts
            ' as success.
            bFlag = CReg.LoadDriver(strKeyPath + "\OHCI")
            If bFlag <> 0 Then
                MessageBox.Show("ActivateDevice Success")
            End If

            Threading.Thread.Sleep(200)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeActiveDevice(ByVal name As String)
        Dim strKeyPath As String
        Dim i As Integer
        Dim iRet As Integer
        Dim strName() As String
        Dim str As String
        Dim sw As StreamWriter = Nothing
        strKeyPath = "Drivers\Active"
        ' ReDim with 50 gives 51 slots (0 to 50), and EnumKey fills at most 50 of them, index 0 to
        ' 49.
        ReDim strName(50)

        Try
            ' The debug file is written only when enumeration finds nothing; it is flushed on
            ' success and always closed in Finally.
            sw = File.CreateText("\Temp\debug.txt")

            iRet = CReg.EnumKey(CReg.HKLM, strKeyPath, strName)
            If iRet = 0 Then
                sw.WriteLine("No EnumKey or Fail")
            Else
                ' EnumKey puts the names at strName(0) to strName(iRet - 1), so the 1-based loop
                ' reads strName(i - 1).
                For i = 1 To iRet
                    str = ""
                    CReg.GetStringValue(CReg.HKLM, strKeyPath + "\" + strName(i - 1), "Name", str)
                    ' Matches on a substring of the active key's Name value. If GetStringValue
                    ' fails, str stays empty and the key is passed over.
                    If str.IndexOf(name) >= 0 Then
                        CReg.UnLoadDriver(strKeyPath + "\" + strName(i - 1))
                    End If
                    ' Pauses 200 ms after every key, whether or not it matched.
                    Threading.Thread.Sleep(200)
                Next
            End If
            sw.Flush()
        Catch ex As Exception
        Finally
            ' Exceptions from enumeration or unloading are swallowed without a message, but the
            ' writer is still closed.
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Sub

End Module
