Imports PeldaDor

''' <summary>
''' A caller's use of PeldaDor: connect, send parameters, log, run the unit for a few seconds, read
''' the samples, disconnect. Run from its output folder: mono PeldaDorExample.exe LOGFOLDER
''' </summary>
Module Program
    Sub Main(ByVal Args As String())
        Dim V As New Vane
        If Not V.Connect() Then
            Console.WriteLine("No vane unit found. Errors: " & V.Errors)
            Exit Sub
        End If
        Console.WriteLine("Vane unit " & V.VaneUnit & ", PLC version " & V.PlcVersion & ", compiled " & V.PlcCompileDate)
        Console.WriteLine("PeldaDor version " & V.Version & ", compiled " & V.CompileDate)

        ' Serial, gear, pulses per rotation and two calibration points: raw 5400 at 0 Nm, raw 65000
        ' at 100.00 Nm (hundredths of Nm).
        Console.WriteLine("SetParameters: " & V.SetParameters(V.VaneUnit, 1, 3600, 5400, 65000, 0, 10000))

        Dim LogFolder As String = If(Args.Length > 0, Args(0), "")
        If V.SetLog(LogFolder) Then
            Console.WriteLine("Logging to " & LogFolder)
        Else
            Console.WriteLine("Log folder refused: '" & LogFolder & "'; going on without setting one")
        End If

        V.ClearAllSamples()
        V.StartWith(360, 100)
        For Second As Integer = 1 To 5
            Threading.Thread.Sleep(1000)
            Console.WriteLine("{0} s: angle {1:0.0}°, torque {2:0.000} Nm", Second, V.CurrentAngle / 10.0, V.Calibrated(V.CurrentRawForce))
        Next
        V.ResetAngle()
        V.StopAll()
        Threading.Thread.Sleep(500)

        Console.WriteLine("Samples: " & V.SampleCount)
        For Each n As Integer In {1, V.SampleCount}
            Dim S As Vane.TorqueSample = V(n)
            Console.WriteLine("Sample {0}: {1:dd-MM-yyyy HH:mm:ss.fff}, angle {2:0.0}°, raw force {3}, {4:0.000} Nm", n, S.Time, S.Angle / 10.0, S.RawForce, V.Calibrated(S.RawForce))
        Next
        Console.WriteLine("Errors: " & V.Errors)
        V.Disconnect()
    End Sub
End Module
