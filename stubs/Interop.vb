' Stand-in for the N57xx DC power supply's IVI driver, a Windows COM driver: it does no
' instrument IO and simulates one supply from what the program sets.
Namespace Ivi.Driver.Interop
    Public Interface IIviDriver
        ReadOnly Property Utility As IviDriverUtility
    End Interface

    Public Class IviDriverUtility
        Friend ReadOnly Errors As New Queue(Of (Code As Integer, Message As String))

        ' Takes the oldest queued instrument error, or 0, "No error" when none is queued.
        Public Sub ErrorQuery(ByRef code As Integer, ByRef message As String)
            Dim e = (Code:=0, Message:="No error")
            If Errors.Count > 0 Then e = Errors.Dequeue()
            code = e.Code
            message = e.Message
        End Sub
    End Class
End Namespace

Namespace Agilent.AgilentN57xx.Interop
    Public Enum AgilentN57xxCurrentLimitBehaviorEnum
        AgilentN57xxCurrentLimitBehaviorRegulate
    End Enum

    Public Enum AgilentN57xxMeasureTypeEnum
        AgilentN57xxMeasureVoltage
    End Enum

    Public Class AgilentN57xx
        Implements IIviDriver

        Public ReadOnly Identity As New AgilentN57xxIdentity
        Public ReadOnly System As New AgilentN57xxSystem
        Public ReadOnly Output As New AgilentN57xxOutput
        Public ReadOnly Trigger As New AgilentN57xxTrigger With {.driver = Me}
        Public ReadOnly Property Utility As New IviDriverUtility Implements IIviDriver.Utility
        Public ReadOnly Property Initialized As Boolean

        Public Sub Initialize(resourceName As String, idQuery As Boolean, reset As Boolean, optionString As String)
            ' Unlike the real driver, which opens the instrument named by resourceName, this stub
            ' ignores resourceName, idQuery and reset and succeeds only when the option string
            ' sets Simulate=true.
            If Not Text.RegularExpressions.Regex.IsMatch(optionString, "(?i)\bSimulate\s*=\s*true\b") Then
                Throw New InvalidOperationException("No instrument here: the driver stand-in runs only with Simulate=true")
            End If
            _Initialized = True
        End Sub

        Public Sub Close()
            _Initialized = False
        End Sub
    End Class

    Public Class AgilentN57xxIdentity
        Public ReadOnly Identifier As String = "N57xx driver stand-in"
        Public ReadOnly Revision As String = "stand-in 1.0"
        Public ReadOnly Description As String = "Stand-in for the N57xx IVI driver, no instrument IO"
        Public ReadOnly InstrumentModel As String = "Simulated N57xx"
        Public ReadOnly InstrumentFirmwareRevision As String = "simulated"
    End Class

    Public Class AgilentN57xxSystem
        Public ReadOnly SerialNumber As String = "SIMULATED-1"
    End Class

    Public Class AgilentN57xxOutput
        Public ReadOnly Protection As New AgilentN57xxProtection
        Public CurrentLimit As Double
        Public VoltageLevel As Double
        Public Enabled As Boolean

        ' The present level while enabled and within the protection limit; 0 when off or tripped.
        Public Function Measure(measurementType As AgilentN57xxMeasureTypeEnum) As Double
            Return If(Enabled AndAlso VoltageLevel <= Protection.OVPLimit, VoltageLevel, 0)
        End Function
    End Class

    Public Class AgilentN57xxProtection
        Public OVPLimit As Double
        Public CurrentLimitBehavior As AgilentN57xxCurrentLimitBehaviorEnum
    End Class

    Public Class AgilentN57xxTrigger
        Friend driver As AgilentN57xx
        Private armed As Boolean
        Public VoltageLevel As Double

        Public Sub Initiate()
            armed = True
        End Sub

        ' Moves the output to the triggered level when armed; otherwise queues SCPI error -211.
        Public Sub SendSoftwareTrigger()
            If armed Then
                driver.Output.VoltageLevel = VoltageLevel
            Else
                driver.Utility.Errors.Enqueue((-211, "Trigger ignored"))
            End If
            armed = False
        End Sub
    End Class
End Namespace
