Imports SAPbobsCOM
Imports System.Windows.Forms

Partial Public Class SBOTools
    Partial Public Class DI

        Partial Public Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Applies the pending structure changes in a fixed order: user tables from
            ''' ColTablesToCreate, then user fields from ColFieldsToCreate, then user keys from
            ''' ColIndexsToCreate, reading each definition from the tables of ds. Fields and keys
            ''' are created after the tables they belong to. The first failed Add throws and stops
            ''' the run, so items created before it stay in the database.
            ''' </summary>
            Public Sub DoWhatToDo(Optional pUseB1ProgressBar As Boolean = True, Optional pUseB1StatusBar As Boolean = True, Optional pWinFormProgressBar As ProgressBar = Nothing, Optional pWinFormLabel As Label = Nothing)
                Dim MyTable As UserTablesMD
                Dim MyField As UserFieldsMD
                Dim MyKey As UserKeysMD
                Dim DT_OUTB As DataTable
                Dim DT_CUFD As DataTable
                Dim DT_UFD1 As DataTable
                Dim DT_OUKD As DataTable
                Dim DT_UKD1 As DataTable
                Dim dr As DataRow
                Dim drChilds() As DataRow
                Dim TableName As String
                Dim FieldName As String
                Dim IndexName As String
                ' B1 progress and status output is used only when an SBOapp exists and the caller
                ' allows it. Without SBOapp, feedback goes only to the optional WinForms controls.
                Dim UseB1ProgBar As Boolean = Not (SBOapp Is Nothing) AndAlso pUseB1ProgressBar
                Dim UseB1StatBar As Boolean = Not (SBOapp Is Nothing) AndAlso pUseB1StatusBar
                Dim b1bar As SAPbouiCOM.ProgressBar = Nothing
                ' Every table, field and key counts as one step of progress. For example, 2
                ' tables, 5 fields and 1 key give a bar maximum of 8, and the bar advances by one
                ' after each successful Add.
                Dim NbTransactions As Integer = ColTablesToCreate.Count + ColFieldsToCreate.Count + ColIndexsToCreate.Count
                Dim CountTransactions As Integer = 0
                Dim StatusBarText As String
                Dim oldMetadataAutoRefresh As Boolean = False

                ' Metadata auto-refresh is switched off for the whole batch. The Finally block
                ' switches it back on only if it was on before, and it does so even when an
                ' exception occurs.
                If Not (SBOapp Is Nothing) Then
                    oldMetadataAutoRefresh = SBOapp.MetadataAutoRefresh
                    If oldMetadataAutoRefresh Then
                        SBOapp.MetadataAutoRefresh = False
                    End If
                End If

                Try
                    If UseB1ProgBar Then
                        b1bar = SBOapp.StatusBar.CreateProgressBar("Mise à jour de la structure de la base de données...", NbTransactions, False)
                    End If
                    If pWinFormProgressBar IsNot Nothing Then
                        pWinFormProgressBar.Maximum = NbTransactions
                    End If

                    DT_OUTB = ds.Tables("OUTB")
                    For Each CheckTableToCreate As String In ColTablesToCreate
                        StatusBarText = "Création de la table utilisateur " & CheckTableToCreate
                        If UseB1StatBar Then SBOapp.StatusBar.SetText(StatusBarText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If pWinFormLabel IsNot Nothing Then pWinFormLabel.Text = StatusBarText
                        ' Each name must have a matching row in OUTB, because taking element (0)
                        ' of an empty Select result raises an exception before any table object is
                        ' created.
                        dr = DT_OUTB.Select("TableName='" & IXVINOR_ClassLib.Objets.StrClean(CheckTableToCreate, False) & "'")(0)
                        MyTable = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                        MyTable.TableName = CType(dr("TableName"), String)
                        MyTable.TableDescription = CType(dr("Descr"), String)
                        MyTable.TableType = CType(dr("ObjectType"), BoUTBTableType)
                        ' An Archivable value of "Y" gives 1. Any other value gives 0. The result
                        ' is then cast to BoYesNoEnum.
                        MyTable.Archivable = CType(IIf(dr("Archivable") = "Y", 1, 0), BoYesNoEnum)
                        ' The DI Add returns 0 on success. Any other result raises an exception
                        ' that carries the company's last error description, and this ends the
                        ' whole run.
                        If MyTable.Add <> 0 Then
                            Throw New Exception("Impossible de créer la table " & CheckTableToCreate & " : " & SBOcomp.GetLastErrorDescription)
                        End If
                        ' Each DI object is released before the next one is requested, so only one
                        ' metadata object is held at a time.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(MyTable)
                        CountTransactions += 1
                        If UseB1ProgBar Then b1bar.Value = CountTransactions
                        If pWinFormProgressBar IsNot Nothing Then pWinFormProgressBar.Value = CountTransactions
                    Next

                    DT_CUFD = ds.Tables("CUFD")
                    DT_UFD1 = ds.Tables("UFD1")
                    DT_UFD1.DefaultView.Sort = "TableID, FieldID, IndexID"
                    For Each CheckFieldToCreate As String In ColFieldsToCreate
                        StatusBarText = "Création du champ utilisateur " & CheckFieldToCreate
                        If UseB1StatBar Then StatusBarSetText(StatusBarText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If pWinFormLabel IsNot Nothing Then pWinFormLabel.Text = StatusBarText
                        ' Field entries have the form "Table.Field" and are split at the first
                        ' dot. For example, "TAB.FLD" gives TableName "TAB" and FieldName "FLD".
                        ' An entry with no dot makes IndexOf return -1, and Substring(0, -1) then
                        ' throws.
                        TableName = CheckFieldToCreate.Substring(0, CheckFieldToCreate.IndexOf("."))
                        FieldName = CheckFieldToCreate.Substring(CheckFieldToCreate.IndexOf(".") + 1)
                        dr = DT_CUFD.Select("TableID='" & TableName & "' AND AliasID='" & FieldName & "'")(0)
                        MyField = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                        MyField.TableName = CType(dr("TableID"), String)
                        MyField.Name = CType(dr("AliasID"), String)
                        MyField.Description = CType(dr("Descr"), String)
                        ' Only the letters A, D, B, M and N are mapped. Any other TypeID leaves
                        ' Type at whatever value the new DI object already has.
                        Select Case dr("TypeID")
                            Case "A"
                                MyField.Type = BoFieldTypes.db_Alpha
                            Case "D"
                                MyField.Type = BoFieldTypes.db_Date
                            Case "B"
                                MyField.Type = BoFieldTypes.db_Float
                            Case "M"
                                MyField.Type = BoFieldTypes.db_Memo
                            Case "N"
                                MyField.Type = BoFieldTypes.db_Numeric
                        End Select
                        ' An empty EditType maps to st_None. An EditType that is not in the list
                        ' leaves SubType unset.
                        Select Case IXVINOR_ClassLib.Objets.GetStr(dr("EditType"), False)
                            Case ""
                                MyField.SubType = BoFldSubTypes.st_None
                            Case "?"
                                MyField.SubType = BoFldSubTypes.st_Address
                            Case "Q"
                                MyField.SubType = BoFldSubTypes.st_Quantity
                            Case "%"
                                MyField.SubType = BoFldSubTypes.st_Percentage
                            Case "I"
                                MyField.SubType = BoFldSubTypes.st_Image
                            Case "B"
                                MyField.SubType = BoFldSubTypes.st_Link
                            Case "M"
                                MyField.SubType = BoFldSubTypes.st_Measurement
                            Case "#"
                                MyField.SubType = BoFldSubTypes.st_Phone
                            Case "P"
                                MyField.SubType = BoFldSubTypes.st_Price
                            Case "T"
                                MyField.SubType = BoFldSubTypes.st_Time
                            Case "R"
                                MyField.SubType = BoFldSubTypes.st_Rate
                            Case "S"
                                MyField.SubType = BoFldSubTypes.st_Sum
                        End Select
                        MyField.Size = CInt(IXVINOR_ClassLib.Objets.GetVal(dr("SizeID"), 0))
                        MyField.EditSize = CInt(IXVINOR_ClassLib.Objets.GetVal(dr("EditSize"), 0))
                        If IXVINOR_ClassLib.Objets.GetStr(dr("Dflt"), False) <> "" Then MyField.DefaultValue = IXVINOR_ClassLib.Objets.GetStr(dr("Dflt"), False)
                        ' Any NotNull value other than "N", including an empty one, makes the
                        ' field mandatory.
                        If IXVINOR_ClassLib.Objets.GetStr(dr("NotNull"), False) <> "N" Then MyField.Mandatory = BoYesNoEnum.tYES
                        If IXVINOR_ClassLib.Objets.GetStr(dr("RTable"), False) <> "" Then MyField.LinkedTable = IXVINOR_ClassLib.Objets.GetStr(dr("RTable"), False)
                        ' The valid values for the field are the UFD1 rows whose TableID and
                        ' FieldID match the CUFD row found above.
                        drChilds = DT_UFD1.Select("TableID='" + dr("TableID") + "' AND FieldID=" + IXVINOR_ClassLib.Objets.GetVal(dr("FieldID"), 0).ToString)
                        ' The ValidValues collection starts with one current line. Each value
                        ' fills that line, and Add() opens a new line only when more values
                        ' follow. With 3 rows the calls are fill, Add, fill, Add, fill, which
                        ' leaves no empty trailing line. With no rows nothing is set.
                        For cpt As Integer = 0 To drChilds.Length - 1
                            MyField.ValidValues.Value = CStr(drChilds(cpt)("FldValue"))
                            MyField.ValidValues.Description = CStr(drChilds(cpt)("Descr"))
                            If cpt < drChilds.Length - 1 Then MyField.ValidValues.Add()
                        Next
                        If MyField.Add <> 0 Then
                            Throw New Exception("Impossible de créer le champ " & CheckFieldToCreate & " : " & SBOcomp.GetLastErrorDescription)
                        End If
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(MyField)
                        CountTransactions += 1
                        If UseB1ProgBar Then b1bar.Value = CountTransactions
                        If pWinFormProgressBar IsNot Nothing Then pWinFormProgressBar.Value = CountTransactions
                    Next

                    DT_OUKD = ds.Tables("OUKD")
                    DT_UKD1 = ds.Tables("UKD1")
                    DT_UKD1.DefaultView.Sort = "TableName, KeyID, SubKeyID"
                    For Each CheckIndexToCreate As String In ColIndexsToCreate
                        StatusBarText = "Création de l'index utilisateur " & CheckIndexToCreate
                        If UseB1StatBar Then StatusBarSetText(StatusBarText, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                        If pWinFormLabel IsNot Nothing Then pWinFormLabel.Text = StatusBarText
                        TableName = CheckIndexToCreate.Substring(0, CheckIndexToCreate.IndexOf("."))
                        IndexName = CheckIndexToCreate.Substring(CheckIndexToCreate.IndexOf(".") + 1)
                        ' Key entries have the form "Table.KeyName" and are split and looked up in
                        ' OUKD in the same way as fields. Both the dot and a matching row are
                        ' required.
                        dr = DT_OUKD.Select("TableName='" & TableName & "' AND KeyName='" & IndexName & "'")(0)
                        MyKey = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserKeys)
                        ' The table name comes from the split entry and is upper-cased, not taken
                        ' from the OUKD row.
                        MyKey.TableName = TableName.ToUpper
                        MyKey.KeyName = IndexName
                        MyKey.Unique = CType(IIf(dr("UniqueKey") = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO), BoYesNoEnum)
                        ' The key's columns are the UKD1 rows that share its TableName and KeyID.
                        ' They are added with the same fill-then-Add pattern as valid values, so
                        ' no empty element is left at the end.
                        drChilds = DT_UKD1.Select("TableName='" + dr("TableName") + "' AND KeyID=" + IXVINOR_ClassLib.Objets.GetVal(dr("KeyID"), 0).ToString)
                        For cpt As Integer = 0 To drChilds.Length - 1
                            MyKey.Elements.ColumnAlias = CStr(drChilds(cpt)("ColAlias"))
                            If cpt < drChilds.Length - 1 Then MyKey.Elements.Add()
                        Next
                        If MyKey.Add <> 0 Then
                            Throw New Exception("Impossible de créer l'index " & CheckIndexToCreate & " : " & SBOcomp.GetLastErrorDescription)
                        End If
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(MyKey)
                        CountTransactions += 1
                        If UseB1ProgBar Then b1bar.Value = CountTransactions
                        If pWinFormProgressBar IsNot Nothing Then pWinFormProgressBar.Value = CountTransactions
                    Next

                Finally
                    ' The B1 progress bar is stopped and released whether the run succeeds or
                    ' throws.
                    If b1bar IsNot Nothing Then
                        b1bar.Stop()
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(b1bar)
                    End If

                    If Not (SBOapp Is Nothing) Then
                        If oldMetadataAutoRefresh Then
                            SBOapp.MetadataAutoRefresh = oldMetadataAutoRefresh
                        End If
                    End If
                End Try

            End Sub

            ''' <summary>
            ''' Adds an off-screen marker form and turns metadata auto-refresh back on, then polls
            ''' every 333 ms until the marker form no longer exists. The status text links the end
            ''' of the wait to the user answering SAP's request to close all windows. There is no
            ''' timeout, and SBOapp must be set.
            ''' </summary>
            Public Sub WaitForB1Notif()
                Dim sp() As String = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}
                Dim pos As Integer = 0
                AddLog("Attente de la notification par SAP de la prise en compte de ces modifications.", 4)

                Dim frmTemoin As SAPbouiCOM.Form = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed, -1)
                ' A position of 8000 by 8000 places the marker form outside the visible area.
                frmTemoin.Top = 8000
                frmTemoin.Left = 8000
                SBOapp.MetadataAutoRefresh = True
                While FormExists("frmTemoin")
                    ' The index is incremented before use, so the spinner starts at frame 1. After
                    ' frame 11 it wraps to 0. The 12 frames at 333 ms each make a cycle of about 4
                    ' seconds.
                    pos += 1
                    If pos > sp.Length - 1 Then
                        pos = 0
                    End If
                    StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & sp(pos), SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    System.Threading.Thread.Sleep(333)
                End While
                StatusBarSetText(My.Application.Info.ProductName & " : Initialisation de la base terminée.", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            End Sub

            ''' <summary>
            ''' Returns True only when SearchWhatToDo reports work and the changes were applied. It
            ''' returns False when SearchWhatToDo finds nothing or the user declines. Exceptions
            ''' from DoWhatToDo reach the caller. A file name, when given, first resets ds and loads
            ''' the definitions from that file.
            ''' </summary>
            Public Function DoCheckInstall(Optional pFileName As String = "", Optional pAskUserConfirmation As Boolean = True, Optional pWaitForB1Notif As Boolean = True, Optional pUseB1ProgressBar As Boolean = True, Optional pUseB1StatusBar As Boolean = True, Optional pWinFormProgressBar As ProgressBar = Nothing, Optional pWinFormLabel As Label = Nothing) As Boolean
                If pFileName <> "" Then
                    Init_ds()
                    LoadDefs(pFileName)
                End If
                If SearchWhatToDo() Then
                    ' OrElse skips GetUserConfirmation entirely when pAskUserConfirmation is
                    ' False.
                    If Not pAskUserConfirmation OrElse GetUserConfirmation(True) Then
                        DoWhatToDo(pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
                        If pWaitForB1Notif Then WaitForB1Notif()
                        Return True
                    End If
                End If
                Return False
            End Function

        End Class

        Public Class UserTables

            ''' <summary>
            ''' Buffers rows as pairs of a column-list fragment and a values fragment. Flush then
            ''' writes them to the user table "@" + TableName, giving each row sequential numeric
            ''' Code and Name values. The fragments are placed into the SQL text exactly as pushed.
            ''' </summary>
            Public Class InsertManager
                ''' <summary>
                ''' Both dictionaries are keyed 0..n-1 in push order. Row i uses entry i of each
                ''' dictionary.
                ''' </summary>
                Private InsertListColPart As New Dictionary(Of Integer, String)
                Private InsertValuesPart As New Dictionary(Of Integer, String)
                Private TableName As String
                Private CodeFixedSize As Integer = 0
                ''' <summary>
                ''' Queries run through RunQuery_Tb when RunQuery_ADOcnSBO is Nothing, and through
                ''' the ADO connection otherwise. Each Flush overload sets exactly one of the two.
                ''' </summary>
                Private RunQuery_Tb As SAPbobsCOM.Recordset = Nothing
                Private RunQuery_ADOcnSBO As ADODB.Connection = Nothing
                Private RunQuery_ADOTb As New ADODB.Recordset

                Public Sub New(pTableName As String, Optional CodeSizeFixed As Integer = 0)
                    ' Removes quotes, "@" and brackets so that "[@TAB]", """@TAB""" and "TAB" all
                    ' give "TAB". The "@" is added back when the SQL is built.
                    TableName = pTableName.Replace("""", "").Replace("@", "").Replace("[", "").Replace("]", "")
                End Sub

                Public Sub Push(pListColPart As String, pValuePart As String)
                    ' The current count becomes the key for both parts, which keeps the two
                    ' dictionaries aligned.
                    Dim cpt As Integer = InsertListColPart.Count()
                    InsertListColPart.Add(cpt, pListColPart)
                    InsertValuesPart.Add(cpt, pValuePart)
                End Sub

                ''' <summary>
                ''' Performs a plain text replacement in every pending values fragment. It does not
                ''' change the column lists.
                ''' </summary>
                Public Sub ReplaceInValues(pSearch As String, pReplace As String)
                    For cpt As Integer = 0 To InsertValuesPart.Count - 1
                        InsertValuesPart.Item(cpt) = InsertValuesPart.Item(cpt).Replace(pSearch, pReplace)
                    Next
                End Sub

                ''' <summary>
                ''' Logs the SQL at level 5. In DI mode the recordset is created on first use and
                ''' then reused.
                ''' </summary>
                Private Sub RunQuery(pReqSql As String)
                    AddLog("RunQuery : " & pReqSql, 5)
                    If RunQuery_ADOcnSBO Is Nothing Then
                        If RunQuery_Tb Is Nothing Then
                            RunQuery_Tb = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        End If
                        RunQuery_Tb.DoQuery(pReqSql)
                    Else
                        RunQuery_ADOcnSBO.Execute(pReqSql)
                    End If
                End Sub

                ''' <summary>
                ''' Returns the first column of the first row as a string, or "" when the query
                ''' returns no rows. In ADO mode the shared ADO recordset is closed first if it is
                ''' still open, so it can be reopened.
                ''' </summary>
                Private Function GetSelect(pReqSql As String) As String
                    If RunQuery_ADOcnSBO Is Nothing Then
                        If RunQuery_Tb Is Nothing Then
                            RunQuery_Tb = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        End If
                        RunQuery_Tb.DoQuery(pReqSql)
                        If RunQuery_Tb.EoF Then
                            Return ""
                        Else
                            Return CStr(RunQuery_Tb.Fields.Item(0).Value)
                        End If
                    Else
                        If RunQuery_ADOTb.State <> ADODB.ObjectStateEnum.adStateClosed Then RunQuery_ADOTb.Close()
                        RunQuery_ADOTb.Open(pReqSql, RunQuery_ADOcnSBO)
                        If RunQuery_ADOTb.EOF Then
                            Return ""
                        Else
                            Return CStr(RunQuery_ADOTb.Fields(0).Value)
                        End If
                    End If
                End Function

                Private Sub RunQueries()
                    ' When IsB1HVersion is True, the rows are inserted one statement at a time
                    ' after reading MAX(Code) + 1. For example, if the highest Code is 41, three
                    ' rows get Code and Name values of 42, 43 and 44. Otherwise a single batch
                    ' built by FlushToReqSql is sent.
                    If IsB1HVersion Then
                        Dim Req As String
                        Try
                            Dim NextCode As Integer
                            RunQuery("LOCK TABLE ""@" & TableName & """ IN EXCLUSIVE MODE") ' sinon, risque de doublon en cas de multi-utilisateurs simultannés
                            NextCode = CInt(IXVINOR_ClassLib.Objets.xVal(GetSelect("SELECT MAX(cast(""Code"" as Integer)) FROM ""@" & TableName & """")) + 1)
                            For cpt As Integer = 0 To InsertListColPart.Count - 1
                                Req = "INSERT INTO ""@" & TableName & """ (""Code"", ""Name"", " & InsertListColPart(cpt) & ")" & "VALUES ('" & (NextCode + cpt).ToString & "', '" & (NextCode + cpt).ToString & "', " & InsertValuesPart(cpt) & ")"
                                RunQuery(Req)
                            Next
                        Catch ex As Exception
                            Throw
                        End Try
                    Else
                        RunQuery(FlushToReqSql)
                    End If
                End Sub

                Public Sub Flush(Optional pSboComp As SAPbobsCOM.Company = Nothing)
                    ' Uses the given company, or SBOcomp when none is given. Setting the ADO
                    ' connection to Nothing forces the DI path. Clear runs only if RunQueries does
                    ' not throw.
                    Dim wSboComp As SAPbobsCOM.Company = CType(IIf(pSboComp Is Nothing, SBOcomp, pSboComp), SAPbobsCOM.Company)
                    RunQuery_Tb = wSboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    RunQuery_ADOcnSBO = Nothing
                    RunQueries()
                    Clear()
                End Sub

                ''' <summary>
                ''' Sets the ADO connection so RunQuery and GetSelect use it, and drops the DI
                ''' recordset.
                ''' </summary>
                Public Sub Flush(pADOcnSBO As ADODB.Connection)
                    RunQuery_Tb = Nothing
                    RunQuery_ADOcnSBO = pADOcnSBO
                    RunQueries()
                    Clear()
                End Sub

                ''' <summary>
                ''' True checks the shared ADO connection through SBOTools.ADO.VerifCnx and then
                ''' flushes through it. False flushes through SBOcomp using the Company overload.
                ''' </summary>
                Public Sub Flush(pUseADOcnSBO As Boolean)
                    If pUseADOcnSBO Then
                        SBOTools.ADO.VerifCnx()
                        Flush(SBOTools.ADO.ADOcnSBO)
                    Else
                        Flush(SBOcomp)
                    End If
                End Sub

                Private Function FlushToReqSql() As String
                    Dim ReqSql As New System.Text.StringBuilder

                    If IsB1HVersion Then Throw New Exception("B1H not supported by SBOTools.DI.UserTables.InsertManager.FlushToReqSql")

                    ReqSql.Append("Declare @NextCode as integer " & vbCrLf)
                    ReqSql.Append("SELECT @NextCode = coalesce(max(cast(""Code"" as integer)+1),0) from ""@" & TableName & """ " & vbCrLf)

                    For cpt As Integer = 0 To InsertListColPart.Count - 1
                        ReqSql.Append("Insert into ""@" & TableName & """ (""Code"", ""Name"", " & InsertListColPart(cpt) & ")")
                        ReqSql.Append("Values (@NextCode, @NextCode, " & InsertValuesPart(cpt) & ")" & vbCrLf)
                        ReqSql.Append("SELECT @NextCode = @NextCode + 1" & vbCrLf)
                    Next cpt
                    Clear()
                    Return ReqSql.ToString
                End Function

                ''' <summary>
                ''' Empties both dictionaries so the next Push starts again at key 0.
                ''' </summary>
                Public Sub Clear()
                    InsertListColPart.Clear()
                    InsertValuesPart.Clear()
                End Sub

            End Class
        End Class

    End Class
End Class
