Option Explicit On

''' <summary>
''' This class contains common properties and methods for VersaLab and PPMS.
''' This code is written in VB.Net only for VersaLab and PPMS.  They both use versions of QDInstrumentBase
''' that are written in Delphi for their specific instrument types 
''' </summary>
''' <remarks></remarks>
''' Each class inheriting from this must also inherit from MarshalByRefObject
''' Each class inheriting from this must implement ISponsor
Public MustInherit Class QDInstrumentBase

	#Region "Public Enums"


	''' <summary>
	''' Values are positional, from Seal 0 to HighVacuum 5. Inserting an entry in the middle
	''' renumbers the later commands.
	''' </summary>
	Public Enum ChamberCommand
		Seal
		PurgeAndSeal
		VentAndSeal
		PumpContinuous
		VentContinuous
		HighVacuum
	End Enum


	''' <summary>
	''' The named states run from 0 to 9, then Unused10 to Unused14 keep ChamberFailure at 15.
	''' </summary>
	Public Enum ChamberStatus
		ChamberUnknown
		PurgedAndSealed
		VentedAndSealed
		Sealed
		Purging
		Venting
		PreHiVac
		HighVac
        PumpContinuous
		VentContinuous
		Unused10
		Unused11
		Unused12
		Unused13
        Unused14
        ChamberFailure
	End Enum


	Public Enum FieldApproach
		Linear
		NoOvershoot
		Oscillate
	End Enum


	Public Enum FieldMode
		Persistent
		Driven
		Unused
	End Enum


	''' <summary>
	''' Unused9 to Unused14 keep MagnetFailure at 15 after CurrentError at 8. Dropping them would
	''' renumber it.
	''' </summary>
	Public Enum FieldStatus
		MagnetUnknown
		StablePersistent
		WarmingSwitch
		CoolingSwitch
		StableDriven
		Iterating
		Charging
		Discharging
		CurrentError
		Unused9
		Unused10
		Unused11
		Unused12
		Unused13
        Unused14
        MagnetFailure
	End Enum


	Public Enum PositionMode
		MoveToPosition
		MoveToLimitAndDefinePosition
		DefinePosition
	End Enum


	''' <summary>
	''' The Unused entries keep the codes in place: AtTarget is 1, Moving 5, AtLimitSwitch 8,
	''' AtIndexSwitch 9 and PositionFailure 15.
	''' </summary>
	Public Enum PositionStatus
		PositionUnknown
		AtTarget
		Unused2
		Unused3
		Unused4
		Moving
		Unused6
		Unused7
		AtLimitSwitch
		AtIndexSwitch
		Unused10
		Unused11
		Unused12
		Unused13
		Unused14
        PositionFailure
	End Enum


	''' <summary>
	''' Enum to hold the BRIRIREX Instrument Server Type
	''' </summary>
	Public Enum QDInstrumentType
		''' <summary>
		''' Explicit values fix the numeric code of each instrument type regardless of declaration
		''' order.
		''' </summary>
		PPMS = 0
		VersaLab = 1
        DynaCool = 2
        SVSM = 3
        OptiCool = 4
        MPMS = 5
	End Enum


	Public Enum TemperatureApproach
		FastSettle
		NoOvershoot
	End Enum


	''' <summary>
	''' Values are positional and are the codes passed as Integer status. The Unused entries hold
	''' gaps so that Near is 5, Standby is 10 and TempFailure is 15. Removing or reordering an entry
	''' shifts every later code.
	''' </summary>
	Public Enum TemperatureStatus
		TemperatureUnknown
		Stable
		Tracking
		Unused3
		Unused4
		Near
		Chasing
		Filling
		Unused8
		Unused9
		Standby
		Unused11
		Unused12
		Disabled
		ImpedanceNotFunction
        TempFailure
	End Enum


	#End Region


	Public MustOverride Sub Release()


	''' <summary>
	''' Sets the temperature setpoint and Approach mode.  The instrument should begin attempting to reach the setpoint.
	''' </summary>
	''' <param name="Temperature">The new Temperature setpoint</param>
	''' <param name="Rate">The approach rate</param>
	''' <param name="Approach"></param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvMsg.SetTemperature message returns I = integer</remarks>
	Public MustOverride Function SetTemperature(ByVal Temperature As Double, ByVal Rate As Double, ByVal Approach As TemperatureApproach) As Integer


	''' <summary>
	''' Returns the temperature and temperature status.
	''' </summary>
	''' <param name="Temperature">The Instrument temperature</param>
	''' <param name="Status">The status of the temperature</param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvTempMsg.GetTemperature message returns I = integer;  var T:Double;var Status:Integer</remarks>
	Public MustOverride Function GetTemperature(ByRef Temperature As Double, ByRef Status As TemperatureStatus) As Integer


	''' <summary>
	''' Sets the Magnetic Field setpoint, Ramp Rate & Approach Mode, and the Field Mode (Driven or Persistent)
	''' The instrument should begin attempting to reach the setpoint.
	''' </summary>
	''' <param name="Field"></param>
	''' <param name="Rate"></param>
	''' <param name="Approach"></param>
	''' <param name="Mode"></param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvMsg.SetField message returns I = integer</remarks>
	Public MustOverride Function SetField(ByVal Field As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer


	''' <summary>
	''' Returns the field and field status.
	''' </summary>
	''' <param name="Field">The Instrument Field</param>
	''' <param name="Status">The Field Status</param>
	''' <returns>Non zero value indicates Error code</returns>
	Public MustOverride Function GetField(ByRef Field As Double, ByRef Status As FieldStatus) As Integer


	''' <summary>
	''' Execute the chamber command.  
	''' </summary>
	''' <param name="Code">Chamber state change to execute</param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvChamberMsg.SetChamber message returns I = integer</remarks>
	Public MustOverride Function SetChamber(ByVal Code As ChamberCommand) As Integer


	''' <summary>
	''' Returns the overall Chamber status.
	''' </summary>
	''' <param name="Status"> Overall Chamber Status </param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvChamberMsg.GetChamber message returns I = integer</remarks>
	Public MustOverride Function GetChamber(ByRef Status As ChamberStatus) As Integer



	''' <summary>
	''' Sets the target position, Speed and Mode of the given axis.  Values are in mm or deg.
	''' </summary>
	''' <param name="Axis">Name of the Axis to move</param>
	''' <param name="Position">New Axis setpoint</param>
	''' <param name="Speed">Approach Speed</param>
	''' <param name="Mode">Position Mode</param>
	''' <returns>Non zero value indicates Error code</returns>
	''' <remarks>QD_PPMS_Window.pas\TQDEvMsg.SetPosition message returns I = integer</remarks>
	Public MustOverride Function SetPosition(ByVal Axis As String, ByVal Position As Double, ByVal Speed As Double, ByVal Mode As PositionMode) As Integer


	''' <summary>
	''' Returns the current position and position status of the given axis.  Values are in mm or deg.
	''' </summary>
	''' <param name="Axis">Name of the axis to read</param>
	''' <param name="Position">The current Position</param>
	''' <param name="Status">The position status (NOT the setpoint)</param>
	''' <returns>Non zero value indicates Error code</returns>
	Public MustOverride Function GetPosition(ByVal Axis As String, ByRef Position As Double, ByRef Status As PositionStatus) As Integer


	''' <summary>
	''' Returns the temperature setpoint, rate and approach mode.
	''' </summary>
	''' <param name="Temperature">The Instrument temperature setpoint</param>
	''' <param name="Approach">Approach Mode value</param>
	Public MustOverride Function GetTemperatureSetpoints(ByRef Temperature As Double, ByRef Rate As Double, ByRef Approach As Integer) As Integer


	Public MustOverride Function GetFieldSetpoints(ByRef Field As Double, ByRef Rate As Double, ByRef Approach As Integer, ByRef Mode As Integer) As Integer


	''' <summary>
	''' Returns the temperature limits
	''' </summary>
	''' <param name="MinTemp">Temperature Min</param>
	''' <param name="MaxTemp">Temperature Max</param>
	''' <param name="MinRate">Temperature Min Rate</param>
	''' <param name="MaxRate">Temperature Max Rate</param>
	Public MustOverride Function GetTempLimits(ByRef MinTemp As Double, ByRef MaxTemp As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer


	''' <summary>
    ''' Returns the limits for the MGLIBRARY.ini file sections
	''' </summary>
    ''' <param name="MaxField">Magnet Max Field</param>
    ''' <param name="MinRate">Magnet Min Ramp Rate</param>
    ''' <param name="MaxRate">Magnet Max ramp Rate</param>
    Public MustOverride Function GetMagnetLimits(ByRef MaxField As Double, ByRef MinRate As Double, ByRef MaxRate As Double) As Integer


    ''' <summary>
	''' This routine waits for the parameters of the Instrument to reach the target value,
	''' or if no value has been passed, waits for the value to reach stability.
	''' </summary>
	''' <param name="WaitForTemperature">Wait for Temperature</param>
	''' <param name="WaitForField">Wait for Magnetic Field</param>
	''' <param name="WaitForPosition">Wait for Position parameters</param>
	''' <param name="WaitForChamber">Wait for Chamber parameters</param>
	''' <param name="Delay">Time to wait after the condition is reached</param>
	''' <param name="Timeout">Maximum time to wait for the condition</param>
	''' <returns></returns>
	Public Overridable Function WaitFor(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean, ByVal Delay As Double, ByVal Timeout As Double) As Integer
		' This is cleared before the timer starts so that an expiry left over from an earlier call
		' cannot end this wait at once.
		TimeoutReached = False

		' Timeout is in seconds. Zero starts no timer, so the wait lasts until the condition
		' holds.
		If Timeout <> 0 Then
			' The timer is one-shot: it fires once and only sets the flag.
			TimeoutTimer.AutoReset = False
			' A Timeout of 30 gives an Interval of 30000 ms. Timers.Timer rejects an Interval of
			' zero or less, so a negative Timeout throws here.
			TimeoutTimer.Interval = Timeout * 1000
			TimeoutTimer.Start()
		End If

		' give the PPMS time to react to the new setpoints.
		Threading.Thread.Sleep(2000)

		' wait for the condition to be reached, or time out.
		' allow a period to change thread and receive timer events
		While Not WaitConditionReached(WaitForTemperature, WaitForField, WaitForPosition, WaitForChamber)
			' The flag is set from the timer's thread-pool thread. The 100 ms sleep lets that
			' event run and bounds how late a timeout is noticed.
			If TimeoutReached Then Exit While
			Threading.Thread.Sleep(100)
		End While
		' This stops a timer that is still pending when the condition was reached first, so it
		' cannot fire during the delay or a later call.
		TimeoutTimer.Stop()
		' Delay is in seconds and runs whether the condition was met or the timeout fired; 2.5
		' gives 2500 ms. A call with all flags False still takes about 2 s plus Delay.
		Threading.Thread.Sleep(CType(Delay * 1000, Integer))
		' Returns 0 when the condition was reached and 1 when the timeout fired first.
		Return If(TimeoutReached, 1, 0)
	End Function


	''' Check whether the wait condition has been reached
	Public Overridable Function WaitConditionReached(ByVal WaitForTemperature As Boolean, ByVal WaitForField As Boolean, ByVal WaitForPosition As Boolean, ByVal WaitForChamber As Boolean) As Boolean
		Dim Temp, Field, Position As Double
		' One Integer receives each kind of status in turn and is compared with the enum members
		' by their numeric codes.
		Dim Status As Integer
        ' Every requested check runs on each poll, and the flag only collects failures, so one
        ' unsettled quantity keeps the whole wait going. With all four flags False nothing is read
        ' and the result is True at once.
        Dim WaitConditionNotReached As Boolean = False

		If WaitForTemperature Then
			GetTemperature(Temp, Status)
			' Only Stable ends the temperature wait. Near, Tracking and Chasing do not.
			If Status <> QDInstrumentBase.TemperatureStatus.Stable Then WaitConditionNotReached = True
		End If
		If WaitForField Then
			GetField(Field, Status)
			' Either stable field state ends the wait, so a driven magnet does not have to reach
			' persistent mode.
			If (Status <> QDInstrumentBase.FieldStatus.StablePersistent) And (Status <> QDInstrumentBase.FieldStatus.StableDriven) Then WaitConditionNotReached = True
		End If
		If WaitForPosition Then
			' The position check always reads the "Horizontal Rotator" axis, whatever axis was
			' last moved with SetPosition.
			GetPosition("Horizontal Rotator", Position, Status)
			If Status <> QDInstrumentBase.PositionStatus.AtTarget Then WaitConditionNotReached = True
		End If
		If WaitForChamber Then
			GetChamber(Status)
			' Six steady chamber states count as settled. Unknown, Purging, Venting, PreHiVac, the
			' unused codes and ChamberFailure keep the wait going.
			If (Status <> QDInstrumentBase.ChamberStatus.PurgedAndSealed) And (Status <> QDInstrumentBase.ChamberStatus.VentedAndSealed) And
				(Status <> QDInstrumentBase.ChamberStatus.Sealed) And
				(Status <> QDInstrumentBase.ChamberStatus.HighVac) And (Status <> QDInstrumentBase.ChamberStatus.PumpContinuous) And
				(Status <> QDInstrumentBase.ChamberStatus.VentContinuous) Then WaitConditionNotReached = True
		End If

		Return Not WaitConditionNotReached
	End Function


	''' Timer object to limit time spent in WaitFor
	Protected WithEvents TimeoutTimer As New Timers.Timer
	''' Flag to indicate wait routine should return
	Protected TimeoutReached As Boolean


	''' <summary>
	''' Timeout timer routine to set WaitFor to return
	''' </summary>
	Protected Sub OnTimeoutTimerElapsed(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimeoutTimer.Elapsed
		TimeoutReached = True
	End Sub


	''' <summary>
	''' Translates the TemperatureStatus into a display string
	''' </summary>
	''' <param name="status">The code to translate</param>
	''' <returns>String to display to the user</returns>
	Public Overridable Function TemperatureStatusString(ByVal status As TemperatureStatus) As String
		Dim tmp As String
		' Case Else maps the Unused codes, and any integer outside the enum, to "Other".
		Select Case status
			Case TemperatureStatus.TemperatureUnknown
				tmp = ("Unknown")
			Case TemperatureStatus.Stable
				tmp = ("Stable")
			Case TemperatureStatus.Tracking
				tmp = ("Tracking")
			Case TemperatureStatus.Near
				tmp = ("Near")
			Case TemperatureStatus.Chasing
				tmp = ("Chasing")
			Case TemperatureStatus.Filling
				tmp = ("Filling Pot")
			Case TemperatureStatus.Standby
				tmp = ("Standby")
			Case TemperatureStatus.Disabled
				tmp = ("Disabled")
			Case TemperatureStatus.ImpedanceNotFunction
				tmp = ("Impedance Failure")
			Case TemperatureStatus.TempFailure
				tmp = ("Failure")
			Case Else
				tmp = "Other"
		End Select
		Return tmp
	End Function


	''' <summary>
	''' Translates the FieldStatus into a display string
	''' </summary>
	''' <param name="status">The code to translate</param>
	''' <returns>String to display to the user</returns>
	Public Overridable Function FieldStatusString(ByVal status As FieldStatus) As String
		Dim tmp As String
		' StableDriven is shown as "Holding", not by its enum name. Unused codes fall through to
		' "Other".
		Select Case status
			Case FieldStatus.MagnetUnknown
				tmp = ("Unknown")
			Case FieldStatus.StablePersistent
				tmp = ("Stable/Persistent")
			Case FieldStatus.WarmingSwitch
				tmp = ("Switch Warming")
			Case FieldStatus.CoolingSwitch
				tmp = ("Switch Cooling")
			Case FieldStatus.StableDriven
				tmp = ("Holding")
			Case FieldStatus.Iterating
				tmp = ("Iterating")
			Case FieldStatus.Charging
				tmp = ("Charging")
			Case FieldStatus.Discharging
				tmp = ("Discharging")
			Case FieldStatus.CurrentError
				tmp = ("Current Error")
			Case FieldStatus.MagnetFailure
				tmp = ("Failure")
			Case Else
				tmp = "Other"
		End Select
		Return tmp
	End Function


	''' <summary>
	''' Translates the ChamberStatus into a display string 
	''' </summary>
	''' <param name="status">The code to translate</param>
	''' <returns>String to display to the user</returns>
	Public Overridable Function ChamberStatusString(ByVal status As ChamberStatus) As String
		Dim tmp As String
		' PurgedAndSealed and VentedAndSealed are shown as "Purged" and "Vented", and
		' VentContinuous as "Flooding". Unused codes show "Other".
		Select Case status
			Case ChamberStatus.ChamberUnknown
				tmp = ("Unknown")
			Case ChamberStatus.PurgedAndSealed
				tmp = ("Purged")
			Case ChamberStatus.VentedAndSealed
				tmp = ("Vented")
			Case ChamberStatus.Sealed
                tmp = ("Sealed")
			Case ChamberStatus.Purging
				tmp = ("Purging")
			Case ChamberStatus.Venting
				tmp = ("Venting")
			Case ChamberStatus.PreHiVac
				tmp = ("Pre-High Vacuum")
			Case ChamberStatus.HighVac
				tmp = ("High Vacuum")
			Case ChamberStatus.PumpContinuous
				tmp = ("Pumping")
			Case ChamberStatus.VentContinuous
				tmp = ("Flooding")
			Case ChamberStatus.ChamberFailure
				tmp = ("Failure")
			Case Else
				tmp = "Other"
		End Select
		Return tmp
	End Function

    ''' <summary>
	''' GetTimeStamp Calls CANCOMM function QD_TimeStamp
    ''' </summary>
    ''' Returns a Double value
    Public Function GetTimeStamp() As Double
        Return CANCOMM.QD_TimeStamp()
    End Function

#Region "ReadSDO"

    ''' <summary>
    ''' Read the Service Data Object from the active instrument
    ''' </summary>
    ''' <param name="nodeID">The CANUSB adapter specific ID of the serial number of the instrument</param>
    ''' <param name="sdIndex">The major CiA index of the requested data object</param>
    ''' <param name="sdSubIndex">The minor CiA index of the requested data object</param>
    ''' <param name="valType">Enumerated data type to coerce the returned data to a value</param> 
    ''' <returns>Returns an object whose data type is determined by the SDO</returns> 
    ''' <remarks>This function returns an object and is cast to the expected output type by the typed functions, i.e. ReadSDO_S8()</remarks>
    Public Overridable Function ReadSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal valType As TCanType) As Object
        Dim canScope As QdCan = QdCan.Instance 'Singleton instance of QdCan class
        ' The instance is a shared singleton, so this sets three attempts for every later user of
        ' it, not only for this read.
        canScope.numberOfAttempts = 3 'Set the number of read attempts		
        Return canScope.ReadSDO(nodeID, sdIndex, sdSubIndex, valType) 'Return the object in the return value
    End Function ' ReadSDO


    ''' <summary>
    ''' The typed wrappers convert the returned Object by VB conversion rules. A value outside the
    ''' target range raises OverflowException, and Nothing becomes 0.
    ''' </summary>
    Public Function ReadSDO_S8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As SByte
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S8), SByte)     'Cast the output of ReadSDO to the expected data type
    End Function ' ReadSDO_S8


    Public Function ReadSDO_U8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Byte
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U8), Byte)
    End Function ' ReadSDO_U8


    Public Function ReadSDO_S16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Short
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S16), Short)
    End Function ' ReadSDO_S16


    Public Function ReadSDO_U16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As UShort
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U16), UShort)
    End Function ' ReadSDO_U16


    Public Function ReadSDO_S32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Integer
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S32), Integer)
    End Function ' ReadSDO_S32


    Public Function ReadSDO_U32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As UInteger
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U32), UInteger)
    End Function ' ReadSDO_U32


    Public Function ReadSDO_S64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Long
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.S64), Long)
    End Function ' ReadSDO_S64


    Public Function ReadSDO_U64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As ULong
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.U64), ULong)
    End Function ' ReadSDO_U64


    Public Function ReadSDO_F32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Single
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F32), Single)
    End Function ' ReadSDO_F32


    Public Function ReadSDO_F64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Double
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.F64), Double)
    End Function ' ReadSDO_F64


    Public Function ReadSDO_String(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As String
        ' The String conversion leaves Nothing as Nothing, unlike the numeric wrappers.
        Return CType(ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.STR), String)
    End Function ' ReadSDO_String


    ''' <summary>
    ''' The binary result is returned unconverted; its runtime type is whatever QdCan.ReadSDO gives.
    ''' </summary>
    Public Function ReadSDO_BIN(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer) As Object
        Return ReadSDO(nodeID, sdIndex, sdSubIndex, TCanType.Bin)
    End Function ' ReadSDO_BIN

#End Region

#Region "WriteSDO"

    ''' <summary>
    ''' Writes a Value to a Service Data Object in the active instrument
    ''' </summary>
    ''' <param name="nodeID">The CANUSB adapter specific ID of the serial number of the instrument</param>
    ''' <param name="sdIndex">The major CiA index of the data object</param>
    ''' <param name="sdSubIndex">The minor CiA index of the data object</param>
    ''' <param name="writeValue">The Value to write in the SDO</param>
    ''' <param name="valType">Enumerated data type of the value</param>
    Public Overridable Sub WriteSDO(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Object, ByVal valType As TCanType)
        Dim canScope As QdCan = QdCan.Instance   'Singleton instance of QdCan class
        ' Each write also resets the shared attempt count to 3 before sending.
        canScope.numberOfAttempts = 3            'Set the number of write attempts
        canScope.WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, valType)
    End Sub


        ''' <summary>
        ''' Each typed wrapper boxes its value and pairs it with the matching TCanType tag, so the
        ''' tag always agrees with the .NET type passed.
        ''' </summary>
        Public Sub WriteSDO_S8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As SByte)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S8)
        End Sub

        Public Sub WriteSDO_U8(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Byte)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U8)
        End Sub

        Public Sub WriteSDO_S16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Short)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S16)
        End Sub

        Public Sub WriteSDO_U16(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As UShort)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U16)
        End Sub

        Public Sub WriteSDO_S32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Integer)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S32)
        End Sub

        Public Sub WriteSDO_U32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As UInteger)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U32)
        End Sub

        Public Sub WriteSDO_S64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Long)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.S64)
        End Sub

        Public Sub WriteSDO_U64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As ULong)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.U64)
        End Sub

        Public Sub WriteSDO_F32(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Single)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.F32)
        End Sub

        Public Sub WriteSDO_F64(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Double)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.F64)
        End Sub

        Public Sub WriteSDO_String(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As String)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.STR)
        End Sub

        ''' <summary>
        ''' The Object is passed through as it is; its contents are not checked here.
        ''' </summary>
        Public Sub WriteSDO_BIN(ByVal nodeID As Integer, ByVal sdIndex As Integer, ByVal sdSubIndex As Integer, ByVal writeValue As Object)
            WriteSDO(nodeID, sdIndex, sdSubIndex, writeValue, TCanType.Bin)
        End Sub

#End Region

    'Added to support PPMS Server
    Public Overridable Function GetPPMSItem(ByVal Channel As Integer, ByRef Result As Double, ByVal Fast As Boolean) As Integer
        ' This is the default unless a derived class overrides it. The nonzero result follows the
        ' error-code convention of the MustOverride members, and NaN keeps the output from passing
        ' for a reading.
        Result = Double.NaN
        Return 1
    End Function

    'Added to support PPMS Server
    Public Overridable Function SendPPMSCommand(ByVal PpmsCommand As String, ByRef PpmsReply As String, ByRef ErrorReply As String, ByVal Device As Integer, ByVal timeout As Double) As Integer
        ' Both replies are set to empty strings so the ByRef arguments never keep caller data on
        ' this error path.
        PpmsReply = ""
        ErrorReply = ""
        Return 1
    End Function

    'Added to coordinate access to cryostat control for PPMS server
    Public Overridable Function GetCryostat(ByRef Status As Integer) As Integer
        Status = 0
        Return 1
    End Function

    'Added to coordinate access to cryostat control for PPMS server
    Public Overridable Function SetCryostat(ByVal Code As Integer) As Integer
        Return 1
    End Function

    'Added to coordinate access to cartesian field control for PPMS server
    Public Overridable Function SetFieldCartesian(ByVal fieldX As Double, ByVal fieldY As Double, ByVal fieldZ As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        ' Unless overridden, every field command here reports error 1 and sends nothing to the
        ' instrument.
        Return 1
    End Function

    'Added to coordinate access to spherical field control for PPMS server
    Public Overridable Function SetFieldSpherical(ByVal fieldMag As Double, ByVal theta As Double, ByVal phi As Double, ByVal Rate As Double, ByVal Approach As FieldApproach, ByVal Mode As FieldMode) As Integer
        Return 1
    End Function

    'Added to coordinate access to cartesian field control for PPMS server
    Public Overridable Function GetFieldCartesian(ByRef fieldX As Double, ByRef fieldY As Double, ByRef fieldZ As Double, ByRef Status As FieldStatus) As Integer
        ' Zero components and MagnetUnknown accompany error 1, so the outputs are defined even
        ' when the call is unsupported.
        fieldX = 0.0
        fieldY = 0.0
        fieldZ = 0.0
        Status = FieldStatus.MagnetUnknown
        Return 1
    End Function

    'Added to coordinate access to spherical field control for PPMS server
    Public Overridable Function GetFieldSpherical(ByRef fieldMag As Double, ByRef theta As Double, ByRef phi As Double, ByRef Status As FieldStatus) As Integer
        fieldMag = 0.0
        theta = 0.0
        phi = 0.0
        Status = FieldStatus.MagnetUnknown
        Return 1
    End Function

End Class
