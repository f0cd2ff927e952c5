Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The one Vane of the run, VaneForm's, connected to the stand-in unit; and waiting for a condition.
''' </summary>
Friend Module Unit
    Public ReadOnly Property Vane As PeldaDor.Vane
        Get
            Return NorvaVo.VaneForm.Vane
        End Get
    End Property

    Public Sub Connected()
        canlibCLSNET.VaneUnit.Powered = True
        If Not WaitFor(Function() Vane.VaneUnitConnected OrElse Vane.Connect(), 5) Then Throw New Exception("no unit")
    End Sub

    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            Thread.Sleep(50)
        Loop While DateTime.Now < Until
        Return False
    End Function

    Public Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function
End Module

''' <summary>
''' Puts back the registry keys of PeldaDor and VaneTest as they were before the test.
''' </summary>
Public MustInherit Class KeepsRegistry
    Implements IDisposable
    Private Shared ReadOnly Keys() As String = {"SOFTWARE\Garveno Equipment\PeldaDor", "SOFTWARE\Garveno Equipment\VaneTest"}
    Private ReadOnly Kept As New Dictionary(Of String, Dictionary(Of String, Object))

    Protected Sub New()
        For Each K As String In Keys
            Using RK As RegistryKey = Registry.CurrentUser.OpenSubKey(K)
                If RK IsNot Nothing Then Kept(K) = RK.GetValueNames().ToDictionary(Function(N) N, Function(N) RK.GetValue(N))
            End Using
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each K As String In Keys
            Registry.CurrentUser.DeleteSubKeyTree(K, False)
            If Not Kept.ContainsKey(K) Then Continue For
            Using RK As RegistryKey = Registry.CurrentUser.CreateSubKey(K)
                For Each V As KeyValuePair(Of String, Object) In Kept(K)
                    RK.SetValue(V.Key, V.Value)
                Next
            End Using
        Next
    End Sub
End Class

''' <summary>
''' One UI thread with a message loop for the whole run: VB's default forms are per thread, so all
''' forms of the tests live there. Run waits for an action on it; Post queues one that opens a
''' modal dialog, which the test then finds with Open and works through Run.
''' </summary>
Friend Module Ui
    Private Marshal As Control

    Private Sub Start()
        If Marshal IsNot Nothing Then Exit Sub
        Dim Ready As New ManualResetEvent(False)
        Dim T As New Thread(Sub()
                                Marshal = New Control
                                Marshal.CreateControl()
                                Dim H As IntPtr = Marshal.Handle
                                Ready.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        T.SetApartmentState(ApartmentState.STA)
        T.Start()
        Ready.WaitOne()
    End Sub

    Public Function Run(Of T)(F As Func(Of T)) As T
        Start()
        Return CType(Marshal.Invoke(F), T)
    End Function

    Public Sub Run(A As Action)
        Start()
        Marshal.Invoke(A)
    End Sub

    Public Sub Post(A As Action)
        Start()
        Marshal.BeginInvoke(A)
    End Sub

    ''' <summary>The open, visible form of a type, waited for.</summary>
    Public Function Open(Of F As Form)() As F
        Dim Found As F = Nothing
        WaitFor(Function()
                    Found = Run(Function() Application.OpenForms.OfType(Of F)().FirstOrDefault(Function(X) X.Visible))
                    Return Found IsNot Nothing
                End Function)
        Return Found
    End Function

    ''' <summary>Waits for a message box, answers it with its button number Button and returns its text.</summary>
    Public Function Answer(Optional Button As Integer = 0, Optional Seconds As Double = 10) As String
        Dim Box As Form = Nothing
        Dim BoxType As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.MessageBox+MessageBoxForm")
        WaitFor(Function()
                    Box = Run(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(X) BoxType.IsInstanceOfType(X) AndAlso X.Visible))
                    Return Box IsNot Nothing
                End Function, Seconds)
        If Box Is Nothing Then Return Nothing
        Dim Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim Text As String = BoxType.GetField("msgbox_text", Flags).GetValue(Box)
        Dim Buttons() As Button = BoxType.GetField("buttons", Flags).GetValue(Box)
        Box.Invoke(Sub() Buttons(Button).PerformClick())
        WaitFor(Function() Not Run(Function() Application.OpenForms.Cast(Of Form)().Contains(Box)))
        Return Text
    End Function
End Module
