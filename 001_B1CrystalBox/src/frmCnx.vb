Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports IXVINOR_GeneralServiceSettings

''' <summary>
''' Paramétrage des connexions : le catalogue des bases SAP Business One que les exports
''' utilisent (table "Cnx", ligne Code = 1, colonne GeneralSettings en XML).
''' </summary>
Public Class frmCnx

    Private oSettings As clsGeneralSetting
    Private oCourante As clsGeneralSetting.DataBaseSettings = Nothing

    Private Sub frmCnx_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each t As SAPbobsCOM.BoDataServerTypes In [Enum].GetValues(GetType(SAPbobsCOM.BoDataServerTypes))
            cbPType.Items.Add(LorriNo.SBOTools.ServerType2Str(t))
        Next
        cbSType.Items.AddRange({"HANA", "MSSQL"})
        Try
            oSettings = GetGeneralSetting()
        Catch ex As Exception
            ' Pas encore de ligne "Cnx" : le catalogue part vide.
            oSettings = New clsGeneralSetting
        End Try
        For index As Integer = 0 To oSettings.DBCount - 1
            lbCnx.Items.Add(oSettings.DBItem(index).name)
        Next
        If lbCnx.Items.Count > 0 Then lbCnx.SelectedIndex = 0
    End Sub

    Private Sub lbCnx_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbCnx.SelectedIndexChanged
        LireChamps()
        oCourante = Nothing
        If lbCnx.SelectedIndex < 0 Then Exit Sub
        oCourante = oSettings.DBItem(lbCnx.SelectedIndex)
        With oCourante
            tName.Text = .name
            cbPType.Text = .P_SERVEUR_Type
            tPServer.Text = .P_SERVEUR_Name
            tPDB.Text = .P_SERVEUR_DB
            cPAuthWin.Checked = .P_SERVEUR_AuthWin
            tPLogin.Text = .P_SERVEUR_Login
            tPPass.Text = .P_SERVEUR_Pass
            tSBOUser.Text = .P_SBO_User
            tSBOPass.Text = .P_SBO_Pass
            cSActivated.Checked = .S_SERVEUR_Activated
            cbSType.Text = .S_SERVEUR_Type
            tSServer.Text = .S_SERVEUR_Name
            cSAuthWin.Checked = .S_SERVEUR_AuthWin
            tSLogin.Text = .S_SERVEUR_Login
            tSPass.Text = .S_SERVEUR_Pass
        End With
    End Sub

    ''' <summary>Reporte les zones dans la connexion affichée.</summary>
    Private Sub LireChamps()
        If oCourante Is Nothing Then Exit Sub
        With oCourante
            .name = tName.Text
            .P_SERVEUR_Type = cbPType.Text
            .P_SERVEUR_Name = tPServer.Text
            .P_SERVEUR_DB = tPDB.Text
            .P_SERVEUR_AuthWin = cPAuthWin.Checked
            .P_SERVEUR_Login = tPLogin.Text
            .P_SERVEUR_Pass = tPPass.Text
            .P_SBO_User = tSBOUser.Text
            .P_SBO_Pass = tSBOPass.Text
            .S_SERVEUR_Activated = cSActivated.Checked
            .S_SERVEUR_Type = cbSType.Text
            .S_SERVEUR_Name = tSServer.Text
            .S_SERVEUR_AuthWin = cSAuthWin.Checked
            .S_SERVEUR_Login = tSLogin.Text
            .S_SERVEUR_Pass = tSPass.Text
        End With
        lbCnx.Items(oSettings.DataBases.IndexOf(oCourante)) = oCourante.name
    End Sub

    Private Sub bAjouter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAjouter.Click
        oSettings.DataBases.Add(New clsGeneralSetting.DataBaseSettings With {.name = "Nouvelle connexion", .P_SERVEUR_Type = "HANADB", .S_SERVEUR_Type = "HANA"})
        lbCnx.Items.Add("Nouvelle connexion")
        lbCnx.SelectedIndex = lbCnx.Items.Count - 1
    End Sub

    Private Sub bSupprimer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSupprimer.Click
        If lbCnx.SelectedIndex < 0 Then Exit Sub
        Dim index As Integer = lbCnx.SelectedIndex
        oCourante = Nothing
        oSettings.DataBases.RemoveAt(index)
        lbCnx.Items.RemoveAt(index)
        If lbCnx.Items.Count > 0 Then lbCnx.SelectedIndex = 0
    End Sub

    Private Sub bOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOk.Click
        Try
            LireChamps()

            ' Le catalogue est la ligne Code = 1 : mise à jour si elle existe, sinon création.
            Dim cmd As New ADODB.Command
            cmd.ActiveConnection = AdocnParams
            If IXVINOR_ClassLib.ADOTools.QueryToDataTable("SELECT ""Code"" FROM ""Cnx"" WHERE ""Code"" = 1", AdocnParams, "").Rows.Count = 0 Then
                cmd.CommandText = "INSERT INTO ""Cnx""(""Code"", ""GeneralSettings"") VALUES(1, ?)"
            Else
                cmd.CommandText = "UPDATE ""Cnx"" SET ""GeneralSettings"" = ? WHERE ""Code"" = 1"
            End If
            cmd.Parameters.Append(cmd.CreateParameter("GeneralSettings", ADODB.DataTypeEnum.adLongVarWChar, ADODB.ParameterDirectionEnum.adParamInput, -1, oSettings.ToXML()))
            cmd.Execute()

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Paramétrage des connexions : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
