Partial Public Class clsDocMonitor

    ''' <summary>
    ''' Travail du timer : chaque devis affiché dans SAP (fiche 149 avec un document chargé) voit
    ''' sa date LastSeen rafraîchie pour AppName, ce qui le garde ouvert pour GetOpenState tant que
    ''' la fiche reste ouverte.
    ''' </summary>
    Private Shared Sub AutoActu()
        For i As Integer = 0 To SBOapp.Forms.Count - 1
            Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(i)
            If oForm.TypeEx = "149" AndAlso (oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE OrElse oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE) Then
                Dim oDS As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("OQUT")
                WriteUpdate(AppName, CLng(oDS.GetValue("Series", 0)), CLng(oDS.GetValue("DocNum", 0)))
            End If
        Next
    End Sub

End Class
