' Declares two native functions from a DLL at a fixed path; each takes input, result and error
' file paths and returns a 16-bit code.
Namespace Garvovo
Public Class GarvovoLib
    Public Declare Function RunConductorTemperatureAnalysis Lib "C:\GARVOVO\CYMCAPRTR\CymcapRTR001e32.dll" (ByVal ConductorTempFile As String, ByVal ResultFile As String, ByVal ErrorFile As String) As UInt16
    Public Declare Function RunEmergencyAnalysis Lib "C:\GARVOVO\CYMCAPRTR\CymcapRTR001e32.dll" (ByVal ConductorTempFile As String, ByVal EmergencyInputFile As String, ByVal ResultFile As String, ByVal ErrorFile As String) As UInt16

End Class
End Namespace
