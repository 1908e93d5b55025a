''' <summary>
''' Returns a new random GUID as hyphenated text, for unique names.
''' </summary>
Public Class UniqueGUID
	Public Shared Function myGUID() As String
		Return Guid.NewGuid().ToString()
	End Function
End Class
