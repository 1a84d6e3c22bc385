' Holds a shared assembly file name and type name next to a factory method that returns Nothing.
Namespace B1Printer
Public Class B1PrinterFactory
    Private Shared _AssemblyName As String = "BoAddonBiz_Printer.dll"
    Private Shared _TypeName As String = "B1Printer.B1PrintServer"

    Public Shared Function CreateInstance() As IB1PrintInfo


        Return Nothing

    End Function
End Class

End Namespace
