Imports IXVINOR_ClassLib

''' <summary>
''' Connexion au serveur de la base de paramétrage (IXVINOR_CrystalParams). Avec
''' LoadAndSaveParams, la fenêtre lit et enregistre les réglages "Planification" que lit
''' GetAdocnParams (SQLServer, ServerType, SQLShared, SQLLogin, SQLPass chiffré avec K) ; sinon
''' l'appelant remplit et relit lui-même les champs. CloseOK dit si elle a été validée.
''' </summary>
Public Class frmPlanifCnxSQL

    Public LoadAndSaveParams As Boolean = True
    Public CloseOK As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' The server types are those of the DI API without their "dst_" prefix (MSSQL, HANADB...),
        ' the names Str2ServerType reads back. They are listed here so that a caller can set
        ' cbServerType.Text before the window is shown.
        For Each sType As String In [Enum].GetNames(GetType(SAPbobsCOM.BoDataServerTypes))
            cbServerType.Items.Add(sType.Substring(4))
        Next
    End Sub

    Private Sub frmPlanifCnxSQL_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If LoadAndSaveParams Then
            tServerName.Text = CStr(Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLServer", "", Nothing))
            cbServerType.Text = CStr(Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "ServerType", "MSSQL", Nothing))
            cbCnxSec.Checked = CBool(Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLShared", False, Nothing))
            tbLog.Text = CStr(Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLLogin", "sa", Nothing))
            tbPass.Text = Objets.StrDecrypt(CStr(Objets.GlobalGetSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLPass", Objets.StrCrypt("", B1CrystalBox_Tools.K), Nothing)), B1CrystalBox_Tools.K, False)
        End If
    End Sub

    Private Sub bOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOK.Click
        If tServerName.Text = "" OrElse cbServerType.Text = "" Then
            MsgBox("Veuillez saisir le serveur et son type !", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        Try
            If LoadAndSaveParams Then
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLServer", tServerName.Text, Nothing)
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, "Planification", "ServerType", cbServerType.Text, Nothing)
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLShared", cbCnxSec.Checked, Nothing)
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLLogin", tbLog.Text, Nothing)
                Objets.GlobalSaveSetting(B1CrystalBox_Tools.AppName, "Planification", "SQLPass", Objets.StrCrypt(tbPass.Text, B1CrystalBox_Tools.K), Nothing)
            End If
            CloseOK = True
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox("Erreur lors de l'enregistrement de la connexion : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

End Class
