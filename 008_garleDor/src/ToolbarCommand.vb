''' <summary>
''' Relays toolbar commands. DoCommand raises OnDoCommand with the chosen Commands value, so one
''' listener can handle every button.
''' </summary>
<Serializable()>
Public NotInheritable Class ToolbarCommand

#Region "Enumerations"

	Public Enum Commands
		StartPage = 0
		NewLayOut
		OpenLayOut
		SaveLayOut
		ResetPracticeOrders
		ExitProgram
		SettingsPreferences
		ToggleRobotSystem
		ReportingAnalysisHome
	End Enum


#End Region


	Public Event OnDoCommand(ByVal e As Commands)

	Public Sub DoCommand(ByVal e As Commands)
		RaiseEvent OnDoCommand(e)
	End Sub

End Class
