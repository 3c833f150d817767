Imports IXVINOR_ClassLib
Imports B1CrystalBox_Viewer

''' <summary>
''' Démarrage d'une exécution de B1-CrystalBox : prépare le moteur pour le mode d'exécution puis,
''' si une ligne de commande est donnée, l'exécute (impression, export ou prévisualisation).
''' </summary>
Public Class modMaster

    Public Enum enRetourMain
        OK
        ''' <summary>La commande a été exécutée avec une erreur (texte dans CrystalBox_Viewer.LastErrorString)</summary>
        ExecutionError
        ''' <summary>Le moteur ne peut pas démarrer (pas de runtime Crystal)</summary>
        CriticalError
    End Enum

    ''' <summary>Vrai dès que main a préparé le moteur</summary>
    Public Shared Initialized As Boolean = False
    Public Shared RunMode As CrystalBox_Viewer.enRunMode = CrystalBox_Viewer.enRunMode.modeStandalone

    Public Shared Function main(ByVal pCommandLine As String, ByVal pRunMode As CrystalBox_Viewer.enRunMode) As enRetourMain
        RunMode = pRunMode
        Try
            CrystalBox_Viewer.Init(pRunMode, False)
            ' ReportDef throws when no Crystal runtime is installed.
            Dim oCrystal As IXVINOR_CrystalInterface.ICrystalDefinition = B1CrystalBox_Tools.ReportDef
            Initialized = True
        Catch ex As Exception
            AddLog("main : " & ex.Message, 1)
            If pRunMode <> CrystalBox_Viewer.enRunMode.Silent Then MsgBox(ex.Message, MsgBoxStyle.Critical, B1CrystalBox_Tools.AppName)
            Return enRetourMain.CriticalError
        End Try

        If pCommandLine = "" Then Return enRetourMain.OK

        ' A printer in the command prints it, an export file or a recipient exports it, anything
        ' else opens the report on screen.
        Dim cmd As CrystalBox_Viewer.clsCommand = CrystalBox_Viewer.ParseCommand(pCommandLine)
        Dim statut As CrystalBox_Viewer.enExportStatut
        If cmd.PrintTo <> "" Then
            statut = CrystalBox_Viewer.DoPrint(pCommandLine, pRunMode = CrystalBox_Viewer.enRunMode.Silent)
        ElseIf cmd.ExportTo <> "" OrElse cmd.MailTo.Count + cmd.MailCC.Count + cmd.MailCCi.Count > 0 Then
            statut = CrystalBox_Viewer.DoExport(pCommandLine, True, Nothing, Nothing)
        Else
            statut = CrystalBox_Viewer.DoPreview(cmd.ReportFile, pCommandLine)
        End If

        Select Case statut
            Case CrystalBox_Viewer.enExportStatut.FnctOK, CrystalBox_Viewer.enExportStatut.NORowFound
                Return enRetourMain.OK
            Case Else
                AddLog("main : " & CrystalBox_Viewer.LastErrorString, 1)
                If pRunMode <> CrystalBox_Viewer.enRunMode.Silent Then MsgBox(CrystalBox_Viewer.LastErrorString, MsgBoxStyle.Exclamation, B1CrystalBox_Tools.AppName)
                Return enRetourMain.ExecutionError
        End Select
    End Function

    ''' <summary>
    ''' Journal du moteur : un fichier par jour "yyyyMMdd_B1CrystalBox.log" dans le dossier
    ''' temporaire de l'application, une ligne "date - niveau - message" par appel.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pLevel As Integer)
        Dim dirLog As String = IO.Path.Combine(IO.Path.GetTempPath(), B1CrystalBox_Tools.AppName)
        If Not IO.Directory.Exists(dirLog) Then IO.Directory.CreateDirectory(dirLog)
        Dim nomFile As String = IO.Path.Combine(dirLog, Format(Date.Now, "yyyyMMdd") & "_B1CrystalBox.log")
        Objets.FileWrite(nomFile, Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & " - " & pLevel.ToString & " - " & pMessage & vbCrLf, True, False, Nothing)
    End Sub

End Class
