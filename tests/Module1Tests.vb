Imports System.IO
Imports Agilent.AgilentN57xx.Interop
Imports Example1
Imports Xunit

Public Class Module1Tests
    Private Shared Function Capture(job As Action) As String
        Dim out As New StringWriter
        Console.SetOut(out)
        ' Empty input makes any Console.ReadLine in the job return Nothing at once instead of
        ' waiting for a key.
        Console.SetIn(New StringReader(""))
        job()
        Return out.ToString()
    End Function

    <Fact>
    Public Sub MainMeasuresBeforeAndAfterTheTrigger()
        Dim text = Capture(AddressOf Module1.Main)
        ' A fresh stub instance supplies the expected identity and serial strings, which the stub
        ' keeps as fixed values.
        Dim drvr As New AgilentN57xx
        For Each expected In {drvr.Identity.Identifier, drvr.Identity.InstrumentModel, drvr.System.SerialNumber,
                              "  Voltage before trigger: 3", "  Voltage after trigger:  2",
                              "ErrorQuery: 0, No error", "Closing initialized agDrvr..."}
            Assert.Contains(expected, text)
        Next
    End Sub

    <Fact>
    Public Sub ReadInstruemtErrorReadsUntilCodeZero()
        Dim drvr As New AgilentN57xx
        drvr.Initialize("", True, True, "Simulate=true")
        ' Triggering without a prior Initiate queues error -211, so the error loop should print
        ' that entry and then the 0 entry that ends it.
        drvr.Trigger.SendSoftwareTrigger()
        Dim text = Capture(Sub() Module1.ReadInstruemtError(drvr))
        ' The empty first and last elements mean the output must begin and end with a line break.
        Assert.Equal({"", "ErrorQuery: -211, Trigger ignored", "ErrorQuery: 0, No error", ""}, text.Split(Environment.NewLine))
    End Sub
End Class
