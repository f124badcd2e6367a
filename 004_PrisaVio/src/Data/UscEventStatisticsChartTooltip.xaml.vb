' Declares the tooltip class with no members of its own here.
Namespace Data
	Public Class UscEventStatisticsChartTooltip
	End Class
End Namespace
