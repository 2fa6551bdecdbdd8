' Reads or writes a decimal in the associated order's session dictionary under Session_Name and
' returns it as a key-value output item. Input is validated first, and any exception during access
' becomes an error message instead of propagating.
Imports System.ComponentModel.DataAnnotations

<Serializable()>
Public NotInheritable Class SessionDecimalSolution
	Inherits Addin.TechnicalBase


	Overrides ReadOnly Property AddinInfo As Addin.AddinClassInfo
		Get
			Return New Addin.AddinClassInfo With {.Title = "[i] Session Value Input/Output", .Description = "Reads and Writes session variables at associated order leg level.",
				.UniqueGUID = "CE25C11C-BABA-4381-B3A3-F5B6E463A279", .AddinType = Addin.AddinClassInfo.EnumAddinType.System,
				.ChartsMultipleSeries = False, .ChartType = Addin.AddinClassInfo.EnumChartType.NoCharts, .Version = 1,
				.Released = #05/24/2018#}

		End Get
	End Property

	Public Function GetData(ByVal e As SessionDecimalInput) As Addin.StrategyUtilityOutput

		Dim result As New Addin.StrategyUtilityOutput

		If Not e.IsValid() Then
			result.Errors.Clear()
			result.Errors.Add(e.Errors)
			If Not result.Errors.HasErrors Then result.Errors.Add("Check input")
			Return result
		End If

		Try
			Select Case e.Mode

				Case SessionDecimalInput.EnumMode.Reading
					' A missing key is reported as an error, while a stored value that CDec cannot
					' convert throws and is caught below.
					If e.AssociatedOrderInfo.AssociatedOrder.Session.ContainsKey(e.Session_Name) Then
						Dim lastValue As Decimal = CDec(e.AssociatedOrderInfo.AssociatedOrder.Session.Item(e.Session_Name, Nothing))

						result.Add(New Addin.StrategyUtilityItemKeyValuePair(e.Session_Name, CStr(lastValue)))

					Else
						result.Errors.Add("Session : Not exist or not a decimal " & e.Session_Name)
					End If

				' Adds or overwrites the key, then echoes the written value as text.
				Case SessionDecimalInput.EnumMode.Writing
					e.AssociatedOrderInfo.AssociatedOrder.Session.Item(e.Session_Name, Nothing) = e.Session_Value
					result.Add(New Addin.StrategyUtilityItemKeyValuePair(e.Session_Name, CStr(e.Session_Value)))

			End Select
		Catch ex As Exception
			result.Errors.Add("Session : Error" & ex.Message)
		End Try

		Return result
	End Function

End Class
