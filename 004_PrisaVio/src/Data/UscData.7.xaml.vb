Namespace Data
	Partial Public Class UscData
		Inherits System.Windows.Controls.UserControl
	End Class
End Namespace
