' Wraps a single Microsoft.Win32 RegistryKey. OpenKey opens or creates a subkey under the
' current-user or local-machine hive and releases any key held before. The Get and Put methods act
' on whichever key is currently held, so OpenKey must succeed first. CloseKey releases the key,
' and finalization does the same if it is still held.
Option Explicit On
Imports Microsoft.Win32

<System.Runtime.InteropServices.ProgId("CRegistry_NET.CRegistry")>
Public Class CRegistry

    ''' <summary>
    ''' All reads and writes go through this key. It is Nothing until OpenKey assigns it, and again
    ''' after CloseKey.
    ''' </summary>
    Private m_registryKey As RegistryKey
    Private m_defaultKey As String
    Private m_newKey As Boolean
    Private m_keyIsOpen As Boolean

    Private Sub Class_Initialize_Renamed()

        ' The path is relative to the hive chosen in OpenKey. It is used when OpenKey gets an
        ' empty name.
        m_defaultKey = "Software\Microsoft\Office\"

        m_newKey = False
        m_keyIsOpen = False

    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        If Not m_registryKey Is Nothing Then
            If m_keyIsOpen = True Then m_registryKey.Close()
            m_registryKey.Dispose()
            m_registryKey = Nothing
        End If
        m_keyIsOpen = False
    End Sub
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    Public Function OpenKey(Optional ByVal keyName As String = "", Optional ByVal hKey As RegistryHive = RegistryHive.CurrentUser, Optional ByVal samDesired As RegistryKeyPermissionCheck = RegistryKeyPermissionCheck.ReadWriteSubTree) As Boolean
        On Error GoTo ErrorHandler

        OpenKey = False ' set to failure

        Dim keyToOpen As String
        Dim heldKey As RegistryKey = m_registryKey
        If keyName = "" Then
            keyToOpen = m_defaultKey
        Else
            keyToOpen = keyName
        End If

        ' CreateSubKey opens the key, or creates it when missing. A hive other than these two
        ' leaves the held key in place, yet the call still returns True.
        If hKey = RegistryHive.CurrentUser Then
            m_registryKey = Registry.CurrentUser.CreateSubKey(keyToOpen, samDesired)
        ElseIf hKey = RegistryHive.LocalMachine Then
            m_registryKey = Registry.LocalMachine.CreateSubKey(keyToOpen, samDesired)
        End If
        ' A key held before is released once another has replaced it.
        If Not heldKey Is Nothing AndAlso Not heldKey Is m_registryKey Then heldKey.Close()

        m_keyIsOpen = True
        OpenKey = True
        Exit Function

' When opening fails, the earlier key stays held and False is returned.
ErrorHandler:
        Dim errorString As String = "Error occurred.  Reason: " & Err.Description
        Dim myMsgBoxResult As MsgBoxResult = MsgBoxResult.Ok
        Dim section As String = "CRegistry.OpenKey"
        YSUtil_MsgBox(errorString, myMsgBoxResult, section)
        Exit Function

    End Function

    Public Property DefaultKey() As String
        Get
            DefaultKey = m_defaultKey
        End Get
        Set(ByVal vNewValue As String)
            m_defaultKey = vNewValue
        End Set
    End Property

    Public Sub CloseKey()
        If m_keyIsOpen = True Then m_keyIsOpen = False
        If Not m_registryKey Is Nothing Then
            m_registryKey.Close()
            m_registryKey.Dispose()
            m_registryKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' GetValue returns defaultValue when the name is absent. The stored value is converted to
    ''' Integer implicitly.
    ''' </summary>
    Public Function GetLong(ByVal name As String, Optional ByVal defaultValue As Integer = 0) As Integer
        GetLong = m_registryKey.GetValue(name, defaultValue)
    End Function

    Public Function GetString(ByVal name As String, Optional ByVal defaultValue As String = "not found") As String
        GetString = m_registryKey.GetValue(name, defaultValue)
    End Function

    ''' <summary>
    ''' SetValue stores an Integer as a DWORD value. The function reports True once that call
    ''' returns.
    ''' </summary>
    Public Function PutLong(ByVal name As String, ByVal value As Integer) As Boolean
        m_registryKey.SetValue(name, value)
        PutLong = True
    End Function

    Public Function PutString(ByVal name As String, ByVal value As String) As Boolean
        m_registryKey.SetValue(name, value)
        PutString = True
    End Function
End Class
