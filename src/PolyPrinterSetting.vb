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

''' <summary>
''' Binder of the BinaryFormatter that reads PRINTER_SETTINGS: it admits the types a
''' PolyPrinterSetting holds and refuses any other, so no other type is made from those bytes.
''' </summary>
Public Class PolyPrinterSettingBinder
    Inherits Runtime.Serialization.SerializationBinder

    Public Overrides Function BindToType(AssemblyName As String, TypeName As String) As Type
        For Each T As Type In {GetType(PolyPrinterSetting), GetType(Duplex)}
            If TypeName = T.FullName Then Return T
        Next
        Throw New Runtime.Serialization.SerializationException("PRINTER_SETTINGS: type refusé " & TypeName)
    End Function
End Class
