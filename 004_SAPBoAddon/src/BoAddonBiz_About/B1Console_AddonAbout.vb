Namespace BoAddonBiz_About
Public Class B1Console_AddonAbout


End Class
End Namespace
