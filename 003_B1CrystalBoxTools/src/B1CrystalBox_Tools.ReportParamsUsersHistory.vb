' Fills the grids of a report-export editor: the parameters of the Crystal report behind an
' export, the SAP users with their notification flags, and the export's run history. It also holds
' helpers for reading the selected tree row, showing a message box, and caching DI API
' connections. Each loader takes its grids as Object and casts them by enFormManager, either to
' Windows Forms controls or to SAP B1 UI grids. In SAP mode, stored values are read row by row
' over the ADO connection and folded into one UNION ALL query of literal rows. That query is run
' against AdocnParams into the grid's DataTable, with FROM DUMMY appended when IsHanaParamsCon is
' set. The loaders catch their own errors and show them to the user instead of passing them to the
' caller.
Imports IXVINOR_ClassLib
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.ADOTools
Imports LorriNo.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.Enumerations
Imports B1_CrystalBox_Tools.clsExport
Imports IXVINOR_CrystalInterface
Imports LorriNo

Partial Public Class B1CrystalBox_Tools

#Region "Paramètres rapports"

    ''' <summary>
    ''' Récupère et initialise l'export de code partei avec les informations disponibles en base
    ''' </summary>
    ''' <param name="pExportCode">Code de l'export</param>
    ''' <param name="pGridParams">Grille sur laquelle l'export sera initilaisé</param>
    ''' <param name="pGridSelect">Tree view de sélection du rapport à partir duquel sont récupérés les paramètres</param>
    ''' <param name="cnADO">Connexion ADO courante</param>
    ''' <param name="pFormManager">Objet gestionnaire d'application</param>
    Public Shared Sub LoadRPTParams(ByVal pExportCode As Integer, ByVal pGridParams As Object, ByVal pGridSelect As Object, ByRef cnADO As ADODB.Connection,
                               ByVal pFormManager As enFormManager)


        ' Any failure in either mode ends in a critical MsgBox that carries the stack trace.
        ' Nothing is rethrown, so the caller cannot tell whether the grid was filled.
        Try
            Dim objRecordset As ADODB.Recordset = New ADODB.Recordset
            Dim pDataTable As SBOTools.UI.DataTable

            Select Case pFormManager

                Case enFormManager.Win
                    Dim GridParams As System.Windows.Forms.DataGridView = pGridParams
                    Dim GridSelect As System.Windows.Forms.TreeView = pGridSelect
                    ' The grid is cleared before the node check, so a selected node with no named
                    ' parent leaves the grid empty.
                    GridParams.Rows.Clear()

                    If GridSelect.SelectedNode.Parent IsNot Nothing AndAlso GridSelect.SelectedNode.Parent.Name <> "" Then
                        ' A parent name containing "F" marks the parent as the report node, and
                        ' the code is taken from the parent. Otherwise the selected node's own
                        ' name is used. For example, a parent named "F12" gives the condition Code
                        ' = 12.
                        If GridSelect.SelectedNode.Parent.Name.Contains("F") Then
                            objRecordset.Open("SELECT * FROM ""CRFiles"" f WHERE f.""Code"" = " & GridSelect.SelectedNode.Parent.Name.Replace("F", ""), cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                        Else
                            objRecordset.Open("SELECT * FROM ""CRFiles"" f WHERE f.""Code"" = " & GridSelect.SelectedNode.Name.Replace("F", ""), cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                        End If
                        ' If no CRFiles row matches, reading a field on the empty recordset fails,
                        ' and the outer handler reports it.
                        Dim rptName As String = objRecordset.Fields("Name").Value.ToString

                        Dim rptDef As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport = ReportDef.loadreport(rptName)
                        Try
                            objRecordset.Close()

                            ' Windows mode lists one row per report parameter with an empty value.
                            ' Stored CRParams values are not read in this branch.
                            For Each Item As String In rptDef.Params
                                Dim NewRow = New Object() {Item, ""}
                                GridParams.Rows.Add(NewRow)
                            Next

                            ' The report definition is disposed on both the success and failure
                            ' paths. A failure is rewrapped with its original exception kept as
                            ' the inner exception.
                            rptDef.Dispose()
                        Catch ex As Exception
                            rptDef.Dispose()
                            Throw New Exception("Erreur lors de la récupération des paramètres RPT : " & ex.Message, ex)
                        End Try

                    End If


                Case enFormManager.SAP
                    Dim GridParams As SAPbouiCOM.Grid = pGridParams
                    Dim GridSelect As SAPbouiCOM.Grid = pGridSelect

                    GridParams.DataTable.Rows.Clear()
                    ' The report is found through the export's CRFileCode.
                    Dim strSQLRP As String = "SELECT f.""Name"" FROM ""CRFiles"" f INNER JOIN ""CRExports"" e ON e.""CRFileCode"" = f.""Code"" AND e.""Code"" = " & pExportCode.ToString
                    'Dans le cas de la création ( pas encore de record dans CRExports)
                    If pExportCode = -1 Then
                        ' An export code of -1 means the export has no CRExports row yet. The
                        ' report code is then taken from element [1] of the tree selection, with
                        ' "F" removed.
                        strSQLRP = "SELECT f.""Name"" FROM ""CRFiles"" f WHERE ""Code"" = " & CodesChildrenSelected(GridSelect)(1).Replace("F", "")
                    End If

                    objRecordset.Open(strSQLRP, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    Dim rptName As String
                    Dim rptDef As IXVINOR_CrystalInterface.ICrystalDefinition.ICrystalReport = Nothing
                    ' If reading the name or loading the report fails, this block closes the
                    ' recordset before rethrowing.
                    Try
                        rptName = objRecordset.Fields("Name").Value.ToString
                        rptDef = ReportDef.loadreport(rptName)
                    Catch
                        objRecordset.Close()
                        Throw
                    End Try
                    Try
                        objRecordset.Close()
                        ' strSQLRP is reused here as the accumulator for the UNION ALL grid query.
                        strSQLRP = ""
                        ' Each parameter becomes one SELECT of literals, with single quotes
                        ' doubled. Take parameters A and B, where only B has the stored value x:
                        ' SELECT 'A' AS "Paramètre", CAST('' AS NVARCHAR(4000)) AS "Valeurs" UNION
                        ' ALL SELECT 'B', CAST('x' AS NVARCHAR(4000)).
                        For Each Param As String In rptDef.Params

                            If strSQLRP <> "" Then
                                strSQLRP &= vbCrLf & "UNION ALL" & vbCrLf
                            End If

                            strSQLRP &= "SELECT '" & Replace(Param, "'", "''") & "' AS ""Paramètre"", "

                            ' Only the first matching CRParams row for this export and parameter
                            ' is used.
                            objRecordset.Open("SELECT ""ParamsValues"" FROM ""CRParams"" WHERE ""CRExportCode"" = " & pExportCode.ToString & " AND ""Params"" = '" & Replace(Param, "'", "''") & "'", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                            If objRecordset.EOF Then
                                ' Both branches cast to NVARCHAR(4000), so every UNION ALL row has
                                ' the same type in the Valeurs column.
                                strSQLRP &= "CAST('' AS NVARCHAR(4000))"
                            Else
                                strSQLRP &= "CAST('" & Replace(objRecordset.Fields("ParamsValues").Value.ToString, "'", "''") & "' AS NVARCHAR(4000))"
                            End If

                            ' HANA requires a FROM clause on a SELECT, so its DUMMY table is
                            ' added.
                            strSQLRP &= " AS ""Valeurs""" & IIf(IsHanaParamsCon, " FROM DUMMY ", "")
                            objRecordset.Close()
                        Next

                        rptDef.Dispose()
                    Catch ex As Exception
                        rptDef.Dispose()
                        Throw New Exception("Erreur lors de la récupération des paramètres RPT : " & ex.Message, ex)
                    End Try


                    ' The SBOTools wrapper runs the ADO query and loads the result into the grid's
                    ' own DataTable.
                    pDataTable = New SBOTools.UI.DataTable(GridParams.DataTable)

                    ' When the report has no parameters, the WHERE 1=2 query returns the two named
                    ' columns with no rows. The grid still gets the columns that the next
                    ' statement expects.
                    If strSQLRP = "" Then
                        pDataTable.ExecuteQuery("SELECT '' AS ""Paramètre"", '' AS ""Valeurs"" " & IIf(IsHanaParamsCon, " FROM DUMMY ", "") & " WHERE 1=2", AdocnParams)
                        GridParams.DataTable.Rows.Clear()
                    Else
                        pDataTable.ExecuteQuery(strSQLRP, AdocnParams)
                    End If
                    ' Only Valeurs stays editable, so the parameter names cannot be altered in the
                    ' grid.
                    GridParams.Columns.Item("Paramètre").Editable = False


                Case Else
                    Throw (New Exception("Le type de système de l'application n'est pas défini !"))


            End Select

            objRecordset = Nothing

        Catch ex As Exception
            Dim ErrorMessage As String = "LoadRPTParams (" & pFormManager.ToString & " : " & ex.Message & vbCrLf & ex.StackTrace

            MsgBox(ErrorMessage, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region

    Public Shared Function GridGetRowCollapseLevel(ByRef pGrid As SAPbouiCOM.Grid, Optional ByVal pRow As Integer = -1) As Integer
        ' Delegates directly to SBOTools. A pRow of -1 is passed through unchanged.
        Return SBOTools.UI.Grid.GetRowCollapseLevel(pGrid, pRow)
    End Function

    ''' <summary>
    ''' Récupération des codes enfants de ceux sélectionnés dans le treeview
    ''' </summary>
    ''' <returns>[0] = Code Export  [1] = Code rpt  [2] = Code noeud</returns>
    Public Shared Function CodesChildrenSelected(pTreeView As SAPbouiCOM.Grid) As String()

        ' With no selection, three empty strings are returned. Callers such as LoadRPTParams must
        ' then cope with an empty report code.
        Try
            Dim Codestring() As String = {"", "", ""}
            If pTreeView.Rows.SelectedRows.Count = 0 Then
                Return Codestring
            End If
            ' Only the first row in selection order is considered.
            Dim NodeSelected As Integer = pTreeView.Rows.SelectedRows.Item(0, BoOrderType.ot_SelectionOrder)


            ' The scan moves down from the selected row to the first leaf. Selecting a header row
            ' therefore yields the codes of its first leaf below. If no leaf follows, the empty
            ' strings are returned.
            For LoopNode As Integer = NodeSelected To pTreeView.Rows.Count - 1
                If pTreeView.Rows.IsLeaf(LoopNode) Then
                    'Recherche du noeud export
                    Codestring(0) = pTreeView.DataTable.GetValue(4, pTreeView.GetDataTableRowIndex(LoopNode))
                    'Recherche du noeud rapport
                    Codestring(1) = pTreeView.DataTable.GetValue(5, pTreeView.GetDataTableRowIndex(LoopNode))
                    ' GetDataTableRowIndex maps the displayed row, which may be a collapse header,
                    ' to the row behind it in the DataTable. Columns 4, 5 and 6 hold the codes.
                    Codestring(2) = pTreeView.DataTable.GetValue(6, pTreeView.GetDataTableRowIndex(LoopNode))

                    Return Codestring
                End If


            Next

            Return Codestring

        Catch ex As Exception
            ' Only the message is kept; the original exception is not attached as an inner
            ' exception.
            Throw New Exception("CodesChildrenSelected : " & ex.Message)
        End Try

    End Function


    ''' <summary>
    '''  Retourne le niveau de collapse du edit text d'un export
    ''' </summary>
    Public Shared Function GetLeafOfGridLine(ByRef pGrid As SAPbouiCOM.Grid, ByVal iGridRow As Integer) As Integer
        ' Delegates directly to SBOTools.
        Return SBOTools.UI.Grid.GetLeafOfRow(pGrid, iGridRow)
    End Function

    ''' <summary>
    ''' Retourne la notion d'export : D'abord les info de base, puis les infos des rapports associés
    ''' </summary>
    Public Function GetExport(ByVal pCode As Integer, ByRef cnADO As ADODB.Connection) As DataRow
        Dim dtExport As System.Data.DataTable
        ' The row combines the report file's TaskCode with every CRExports column. Only the first
        ' row is returned, and Nothing is returned when the code matches no export.
        dtExport = QueryToDataTable("SELECT f.""TaskCode"", e.* FROM ""CRFiles"" f INNER JOIN ""CRExports"" e ON e.""CRFileCode"" = f.""Code"" AND e.""Code"" = " & pCode.ToString, cnADO, "")
        If dtExport.Rows.Count = 0 Then
            GetExport = Nothing
        Else
            GetExport = dtExport.Rows(0)
        End If

    End Function

#Region "Utilisateurs"

    ''' <summary>
    ''' Initialisation des listes utilisateurs disponibles dans SAP
    ''' </summary>
    ''' <param name="pExportCode">code de l'export pour lequel la demande est effectuée</param>
    ''' <param name="gUsers">Grille des utilisateurs SAP à affecter en notification</param>
    ''' <param name="cnADO">Connexion ADO utilisée pour le chargement</param>
    ''' <param name="pFormManager">Objet gestionnaire de l'application</param>
    Public Sub LoadUsersSAP(ByVal pExportCode As Integer, ByVal gUsers As Object, ByRef cnADO As ADODB.Connection, ByVal pFormManager As enFormManager, Optional ByVal CnxName As String = Nothing)

        ' Only SAP mode is handled. Any other mode throws and ends in the message box below.
        Try
            Select Case pFormManager
                Case enFormManager.SAP
                    Dim gridusers As SAPbouiCOM.Grid = gUsers
                    gridusers.DataTable.Rows.Clear()


                    ' The DI connection comes from SBOtools.Connect with a fixed argument. When
                    ' that call returns False, the method throws without touching the grid beyond
                    ' clearing it.
                    If SBOtools.Connect("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", False, False) Then
                        Dim rsetUsers As SAPbobsCOM.Recordset
                        rsetUsers = SBOtools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Try
                            ' Every SAP user from OUSR gives one grid row, whether or not it has
                            ' settings for this export.
                            rsetUsers.DoQuery("SELECT ""USER_CODE"", ""E_Mail"" FROM OUSR")

                            Dim strSQL As String = ""
                            Dim rset As New ADODB.Recordset
                            Dim blnFlag As Boolean = False

                            ' Each user adds a literal row holding its code, email and four Y/N
                            ' flags from CRUsers for this export. For example, a user whose
                            ' CRUsers row has only NotifSAP true gets 'Y','N','N','N'. A user with
                            ' no CRUsers row gets all 'N'.
                            Do While Not rsetUsers.EoF()

                                If strSQL <> "" Then
                                    strSQL &= vbCrLf & "UNION ALL" & vbCrLf
                                End If
                                strSQL &= "SELECT '" & Replace(rsetUsers.Fields.Item("USER_CODE").Value.ToString, "'", "''") & "' AS ""Utilisateur"", "
                                strSQL &= "'" & Replace(rsetUsers.Fields.Item("E_Mail").Value.ToString, "'", "''") & "' AS ""Email"", "

                                'Recherche des notifs de l'utilisateur dans la table des informations
                                rset.Open("SELECT ""NotifSAP"", ""NotifE_Mail"", ""NotifE_MailCC"", ""NotifE_MailCCi""  FROM ""CRUsers"" WHERE ""CRExportCode"" = " & pExportCode.ToString & " AND ""UserSAP"" = '" & Replace(rsetUsers.Fields.Item("USER_CODE").Value.ToString, "'", "''") & "'", cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                                If Not rset.EOF Then
                                    blnFlag = CBool(rset.Fields("NotifSAP").Value)
                                    strSQL &= IIf(blnFlag, "'Y'", "'N'") & " AS ""Notif SAP"", "

                                    blnFlag = CBool(rset.Fields("NotifE_Mail").Value.ToString)
                                    strSQL &= IIf(blnFlag, "'Y'", "'N'") & " AS ""Notif Email"","

                                    blnFlag = CBool(rset.Fields("NotifE_MailCC").Value.ToString)
                                    strSQL &= IIf(blnFlag, "'Y'", "'N'") & " AS ""Notif EmailCC"","

                                    blnFlag = CBool(rset.Fields("NotifE_MailCCi").Value.ToString)
                                    strSQL &= IIf(blnFlag, "'Y'", "'N'") & " AS ""Notif EmailCCi"""
                                Else
                                    strSQL &= "'N' AS ""Notif SAP"", 'N' AS ""Notif Email"",'N' AS ""Notif EmailCC"", 'N' AS ""Notif EmailCCi"""
                                End If
                                ' FROM DUMMY is added for HANA, as in LoadRPTParams.
                                strSQL &= IIf(IsHanaParamsCon, " FROM DUMMY ", "")
                                rset.Close()

                                rsetUsers.MoveNext()
                            Loop

                            Dim pDataTable As SBOTools.UI.DataTable = New SBOTools.UI.DataTable(gridusers.DataTable)
                            pDataTable.ExecuteQuery(strSQL, AdocnParams)

                            ' The DI recordset is a COM object and is released explicitly on both
                            ' paths.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsetUsers)
                        Catch ex As Exception
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(rsetUsers)
                            Throw New Exception("LoadUsersSAP : " & ex.Message)
                        End Try
                    Else
                        Throw New Exception("Il n'y a pas de connexion SAP paramétré !")
                    End If

                    ' The column settings come after ExecuteQuery because the columns only exist
                    ' once the query has built them. The 'Y'/'N' literals then show as ticked or
                    ' unticked checkboxes.
                    gridusers.Columns.Item("Utilisateur").Editable = False
                    gridusers.Columns.Item("Email").Editable = False
                    gridusers.Columns.Item("Notif SAP").Type = BoGridColumnType.gct_CheckBox
                    gridusers.Columns.Item("Notif Email").Type = BoGridColumnType.gct_CheckBox
                    gridusers.Columns.Item("Notif EmailCC").Type = BoGridColumnType.gct_CheckBox
                    gridusers.Columns.Item("Notif EmailCCi").Type = BoGridColumnType.gct_CheckBox

                Case Else
                    Throw New Exception("Le type de système de l'application n'est pas défini !")
            End Select

        Catch ex As Exception
            ' Errors go through ShowOKMessageBox with the exQUESTION type, which only matters
            ' outside SAP mode.
            ShowOKMessageBox("initListUsersSAP (" & pFormManager.ToString & " : " & ex.Message & vbCrLf & ex.StackTrace, pFormManager, frmMessageBoxOO.en_TypeMsg.exQUESTION)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Charge l'historique des éxecutions de l'export en fonction du mode B1 / Windows
    ''' </summary>

    Public Shared Sub LoadExportHistoric(ByVal pExportCode As Integer, ByVal gHisto As Object, ByVal pFormManager As enFormManager)

        Try
            ' The history comes from a table function called with the export code. Both modes then
            ' expect the Code, ExportDateTime, ExecutionTime, Details and Commande columns, and a
            ' missing one raises an error that is shown to the user.
            Dim strSQL As String = "SELECT * FROM " & """SYMETIX_B1CB_fnGetHistory""(" & pExportCode.ToString & ")"
            Dim Col1Title As String = "# Log"
            Dim Col2Title As String = "Date de l'export"
            Dim Col3Title As String = "Temps d'execution (s)"
            Select Case pFormManager
                Case enFormManager.SAP
                    Dim gridHisto As SAPbouiCOM.Grid = gHisto
                    Dim pDataTable As SBOTools.UI.DataTable = New SBOTools.UI.DataTable(gridHisto.DataTable)
                    pDataTable.ExecuteQuery(strSQL, AdocnParams)

                    gridHisto.Columns.Item("Code").TitleObject.Caption = Col1Title
                    gridHisto.Columns.Item("ExportDateTime").TitleObject.Caption = Col2Title
                    gridHisto.Columns.Item("ExecutionTime").TitleObject.Caption = Col3Title

                    ' Auto-resize runs first, so the fixed 400 widths set afterwards for the long
                    ' text columns are not overwritten.
                    gridHisto.AutoResizeColumns()

                    gridHisto.Columns.Item("Details").Width = 400
                    gridHisto.Columns.Item("Commande").Width = 400

                Case enFormManager.Win
                    Dim gridHisto As System.Windows.Forms.DataGridView = gHisto
                    ' Windows mode loads a System.Data.DataTable named "History" and binds it. The
                    ' column objects exist only after DataSource is set, so captions and sizes are
                    ' applied afterwards.
                    Dim pDataTable As System.Data.DataTable = QueryToDataTable(strSQL, AdocnParams, "History")

                    gridHisto.DataSource = pDataTable
                    gridHisto.Columns("Code").HeaderText = Col1Title
                    gridHisto.Columns("Code").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

                    gridHisto.Columns("ExportDateTime").HeaderText = Col2Title
                    gridHisto.Columns("ExportDateTime").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

                    gridHisto.Columns("ExecutionTime").HeaderText = Col3Title
                    gridHisto.Columns("ExecutionTime").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells

                    gridHisto.Columns("Details").Width = 400
                    gridHisto.Columns("Details").Resizable = DataGridViewTriState.True
                    gridHisto.Columns("Commande").Width = 400
                    gridHisto.Columns("Commande").Resizable = DataGridViewTriState.True

                Case Else
                    Throw (New Exception("Le type de système de l'application n'est pas défini !"))
            End Select

        Catch ex As Exception
            ShowOKMessageBox("LoadExportHistoric(" & pFormManager.ToString & ") : " & ex.Message & vbCrLf & ex.StackTrace, pFormManager, frmMessageBoxOO.en_TypeMsg.exQUESTION)
        End Try

    End Sub

    ''' <summary>
    ''' Initialise la boucle d'erreur d'un export
    ''' </summary>
    Public Shared Sub InitErrorsLoop(ByVal pExportCode As Integer, ByVal pFormManager As enFormManager)
        Try
            ' A silent-mode clsExport is built for the code, and its error counter is reset with
            ' the Init mode. The confirmation appears only if both steps succeed, and any failure
            ' is shown rather than thrown.
            Dim objExport As clsExport = New clsExport(pExportCode.ToString, AdocnParams, enExecMode.exSilent)
            objExport.SetErrorsCounter(en_SetErrorsCounterMode.Init)
            ShowOKMessageBox("Initilisation de la boucle d'erreur de l'export effectuée.", pFormManager, frmMessageBoxOO.en_TypeMsg.exINFORMATION)
        Catch ex As Exception
            ShowOKMessageBox(ex.Message, pFormManager, frmMessageBoxOO.en_TypeMsg.exQUESTION)
        End Try
    End Sub

    ''' <summary>
    ''' SAP mode shows a single "Ok" button through SBOapp and ignores pType. Every other mode uses
    ''' frmMessageBoxOO with one OK button and the given type. The returned value is whatever the
    ''' chosen box reports.
    ''' </summary>
    Public Shared Function ShowOKMessageBox(pMessage As String, pFormManager As enFormManager, ByVal pType As frmMessageBoxOO.en_TypeMsg) As Int32
        Select Case pFormManager
            Case enFormManager.SAP
                Return SBOapp.MessageBox(pMessage, , "Ok")
            Case Else
                Return frmMessageBoxOO.ShowMsg(pMessage, 1, "OK", Nothing, Nothing, Nothing, pType)
        End Select

    End Function

    ''' <summary>
    ''' DI Company objects are cached in DICnx by connection name. The SyncLock ensures that
    ''' concurrent calls with the same name build and connect at most one object. The name itself
    ''' must be non-empty.
    ''' </summary>
    Public Shared Function ConnectSBOWithCnxName(CnxName As String, ByRef cnADO As ADODB.Connection) As SAPbobsCOM.Company
        Dim objRecordset = New ADODB.Recordset

        Try
            If Not CnxName = "" Then
                SyncLock DICnx
                    If Not DICnx.ContainsKey(CnxName) Then

                        Dim DI As SAPbobsCOM.Company = GetGeneralSetting().DBItem(CnxName).GetDICompany(Nothing, True)

                        If Not DI.Connected Then
                            ' Connect returns 0 on success. On failure the company is not cached,
                            ' so the next call with the same name tries again.
                            If Not DI.Connect() = 0 Then
                                Throw New Exception(DI.GetLastErrorDescription)
                            End If
                        End If

                        DICnx.Add(CnxName, DI)
                    End If
                    Return DICnx(CnxName)
                End SyncLock
            Else
                Throw New Exception("Le nom de la connexion ne peux pas être vide")
            End If
        Catch ex As Exception
            ' Every failure, including an empty name, is rethrown with the connection name in the
            ' message, and the inner exception is dropped.
            Throw New Exception("Connexion '" & CnxName & "' non établie (" & ex.Message & ")")
        End Try
    End Function

End Class
