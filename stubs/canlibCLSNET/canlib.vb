' STAND-IN for Kvaser CANlib's .NET wrapper (canlibCLSNET.dll), which no registry serves and which
' needs a driver and a CAN interface. It is an in-process CAN bus with one channel (0), on which
' the stand-in vane unit (VaneUnit.vb) sits. Only the members that PeldaDor calls are here.
Imports System.Threading

Public Class canlib
    Public Enum canStatus
        canOK = 0
        canERR_PARAM = -1
        canERR_NOMSG = -2
        canERR_NOTFOUND = -3
        canERR_INVHANDLE = -10
    End Enum

    Public Const canMSG_STD As Integer = 2
    Public Const canBITRATE_250K As Integer = -3
    Public Const canCHANNELDATA_CHANNEL_NAME As Integer = 13
    Public Const canIOCTL_GET_EVENTHANDLE As Integer = 14

    ''' <summary>
    ''' Frames a handle has received but not yet read; older frames are kept when it is full.
    ''' </summary>
    Private Const QueueLimit As Integer = 1000

    Private Class Frame
        Public Id As Integer
        Public Data(7) As Byte
        Public Dlc As Integer
        Public Flags As Integer
        Public Time As Long
    End Class

    Private Class Handle
        Public Channel As Integer
        Public OnBus As Boolean
        Public Received As New Queue(Of Frame)
        Public Arrived As New AutoResetEvent(False)
    End Class

    Private Shared ReadOnly Opened As New Dictionary(Of Integer, Handle)
    Private Shared NextHandle As Integer = 0
    Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

    Public Shared Function canInitializeLibrary() As canStatus
        VaneUnit.PlugIn()
        Return canStatus.canOK
    End Function

    Public Shared Function canUnloadLibrary() As canStatus
        Return canStatus.canOK
    End Function

    Public Shared Function canGetChannelData(ByVal channel As Integer, ByVal item As Integer, ByRef buffer As Object) As canStatus
        If channel <> 0 Then Return canStatus.canERR_NOTFOUND
        If item = canCHANNELDATA_CHANNEL_NAME Then buffer = "Stand-in CAN channel 0"
        Return canStatus.canOK
    End Function

    ''' <returns>A handle of 0 or more, or a negative canStatus.</returns>
    Public Shared Function canOpenChannel(ByVal channel As Integer, ByVal flags As Integer) As Integer
        If channel <> 0 Then Return canStatus.canERR_NOTFOUND
        SyncLock Opened
            NextHandle += 1
            Opened.Add(NextHandle - 1, New Handle With {.Channel = channel})
            Return NextHandle - 1
        End SyncLock
    End Function

    ''' <summary>
    ''' Only the handle is checked. The bit rate, the segment and sync arguments are ignored and
    ''' nothing is configured, whereas CANlib's canSetBusParams sets the channel's bit timing from
    ''' them.
    ''' </summary>
    Public Shared Function canSetBusParams(ByVal handle As Integer, ByVal freq As Integer, ByVal tseg1 As Integer, ByVal tseg2 As Integer, ByVal sjw As Integer, ByVal noSamp As Integer, ByVal syncmode As Integer) As canStatus
        Return If(Find(handle) Is Nothing, canStatus.canERR_INVHANDLE, canStatus.canOK)
    End Function

    Public Shared Function canBusOn(ByVal handle As Integer) As canStatus
        Return SetBus(handle, True)
    End Function

    Public Shared Function canBusOff(ByVal handle As Integer) As canStatus
        Return SetBus(handle, False)
    End Function

    Public Shared Function canClose(ByVal handle As Integer) As canStatus
        SyncLock Opened
            Return If(Opened.Remove(handle), canStatus.canOK, canStatus.canERR_INVHANDLE)
        End SyncLock
    End Function

    Public Shared Function canWrite(ByVal handle As Integer, ByVal id As Integer, ByVal msg As Byte(), ByVal dlc As Integer, ByVal flag As Integer) As canStatus
        Dim H As Handle = Find(handle)
        If H Is Nothing OrElse Not H.OnBus Then Return canStatus.canERR_INVHANDLE
        If dlc < 0 OrElse dlc > 8 OrElse msg Is Nothing OrElse msg.Length < dlc Then Return canStatus.canERR_PARAM
        Deliver(H, id, msg, dlc, flag)
        If H.Channel = 0 Then VaneUnit.Receive(id, msg)
        Return canStatus.canOK
    End Function

    ''' <summary>
    ''' Sends a frame from the stand-in unit to every handle on bus on channel 0.
    ''' </summary>
    Friend Shared Sub UnitWrite(ByVal id As Integer, ByVal msg As Byte())
        Deliver(Nothing, id, msg, 8, canMSG_STD)
    End Sub

    Private Shared Sub Deliver(ByVal Sender As Handle, ByVal id As Integer, ByVal msg As Byte(), ByVal dlc As Integer, ByVal flag As Integer)
        SyncLock Opened
            For Each H As Handle In Opened.Values
                If H Is Sender OrElse Not H.OnBus OrElse H.Channel <> If(Sender Is Nothing, 0, Sender.Channel) Then Continue For
                If H.Received.Count >= QueueLimit Then Continue For
                Dim F As New Frame With {.Id = id, .Dlc = dlc, .Flags = flag, .Time = Clock.ElapsedMilliseconds}
                Array.Copy(msg, F.Data, dlc)
                H.Received.Enqueue(F)
                H.Arrived.Set()
            Next
        End SyncLock
    End Sub

    Public Shared Function canRead(ByVal handle As Integer, ByRef id As Integer, ByVal msg As Byte(), ByRef dlc As Integer, ByRef flag As Integer, ByRef time As Long) As canStatus
        SyncLock Opened
            Dim H As Handle = Find(handle)
            If H Is Nothing Then Return canStatus.canERR_INVHANDLE
            If H.Received.Count = 0 Then Return canStatus.canERR_NOMSG
            Dim F As Frame = H.Received.Dequeue()
            id = F.Id : dlc = F.Dlc : flag = F.Flags : time = F.Time
            Array.Copy(F.Data, msg, Math.Min(F.Dlc, msg.Length))
            Return canStatus.canOK
        End SyncLock
    End Function

    ''' <summary>
    ''' canIOCTL_GET_EVENTHANDLE puts in buffer the handle of an event that is set when a frame
    ''' arrives for the handle.
    ''' </summary>
    Public Shared Function canIoCtl(ByVal handle As Integer, ByVal func As Integer, ByRef buffer As Object) As canStatus
        Dim H As Handle = Find(handle)
        If H Is Nothing Then Return canStatus.canERR_INVHANDLE
        ' Only this function code is served here. CANlib's canIoCtl accepts many other codes, each
        ' of which gets canERR_PARAM in this stub.
        If func <> canIOCTL_GET_EVENTHANDLE Then Return canStatus.canERR_PARAM
        buffer = H.Arrived.SafeWaitHandle.DangerousGetHandle()
        Return canStatus.canOK
    End Function

    Private Shared Function SetBus(ByVal handle As Integer, ByVal OnBus As Boolean) As canStatus
        Dim H As Handle = Find(handle)
        If H Is Nothing Then Return canStatus.canERR_INVHANDLE
        H.OnBus = OnBus
        Return canStatus.canOK
    End Function

    Private Shared Function Find(ByVal handle As Integer) As Handle
        SyncLock Opened
            Dim H As Handle = Nothing
            Opened.TryGetValue(handle, H)
            Return H
        End SyncLock
    End Function
End Class
