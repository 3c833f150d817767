' Base for wrappers around a SAPbouiCOM.Form: subclasses implement the item, data, menu and picker
' event handlers and Load, while Remove and Close drop the wrapper from SBOTools.UI.Forms.htForms
' by FormUID. The nested clsAutoManage binds the form's user data sources to a user table. Data
' sources Code and Name map to the table's Code and Name, and any other UID maps to field U_<UID>
' when the table has it. Save writes the form into the table, Load reads a record back and sets OK
' mode, and the Move methods pick a neighbouring key by MIN or MAX and then call Load.
Imports IXVINOR_ClassLib.Objets

Public MustInherit Class clsSBOForms
	Friend Shared cptForm As Integer

	Public SBOForm As SAPbouiCOM.Form
	Public FormUID As String
	Public CFLAutoManaged As Boolean = False
	Public AutoManaged As Boolean = False

	Public PickerClicked As Boolean = False
	Public PickerClicked_ItemUID As String = ""
	Public PickerClicked_ColUID As String = ""
	Public PickerClicked_Row As Integer = 0

	''' <summary>
	''' Stays Nothing until a subclass assigns a clsAutoManage.
	''' </summary>
	Public AutoManage As clsAutoManage = Nothing

	Public MustOverride Sub ItemEvent(ByRef pEvent As Object, ByRef pBubbleEvent As Boolean)
	Public MustOverride Sub FormDataEvent(ByRef BusinessObjectInfo As Object, ByRef BubbleEvent As Boolean)
	Public MustOverride Sub MenuEvent(ByRef pVal As Object, ByRef BubbleEvent As Boolean)
	''' <summary>
	''' Default does nothing, so subclasses only override it when they handle right clicks.
	''' </summary>
	Public Overridable Sub RightClickEvent(ByRef eventInfo As Object, ByRef BubbleEvent As Boolean)
	End Sub
	Public MustOverride Sub PickerEvent(pItemUID As String, pColUID As String, pRowUID As String)
	'Load doit être redéfinit par la form enfant...
	Public MustOverride Function Load(Optional pFormUID As String = "") As String

	''' <summary>
	''' Only removes the wrapper entry; the SAP form itself is left as it is.
	''' </summary>
	Public Sub Remove()
		SBOTools.UI.Forms.htForms.Remove(FormUID)
	End Sub
	''' <summary>
	''' The form is closed before the entry is removed, so if Close throws, Remove is skipped, the
	''' entry stays in htForms and the error is only logged at level 1.
	''' </summary>
	Public Sub Close()
		Try
			SBOForm.Close()
			Me.Remove()
		Catch ex As Exception
			SBOTools.AddLog(My.Application.Info.ProductName & " : Une exception non critique s'est produite lors du SBOForm.Close de la form " & Me.FormUID & " : " & ex.Message & ex.StackTrace, 1)
		End Try
	End Sub
	''' <summary>
	''' Hook called by clsAutoManage.Load after values are copied and OK mode is set, still inside
	''' the freeze; pLoadOk is False if any field failed to convert.
	''' </summary>
	Public Overridable Sub OnAutoManageLoad(pLoadOk As Boolean)
	End Sub
	Protected Sub New()
		'Pour interdire l'instanciation externe de cette classe
	End Sub
	Partial Public Class clsAutoManage
		Public MyForm As clsSBOForms
		Public UserTable As String
		''' <summary>
		''' "Code" means the form's key data source holds the table Code directly; any other value
		''' names a user field, without the U_ prefix, whose value is looked up to find the Code.
		''' </summary>
		Public KeyField As String = "Code"
		Public KeyField_ItemName As String = ""
		''' <summary>
		''' When True, Save generates the next numeric Code for a new record whose Code is empty;
		''' when False it refuses with -1.
		''' </summary>
		Public CodeAuto As Boolean = True
		''' <summary>
		''' When True, Save copies Code into an empty Name.
		''' </summary>
		Public NameAuto As Boolean = True
		Public AutoSave As Boolean = True
		Public AutoNew As Boolean = True
		Public AutoSearch As Boolean = True
		Public AutoBrowse As Boolean = True
		Public FormType As String = ""
		''' <summary>
		''' Cache of the table's user field names, key and value both the field name such as U_xxx;
		''' built on first use and never refreshed.
		''' </summary>
		Private htChampsTable As Hashtable
		Private Sub CheckhtChampsTable()
			Dim rs As SAPbobsCOM.Fields = SBOTools.SBOcomp.UserTables.Item(UserTable).UserFields.Fields
			If htChampsTable Is Nothing Then
				htChampsTable = New Hashtable
				For n As Integer = 0 To rs.Count - 1
					htChampsTable.Add(rs.Item(n).Name, rs.Item(n).Name)
				Next
			End If
		End Sub
		Public Sub New(pMyForm As clsSBOForms, pUserTable As String, Optional pKeyField As String = "Code")
			MyForm = pMyForm
			FormType = MyForm.SBOForm.TypeEx
			UserTable = pUserTable
			KeyField = pKeyField
			CheckKeyField_ItemName()

			EnableBrowseMenus(True)
		End Sub
		''' <summary>
		''' Returns the Update or Add result, or -1 when the Code is empty and CodeAuto is off. A
		''' transaction is started only when none is active, and only that one is committed or
		''' rolled back, so Save can run inside a caller's transaction.
		''' </summary>
		Public Function Save() As Integer
			Dim ds As SAPbouiCOM.UserDataSources = MyForm.SBOForm.DataSources.UserDataSources
			Dim tb As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
			Dim rs As SAPbobsCOM.Fields = tb.UserFields.Fields
			Dim InTrans As Boolean = SBOTools.SBOcomp.InTransaction
			Dim pSave As Boolean
			If Not InTrans Then
				SBOTools.StartTransaction("")
			End If
			SBOTools.LastErrorString = "" : SBOTools.LastErrorSource = "clsAutoManage.Save"
			If KeyField = "Code" Then
				pSave = tb.GetByKey(ds.Item(KeyField).ValueEx)
				If Not pSave Then
					tb.Code = ds.Item("Code").ValueEx
					If tb.Code = "" Then
						If CodeAuto Then
							' Example: highest Code "00000041" gives 41+1 = 42, formatted
							' "00000042"; an empty table gives COALESCE 0+1 = "00000001". The CAST
							' needs every existing Code to be numeric.
							tb.Code = Format(CInt(SBOTools.GetSelect("SELECT COALESCE(MAX(CAST(""Code"" AS INT)),0)+1  FROM ""@" & UserTable & """")), "00000000")
							' Writes the generated Code back so the form shows the key of the new
							' record.
							ds.Item("Code").ValueEx = tb.Code
						Else
							If Not InTrans Then
								SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
							End If
							SBOTools.LastErrorString = KeyField & " non renseigné."
							Return -1
						End If
					End If
				End If
			Else
				' The Code is found by searching U_<KeyField>; a match means Update, no match
				' means Add with a generated Code. CodeAuto is not consulted in this branch and
				' the new Code is not written back to the form.
				Dim tmpCode As String = SBOTools.GetSelect("SELECT ""Code"" FROM ""@" & UserTable & """ WHERE ""U_" & KeyField & """='" & StrClean(ds.Item(KeyField).ValueEx, False) & "'")
				If tmpCode <> "" Then
					pSave = tb.GetByKey(tmpCode)
				Else
					pSave = False
				End If
				If Not pSave Then
					tmpCode = Format(CInt(SBOTools.GetSelect("SELECT COALESCE(MAX(CAST(""Code"" AS INT)),0)+1  FROM ""@" & UserTable & """")), "00000000")
					tb.Code = tmpCode
				End If
			End If
			CheckhtChampsTable()
			' Name goes to tb.Name; every other UID is prefixed U_ and copied only if the table
			' has that field, so the Code data source and form-only data sources are skipped.
			' Dates go through DStr2Date.
			For n As Integer = 0 To ds.Count - 1
				Dim strUID As String = ds.Item(n).UID
				Dim strValueEx As String = ds.Item(n).ValueEx
				If strUID = "Name" Then
					tb.Name = strValueEx
				Else
					strUID = "U_" & strUID
					If htChampsTable.ContainsKey(strUID) Then
						If ds.Item(n).DataType = SAPbouiCOM.BoDataType.dt_DATE Then
							rs.Item(strUID).Value = SBOTools.DStr2Date(strValueEx)
						Else
							rs.Item(strUID).Value = strValueEx
						End If
					End If
				End If
			Next
			If tb.Name = "" And NameAuto Then
				tb.Name = tb.Code
			End If
			Dim ret As Integer
			If pSave Then
				ret = tb.Update()
			Else
				ret = tb.Add()
			End If
			If Not InTrans Then
				SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
			End If
			Return ret
		End Function
		''' <summary>
		''' Numeric types are reset to 0 and all others to ""; an error on one data source is
		''' swallowed so the rest are still cleared.
		''' </summary>
		Public Sub Clear()
			Dim ds As SAPbouiCOM.UserDataSources = MyForm.SBOForm.DataSources.UserDataSources
			For n As Integer = 0 To ds.Count - 1
				Try
					Dim thisUds As SAPbouiCOM.UserDataSource = ds.Item(n)
					Select Case thisUds.DataType
						Case SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_PERCENT
							thisUds.ValueEx = 0
						Case Else
							thisUds.ValueEx = ""
					End Select
				Catch ex As Exception
				End Try
			Next
		End Sub

		''' <summary>
		''' The key is pKeyVal, or else the form's key data source value; for a non-Code KeyField it
		''' is translated into the table Code first. A missing record throws, while a field that
		''' fails to convert only sets the result to False and the loop continues.
		''' </summary>
		Public Function Load(Optional pKeyVal As String = "") As Boolean
			Dim FirstField As SAPbouiCOM.Item
			Dim frm As SAPbouiCOM.Form = MyForm.SBOForm
			Dim ds As SAPbouiCOM.UserDataSources = frm.DataSources.UserDataSources
			Dim tb As SAPbobsCOM.UserTable = SBOTools.SBOcomp.UserTables.Item(UserTable)
			Dim rs As SAPbobsCOM.Fields = tb.UserFields.Fields
			Dim pCode As String
			Dim pStrVal As String
			Dim pOK As Boolean = True
			pCode = pKeyVal
			If pCode = "" Then pCode = ds.Item(KeyField).ValueEx
			' If no row matches, pCode becomes the GetSelect result and GetByKey below fails,
			' raising the exception.
			If KeyField <> "Code" Then pCode = SBOTools.GetSelect("SELECT ""Code"" FROM ""@" & UserTable & """ WHERE ""U_" & KeyField & """='" & StrClean(pCode, False) & "'")

			If Not tb.GetByKey(pCode) Then
				Throw New Exception("Impossible d'accéder à l'enregistrement " & If(pKeyVal <> "", pKeyVal, ds.Item(KeyField).ValueEx) & " : " & SBOTools.SBOcomp.GetLastErrorDescription)
			End If
			CheckhtChampsTable()
			' Freezing avoids a redraw per field; it is undone after OnAutoManageLoad.
			frm.Freeze(True)
			For n As Integer = 0 To ds.Count - 1
				Dim thisUds As SAPbouiCOM.UserDataSource = ds.Item(n)
				Dim strUID As String = thisUds.UID
				If strUID = "Code" Then
					thisUds.ValueEx = tb.Code
				ElseIf strUID = "Name" Then
					thisUds.ValueEx = tb.Name
				Else
					strUID = "U_" & strUID
					If htChampsTable.ContainsKey(strUID) Then
						pStrVal = ""
						Try
							pStrVal = rs.Item(strUID).Value
							Select Case thisUds.DataType
								Case SAPbouiCOM.BoDataType.dt_SHORT_NUMBER, SAPbouiCOM.BoDataType.dt_LONG_NUMBER, SAPbouiCOM.BoDataType.dt_QUANTITY, SAPbouiCOM.BoDataType.dt_PRICE, SAPbouiCOM.BoDataType.dt_RATE, SAPbouiCOM.BoDataType.dt_MEASURE, SAPbouiCOM.BoDataType.dt_SUM, SAPbouiCOM.BoDataType.dt_PERCENT
									' Str prefixes non-negative numbers with a space, hence the
									' Trim: a value of 12.5 becomes " 12.5" and then "12.5".
									pStrVal = Trim(Str(xVal(pStrVal)))
									thisUds.ValueEx = pStrVal
								Case SAPbouiCOM.BoDataType.dt_DATE
									' A value of "00:00:00" is shown as an empty date.
									If pStrVal = "00:00:00" Then
										thisUds.ValueEx = ""
									Else
										thisUds.ValueEx = SBOTools.Date2Str(pStrVal)
									End If
								Case Else
									thisUds.ValueEx = pStrVal
							End Select
						Catch ex As Exception
							SBOTools.LastErrorString = ex.Message
							SBOTools.LastErrorSource = ex.StackTrace
							SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & FormType & "." & strUID & "='" & pStrVal & "' : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
							pOK = False
						End Try
					End If
				End If
			Next
			' OK mode marks the loaded record as unchanged.
			If MyForm.SBOForm.Mode <> SAPbouiCOM.BoFormMode.fm_OK_MODE Then
				MyForm.SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
			End If
			MyForm.OnAutoManageLoad(pOK)
			MyForm.SBOForm.Freeze(False)
			' The key field item is made inactive and disabled so the loaded key cannot be edited;
			' a failure here is logged at level 2 and does not change the result.
			Try
				CheckKeyField_ItemName()
				FirstField = frm.Items.Item(KeyField_ItemName)
				FirstField.Specific.Active = False
				FirstField.Enabled = False
				FirstField = Nothing
			Catch ex As Exception
				Call SBOTools.AddLog(My.Application.Info.ProductName & " : " & MyForm.SBOForm.TypeEx & ".AutoManage.Load : " & ex.Message & ex.StackTrace, 2)
			End Try
			Return pOK
		End Function
		''' <summary>
		''' Builds a SELECT with a LIKE filter for each non-empty data source value after
		''' Recherche2SQL, doubling quotes. Exactly one row loads it, several rows open
		''' frmSelect.srf with the same query in its grid, and none shows a status bar message.
		''' </summary>
		Private Sub oldSearchAndLoad()
			Dim ds As SAPbouiCOM.UserDataSources = MyForm.SBOForm.DataSources.UserDataSources
			Dim rs As SAPbobsCOM.Fields = SBOTools.SBOcomp.UserTables.Item(UserTable).UserFields.Fields
			Dim ht As Hashtable = New Hashtable()
			For n As Integer = 0 To rs.Count - 1
				ht.Add(rs.Item(n).Name, rs.Item(n).Name)
			Next
			Dim Fields As String = "SELECT Code, "
			Dim From_Where As String = " FROM [@" & UserTable & "] WHERE 1=1 "
			For n As Integer = 0 To ds.Count - 1
				Dim strUID As String = ds.Item(n).UID
				Dim strValueEx As String = ds.Item(n).ValueEx
				strValueEx = SBOTools.Recherche2SQL(strValueEx)
				If strValueEx IsNot Nothing Then strValueEx = strValueEx.Replace("'", "''")
				If strUID = "Code" Then
					If strValueEx <> "" Then From_Where = From_Where & " AND Code LIKE '" & strValueEx & "'"
				ElseIf strUID = "Name" Then
					Fields = Fields & "Name, "
					If strValueEx <> "" Then From_Where = From_Where & " AND Name LIKE '" & strValueEx & "'"
				Else
					strUID = "U_" & strUID
					If ht.Contains(strUID) Then
						Fields = Fields & "[" & strUID & "], "
						' A value of "%" is left out of the filter, though the column is still
						' selected.
						If strValueEx <> "%" AndAlso strValueEx <> "" Then From_Where = From_Where & " AND [" & strUID & "] LIKE '" & strValueEx & "'"
					End If
				End If
			Next
			' Strips the trailing ", ", so "SELECT Code, Name, " becomes "SELECT Code, Name".
			Dim strSql = Fields.Substring(0, Fields.Length - 2) & From_Where
			Dim rsRes As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
			rsRes.DoQuery(strSql)
			If rsRes.RecordCount = 1 Then
				Dim foundKey As String
				If KeyField = "Code" Then
					foundKey = rsRes.Fields.Item("Code").Value
				Else
					foundKey = rsRes.Fields.Item("U_" & KeyField).Value
				End If
				Runtime.InteropServices.Marshal.ReleaseComObject(rsRes)
				Load(foundKey)
			ElseIf rsRes.RecordCount > 1 Then
				Runtime.InteropServices.Marshal.ReleaseComObject(rsRes)
				Dim fUID = SBOTools.UI.Forms.LoadFromXML("frmSelect.srf", "")
				Dim frm As SAPbouiCOM.Form = SBOTools.SBOforms.Item(fUID)
				frm.Title = "Recherche " & MyForm.SBOForm.Title
				Dim MyDBDSource As SAPbouiCOM.DataTable = CType(frm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable
				MyDBDSource.ExecuteQuery(strSql)
			Else
				SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & MyForm.SBOForm.Title & " : Aucun enregistrement trouvé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
			End If
		End Sub
		Public Sub EnableBrowseMenus(Optional pEnable As Boolean = True)
			MyForm.SBOForm.EnableMenu("1290", pEnable) 'first record button
			MyForm.SBOForm.EnableMenu("1289", pEnable) 'previous record button
			MyForm.SBOForm.EnableMenu("1288", pEnable) 'next record button
			MyForm.SBOForm.EnableMenu("1291", pEnable) 'Last record button
		End Sub
		''' <summary>
		''' Code and Name are table columns and anything else is U_&lt;KeyField&gt;. Keys compare as
		''' strings, so the eight-digit zero padding from Save keeps numeric order: "00000009" &lt;
		''' "00000010". Empty and null keys are excluded here.
		''' </summary>
		Public Sub MoveFirst()
			Dim pField As String = KeyField
			If KeyField <> "Code" And KeyField <> "Name" Then
				pField = "U_" & KeyField
			End If
			Load(SBOTools.GetSelect("SELECT MIN(""" & pField & """) FROM ""@" & UserTable & """ WHERE COALESCE(""" & pField & """,'')<>''"))
		End Sub
		Public Sub MovePrevious()
			Dim pField As String = KeyField
			If KeyField <> "Code" And KeyField <> "Name" Then
				pField = "U_" & KeyField
			End If
			' Takes the largest key below the current one and wraps to MoveLast when there is
			' none.
			Dim pVal As String = SBOTools.GetSelect("SELECT MAX(""" & pField & """) FROM ""@" & UserTable & """ WHERE """ & pField & """<'" & StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(KeyField).ValueEx, False) & "'")
			If pVal <> "" Then
				Load(pVal)
			Else
				MoveLast()
			End If
		End Sub
		Public Sub MoveNext()
			Dim pField As String = KeyField
			If KeyField <> "Code" And KeyField <> "Name" Then
				pField = "U_" & KeyField
			End If
			' Takes the smallest key above the current one and wraps to MoveFirst when there is
			' none.
			Dim pVal As String = SBOTools.GetSelect("SELECT MIN(""" & pField & """) FROM ""@" & UserTable & """ WHERE """ & pField & """>'" & StrClean(MyForm.SBOForm.DataSources.UserDataSources.Item(KeyField).ValueEx, False) & "'")
			If pVal <> "" Then
				Load(pVal)
			Else
				MoveFirst()
			End If
		End Sub
		Public Sub MoveLast()
			Dim pField As String = KeyField
			If KeyField <> "Code" And KeyField <> "Name" Then
				pField = "U_" & KeyField
			End If
			' Unlike MoveFirst, no filter on empty keys.
			Load(SBOTools.GetSelect("SELECT MAX(""" & pField & """) FROM ""@" & UserTable & """"))
		End Sub
	End Class
End Class
