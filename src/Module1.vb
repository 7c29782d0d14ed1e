' Drives an Agilent N57xx power supply through its IVI driver in simulation mode. Main prints the
' driver identity, initializes the session, sets protection and output levels, enables the output,
' and compares voltage readings taken before and after a software trigger. It then drains the
' instrument error queue through ReadInstruemtError. Any exception is reported, and the session is
' closed at the end only if Initialize succeeded.
Imports System.Threading
Imports Ivi.Driver.Interop
Imports Agilent.AgilentN57xx.Interop

Module Module1

Sub Main()
    Dim agDrvr As AgilentN57xx

    'Create IVI driver
    agDrvr = New AgilentN57xx

    Try
        'Identity interface
        Console.Write("Identifier:  " + agDrvr.Identity.Identifier)
        Console.WriteLine("  Revision: " + agDrvr.Identity.Revision)
        Console.WriteLine("Description: " + agDrvr.Identity.Description)

        'Initialize driver - note: No IO is performed in Initialize
        agDrvr.Initialize("", True, True, "QueryInstrStatus=true, Simulate=true")

        'Confirm instrument model
        Console.Write("InstrumentModel: " + agDrvr.Identity.InstrumentModel)
        Console.Write("  FirmwareRevision: " + agDrvr.Identity.InstrumentFirmwareRevision)
        Console.WriteLine("  Serial#: " + agDrvr.System.SerialNumber)

        Console.WriteLine()
        Console.WriteLine("Triggered Voltage Measurement:")
        agDrvr.Output.Protection.OVPLimit = 5
        agDrvr.Output.Protection.CurrentLimitBehavior = AgilentN57xxCurrentLimitBehaviorEnum.AgilentN57xxCurrentLimitBehaviorRegulate
        agDrvr.Output.CurrentLimit = 1.5
        agDrvr.Output.VoltageLevel = 3
        ' The output holds 3 V until a trigger fires, and the second measurement is meant to show
        ' this 2 V trigger level.
        agDrvr.Trigger.VoltageLevel = 2

        agDrvr.Output.Enabled = True

        'Measure voltage before trigger initiation
        Thread.Sleep(1000)
        Dim measure As Double = agDrvr.Output.Measure(AgilentN57xxMeasureTypeEnum.AgilentN57xxMeasureVoltage)
        Console.WriteLine("  Voltage before trigger: " + measure.ToString())

        'Initiate Arm sequence
        agDrvr.Trigger.Initiate()

        'Single Trigger
        agDrvr.Trigger.SendSoftwareTrigger()
        Thread.Sleep(1000)

        'Measure voltage from initiated single trigger
        measure = agDrvr.Output.Measure(AgilentN57xxMeasureTypeEnum.AgilentN57xxMeasureVoltage)
        Console.WriteLine("  Voltage after trigger:  " + measure.ToString())

        'Check instrument for errors
        ReadInstruemtError(agDrvr)

    Catch ex As Exception
        Console.WriteLine()
        Console.WriteLine("Exception Error:")
        Console.WriteLine("  " + ex.Message)
    End Try

    ' The flag is checked because the exception may have come before or from Initialize, leaving
    ' no open session to close.
    If agDrvr.Initialized = True Then
        Console.WriteLine()
        Console.WriteLine("Closing initialized agDrvr...")
        agDrvr.Close()
    End If
    Console.WriteLine()
    Console.Write("Done - Press Enter to Exit ")
    Console.ReadLine()
End Sub

Public Sub ReadInstruemtError(ByVal agDrvr As IIviDriver)
    ' Any non-zero start value lets the loop send its first ErrorQuery. The loop stops once the
    ' query returns code 0, meaning the error queue is empty.
    Dim code As Object = 999
    Dim message As Object = Nothing
    Console.WriteLine()
    Do While code <> 0
        agDrvr.Utility.ErrorQuery(code, message)
        Console.WriteLine("ErrorQuery: {0}, {1}", code, message)
    Loop
End Sub

End Module
