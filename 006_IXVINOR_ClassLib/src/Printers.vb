Imports System.Drawing.Printing

Public Class Printers
    ''' <summary>Noms des imprimantes installées sur le poste.</summary>
    Public Shared Function GetPrintersList() As List(Of String)
        Return PrinterSettings.InstalledPrinters.Cast(Of String).ToList
    End Function
End Class
