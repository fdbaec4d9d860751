Namespace SmartOcrSdk

	' The engine's functions are declared once, in the C# library; DemoForm imports them from here.
	Public Class SmartOcrSdkExports
		Inherits Global.SmartOcrSdk.SmartOcrSdkExports
	End Class

End Namespace
