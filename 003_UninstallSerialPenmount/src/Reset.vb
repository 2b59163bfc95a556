''' <summary>
''' Sends one kernel I/O control code, built by CTL_CODE from device type 257 and function 15,
''' through KernelIoControl with no input or output buffers. ResetPocketPC returns that call's raw
''' integer result.
''' </summary>
Module Reset
    Private Declare Function KernelIoControl Lib "coredll.dll" (ByVal dwIoControlCode As Integer, ByVal lpInBuf As IntPtr, _
                                 ByVal nInBufSize As Integer, ByVal lpOutBuf As IntPtr, ByVal nOutBufSize As Integer, ByRef lpBytesReturned As Integer) As Integer

    ''' <summary>
    ''' Packs the fields into one I/O control code: CTL_CODE(257, 15, 0, 0) = (257 &lt;&lt; 16) Or
    ''' (15 &lt;&lt; 2) = 16842752 + 60 = 16842812.
    ''' </summary>
    Private Function CTL_CODE(ByVal DeviceType As Integer, ByVal Func As Integer, ByVal Method As Integer, ByVal Access As Integer) As Integer
        CTL_CODE = (DeviceType << 16) Or (Access << 14) Or (Func << 2) Or Method
    End Function

    Public Function ResetPocketPC() As Integer
        Dim lpBytesReturned As Integer = 0
        Dim dwIoControlCode As Integer = CTL_CODE(257, 15, 0, 0)
        ' Nothing converts to IntPtr.Zero, and both sizes are 0, so no buffer data is exchanged.
        ' lpBytesReturned is passed ByRef for the call to fill in.
        Dim nResult As Integer = KernelIoControl(dwIoControlCode, Nothing, 0, Nothing, _
            0, lpBytesReturned)
        ' The result is returned unchecked, so the caller must interpret it.
        Return nResult
    End Function

End Module
