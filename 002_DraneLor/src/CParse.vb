Option Strict Off
Option Explicit On
<System.Runtime.InteropServices.ProgId("CParse_NET.CParse")> Public Class CParse
	
	Private m_debug As Integer
	Private m_returnValue As Integer
	
	''' <summary>
	''' Returns 1 to 7, or -1 when the word is not a weekday name. One trailing comma is ignored,
	''' and full names are tried before abbreviations, all in the current locale. The number counts
	''' from the system's first day of the week.
	''' </summary>
	Public Function IsDayOfWeek(ByRef dayString As String) As Integer
		
		Dim dayNum As Integer
		Dim dayName As String
		'UPGRADE_WARNING: DayOfWeek has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		'UPGRADE_WARNING: DateAndTime.WeekdayName has new optional parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="06DD04C0-721C-48B1-8693-1BA23FB9EBBD"'
		
		'Check for days of week
		
		IsDayOfWeek = -1
		If Right(dayString, 1) = "," Then
			dayName = LCase(Left(dayString, Len(dayString) - 1))
		Else
			dayName = LCase(dayString)
		End If
		
		For dayNum = 1 To 7
			If dayName = LCase(WeekdayName(dayNum, False, vbUseSystemDayOfWeek)) Then
				IsDayOfWeek = dayNum
				Exit For
			End If
		Next dayNum
		
		'Check abreviated versions
		If IsDayOfWeek = -1 Then
			For dayNum = 1 To 7
				If dayName = LCase(WeekdayName(dayNum, True, vbUseSystemDayOfWeek)) Then
					IsDayOfWeek = dayNum
					Exit For
				End If
			Next dayNum
		End If
		
	End Function
	
	''' <summary>
	''' Follows the same rules as IsDayOfWeek for month names: 1 to 12, or -1. In an English locale
	''' "nov," and "November" both give 11.
	''' </summary>
	Public Function IsMonthName(ByRef monthString As String) As Integer
		
		Dim monthNum As Integer
		Dim monthText As String
		
		IsMonthName = -1
		If Right(monthString, 1) = "," Then
			monthText = LCase(Left(monthString, Len(monthString) - 1))
		Else
			monthText = LCase(monthString)
		End If
		
		For monthNum = 1 To 12
			If monthText = LCase(MonthName(monthNum)) Then
				IsMonthName = monthNum
				Exit For
			End If
		Next monthNum
		
		If IsMonthName = -1 Then
			For monthNum = 1 To 12
				If monthText = LCase(MonthName(monthNum, True)) Then
					IsMonthName = monthNum
					Exit For
				End If
			Next monthNum
		End If
		
	End Function
	
	''' <summary>
	''' Tests only the first character for an ASCII letter or digit; an empty string makes Asc
	''' throw.
	''' </summary>
	Public Function IsChar(ByRef digit As String) As Object
		
		IsChar = False
		
		Select Case Asc(digit)
			Case 97 To 122
				IsChar = True
			Case 65 To 90
				IsChar = True
			Case 48 To 57
				IsChar = True
			Case Else
				IsChar = False
		End Select
		
	End Function
	
	
	Function IsPunct(ByRef digit As String) As Boolean
		
		IsPunct = False
		' Tab, CR and LF count as punctuation here.
		If digit = ":" Or digit = ";" Or digit = "-" Or digit = "!" Or digit = "." Or digit = "," Or digit = "?" Or digit = Chr(9) Or digit = Chr(13) Or digit = Chr(10) Then IsPunct = True
		
	End Function
	
	Function IsNumericDigit(ByRef digit As String) As Boolean
		
		IsNumericDigit = False
		' The comparison is textual, so this is meant for a single character.
		If digit >= "0" And digit <= "9" Then IsNumericDigit = True
		
	End Function
	
	''' <summary>
	''' Keeps only the digits 0 to 9: "+1 (202) 555-0100" gives "12025550100".
	''' </summary>
	Function StripPhoneNumber(ByRef oldPhoneNumber As String) As String
		
		Dim l As Integer
		Dim oldPhoneNumberLen As Integer
		Dim digit As String
		Dim newPhoneNumber As String
		
		newPhoneNumber = ""
		oldPhoneNumberLen = Len(oldPhoneNumber)
		For l = 1 To oldPhoneNumberLen
			digit = Mid(oldPhoneNumber, l, 1)
			If IsNumericDigit(digit) Then newPhoneNumber = newPhoneNumber & digit
		Next l
		
		Return (newPhoneNumber)
		
	End Function
	
	''' <summary>
	''' Returns the position of the CR or LF that ends the current line, or the position past the
	''' text when the text ends first.
	''' </summary>
	Function AdvanceToEndOfLine(ByRef txt As String, ByRef posDate As Integer) As Integer
		
		Dim CurChar As String
		Dim I As Integer
		Dim more As Boolean
		
		I = posDate
		If Mid(txt, I, 1) <> " " Then
			I = FindEndOfNextWord(txt, I)
		End If
		
		CurChar = Mid(txt, I, 1)
		'UPGRADE_WARNING: vbCr has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		'UPGRADE_WARNING: vbLf has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		more = True
		Do While (CurChar <> vbCr) And (CurChar <> vbLf) And more
			I = I + 1
			CurChar = Mid(txt, I, 1)
			If I >= Len(txt) Then more = False
		Loop 
		If (CurChar <> vbCr) And (CurChar <> vbLf) Then I = I + 1
		
		AdvanceToEndOfLine = I
		
	End Function
	
	''' <summary>
	''' Skips the rest of the current word, then spaces and line breaks. Returns the start of the
	''' next word, or a position past the end when none follows.
	''' </summary>
	Function AdvanceToNextWord(ByRef txt As String, ByRef posDate As Integer) As Integer
		
		Dim CurChar As String
		Dim I As Integer
		
		I = posDate
		If Mid(txt, I, 1) <> " " Then
			I = FindEndOfNextWord(txt, I)
		End If
		
		CurChar = Mid(txt, I, 1)
		'UPGRADE_WARNING: vbCr has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		'UPGRADE_WARNING: vbLf has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		Do While (CurChar = " ") Or (CurChar = vbCr) Or (CurChar = vbLf)
			I = I + 1
			CurChar = Mid(txt, I, 1)
		Loop 
		
		AdvanceToNextWord = I
		
	End Function
	
	''' <summary>
	''' Returns the position just past the word. That is the first space, CR or LF after it, the
	''' character after a closing quote, or Len + 1 at the end. A single quote anywhere toggles
	''' quoting, and inside quotes spaces and line breaks do not end the word.
	''' </summary>
	Function FindEndOfNextWord(ByRef txt As String, ByRef posDate As Integer) As Integer
		
		Dim CurChar As String
		Dim I As Integer
		Dim more As Boolean
		Dim InQuotes As Boolean
		
		I = posDate
		more = True
		
		'UPGRADE_WARNING: vbCr has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		'UPGRADE_WARNING: vbLf has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
		InQuotes = False
		Do While more
			CurChar = Mid(txt, I, 1)
			If CurChar = "'" Then
				If Not InQuotes Then
					InQuotes = True
				Else 
					InQuotes = False
					more = False
				End If
				I = I + 1
			ElseIf (CurChar = " ") Or (CurChar = vbCr) Or (CurChar = vbLf) Then 
				If Not InQuotes Then
					more = False
				Else 
					I = I + 1
				End If
			Else 
				I = I + 1
				If I > Len(txt) Then more = False
			End If
		Loop 
		
		FindEndOfNextWord = I
		
	End Function
	
	''' <summary>
	''' Removes at most one leading and one trailing single quote: "'new york'" gives "new york".
	''' </summary>
	Private Function Unquote(ByRef text As String) As String
		
		Dim endChar As String
		Dim First As Integer
		Dim Last As Integer
		
		First = 1
		Last = Len(text)
		If Last = 0 Then
			Return (text)
		End If
		
		endChar = Mid(text, 1, 1)
		If endChar = "'" Then
			First = 2
		End If
		
		endChar = Mid(text, Last, 1)
		If endChar = "'" Then
			Last = Last - 1
		End If
		
		Unquote = Mid(text, First, (Last - First) + 1)
		
	End Function
	
	''' <summary>
	''' Appends lowercase words to the caller's collection without clearing it. A single-quoted run
	''' stays one word with its quotes removed. Empty text adds nothing.
	''' </summary>
	Public Sub BreakDown(ByRef words As Collection, ByRef text As String)
		
		Dim pos1 As Integer
		Dim pos2 As Integer
		Dim oneWord As String
		
		Dim theString As String = text
		pos1 = 1
		pos2 = FindEndOfNextWord(theString, pos1)
		
		Do While pos2 < Len(theString)
			oneWord = LCase(Trim(Mid(theString, pos1, pos2 - pos1)))
			oneWord = Unquote(oneWord)
			If oneWord <> "" Then words.Add(oneWord)
			pos1 = AdvanceToNextWord(theString, pos1)
			pos2 = FindEndOfNextWord(theString, pos1)
		Loop 
		oneWord = LCase(Trim(Mid(theString, pos1, pos2 - pos1)))
		oneWord = Unquote(oneWord)
		If oneWord <> "" Then
			words.Add(oneWord)
		End If
		
	End Sub
	
	Private Structure DateTimeType
		Dim seconds As Integer
		Dim minutes As Integer
		Dim hours As Integer
		Dim days As Integer
		Dim months As Integer
		Dim years As Integer
	End Structure
	
	''' <summary>
	''' An empty or unparsable received date falls back to the current date and time.
	''' </summary>
	Private Function InitializeReceivedDate(ByRef receivedDate As String) As String
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim parsedDate As Date
		
		On Error GoTo haveError
		
		If receivedDate <> "" Then
			parsedDate = receivedDate
			InitializeReceivedDate = parsedDate
		Else 
			InitializeReceivedDate = Now
		End If
		Exit Function
		
haveError: 
		InitializeReceivedDate = Now
		
	End Function
	
	''' <summary>
	''' Returns the date and time found from startingPosDate to the end of that line, as text, or
	''' "Invalid Date/Time" on any failure.
	''' </summary>
	Function ParseDateTime(ByRef rawTxt As String, ByRef startingPosDate As Integer, Optional ByRef receivedDate As String = "") As String
		
		Dim startPos As Integer
		Dim endPos As Integer
		Dim curDate As String
		Dim theDate As String
		Dim txt As String
		Dim desiredDayName As String
		Dim desiredDayOfWeek As Integer
		Dim todaysDayOfWeek As Integer
		Dim daysToAdd As Integer
		
		Dim messageLen As Integer
		Dim message As String
		Dim theDateString As String
		
		' ***********************************************************************
		' THIS ROUTINE ONLY RETURNS ONE DATE/TIME STRING, NOT TWO.  THEREFORE:
		' *   TXT MUST BE BROKEN INTO SUBSTRINGS CONTAINING ONLY ONE DATE/TIME
		' *   NUMBER OF CHARACTERS IN THIS STRING MUST BE POSITIVE.
		' THE CALLING ROUTINE IS RESPONSIBLE FOR THESE ITEMS!
		' ***********************************************************************
		
		On Error GoTo haveError
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim weekdayDate As Date
		
		' ***Get only one line (delay all repeating appointments do not follow this convention)
		message = Mid(rawTxt, startingPosDate)
		' Keeps only the text before the first CRLF, so the date cannot run into the following
		' lines.
		messageLen = InStr(message, vbCrLf)
		If messageLen = 0 Then
			messageLen = Len(message) + 1
		End If
		message = Mid(message, 1, messageLen - 1)
		' startingPosDate is passed ByRef, so this also resets the caller's variable to 1.
		' ParseAppointment reassigns its positions before it uses them again.
		startingPosDate = 1
		
		' ***Convert "today", "tomorrow", "next Tuesday" (for example)
		theDateString = InitializeReceivedDate(receivedDate)
		theDateString = FormatDateTime(theDateString, vbShortDate)
		' Every word "at " is removed in any case, so "tomorrow at 8:00pm" becomes "tomorrow 8:00pm"
		' before "tomorrow" is replaced by a date.
		txt = Replace(" " & message, " at ", " ",  ,  , vbTextCompare)
		' Relative words count from the received date. They count from now only when no usable
		' received date was given.
		txt = Replace(txt, "today", theDateString,  ,  , vbTextCompare)
		txt = Replace(txt, "tomorrow", CStr(DateAdd(Microsoft.VisualBasic.DateInterval.Day, 1, CDate(theDateString))),  ,  , vbTextCompare)
		
		' This code does not work for next week and is not part of the spec.
		startPos = startingPosDate
		If Mid(txt, startPos, 1) = " " Then
			startPos = AdvanceToNextWord(txt, startPos)
		End If
		endPos = FindEndOfNextWord(txt, startPos)
		desiredDayName = LCase(Trim(Mid(txt, startPos, endPos - startPos)))
		desiredDayOfWeek = IsDayOfWeek(desiredDayName)
		If desiredDayOfWeek <> -1 Then
			'UPGRADE_WARNING: DayOfWeek has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			'UPGRADE_WARNING: DateAndTime.DatePart has new optional parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="06DD04C0-721C-48B1-8693-1BA23FB9EBBD"'
			todaysDayOfWeek = DatePart(Microsoft.VisualBasic.DateInterval.Weekday, CDate(theDateString), vbUseSystemDayOfWeek)
			' The same weekday as the received date means a week ahead, never the same day.
			' Both count from the system's first day. With Sunday = 1, from Wednesday (4): Friday (6)
			' adds 2 days, Monday (2) adds 7 - 2 = 5, and Wednesday adds 7.
			If todaysDayOfWeek < desiredDayOfWeek Then
				daysToAdd = desiredDayOfWeek - todaysDayOfWeek
			Else 
				daysToAdd = 7 - (todaysDayOfWeek - desiredDayOfWeek)
			End If
			weekdayDate = CDate(theDateString)
			weekdayDate = DateAdd(Microsoft.VisualBasic.DateInterval.Day, daysToAdd, weekdayDate)
			' Puts the computed date in place of the weekday word, so the line parses as an
			' ordinary date and time.
			txt = Replace(txt, desiredDayName, CStr(weekdayDate),  ,  , vbTextCompare)
		End If
		
		startPos = startingPosDate
		endPos = AdvanceToEndOfLine(txt, startPos)
		curDate = Mid(txt, startPos, endPos - startPos + 1)
		
		theDate = CStr(CDate(curDate))
		'UPGRADE_WARNING: DateAndTime.DatePart has new optional parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="06DD04C0-721C-48B1-8693-1BA23FB9EBBD"'
		If DatePart(Microsoft.VisualBasic.DateInterval.Year, CDate(theDateString)) > DatePart(Microsoft.VisualBasic.DateInterval.Year, CDate(theDate)) Then
			theDate = CStr(CDate(theDateString & " " & theDate))
		End If
		ParseDateTime = theDate
		
		Exit Function
haveError: 
		' ParseAppointment tests for this exact text, so both places must change together.
		ParseDateTime = "Invalid Date/Time"
		m_returnValue = - 1
		
	End Function
	
	''' <summary>
	''' Returns 0 after filling olAppointment, or -1 with replyMessage set. Keys such as "when:"
	''' match case-insensitively at their first occurrence anywhere in the message.
	''' </summary>
	Function ParseAppointment(ByRef emailMessage As String, ByRef olAppointment As Object, ByRef replyMessage As String, Optional ByRef receivedDate As String = "") As Integer
		
		' olAppointment is a reference to an outlook appointment
		
		ParseAppointment = 0
		
		On Error GoTo haveError
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim message As String
		' Only the lowercase copy is searched. Values are cut from emailMessage at the same
		' positions, so location, subject and note keep their case.
		message = LCase(emailMessage)
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim postReminder As Boolean
		postReminder = False
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim startPos As Integer
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim valueStartPos As Integer
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim endPos As Integer
		Dim errorText As String
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim dateStr As String
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim startDate As Date
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim endDate As Date
		
		' ***NOTE***
		' *** At this point, ALL dates must be in the format "MM/DD/YYYY HH:MM:SS AM/MN"
		
		startPos = InStr(1, message, "when:")    ' location of first character of the date
		' "when:" is required; without it the reply lists the accepted formats.
		If startPos > 0 Then
			startPos = startPos + Len("when:")
			dateStr = ParseDateTime(message, startPos, receivedDate)
			If dateStr = "Invalid Date/Time" Then
				replyMessage = "The date and time specified for this appointment are not recognized." & vbCrLf & "The allowable formats are:" & vbCrLf & "  When: Tuesday at 12:00 pm" & vbCrLf & "  When: Tomorrow at 8:00pm" & vbCrLf & "  When: 8:00pm" & vbCrLf & "  When: January 24 at 12:15 pm" & vbCrLf & "  When: November 24 12:15pm" & vbCrLf & "  When: Nov 24 12:15pm" & vbCrLf & "  When: November 24, 2002 8:15am" & vbCrLf & "  When: November 24 2002 at 8:15am" & vbCrLf & "  When: 11/24/02 8:15am"
				ParseAppointment = - 1
				Exit Function
			End If
			
			startDate = CDate(dateStr)
			' The default length is one hour: a 9:00 start ends at 10:00 unless "ending:" gives a
			' usable time.
			endDate = DateAdd(Microsoft.VisualBasic.DateInterval.Minute, 60, startDate)
			If startDate < Now And False Then
				replyMessage = "The date and time specified for this appointment have already occured."
				ParseAppointment = - 1
				Exit Function
			End If
		Else 
			replyMessage = "There is no time and/or date specified for this appointment." & vbCrLf & "A time and date must be included with one of the following formats:" & vbCrLf & "  When: Tuesday at 12:00 pm" & vbCrLf & "  When: Tomorrow at 8:00pm" & vbCrLf & "  When: 8:00pm" & vbCrLf & "  When: January 24 at 12:15 pm" & vbCrLf & "  When: November 24 12:15pm" & vbCrLf & "  When: Nov 24 12:15pm" & vbCrLf & "  When: November 24, 2002 8:15am" & vbCrLf & "  When: November 24 2002 at 8:15am" & vbCrLf & "  When: 11/24/02 8:15am"
			ParseAppointment = - 1
			Exit Function
		End If
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim endingStartPos As Integer
		
		' ***Check for reminder date/time
		endingStartPos = InStr(1, message, "ending:")    ' location of first character of the date
		If endingStartPos > 0 Then
			endingStartPos = endingStartPos + Len("ending:")
			dateStr = ParseDateTime(message, endingStartPos, receivedDate)
			' An unreadable end time falls back to the one-hour default instead of failing the
			' appointment.
			If dateStr = "Invalid Date/Time" Then
				'UPGRADE_WARNING: DateAndTime.DateAdd has new optional parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="06DD04C0-721C-48B1-8693-1BA23FB9EBBD"'
				endDate = DateAdd(Microsoft.VisualBasic.DateInterval.Minute, 60, startDate)
			Else 
				endDate = CDate(dateStr)
			End If
		Else 
			'UPGRADE_WARNING: DateAndTime.DateAdd has new optional parameters. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="06DD04C0-721C-48B1-8693-1BA23FB9EBBD"'
			endDate = DateAdd(Microsoft.VisualBasic.DateInterval.Minute, 60, startDate)
		End If
		
		'Start of code to add in the starting and ending time (it is required and its parsed)
		olAppointment.start = startDate
		olAppointment.End = endDate
		WriteToLog("AppointmentsByEmail.Parse", "When: " & olAppointment.start)
		WriteToLog("AppointmentsByEmail.Parse", "Ending: " & olAppointment.End)
		
		'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DEDAF088CC8"'
		Dim value As String
		
		' **************************************************
		' *** CHECK FOR OPTIONAL APPOINTMENT PROPERTIES  ***
		' **************************************************
		
		' ***LOCATION
		startPos = InStr(1, message, "location:")
		If startPos <> 0 Then
			endPos = AdvanceToEndOfLine(message, startPos)
			valueStartPos = startPos + Len("location:")
			olAppointment.Location = Trim(Mid(emailMessage, valueStartPos, endPos - valueStartPos))
			WriteToLog("AppointmentsByEmail.Parse", "Location:" & olAppointment.Location)
		End If
		
		' ***ALL DAY EVENT
		startPos = InStr(1, message, "all day event:")
		If startPos <> 0 Then
			endPos = AdvanceToEndOfLine(message, startPos)
			valueStartPos = startPos + Len("all day event:")
			value = Trim(Mid(message, valueStartPos, endPos - valueStartPos))
			' Only the exact text "true" sets the flag; any other value leaves AllDayEvent as it
			' was.
			If value = "true" Then
				olAppointment.AllDayEvent = True
			End If
			WriteToLog("AppointmentsByEmail.Parse", "All Day Event:" & olAppointment.AllDayEvent)
		End If
		
		' *** SUBJECT
		startPos = InStr(1, message, "subject:")
		If startPos <> 0 Then
			
			endPos = AdvanceToEndOfLine(message, startPos)
			valueStartPos = startPos + Len("subject:")
			olAppointment.Subject = Trim(Mid(emailMessage, valueStartPos, endPos - valueStartPos))
		Else 
			' "message:" supplies the subject only when there is no "subject:" line.
			startPos = InStr(1, message, "message:")
			If startPos <> 0 Then
				endPos = AdvanceToEndOfLine(message, startPos)
				valueStartPos = startPos + Len("message:")
				olAppointment.Subject = Trim(Mid(emailMessage, valueStartPos, endPos - valueStartPos))
				WriteToLog("AppointmentsByEmail.Parse", "Subject:" & olAppointment.Subject)
			End If
		End If
		
		' ***NOTE
		startPos = InStr(1, message, "note:")
		If startPos <> 0 Then
			' The note runs from after "note:" to the end of the message, across lines.
			olAppointment.Body = Trim(Mid(emailMessage, startPos + Len("note:"), (Len(message) - startPos + Len("note:"))))
			WriteToLog("AppointmentsByEmail.Parse", "Note:" & olAppointment.Body)
		End If
		
		Exit Function
' Any runtime error, including one from the appointment object, ends here and returns -1.
haveError: 
		Dim errMsg As String
		errMsg = Err.Description
		errorText = "Error occurred.  Reason: " & errMsg
		Call Globals_Renamed.YSUtil_MsgBox(errorText, CType(0, MsgBoxResult), "Parse.ParseAppointment")
		WriteToLog("AppointmentsByEmail.Parse", "Error occurred.  Reason: " & errMsg & vbCrLf & "Appointment not added.")
		replyMessage = "Internal Error.  Appointment not added."
		ParseAppointment = - 1
		Err.Clear()
		
	End Function
	
	Private Sub WriteToLog(ByRef title As String, ByRef msg As String)
	End Sub
End Class
