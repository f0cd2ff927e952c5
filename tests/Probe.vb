Public Class ProbeStress
    Public Shared Function Dump() As String
        Dim F = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim S As String = ""
        For Each N In {"LastSampleNr", "NrSamples", "CI_LoadSampleNr", "C_NewestSample", "C_SampleNr", "C_SampleNr2", "C_BufferSize", "C_SampleTime", "CI_SamplingRate", "LoadSampleNrM", "LogFile", "LogFilePath", "Connected", "C_AlarmBits"}
            S &= N & "=" & CStr(GetType(PeldaDor.Vane).GetField(N, F).GetValue(Vane)) & " "
        Next
        For Each N In {"Newest", "SamplingRate", "LastRequested", "Alarms", "ClockBase"}
            S &= "U." & N & "=" & CStr(GetType(canlibCLSNET.VaneUnit).GetField(N, F).GetValue(Nothing)) & " "
        Next
        Return S
    End Function
End Class
