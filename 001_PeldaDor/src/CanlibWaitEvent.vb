''' <summary>
''' A WaitHandle that is signalled when frames wait to be read on a CANlib handle. It wraps the
''' handle's event, which CANlib hands out through canIoCtl and keeps owning.
''' </summary>
Public Class CanlibWaitEvent
    Inherits Threading.WaitHandle

    Public Sub New(ByVal CanHandle As Int32)
        Dim EventHandle As Object = IntPtr.Zero
        canlibCLSNET.canlib.canIoCtl(CanHandle, canlibCLSNET.canlib.canIOCTL_GET_EVENTHANDLE, EventHandle)
        SafeWaitHandle = New Microsoft.Win32.SafeHandles.SafeWaitHandle(CType(EventHandle, IntPtr), False)
    End Sub
End Class
