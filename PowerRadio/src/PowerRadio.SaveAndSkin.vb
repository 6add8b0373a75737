' Saves radio presets and current settings to an ini file, loads a skin file that sets colors,
' fonts, background bitmaps and button images, and registers the mode buttons. PresetsSave gathers
' its values from pTable, from the radio driver through mPowerRadio.FMGetProp, and from form
' fields and menu items, writing one key=value line each. SkinLoad first resets the fonts to
' defaults. It then overrides coltable and fontTable entries from the skin's key=value lines,
' using GetFont for font keys. Once parsing has fixed imgpath, it loads the background and button
' images from that folder. CreateModeButtons and SetModeButtonsPL name the same twelve buttons, so
' a button added to one list needs adding to the other.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports Microsoft.Win32

Partial Public Class PowerRadio
    Inherits TControls.TForm

    ''' <summary>
    ''' The False argument makes StreamWriter overwrite PowerRadio.ini in the application folder on
    ''' every save. Preset lines are written first and the setting lines after them.
    ''' </summary>
    Private Sub PresetsSave()

		'Save Presets
		Dim outpstream As StreamWriter
		outpstream = New StreamWriter(app_path + "\PowerRadio.ini", False)
		Dim presetItem As Preset
		If pTable.Count > 0 Then
			For Each presetItem In pTable.Items
				' Empty slots are skipped. The preset number is Index + 1, so the numbers in the
				' file are 1-based and can have gaps.
				If Not presetItem Is Nothing Then
					Dim comma As Boolean
					' A locked preset at Index 0 is written as "Preset1=<Frequency> |
					' <StationName> | 1 | <PI>". An unlocked one gets 0 in the third field.
					outpstream.Write("Preset" & presetItem.Index + 1 & "=" & presetItem.Frequency & " | " & presetItem.StationName & " | " & IIf(presetItem.Locked, "1", "0") & " | " & presetItem.PI)
					' The AF field is added only when the list exists. An empty list still writes
					' the " | " separator with nothing after it.
					If presetItem.AFs IsNot Nothing Then
						outpstream.Write(" | ")
						comma = False
						For Each af As Integer In presetItem.AFs
							' The flag puts separators only between values, so AFs of three values
							' produce "a,b,c" with two commas.
							If comma Then
								outpstream.Write(",")
							End If
							outpstream.Write(af)
							comma = True
						Next
					End If
					outpstream.WriteLine()
				End If
			Next
		End If

		'Save current settings
		Dim i As Integer

		'Audiopath headset, speaker
		mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_AUDIOPATH, i)
		' The same variable i receives each driver property in turn, so each WriteLine has to
		' follow its own FMGetProp call before i is reused.
		outpstream.WriteLine("AudioPath=" & i.ToString)
		'Mute
		mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_MUTE, i)
		' While SquelchMute is True, PreviousMute is stored instead of the driver's current mute
		' value. IIf evaluates both branches either way.
		outpstream.WriteLine("Mute=" & IIf(SquelchMute, PreviousMute, i.ToString))
		'Blend, on/off
		mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_STEREOBLEND, i)
		outpstream.WriteLine("Blend=" & i.ToString)
		'Mono/Stereo
		mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_MONO, i)
		outpstream.WriteLine("Mono=" & i.ToString)
		'RestoreVolume
		outpstream.WriteLine("RestoreVolume=" & IIf(Ctxmenu_RestoreVolume.Checked, 1, 0))
		'Volume
		mPowerRadio.FMGetProp(hFM, mPowerRadio.FMPropID.FMPROP_VOLUME, i)
		outpstream.WriteLine("Volume=" & i.ToString)
		'frequency
		outpstream.WriteLine("FMBand=" & g_Band)
		outpstream.WriteLine("Frequency=" & g_frequency.ToString)
		'Mindbmx, minimum usable signal
		outpstream.WriteLine("MinSeekRSSI=" & g_MinSeekRSSI)
		'Maxrssi, max usable signal
		outpstream.WriteLine("MaxRSSI=" & MaxRSSI)
		'Numberofbanks
		outpstream.WriteLine("NumberOfBanks=" & PresetBanksCount)
		'SyncRdsDateTime
		outpstream.WriteLine("SyncRdsDateTime=" & SyncRdsDateTime)
		'ShowStationIcons
		outpstream.WriteLine("ShowStationIcons=" & ShowStationIcons)
		'ShowBattInfo
		outpstream.WriteLine("ShowBattInfo=" & ShowBattInfo)
		'TuningStep
		outpstream.WriteLine("TuningStep=" & g_TuneStep)
		'Wait timeout
		outpstream.WriteLine("ScanWaitTimeout=" & ScanWaitTimeout)
		'Exit option: close application via X , abandon FM or minimize and continue 
		outpstream.WriteLine("ExitOption=" & ExitOption)
		'FullScreen, fullscreen or not
		outpstream.WriteLine("FullScreen=" & FullScreen)
		'skin
		outpstream.WriteLine("Skin=" & SelectedSkin)
		'Squelchlevel
		outpstream.WriteLine("SquelchLevel=" & SquelchLevel)
		'AutoScanAFLevel: AF Level margin for software AF during autoscanning 
		outpstream.WriteLine("AutoScanAFLevel=" & AutoScanAFLevel)
		'TAsetVolume
		outpstream.WriteLine("TAvolume=" & TAsetVolume)
		'Ctxmenu_HeadsetbuttonDoubleTap
		outpstream.WriteLine("HeadsetbuttonDoubleTap=" & Ctxmenu_HeadsetbuttonDoubleAction.Tag)
		'Ctxmenu_HeadsetbuttonLongTap
		outpstream.WriteLine("HeadsetbuttonLongTap=" & Ctxmenu_HeadsetbuttonLongAction.Tag)

		' The file is complete on disk only after Close flushes the writer.
		outpstream.Close()

	End Sub

	''' <summary>
	''' Example: "\Skins\Blue\Skin.txt" splits into parts, and the ReDim drops the last one, giving
	''' the skin folder "\Skins\Blue". A path without "\" gives a one-element array, which ReDim to
	''' -1 empties, so imgpath becomes "".
	''' </summary>
	Private Sub SkinLoad(ByVal skinfile As String)
		'Skin Load

		'Prepare GUI image path (Path + ImagePath + Orientation)
		Dim tempsplit() As String = Split(skinfile, "\")
		ReDim Preserve tempsplit(tempsplit.Length - 2)
		imgpath = Join(tempsplit, "\")

		System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

		' The skin may turn scaling off; each load starts from True.
		ScaleImages = True

		'Default fonts, will be overwritten if attribute is found in skin file 
		'fontTable(0 - 8)
		fontTable(AppFonts.DatapanelIndicatorFont) = New Font("Tahoma", 7, FontStyle.Regular)
		fontTable(AppFonts.DatapanelFrequencyFont) = New Font("Digital-7", 32, FontStyle.Bold)
		fontTable(AppFonts.DatapanelStationnameFont) = New Font("Digital-7", 18, FontStyle.Bold)
		fontTable(AppFonts.DatapanelRdstextFont) = New Font("Tahoma", 7, FontStyle.Regular)
		fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont) = New Font("Tahoma", 9, FontStyle.Regular)
		fontTable(AppFonts.DatapanelPresetbuttonFrequencyHighlightFont) = New Font("Tahoma", 9, FontStyle.Bold)
		fontTable(AppFonts.DatapanelPresetbuttonStationnameFont) = New Font("Tahoma", 6, FontStyle.Regular)
		fontTable(AppFonts.DatapanelPresetbuttonStationnameHighlightFont) = New Font("Tahoma", 6, FontStyle.Regular)
		fontTable(AppFonts.BatteryStatusFont) = New Font("Tahoma", 7, FontStyle.Regular)

		' When the skin file does not exist, only the font defaults, ScaleImages and imgpath
		' change, and no images are loaded.
		If (System.IO.File.Exists(skinfile)) Then
			Dim line As String

			Using sr As New StreamReader(skinfile)

			Do While Not sr.EndOfStream
				line = Trim(sr.ReadLine)
				' Lines starting with ";", blank lines and lines without "=" (such as a section
				' header) are skipped.
				If Strings.Left(line, 1) <> ";" And line.Length > 0 And InStr(line, "=") > 0 Then
					Dim linesplit() As String = New String(1) {}
					' Text after a second "=" is dropped.
					linesplit = Split(line, "=")

					' The color is computed for every entry line, whatever its key, but only the
					' color keys use it. Example: "0000FF" gives Val("&h0000FF") = 255, and
					' FromArgb(255) is blue 255 with alpha 0, because the high byte is alpha.
					Dim tempcolor As System.Drawing.Color = System.Drawing.Color.FromArgb(CInt(Val("&h" & linesplit(1))))
					' Keys are compared case-sensitively, and unknown keys are ignored.
					Select Case linesplit(0)
						Case "ImagePath"
							'IMage Path
							imgpath = imgpath & "\" & linesplit(1)
						Case "ScaleImages"
							'Scale Images? 1/0
							ScaleImages = IIf(CDbl(linesplit(1)) = 1, True, False)
						Case "WallPaper"
							'Wallpaper name
							Dim filenames() As String = Split(linesplit(1), "\")
							BgImgName = filenames(filenames.Length - 1)
						Case "DatapanelColor"
							'DatapanelColor
							coltable(AppColors.DatapanelColor) = tempcolor
						Case "DatapanelIndicatorColor"
							'DatapanelIndicatorColor
							coltable(AppColors.DatapanelIndicatorColor) = tempcolor
						Case "DatapanelIndicatorHighlightColor"
							'DatapanelIndicatorHighlightColor
							coltable(AppColors.DatapanelIndicatorHighlightColor) = tempcolor
						Case "DatapanelIndicatorFont"
							'DatapanelIndicatorFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelIndicatorFont) = tempfont
							End If
						Case "DatapanelTAHighlightColor"
							'DatapanelTAHighlightColor
							coltable(AppColors.DatapanelTAHighlightColor) = tempcolor
						Case "DatapanelFrequencyColor"
							'DatapanelFrequencyColor
							coltable(AppColors.DatapanelFrequencyColor) = tempcolor
						Case "DatapanelFrequencyHighlightColor"
							'DatapanelFrequencyHighlightColor
							coltable(AppColors.DatapanelFrequencyHighlightColor) = tempcolor
						Case "DatapanelFrequencyFont"
							'DatapanelFrequencyFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelFrequencyFont) = tempfont
							End If
						Case "DatapanelStationnameColor"
							'DatapanelStationnameColor
							coltable(AppColors.DatapanelStationnameColor) = tempcolor
						Case "DatapanelStationnameHighlightColor"
							'DatapanelStationnameHighlightColor
							coltable(AppColors.DatapanelStationnameHighlightColor) = tempcolor
						Case "DatapanelStationnameFont"
							'DatapanelStationnameFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelStationnameFont) = tempfont
							End If
						Case "DatapanelVolumebarsColor"
							'DatapanelVolumebarsColor
							coltable(AppColors.DatapanelVolumebarsColor) = tempcolor
						Case "DatapanelVolumebarsHighlightColor"
							'DatapanelVolumebarsHighlightColor
							coltable(AppColors.DatapanelVolumebarsHighlightColor) = tempcolor
						Case "DatapanelRSSIbarsColor"
							'DatapanelRSSIbarsColor
							coltable(AppColors.DatapanelRSSIbarsColor) = tempcolor
						Case "DatapanelRSSIbarsHighlightColor"
							'DatapanelRSSIbarsHighlightColor
							coltable(AppColors.DatapanelRSSIbarsHighlightColor) = tempcolor
						Case "DatapanelRdstextColor"
							'DatapanelRdstextColor
							coltable(AppColors.DatapanelRdstextColor) = tempcolor
						Case "DatapanelRdstextFont"
							'DatapanelRdstextFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelRdstextFont) = tempfont
							End If
						Case "DatapanelSleeptimerColor"
							'DatapanelSleeptimerColor
							coltable(AppColors.DatapanelSleeptimerColor) = tempcolor
						Case "DatapanelPresetbuttonBackColor"
							'DatapanelPresetbuttonBackColor
							coltable(AppColors.DatapanelPresetButtonBackColor) = tempcolor
						Case "DatapanelPresetbuttonFrequencyColor"
							'DatapanelPresetbuttonFrequencyColor
							coltable(AppColors.DatapanelPresetButtonFrequencyColor) = tempcolor
						Case "DatapanelPresetbuttonFrequencyHighlightColor"
							'DatapanelPresetbuttonFrequencyHighlightColor
							coltable(AppColors.DatapanelPresetButtonFrequencyHighlightColor) = tempcolor
						Case "DatapanelPresetbuttonFrequencyFont"
							'DatapanelPresetbuttonFrequencyFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelPresetbuttonFrequencyFont) = tempfont
							End If
						Case "DatapanelPresetbuttonFrequencyHighlightFont"
							'DatapanelPresetbuttonFrequencyHighlightFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelPresetbuttonFrequencyHighlightFont) = tempfont
							End If
						Case "DatapanelPresetbuttonStationnameColor"
							'DatapanelPresetbuttonStationnameColor
							coltable(AppColors.DatapanelPresetButtonStationnameColor) = tempcolor
						Case "DatapanelPresetbuttonStationnameHighlightColor"
							'DatapanelPresetbuttonStationnameHighlightColor
							coltable(AppColors.DatapanelPresetButtonStationnameHighlightColor) = tempcolor
						Case "DatapanelPresetbuttonStationnameFont"
							'DatapanelPresetbuttonStationnameFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelPresetbuttonStationnameFont) = tempfont
							End If
						Case "DatapanelPresetbuttonStationnameHighlightFont"
							'DatapanelPresetbuttonStationnameHighlightFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.DatapanelPresetbuttonStationnameHighlightFont) = tempfont
							End If
						Case "DatapanelTPEonColor"
							'DatapanelTPEonColor
							coltable(AppColors.DatapanelTPEonColor) = tempcolor
						Case "ControlpanelColor"
							'ControlpanelColor
							coltable(AppColors.ControlpanelColor) = tempcolor
						Case "ControlpanelButtonBackColor"
							'ControlpanelButtonBackColor
							coltable(AppColors.ControlpanelButtonBackColor) = tempcolor
						Case "ControlpanelButtonColor"
							'ControlpanelButtonColor
							coltable(AppColors.ControlpanelButtonColor) = tempcolor
						Case "ControlpanelButtonHighlightColor"
							'ControlpanelButtonHighlightColor
							coltable(AppColors.ControlpanelButtonHighlightColor) = tempcolor
						Case "BatteryStatusColor"
							'BatteryStatusColor
							coltable(AppColors.BatteryStatusColor) = tempcolor
						Case "BatteryStatusFont"
							'BatteryStatusFont
							Dim tempfont As Object = GetFont(linesplit(1))
							If tempfont IsNot Nothing Then
								fontTable(AppFonts.BatteryStatusFont) = tempfont
							End If
					End Select
				End If
			Loop

			' A trailing backslash lets the file names below be concatenated directly.
			If Strings.Right(imgpath, 1) <> "\" Then
				imgpath = imgpath & "\"
			End If

			' BgImgName is not cleared at the start of SkinLoad, so it is Nothing only if no
			' WallPaper line has ever been read.
			If BgImgName Is Nothing Then
				PRbackground.Image = Nothing
			Else
				Dim screenRes As Rectangle
				screenRes = System.Windows.Forms.Screen.PrimaryScreen.Bounds()
				' Both orientation bitmaps are prepared up front. On a 480x640 portrait screen,
				' ImageScale is called with (480, 640) for BGbmpP and (640, 480) for BGbmpL; a
				' landscape screen gets the same pairs swapped.
				If screenRes.Height > System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width Then
					'Portrait
					BGbmpP = ImageScale(New Bitmap(IO.File.OpenRead(imgpath + BgImgName)), System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
					BGbmpL = ImageScale(New Bitmap(IO.File.OpenRead(imgpath + BgImgName)), System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width)
					PRbackground.Image = BGbmpP
				Else
					'Landscape
					BGbmpP = ImageScale(New Bitmap(IO.File.OpenRead(imgpath + BgImgName)), System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width)
					BGbmpL = ImageScale(New Bitmap(IO.File.OpenRead(imgpath + BgImgName)), System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
					PRbackground.Image = BGbmpL
				End If

				' The background box takes the size of whichever bitmap is currently shown.
				PRbackground.Size = PRbackground.Image.Size
			End If

			' Button images use fixed file names in the final imgpath, so every skin folder must
			' provide files with these names for GetIImage to read.
			imgPresetButton = GetIImage(imgpath + "Presetbutton.png")
			imgPresetButtonPressed = GetIImage(imgpath + "PresetbuttonPressed.png")
			imgPresetButtonActive = GetIImage(imgpath + "PresetbuttonActive.png")
			imgControlButton = GetIImage(imgpath + "Controlbutton.png")
			imgControlButtonPressed = GetIImage(imgpath + "ControlbuttonPressed.png")
			imgAntenna = GetIImage(imgpath + "Antenna.png")
			imgAntennaRed = GetIImage(imgpath + "AntennaRed.png")
			imgSpeaker = GetIImage(imgpath + "Speaker.png")
		    imgLocked = GetIImage(imgpath + "PresetLocked.png")

			End Using
		End If
		' The cursor is restored whether or not the skin file existed.
		System.Windows.Forms.Cursor.Current = Cursors.Default

	End Sub

	'Create Font From Skin file string
	Public Function GetFont(ByVal fontdef As String) As Object
		' Parses "Name,Size[,Style]", for example "Tahoma,9,bold" gives Tahoma 9pt Bold. Fewer
		' than two parts returns Nothing. The style is read only when there are exactly three
		' parts, so four or more parts, or an unknown style, fall back to Regular.
		Dim myfont As Font
		Dim tempsplit(3) As String
		Dim fstyle As FontStyle = FontStyle.Regular

		tempsplit = Split(fontdef, ",")
		If tempsplit.Length < 2 Then
			Return Nothing
		End If

		If tempsplit.Length = 3 Then
			' UCase makes the style name case-insensitive. Only one style can be chosen, so
			' combinations such as bold italic are not expressible.
			Select Case UCase(tempsplit(2))
				Case "BOLD"
					fstyle = FontStyle.Bold
				Case "ITALIC"
					fstyle = FontStyle.Italic
				Case "REGULAR"
					fstyle = FontStyle.Regular
				Case "STRIKEOUT"
					fstyle = FontStyle.Strikeout
				Case "UNDERLINE"
					fstyle = FontStyle.Underline
			End Select
		End If
		' CSng converts the size using the current culture, and a non-numeric size throws instead
		' of returning Nothing.
		myfont = New Font(tempsplit(0), CSng(tempsplit(1)), fstyle)
		Return myfont
	End Function

	''' <summary>
	''' Each call passes a button name, its image field, and the normal and pressed image files.
	''' Toggle buttons add a second pair for the other state, and single-state buttons pass Nothing
	''' for it. omenu uses MenuStop.png for both images of its second pair.
	''' </summary>
	Private Sub CreateModeButtons()

        CreateModeButton("fSearchBack", fSearchBackImg, "FreqSeekBack.png", "FreqSeekBackPressed.png", Nothing, Nothing)
        CreateModeButton("fDown", fDownImg, "FreqSkipBack.png", "FreqSkipBackPressed.png", Nothing, Nothing)
        CreateModeButton("fUp", fUpImg, "FreqSkipFwd.png", "FreqSkipFwdPressed.png", Nothing, Nothing)
        CreateModeButton("fSearchFwd", fSearchFwdImg, "FreqSeekFwd.png", "FreqSeekFwdPressed.png", Nothing, Nothing)
        CreateModeButton("VolUp", VolUpImg, "VolumeUp.png", "VolumeUpPressed.png", Nothing, Nothing)

        CreateModeButton("AudioPath", AudioPathImg, "AudioEar.png", "AudioEarPressed.png", "AudioSpeaker.png", "AudioSpeakerPressed.png")
        CreateModeButton("AudioMute", AudioMuteImg, "AudioMute.png", "AudioMutePressed.png", "AudioUnmute.png", "AudioUnmutePressed.png")

        CreateModeButton("Blend", BlendImg, "BlendOn.png", "BlendOnPressed.png", "BlendOff.png", "BlendOffPressed.png")
        CreateModeButton("Stereo", StereoImg, "Stereo.png", "StereoPressed.png", "Mono.png", "MonoPressed.png")

        CreateModeButton("VolDown", VolDownImg, "VolumeDown.png", "VolumeDownPressed.png", Nothing, Nothing)

        CreateModeButton("omenu", omenuImg, "Menu.png", "MenuPressed.png", "MenuStop.png", "MenuStop.png")

        CreateModeButton("pwr", PwrImg, "PowerButton.png", "PowerButtonPressed.png", Nothing, Nothing)

    End Sub

	''' <summary>
	''' The names must match those registered in CreateModeButtons exactly, one call per button.
	''' </summary>
	Private Sub SetModeButtonsPL()
		SetModeButtonPL("fSearchBack")
		SetModeButtonPL("fDown")
		SetModeButtonPL("fUp")
		SetModeButtonPL("fSearchFwd")
		SetModeButtonPL("VolUp")
		SetModeButtonPL("AudioPath")
		SetModeButtonPL("AudioMute")
		SetModeButtonPL("Blend")
		SetModeButtonPL("Stereo")
		SetModeButtonPL("VolDown")
		SetModeButtonPL("omenu")
		SetModeButtonPL("pwr")
	End Sub

End Class
