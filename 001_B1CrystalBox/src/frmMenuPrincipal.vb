''APIS
Imports ADODB
Imports B1_CrystalBox_Tools
Imports B1_CrystalBox_Tools.modMaster
Imports B1_CrystalBox_Tools.B1CrystalBox_Tools
Imports IXVINOR_ClassLib.Objets
Imports LorriNo
Imports B1CrystalBox_Viewer.CrystalBox_Viewer
Imports B1CrystalBox_Viewer

''' <summary>
''' Main menu form of the B1-CrystalBox tool. On Load it hides itself and initializes the tools and
''' the parameters database, then runs modMaster.main in standalone mode, and only shows itself when
''' that returns OK. Its buttons open the planning, parameters, about and guide dialogs, or preview
''' a chosen .rpt report. SMTP settings from the parameters dialog are written to the ParamsSMTP
''' table. When a preview ends while the form is still hidden from the taskbar, the whole process
''' ends.
''' </summary>
Public Class frmMenuPrincipal

    ''Déclations
    Dim WithEvents modmasterForEvent As New B1CrystalBox_Viewer.CrystalBox_Viewer
    ' Mono raises Load again each time ShowIcon / ShowInTaskbar recreate the window during Load.
    Dim bLoaded As Boolean = False


    Private Sub bPlanifier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bPlanifier.Click
        Dim frmModal As Form
        frmModal = New frmPlanif
        frmModal.ShowDialog()

    End Sub

    ''' <summary>
    ''' The parameters dialog is shown first, then the connection is fetched; if AdocnParams throws,
    ''' nothing is saved and the user is told to create the database from the planning tool.
    ''' </summary>
    Private Sub bParametres_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bParametres.Click
        Dim ParamsSMTP As CrystalBox_Viewer.clsParams

        ParamsSMTP = frmParams.ShowFrmParams()

        Dim cn As Connection
        Try
            cn = AdocnParams
        Catch ex As Exception
            MsgBox("La sauvegarde n'a pas pu se faire dans la base de données IXVINOR_CrystalParams car elle n'existe pas !" + vbCrLf + "Veuillez ouvrir l'outil de planification afin de créer la base de données.", vbInformation)
            Exit Sub
        End Try

        Try
            Dim oRS As Recordset = New RecordsetClass
            Dim sSQL As String
            ' Counting rows decides between update and insert: a count of 0 inserts a new row, and
            ' a count of 3 only updates the row whose Code is 1.
            oRS.Open("SELECT COUNT( ""Code"") AS ""Code"" FROM ""ParamsSMTP""", cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
            sSQL = ""
            If (CType(oRS.Fields("Code").Value(), Integer) >= 1) Then
                sSQL = "UPDATE ""ParamsSMTP"" SET "
                sSQL += """Server"" = '" & StrClean(ParamsSMTP.Mail_ServeurSMTP) & "', "
                ' Booleans are written as the literals 1 or 0 through IIf.
                sSQL += """UseSSL"" = " & IIf(ParamsSMTP.Mail_UseSSL, "1", "0") & ", "
                sSQL += """Auth"" = " & IIf(ParamsSMTP.Mail_AuthSMTP, "1", "0") & ", "
                sSQL += """Login"" = '" & StrClean(ParamsSMTP.Mail_LoginSMTP) & "', "
                ' The password goes through StrCrypt with key K before StrClean, so the table
                ' holds the StrCrypt result, not the typed text.
                sSQL += """Password"" = '" & StrClean(StrCrypt(ParamsSMTP.Mail_PasswordSMTP(), B1CrystalBox_Tools.K)) & "', "
                sSQL += """Sender"" = '" & StrClean(ParamsSMTP.Mail_Expediteur) & "'"
                sSQL += " WHERE ""Code"" = 1"

            Else
                sSQL = "INSERT INTO ""ParamsSMTP""(""Server"", ""UseSSL"", ""Auth"", ""Login"", ""Password"", ""Sender"") " + _
                       "VALUES('" & StrClean(ParamsSMTP.Mail_ServeurSMTP) & "', " & IIf(ParamsSMTP.Mail_UseSSL, "1", "0") & ", " & IIf(ParamsSMTP.Mail_AuthSMTP, "1", "0") & ", '" & StrClean(ParamsSMTP.Mail_LoginSMTP) & "', '" & StrClean(StrCrypt(ParamsSMTP.Mail_PasswordSMTP(), B1CrystalBox_Tools.K)) & "', '" & StrClean(ParamsSMTP.Mail_Expediteur) & "')"
            End If
            ' The count recordset must be closed before the same object runs the UPDATE or INSERT.
            oRS.Close()
            oRS.Open(sSQL, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic)
        Catch ex As Exception
            ' Any error from the query or the write is only shown to the user; it is not retried.
            MsgBox(ex.Message, vbInformation)
        End Try

    End Sub


    Private Sub bOuvrir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOuvrir.Click
        OpenFileDialog1.Filter = "Rapports (*.rpt)|*.rpt|Tous (*.*)|*.*"
        ' The last folder and file come from settings under "B1-CrystalBox"/"Last" and default to
        ' empty.
        OpenFileDialog1.InitialDirectory = CStr(GlobalGetSetting("B1-CrystalBox", "Last", "InitialDirectory", "", Nothing))
        OpenFileDialog1.FileName = CStr(GlobalGetSetting("B1-CrystalBox", "Last", "FileName", "", Nothing))

        Dim retour As DialogResult
        retour = OpenFileDialog1.ShowDialog()
        If retour = Windows.Forms.DialogResult.OK Then
            If OpenFileDialog1.FileName <> "" Then
                ' Settings are saved only after OK with a non-empty name, so cancelling keeps the
                ' previous folder and file.
                GlobalSaveSetting("B1-CrystalBox", "Last", "InitialDirectory", System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName), Nothing)
                GlobalSaveSetting("B1-CrystalBox", "Last", "FileName", OpenFileDialog1.FileName, Nothing)
                ' Affichage du rapport
                CrystalBox_Viewer.Init(CrystalBox_Viewer.enRunMode.modePreview, False)
                Dim iStatutDoPreview As enExportStatut
                iStatutDoPreview = DoPreview(OpenFileDialog1.FileName, "")
                If iStatutDoPreview = enExportStatut.WarningError Then
                    MsgBox(LastErrorString)
                End If
            End If
        End If
    End Sub

    Private Sub bAPropos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bAPropos.Click
        Dim frmModal As Form
        frmModal = New frmAPropos
        frmModal.ShowDialog()

    End Sub

    Private Sub bGuide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bGuide.Click
        Dim frmModal As Form
        frmModal = New B1CrystalBox_Viewer.frmGuide
        frmModal.ShowDialog()

    End Sub


    Private Sub frmMenuPrincipal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If bLoaded Then Exit Sub
        bLoaded = True
        LicenseLib.AppName = "B1-CrystalBox"
        ' The form stays hidden, with no icon or taskbar entry, unless main returns OK, including
        ' when modMaster is already initialized.
        Me.Visible = False
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        B1CrystalBox_Tools.Init()
        ' When no parameters connection is returned, the form closes before modMaster.main runs.
        If B1CrystalBox_Tools.ConnectDBParams() Is Nothing Then
            Me.Close()
            Exit Sub
        End If
        If modMaster.Initialized = False Then
            Select Case modMaster.main("", CrystalBox_Viewer.enRunMode.modeStandalone)
                Case enRetourMain.OK
                    Me.Visible = True
                    Me.ShowIcon = True
                    Me.ShowInTaskbar = True
                Case enRetourMain.CriticalError
                    End
            End Select
        End If
    End Sub

    Private Sub bFermer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFermer.Click
        Me.Close()
    End Sub

    Private Sub modmasterForEvent_evtfrmCRVClosed() Handles modmasterForEvent.Preview_Ended
        ' ShowInTaskbar is still False only if Load never reached the OK case, so the preview was
        ' the only window and ending it ends the process; a visible menu stays open.
        If Me.ShowInTaskbar = False Then
            End
        End If
    End Sub

End Class
