' Reports the Windows version from the OS version string's prefix, finds and kills processes by
' name, and reads screen-saver state through the user32 SystemParametersInfo call. Each method
' queries the system afresh on every call, and the class keeps no state between calls.
Option Strict Off
Option Explicit On 
<System.Runtime.InteropServices.ProgId("CProcessList_NET.CProcessList")> Public Class CProcessList
	''' <summary>
	''' lpvParam is ByRef so the API writes its answer into the caller's Integer; the callers below
	''' read that value rather than the returned code.
	''' </summary>
	Private Declare Function SystemParametersInfo Lib "user32.dll" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
	
	Const SPI_GETSCREENSAVEACTIVE As Integer = 16
	Const SPI_GETSCREENSAVERRUNNING As Integer = 114
	
	Private Sub Class_Initialize_Renamed()
	End Sub
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed()
	End Sub
	
	
	Public Function IsWinXP() As Boolean
		Dim bRet As Boolean
		Dim OS_Plat, OS_Name, OS_Version As String
		
		OS_Plat = My.Computer.Info.OSPlatform
		OS_Name = My.Computer.Info.OSFullName
		OS_Version = My.Computer.Info.OSVersion
		
		' Any version starting with "5." counts as XP, whatever its minor number; anything else
		' leaves bRet at its default of False.
		If OS_Version.StartsWith("5.") Then bRet = True
		
		Return bRet
		
	End Function
	
	Public Function IsVista() As Boolean
		Dim bRet As Boolean
		Dim OS_Version As String
		
		OS_Version = My.Computer.Info.OSVersion
		
		' Vista is version 6.0; 6.1 and above are later systems.
		If OS_Version.StartsWith("6.0") Then bRet = True
		
		Return bRet
		
	End Function
	
	Public Function IsWin7() As Boolean
		Dim bRet As Boolean
		Dim OS_Version As String
		
		OS_Version = My.Computer.Info.OSVersion
		
		' Windows 7 reports version 6.1.
		If OS_Version.StartsWith("6.1") Then bRet = True
		
		Return bRet
		
	End Function
	
	Public Function GetVersionNumber() As String
		
		Return My.Computer.Info.OSVersion
		
	End Function
	
	Public ReadOnly Property ProcessCount() As Integer
		Get
			' A fresh snapshot of every process is taken on each read, so repeated reads can
			' differ.
			ProcessCount = System.Diagnostics.Process.GetProcesses.GetLength(0)
			
		End Get
	End Property
	
	Public Function IsProcessRunning(ByVal processExeName As String) As Boolean
		Dim processes As System.Diagnostics.Process()
		
		IsProcessRunning = False
		' The name is matched without the ".exe" extension, so passing "notepad.exe" finds
		' nothing.
		processes = System.Diagnostics.Process.GetProcessesByName(processExeName)
		If processes.GetLength(0) > 0 Then IsProcessRunning = True
		
	End Function
	
	Public Function ForceProcessTermination(ByVal processExeName As String) As Boolean
		Dim process As System.Diagnostics.Process
		Dim processes As System.Diagnostics.Process()
		
		Dim i As Integer
		Dim first As Integer
		Dim last As Integer
		
		ForceProcessTermination = False
		processes = System.Diagnostics.Process.GetProcessesByName(processExeName)
		
		' With no match the loop is skipped and the function still returns True; an exception
		' thrown by Kill leaves the function before the last line, so later processes are not
		' killed.
		If processes.GetLength(0) > 0 Then
			first = processes.GetLowerBound(0)
			last = processes.GetUpperBound(0)
			For i = first To last
				process = processes(i)
				process.Kill()
				process = Nothing
			Next i
		End If
		ForceProcessTermination = True
	End Function
	
	Public Function IsScreenSaveActive() As Boolean
		Dim ret As Integer
		Dim param As Integer
		Dim bRet As Boolean
		
		bRet = False
		ret = SystemParametersInfo(SPI_GETSCREENSAVEACTIVE, 0, param, 0)
		' Any nonzero value written to param counts as enabled.
		If param <> 0 Then bRet = True
		Return (bRet)
	End Function
	
	Public Function IsScreenSaverRunning() As Boolean
		Dim ret As Integer
		Dim param As Integer
		Dim bRet As Boolean
		
		bRet = False
		ret = SystemParametersInfo(SPI_GETSCREENSAVERRUNNING, 0, param, 0)
		If param <> 0 Then bRet = True
		Return (bRet)
	End Function
End Class
