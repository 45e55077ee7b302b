''' <summary>
''' Pairs a User and Day with a DailyEnum value and worked minutes.
''' </summary>
Public Class UserDaily
	Public Property Day As Date
	Public Property User As User
	Public Property Daily As DailyEnum = DailyEnum.None
	Public Property WorkedMinutes As Double = 0
	Public Enum DailyEnum
		None = 0
		Half = 10
		DoubleHalf = 20
		Full = 30
	End Enum
	''' <summary>
	''' User begins as a new instance, so it isn't Nothing after construction.
	''' </summary>
	Public Sub New()
		Me.User = New User()
	End Sub
End Class
