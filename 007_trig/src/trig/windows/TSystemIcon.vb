' Standard system icons; Undefined selects none.
Namespace trig.windows
Public Enum TSystemIcon
	Undefined
	[Error]
	Application
	Asterisk
	Exclamation
	Hand
	Information
	Question
	Warning
	WinLogo
End Enum
End Namespace
