Imports CrystalDecisions.CrystalReports.Engine
Imports IXVINOR_ClassLib

''' <summary>
''' Fenêtre de prévisualisation d'un rapport, avec son impression
''' </summary>
''' <remarks></remarks>
Public Class frmCRWViewer

    Public AppName As String = ""
    ''' <summary>Nombre d'exemplaires imprimés depuis la prévisualisation</summary>
    Public QuantiteCopie As Integer = 1
    Public report As ReportDocument

    Private Sub frmCRWViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'restauration de la taille de la fenêtre pour l'application
        If AppName <> "" Then
            Width = CInt(Objets.GlobalGetSetting(AppName, "FormsSettings", Name & ".Width", Width, Nothing))
            Height = CInt(Objets.GlobalGetSetting(AppName, "FormsSettings", Name & ".Height", Height, Nothing))
        End If
        crViewer.ReportSource = report
    End Sub

    Private Sub frmCRWViewer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If AppName <> "" AndAlso WindowState = FormWindowState.Normal Then
            Objets.GlobalSaveSetting(AppName, "FormsSettings", Name & ".Width", Width, Nothing)
            Objets.GlobalSaveSetting(AppName, "FormsSettings", Name & ".Height", Height, Nothing)
        End If
    End Sub

    Private Sub tsbImprimer_Click(sender As Object, e As EventArgs) Handles tsbImprimer.Click
        AskForPrint(report.PrintOptions.PrinterName)
    End Sub

    ''' <summary>
    ''' Demande la confirmation de l'impression avant de l'envoyer à l'imprimante
    ''' </summary>
    ''' <param name="pPrinterName">"" pour l'imprimante par défaut</param>
    ''' <remarks></remarks>
    Public Sub AskForPrint(pPrinterName As String)
        If MsgBox("Imprimer """ & Text & """ en " & QuantiteCopie & " exemplaire(s) sur l'imprimante " & IIf(pPrinterName = "", "par défaut", """" & pPrinterName & """") & " ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            PrintToPrinter(pPrinterName, QuantiteCopie, False)
        End If
    End Sub

    ''' <summary>
    ''' Impression du rapport
    ''' </summary>
    ''' <param name="pPrinterName">"" pour l'imprimante par défaut</param>
    ''' <param name="pNbCopy"></param>
    ''' <param name="pSilentMode">En mode silencieux l'erreur est renvoyée à l'appelant, sinon elle est affichée</param>
    ''' <remarks></remarks>
    Public Sub PrintToPrinter(pPrinterName As String, pNbCopy As Integer, pSilentMode As Boolean)
        Try
            report.PrintOptions.PrinterName = pPrinterName
            report.PrintToPrinter(pNbCopy, True, 0, 0)
        Catch ex As Exception
            If pSilentMode Then Throw
            MsgBox("Erreur lors de l'impression : " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

End Class
