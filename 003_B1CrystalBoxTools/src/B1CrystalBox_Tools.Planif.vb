Imports System.Windows.Forms
Imports IXVINOR_ClassLib

Partial Public Class B1CrystalBox_Tools

    ''' <summary>
    ''' Fills the report file list of the task into the "Fichier" column of the sequence grid:
    ''' the CRFiles code is the value and the file name without its folder is shown. pGrid is a
    ''' DataGridView whose column 0 is a combo box column (Windows), or a Grid with a "Fichier"
    ''' column (SAP).
    ''' </summary>
    Public Shared Sub LoadFichiersPlanif(ByVal pTaskCode As String, ByRef pGrid As Object, ByRef cnADO As ADODB.Connection, ByVal pFormManager As enFormManager)
        Try
            Dim rs As ADODB.Recordset = ExecuteWithParams(cnADO, "SELECT ""Code"", ""Name"" FROM ""CRFiles"" WHERE ""TaskCode"" = ?", CInt(pTaskCode))
            Select Case pFormManager
                Case enFormManager.Win
                    Dim dtFiles As New DataTable
                    dtFiles.Columns.Add("Code", GetType(Object))
                    dtFiles.Columns.Add("Name", GetType(String))
                    While Not rs.EOF
                        dtFiles.Rows.Add(rs.Fields("Code").Value, rs.Fields("Name").Value.ToString.Split("\"c).Last)
                        rs.MoveNext()
                    End While
                    Dim cbCol As DataGridViewComboBoxColumn = CType(pGrid, DataGridView).Columns(0)
                    cbCol.DataSource = dtFiles
                    cbCol.DisplayMember = "Name"
                    cbCol.ValueMember = "Code"
                Case enFormManager.SAP
                    Dim _Grd As SAPbouiCOM.Grid = pGrid
                    _Grd.Columns.Item("Fichier").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                    Dim cbCol As SAPbouiCOM.ComboBoxColumn = _Grd.Columns.Item("Fichier")
                    LorriNo.SBOTools.ClearComboBoxColumn(cbCol)
                    While Not rs.EOF
                        cbCol.ValidValues.Add(rs.Fields("Code").Value.ToString, rs.Fields("Name").Value.ToString.Split("\"c).Last)
                        rs.MoveNext()
                    End While
                    cbCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
            End Select
            rs.Close()
        Catch ex As Exception
            Throw New Exception("LoadFichiersPlanif (" & pFormManager.ToString & ") : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the address typed in pTextBox (TextBox, or SAP EditText) to ExternalEmails when it is
    ''' not there yet. For an export (pExportCode > -1) the address also becomes one of its e-mail
    ''' recipients. The input is cleared once added.
    ''' </summary>
    Public Shared Sub AddExternalEmail(ByVal pExportCode As Integer, ByRef pTextBox As Object, ByRef cnADO As ADODB.Connection, ByVal pFormManager As enFormManager)
        Try
            Dim sEmail As String
            If pFormManager = enFormManager.SAP Then
                sEmail = CType(pTextBox, SAPbouiCOM.EditText).Value.Trim
            Else
                sEmail = CType(pTextBox, TextBox).Text.Trim
            End If
            If Not Objets.IsStrEmailValid(sEmail) Then
                Throw New Exception("'" & sEmail & "' n'est pas une adresse email valide !")
            End If

            If ExecuteWithParams(cnADO, "SELECT ""Email"" FROM ""ExternalEmails"" WHERE ""Email"" = ?", sEmail).EOF Then
                ExecuteWithParams(cnADO, "INSERT INTO ""ExternalEmails""(""Email"") VALUES(?)", sEmail)
            End If
            If pExportCode > -1 AndAlso ExecuteWithParams(cnADO, "SELECT ""Code"" FROM ""CRUsers"" WHERE ""CRExportCode"" = ? AND ""UserSAP"" IS NULL AND ""E_Mail"" = ?", pExportCode, sEmail).EOF Then
                ExecuteWithParams(cnADO, "INSERT INTO ""CRUsers""(""CRExportCode"", ""E_Mail"", ""NotifSAP"", ""NotifE_Mail"", ""NotifE_MailCC"", ""NotifE_MailCCi"") VALUES(?, ?, 0, 1, 0, 0)", pExportCode, sEmail)
            End If

            If pFormManager = enFormManager.SAP Then
                CType(pTextBox, SAPbouiCOM.EditText).Value = ""
            Else
                CType(pTextBox, TextBox).Text = ""
            End If
        Catch ex As Exception
            Throw New Exception("AddExternalEmail : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs pSQL with its "?" markers bound in order to pValues (Integer or text).
    ''' </summary>
    Private Shared Function ExecuteWithParams(ByRef cnADO As ADODB.Connection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cnADO
        cmd.CommandText = pSQL
        For Each oValue As Object In pValues
            If TypeOf oValue Is Integer Then
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, oValue))
            Else
                cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 4000, oValue))
            End If
        Next
        Return cmd.Execute()
    End Function

End Class
