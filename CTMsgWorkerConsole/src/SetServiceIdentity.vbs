' SetServiceIdentity.vbs: sets a Windows service's logon account and password through WMI.
' Usage: cscript SetServiceIdentity.vbs "<service name>" "<Domain\User>" "<password>"
' Echoes the return code of Win32_Service.Change, where 0 means success.
Option Explicit
Dim oArgs, oService, iResult
Set oArgs = WScript.Arguments
Set oService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2:Win32_Service.Name='" & oArgs(0) & "'")
' Change's arguments up to StartName and StartPassword are left out, so they keep their values.
iResult = oService.Change(, , , , , , oArgs(1), oArgs(2))
WScript.Echo "Setting the logon account of " & oArgs(0) & " to " & oArgs(1) & " returned " & iResult & " (0 means success)"
WScript.Quit iResult
