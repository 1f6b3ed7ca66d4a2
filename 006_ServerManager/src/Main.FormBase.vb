Partial Public Class Main
	Inherits Form


End Class
