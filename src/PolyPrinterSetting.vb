Imports System.Drawing.Printing

''' <summary>
''' Printer settings kept in PRINTER_SETTINGS (BinaryFormatter): the values are held, and
''' GetPrinterSettings makes the PrinterSettings from them again.
''' </summary>
<Serializable>
Public Class PolyPrinterSetting
    Private ReadOnly PrinterName As String
    Private ReadOnly Copies As Short
    Private ReadOnly Collate As Boolean
    Private ReadOnly Duplex As Duplex
    Private ReadOnly Landscape As Boolean

    Public Sub New(Settings As PrinterSettings)
        PrinterName = Settings.PrinterName
        Copies = Settings.Copies
        Collate = Settings.Collate
        Duplex = Settings.Duplex
        Landscape = Settings.DefaultPageSettings.Landscape
    End Sub

    Public Function GetPrinterSettings() As PrinterSettings
        Dim Ps As New PrinterSettings With {.PrinterName = PrinterName, .Copies = Copies, .Collate = Collate, .Duplex = Duplex}
        Ps.DefaultPageSettings.Landscape = Landscape
        Return Ps
    End Function
End Class
