Imports System.Text
Imports TControls

''' <summary>
''' Declarations shared by the radio forms: native tuner and station-data imports, their codes, and
''' callback signatures.
''' </summary>
Public Module mPowerRadio

#Region "RDS API Declarations"

	''' <summary>
	''' The native side keeps only a function pointer to this delegate, so the caller must hold the
	''' delegate in a field for as long as callbacks can arrive; otherwise the garbage collector may
	''' collect it and the next callback has no target.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsRegisterCallback(ByVal lpCallback As RdsCallbackDelegate) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsDebug() As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsInit() As IntPtr
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsExit() As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetFrequency() As Integer
	End Function
	''' <summary>
	''' The native function writes into the StringBuilder's buffer, so the caller must set its
	''' capacity first; the text is cut to that capacity.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetPSname(ByVal txt As StringBuilder) As Integer
	End Function
	''' <summary>
	''' Only this import marshals the buffer explicitly as a wide string. It also omits
	''' SetLastError, so Marshal.GetLastWin32Error is not meaningful after this call, unlike after
	''' the other imports.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
	Public Function RdsGetTxt(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal txt As StringBuilder) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetDI(ByRef stereo As Integer, ByRef artificial As Integer, ByRef compressed As Integer, ByRef dynamicPTY As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetTA(ByRef TA As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetMS(ByRef MS As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetECClang(ByRef ECC As Integer, ByRef Language As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetEON(ByRef EON As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetEONAFlist(ByVal txt As StringBuilder, ByRef pAFtbl As Integer, ByRef PITN As Integer, ByRef PTYTN As Integer, ByRef TPTN As Integer, ByRef PION As Integer, ByRef PTYON As Integer, ByRef TPON As Integer, ByRef TAON As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetTMC(ByRef TMC As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGet20(ByRef PI As Integer, ByRef CountryCode As Integer, ByRef Coverage As Integer, ByRef ProgRefNr As Integer, ByRef PTY As Integer, ByRef TP As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetDateTimeUTC(ByRef utcoffs As Integer, ByRef rdshh As Integer, ByRef rdsmm As Integer, ByRef rdsy As Integer, ByRef rdsm As Integer, ByRef rdsd As Integer, ByRef rdswd As Integer, ByRef rdswk As Integer, ByRef rdswy As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetAFlist(ByRef pAFtbl As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsTestCallback(ByVal par As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsEnableEvents(ByVal status As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetDevInfo(ByRef GfmApiVersion As Integer, ByRef FMDriverVersion As Integer, ByRef DeviceCapabilities As Integer, ByVal DeviceName As StringBuilder) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetApiVersion() As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetGroupIndicator(ByVal GrpInfo As System.Text.StringBuilder) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGet3A(ByRef AGTC As Integer, ByRef MsgBits As Integer, ByRef AID As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsSetLogLevel(ByVal lvl As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("RDSAPI2.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function RdsGetDbgMsg(ByVal msg As StringBuilder) As Integer
	End Function

#End Region

#Region "FM API Declarations"

	''' <summary>
	''' These values go to the driver as raw integers, so each must keep its number; do not reorder
	''' or renumber them.
	''' </summary>
	Public Enum FMPropID
		FMPROP_AFJUMP = 0 'TRUE/FALSE
		FMPROP_AUDIOPATH = 1 'Audio path
		FMPROP_BAND = 2 'Radio band 
		FMPROP_DEEMPHASIS = 3 'Time constant (us)
		FMPROP_FREQUENCY = 4 'Frequency (Hz)
		FMPROP_MIN_SEEK_RSSI = 5 'Minimum seek RSSI threshold
		FMPROP_MONO = 6 'TRUE/FALSE
		FMPROP_MUTE = 7 'TRUE/FALSE
		FMPROP_RSSI = 8 'Relative signal strength, from 0 - 100
		FMPROP_STEREOBLEND = 9 'Stereo blend (0-100)
		FMPROP_VOLUME = 10 'Volume (0-100)
		FMPROP_CARRIER_DETECT = 11 'TRUE/FALSE
		FMPROP_POWER = 12 'Power state D0-D4
		''' <summary>
		''' This member marks the end of the list and is not a property to set or get.
		''' </summary>
		FMPROP_LAST = 13
	End Enum

	''' <summary>
	''' FMSeek receives this enum as its underlying integer, so the values must keep their numbers.
	''' </summary>
	Public Enum FMSeekCmd
		FMSeek_Forward = 0
		FMSeek_Backward = 1
		FMSeek_Stop = 2
	End Enum

	Public Enum FMRadioBand
		FMBAND_CCIR = 0
		FMBAND_JAPAN = 1
		FMBAND_WIDEJPN = 2
		''' <summary>
		''' This is the number of bands, 3, and can serve as a loop bound; it is not a band to pass
		''' to FMPowerOn.
		''' </summary>
		count = 3
	End Enum

	''' <summary>
	''' Reasons the RDS library passes to the callback (RDS data named with the group that brings
	''' it). 80 to 84 and 89 are frequency changes; only on 81 does a band scan wait for the name.
	''' </summary>
	Public Enum PRCallbackReason
		ProgRefAvail = 20 'PI, PTY, TP (every group)
		RdsPSready = 21 'station name (0A/0B)
		RdsAFlistAvail = 22 'AF list (0A)
		TAavail = 23 'TA (0A/0B)
		MSavail = 24 'music/speech (0A/0B)
		RdsDAavail = 25 'DI flags (0A/0B)
		ECCavail = 26 'ECC and language (1A)
		RdsTXTready = 27 'radio text (2A)
		ODAappIDavail = 28 'open data application (3A)
		ClkTimeAvail = 29 'clock time (4A)
		TMCavail = 30 'TMC (8A)
		EONavail = 31 'other networks (14A)
		EONpsListAvail = 32 'other network's name (14A)
		EONafListAvail = 33 'other network's AF list (14A)
		EONprogListAvail = 34 'other network's programme data (14A)
		FreqTuned = 80 'tune done
		FreqChanged = 81 'seek found a station
		FreqChangedWithFail = 82 'seek reached the band's end without one, frequency unchanged
		FreqRefused = 83 'tune refused (out of band), frequency unchanged
		FreqChangedAF = 84 'the decoder moved to an alternative frequency
		FreqRefresh = 89 'the program's own redraw after loading or resume
		DbgMsgReady = 90 'debug message ready (RdsGetDbgMsg)
		LogLineReady = 91 'log line ready
	End Enum

	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMGetNumDevs() As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMOpen(ByVal nFMDeviceIndex As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMClose(ByVal hFMDevice As Integer) As Integer
	End Function
	''' <summary>
	''' fmBand takes an FMRadioBand value cast to Integer.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMPowerOn(ByVal hFMDevice As Integer, ByVal bPowerOn As Integer, ByVal fmBand As Integer) As Integer
	End Function
	''' <summary>
	''' The caller allocates the unmanaged memory behind lpFMDevInfo and must free it after reading
	''' the result.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMGetDevInfo(ByVal nDeviceID As Integer, ByVal lpFMDevInfo As IntPtr) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMSeek(ByVal hFMDevice As Integer, ByVal eSeekCmd As FMSeekCmd) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMSetProp(ByVal hFMDevice As Integer, ByVal FMPropID As FMPropID, ByVal dwVal As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMGetProp(ByVal hFMDevice As Integer, ByVal FMPropID As FMPropID, ByRef lpdwVal As Integer) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMRegisterEvent(ByVal hFMDevice As Integer, ByVal hEvent As IntPtr) As Integer
	End Function
	''' <summary>
	''' Receives a pointer written by the driver; the managed side must read the data through that
	''' pointer.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("GFMAPI.dll", ExactSpelling:=True, SetLastError:=True)> _
	Public Function FMGetNotification(ByVal hFMDevice As Integer, ByRef LPFM_NOTIFICATION As IntPtr) As Integer
	End Function

#End Region

	''' <summary>
	''' A new variable of this type starts as REPnothing because that member is 0.
	''' </summary>
	Public Enum RepeatAction
		REPnothing = 0
		REPfdown = 1
		REPfup = 2
		REPvoldown = 3
		REPvolup = 4
	End Enum

	''' <summary>
	''' RDS callback function.
	''' </summary>
	''' <param name="param1">Parameter sent from the RDS-API.</param>
	Public Delegate Sub RdsCallbackDelegate(ByVal param1 As Integer)
	''' <summary>
	''' Called when a message arrives in the OS queue: a power change, or a headset button.
	''' </summary>
	Public Delegate Sub PowerNotifyDelegate(ByVal msg As TPlatform.PowerEventType, ByVal flags As TPlatform.PowerState)
	''' <summary>
	''' Hands an RDS callback on to the UI thread.
	''' </summary>
	''' <param name="reason">The Reason code (PRCallbackReason).</param>
	Public Delegate Sub PRCallbackDelegate(ByVal reason As Integer)

End Module
