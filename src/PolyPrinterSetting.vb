Imports System.Drawing.Printing

<Serializable>
Public Class PolyPrinterSetting
    Private ReadOnly Settings As PrinterSettings

    Public Sub New(Settings As PrinterSettings)
        Me.Settings = Settings
    End Sub

    Public Function GetPrinterSettings() As PrinterSettings
        Return Settings
    End Function
End Class
