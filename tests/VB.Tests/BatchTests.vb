Imports System.Diagnostics
Imports System.IO

''' <summary>B1: the batch program started without its five arguments prints its usage.</summary>
Public Class BatchTests

    <Fact>
    Public Sub Batch_WithoutArguments_PrintsUsage()
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InsightBatchProcess.exe")
        Dim info = If(Type.GetType("Mono.Runtime") IsNot Nothing, New ProcessStartInfo("mono", """" & exe & """"), New ProcessStartInfo(exe))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Contains("Usage: InsightPatchProcess SQLServer Database User Password Branch", output)
            Assert.Contains("Process Completed", output)
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

End Class
