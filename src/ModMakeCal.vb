' Declares tapiRequestMakeCall from cellcore.dll, the TAPI request to dial an address.
Option Strict Off
Option Explicit On
Module ModMakeCal
	Declare Function tapiRequestMakeCall Lib "cellcore.dll" (ByVal sAddr As String, ByVal lpszAppName As String, ByVal lpszCalledParty As String, ByVal lpszComment As String) As Integer
	
	
End Module
