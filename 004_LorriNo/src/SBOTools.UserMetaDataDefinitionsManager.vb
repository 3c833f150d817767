' Collects SAP Business One user-metadata definitions (user tables, user fields with their valid
' values, and user keys with their elements) in the shared dataset ds, checks them against the
' company database, and asks the user to confirm creating whatever is absent. The constructor
' builds empty copies of the OUTB, CUFD, UFD1, OUKD and UKD1 schemas, so it must run before
' anything else. Definitions then arrive either from SDK metadata objects through the AddDef
' methods or from a semicolon-separated file through LoadDefs. SearchWhatToDo fills the three
' public collections with what the database lacks, and GetUserConfirmation shows them in a dialog.
Imports System.IO
Imports IXVINOR_ClassLib.Objets
Imports System.Windows.Forms

Partial Public Class SBOTools

    Partial Public Class DI

        Partial Public Class UserMetaDataDefinitionsManager

            'Strucuture to manipulate data

            'List of object to process
            Public ColTablesToCreate As New Collection
            ''' <summary>
            ''' ColTablesToCreate is keyed by table name so Contains can test it later; this list
            ''' and the key list below hold "table.alias" and "table.keyname" strings without keys,
            ''' and none of the three collections is ever cleared here, so a second SearchWhatToDo
            ''' appends to the earlier results.
            ''' </summary>
            Public ColFieldsToCreate As New Collection
            Public ColIndexsToCreate As New Collection

            ''' <summary>
            ''' Copies one user-field definition into a new CUFD row, then copies its valid values
            ''' into UFD1 rows that point back to that field through TableID and FieldID.
            ''' </summary>
            Public Sub AddDef_UserFieldMD(ByRef SBOudf As SAPbobsCOM.UserFieldsMD)
                Dim dataTable As DataTable = ds.Tables("CUFD")
                Dim dataTable1 As DataTable = ds.Tables("UFD1")
                Dim dataRow As DataRow = dataTable.NewRow()
                With SBOudf
                    dataRow("TableID") = .TableName
                    ' FieldID is the CUFD row count before this row is added, counting rows from
                    ' LoadDefs and from every table: with 3 rows already present, the new field
                    ' gets 3.
                    dataRow("FieldID") = dataTable.Rows.Count
                    dataRow("AliasID") = .Name
                    dataRow("Descr") = .Description
                    ' A field type outside these five cases leaves TypeID at the column's default.
                    Select Case .Type
                        Case SAPbobsCOM.BoFieldTypes.db_Alpha
                            dataRow("TypeID") = "A"
                        Case SAPbobsCOM.BoFieldTypes.db_Date
                            dataRow("TypeID") = "D"
                        Case SAPbobsCOM.BoFieldTypes.db_Float
                            dataRow("TypeID") = "B"
                        Case SAPbobsCOM.BoFieldTypes.db_Memo
                            dataRow("TypeID") = "M"
                        Case SAPbobsCOM.BoFieldTypes.db_Numeric
                            dataRow("TypeID") = "N"
                    End Select
                    ' Each subtype maps to a one-character edit code; st_None maps to an empty
                    ' string.
                    Select Case .SubType
                        Case SAPbobsCOM.BoFldSubTypes.st_None
                            dataRow("EditType") = ""
                        Case SAPbobsCOM.BoFldSubTypes.st_Address
                            dataRow("EditType") = "?"
                        Case SAPbobsCOM.BoFldSubTypes.st_Quantity
                            dataRow("EditType") = "Q"
                        Case SAPbobsCOM.BoFldSubTypes.st_Percentage
                            dataRow("EditType") = "%"
                        Case SAPbobsCOM.BoFldSubTypes.st_Image
                            dataRow("EditType") = "I"
                        Case SAPbobsCOM.BoFldSubTypes.st_Link
                            dataRow("EditType") = "B"
                        Case SAPbobsCOM.BoFldSubTypes.st_Measurement
                            dataRow("EditType") = "M"
                        Case SAPbobsCOM.BoFldSubTypes.st_Phone
                            dataRow("EditType") = "#"
                        Case SAPbobsCOM.BoFldSubTypes.st_Price
                            dataRow("EditType") = "P"
                        Case SAPbobsCOM.BoFldSubTypes.st_Time
                            dataRow("EditType") = "T"
                        Case SAPbobsCOM.BoFldSubTypes.st_Rate
                            dataRow("EditType") = "R"
                        Case SAPbobsCOM.BoFldSubTypes.st_Sum
                            dataRow("EditType") = "S"
                    End Select
                    dataRow("SizeID") = .Size
                    dataRow("EditSize") = .EditSize
                    dataRow("Dflt") = .DefaultValue
                    ' Any value other than tYES is stored as "N".
                    dataRow("NotNull") = IIf(.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES, "Y", "N")
                    dataRow("RTable") = .LinkedTable
                End With
                dataTable.Rows.Add(dataRow)

                With SBOudf.ValidValues
                    For lidx = 0 To .Count - 1
                        .SetCurrentLine(lidx)
                        If .Value <> "" Then
                            Dim dataRowValues As DataRow = dataTable1.NewRow()
                            dataRowValues("TableID") = dataRow("TableID")
                            dataRowValues("FieldID") = dataRow("FieldID")
                            dataRowValues("IndexID") = lidx
                            dataRowValues("FldValue") = .Value
                            dataRowValues("Descr") = .Description
                            dataTable1.Rows.Add(dataRowValues)
                        End If
                    Next
                End With

            End Sub

            ''' <summary>
            ''' Same pattern as AddDef_UserFieldMD for a user key: one OUKD header row plus one UKD1
            ''' row per key element.
            ''' </summary>
            Public Sub AddDef_UserKeysMD(ByRef SBOudk As SAPbobsCOM.UserKeysMD)

                Dim dataTable As DataTable = ds.Tables("OUKD")
                Dim dataTable1 As DataTable = ds.Tables("UKD1")
                Dim dataRow As DataRow = dataTable.NewRow()
                With SBOudk

                    ' KeyId is the OUKD row count before the add, so the first key gets 0, the
                    ' next 1, and so on, including rows already loaded from a file.
                    dataRow("KeyId") = dataTable.Rows.Count
                    dataRow("TableName") = .TableName
                    dataRow("KeyName") = .KeyName
                    dataRow("UniqueKey") = IIf(.Unique = SAPbobsCOM.BoYesNoEnum.tYES, "Y", "N")
                    dataTable.Rows.Add(dataRow)

                End With

                ' Unlike valid values, every element is copied, with SubKeyId equal to its
                ' position in the element list.
                With SBOudk.Elements
                    For lidx = 0 To .Count - 1
                        .SetCurrentLine(lidx)
                        Dim dataRowElements As DataRow = dataTable1.NewRow()
                        dataRowElements("TableName") = SBOudk.TableName
                        dataRowElements("KeyId") = dataRow("KeyId")
                        dataRowElements("SubKeyId") = lidx
                        dataRowElements("ColAlias") = .ColumnAlias
                        dataTable1.Rows.Add(dataRowElements)
                    Next
                End With

            End Sub

            ''' <summary>
            ''' Construction queries the database through SBOcomp, so the company connection has to
            ''' be usable before the manager is created.
            ''' </summary>
            Public Sub New()

                Init_ds()

            End Sub

            ''' <summary>
            ''' Each query uses WHERE 1=2, so it returns no rows but still exposes the table's
            ''' columns; RecordsetToDatatable turns that into an empty DataTable with the same
            ''' columns. Each table is renamed after its source because every other method looks it
            ''' up by that name. A single recordset serves all five queries and is released once at
            ''' the end.
            ''' </summary>
            Private Sub Init_ds()

                Dim l_rsXsdStruc As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                'Création de la structure de données
                ds = New DataSet
                l_rsXsdStruc.DoQuery("SELECT * FROM OUTB WHERE 1=2")
                Dim newData As DataTable = RecordsetToDatatable(l_rsXsdStruc)
                newData.TableName = "OUTB"
                ds.Tables.Add(newData)

                l_rsXsdStruc.DoQuery("SELECT * FROM CUFD WHERE 1=2")
                newData = RecordsetToDatatable(l_rsXsdStruc)
                newData.TableName = "CUFD"
                ds.Tables.Add(newData)

                l_rsXsdStruc.DoQuery("SELECT * FROM UFD1 WHERE 1=2")
                newData = RecordsetToDatatable(l_rsXsdStruc)
                newData.TableName = "UFD1"
                ds.Tables.Add(newData)

                l_rsXsdStruc.DoQuery("SELECT * FROM OUKD WHERE 1=2")
                newData = RecordsetToDatatable(l_rsXsdStruc)
                newData.TableName = "OUKD"
                ds.Tables.Add(newData)

                l_rsXsdStruc.DoQuery("SELECT * FROM UKD1 WHERE 1=2")
                newData = RecordsetToDatatable(l_rsXsdStruc)
                newData.TableName = "UKD1"
                ds.Tables.Add(newData)

                'Release recordset ressource
                Runtime.InteropServices.Marshal.ReleaseComObject(l_rsXsdStruc)

            End Sub

            ''' <summary>
            ''' Reads a UTF-8 file where a line starting with TABLE gives the column names for the
            ''' lines after it, and a line starting with OUTB, CUFD, UFD1, OUKD or UKD1 adds one row
            ''' to that table. A TABLE line must come before any data line, because data lines read
            ''' column names from it.
            ''' </summary>
            Public Sub LoadDefs(pFileName As String)

                Using rstream As New StreamReader(pFileName, System.Text.Encoding.UTF8)
                    Dim line() As String
                    Dim colFields As Hashtable = Nothing

                    Do Until rstream.EndOfStream
                        ' Each line is split on semicolons by StrSplitWithDblQuote; lines with
                        ' five or fewer parts are ignored completely, headers included.
                        line = StrSplitWithDblQuote(rstream.ReadLine, ";")
                        If line.Length > 4 Then
                            Dim loopTo As Integer
                            Dim i As Integer
                            Dim dt1 As DataTable
                            Dim dr1 As DataRow
                            Select Case line(0)
                                Case "TABLE"
                                    ' The header maps each position to a column name under the
                                    ' keys "1", "2", ...; a new TABLE line replaces the previous
                                    ' mapping, so one file can hold sections with different column
                                    ' lists.
                                    colFields = New Hashtable
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        colFields.Add(i.ToString, line(i))
                                        i += 1
                                    End While
                                Case "OUTB"

                                    dt1 = ds.Tables("OUTB")
                                    ' Rows.Add() appends an empty row at once and fills it
                                    ' afterwards, so the row exists even if none of the header
                                    ' names matches a column.
                                    dr1 = dt1.Rows.Add()
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        ' Header names that are not columns of the target table
                                        ' are skipped. Values go in as text, except in Date
                                        ' columns, where Str2DateFr converts them first.
                                        If dt1.Columns.Contains(colFields(i.ToString)) Then
                                            If dt1.Columns(colFields(i.ToString)).DataType Is GetType(Date) Then
                                                dr1(colFields(i.ToString)) = Str2DateFr(line(i))
                                            Else
                                                dr1(colFields(i.ToString)) = line(i)
                                            End If
                                        End If
                                        i += 1
                                    End While
                                Case "CUFD"

                                    dt1 = ds.Tables("CUFD")
                                    ' Same position-to-column filling as the OUTB branch, applied
                                    ' to the user-field table.
                                    dr1 = dt1.Rows.Add()
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        If dt1.Columns.Contains(colFields(i.ToString)) Then
                                            If dt1.Columns(colFields(i.ToString)).DataType Is GetType(Date) Then
                                                dr1(colFields(i.ToString)) = Str2DateFr(line(i))
                                            Else
                                                dr1(colFields(i.ToString)) = line(i)
                                            End If
                                        End If
                                        i += 1
                                    End While
                                Case "UFD1"

                                    dt1 = ds.Tables("UFD1")
                                    ' Same filling for the valid-values table.
                                    dr1 = dt1.Rows.Add()
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        If dt1.Columns.Contains(colFields(i.ToString)) Then
                                            If dt1.Columns(colFields(i.ToString)).DataType Is GetType(Date) Then
                                                dr1(colFields(i.ToString)) = Str2DateFr(line(i))
                                            Else
                                                dr1(colFields(i.ToString)) = line(i)
                                            End If
                                        End If
                                        i += 1
                                    End While
                                Case "OUKD"

                                    dt1 = ds.Tables("OUKD")
                                    ' Same filling for the key header table.
                                    dr1 = dt1.Rows.Add()
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        If dt1.Columns.Contains(colFields(i.ToString)) Then
                                            If dt1.Columns(colFields(i.ToString)).DataType Is GetType(Date) Then
                                                dr1(colFields(i.ToString)) = Str2DateFr(line(i))
                                            Else
                                                dr1(colFields(i.ToString)) = line(i)
                                            End If
                                        End If
                                        i += 1
                                    End While
                                Case "UKD1"

                                    dt1 = ds.Tables("UKD1")
                                    ' Same filling for the key element table.
                                    dr1 = dt1.Rows.Add()
                                    loopTo = line.Length - 1
                                    i = 1
                                    While i <= loopTo
                                        If dt1.Columns.Contains(colFields(i.ToString)) Then
                                            If dt1.Columns(colFields(i.ToString)).DataType Is GetType(Date) Then
                                                dr1(colFields(i.ToString)) = Str2DateFr(line(i))
                                            Else
                                                dr1(colFields(i.ToString)) = line(i)
                                            End If
                                        End If
                                        i += 1
                                    End While
                            End Select
                        End If
                    Loop
                End Using

            End Sub

            ''' <summary>
            ''' Returns True when at least one table, field or key in ds is absent from the
            ''' database, and records each missing item in the public collections for
            ''' GetUserConfirmation.
            ''' </summary>
            Public Function SearchWhatToDo() As Boolean

                If ds Is Nothing Then Throw New Exception("UserMetaDataDefinitionsManager.SearchWhatToDo can't be called before UserMetaDataDefinitionsManager.LoadDefs !")

                Dim l_dtDefs As DataTable
                Dim i As Integer

                Dim lstrTableName As String
                Dim lstrFieldAlias As String
                Dim lstrIndexName As String

                Dim pstrLastTable As String = ""
                Dim lrsInfos As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim pStrFields As String = ""

                'On válide l'existance des tables utilisateurs
                l_dtDefs = ds.Tables("OUTB")
                For i = 0 To l_dtDefs.Rows.Count - 1
                    lstrTableName = l_dtDefs.Rows(i).Item("TableName")
                    ' An empty result from GetSelect counts as "table absent". The name is
                    ' upper-cased and passed through StrClean before being placed in the SQL text.
                    If GetSelect("SELECT 1 FROM OUTB WHERE ""TableName""='" & StrClean(lstrTableName.ToUpper, False) & "'") = "" Then
                        ColTablesToCreate.Add(lstrTableName, lstrTableName)
                    End If
                Next

                'On vérifie ensuite les champs
                l_dtDefs = ds.Tables("CUFD")
                l_dtDefs.DefaultView.Sort = "TableID, AliasID"
                For i = 0 To l_dtDefs.Rows.Count - 1
                    lstrTableName = l_dtDefs.Rows(i).Item("TableID")
                    lstrFieldAlias = l_dtDefs.Rows(i).Item("AliasID")
                    ' CUFD table names are matched with the "@" removed, so "@MYTAB" matches a
                    ' table collected as "MYTAB". Every field of a table that will be created is
                    ' listed without querying the database.
                    If ColTablesToCreate.Contains(lstrTableName.Replace("@", "")) Then
                        'La table existe pas. On ajoute donc le champ à la liste des champs à créer
                        ColFieldsToCreate.Add(lstrTableName & "." & lstrFieldAlias)
                    Else
                        ' The column list is fetched again only when the table differs from the
                        ' previous row, so consecutive rows for the same table share one query.
                        If pstrLastTable <> lstrTableName Then
                            'Récupération de la structure de la table lorsqu'elle change
                            lrsInfos.DoQuery("SELECT * FROM """ & lstrTableName.ToUpper & """ WHERE 1=2")
                            Try
                                ' Turning "/>" into ">" makes self-closed elements such as
                                ' "<U_Qty/>" match the "<U_Qty>" test below. If GetAsXML fails,
                                ' the same tag form is built from the field names.
                                pStrFields = lrsInfos.GetAsXML.Replace("/>", ">")
                            Catch ex As Exception
                                pStrFields = ""
                                For J = 0 To lrsInfos.Fields.Count - 1
                                    pStrFields = pStrFields & "<" & lrsInfos.Fields.Item(J).Name & ">"
                                Next
                            End Try
                            pstrLastTable = lstrTableName
                        End If

                        ' User field columns are searched with a "U_" prefix: alias "Qty" is
                        ' looked up as "<U_Qty>" in the collected text.
                        If Not pStrFields.Contains("<U_" & lstrFieldAlias & ">") Then
                            'Le champs n'existe pas. On ajoute donc le champ à la liste des champs à créer
                            ColFieldsToCreate.Add(lstrTableName & "." & lstrFieldAlias)
                        End If
                    End If
                Next

                l_dtDefs = ds.Tables("OUKD")
                For i = 0 To l_dtDefs.Rows.Count - 1
                    lstrTableName = l_dtDefs.Rows(i).Item("TableName")
                    lstrIndexName = l_dtDefs.Rows(i).Item("KeyName")

                    ' A key counts as existing only when both the upper-cased table name and the
                    ' key name match a row in OUKD.
                    If GetSelect("SELECT 1 FROM OUKD WHERE ""TableName""='" & StrClean(lstrTableName.ToUpper, False) & "' AND ""KeyName""='" & StrClean(lstrIndexName, False) & "'") = "" Then
                        ColIndexsToCreate.Add(lstrTableName & "." & lstrIndexName)
                    End If
                Next

                Runtime.InteropServices.Marshal.ReleaseComObject(lrsInfos)

                ' True when any of the three collections holds an entry, including entries left
                ' over from an earlier call.
                Return (ColTablesToCreate.Count > 0) OrElse (ColFieldsToCreate.Count > 0) OrElse (ColIndexsToCreate.Count > 0)

            End Function

            ''' <summary>
            ''' Lists every pending table, then keys and fields whose table is not already listed,
            ''' shows the dialog, and returns True only when its Result is Ok.
            ''' </summary>
            Public Function GetUserConfirmation(Optional pExitAddOnIfNot As Boolean = False) As Boolean

                Using frm As New frmConfirmeMetaData

                    For Each strTable As String In ColTablesToCreate
                        frm.lvElts.Items.Add("Table").SubItems.Add(strTable)
                    Next

                    For Each strTable As String In ColIndexsToCreate
                        ' The table part is the text before the first "." with "@" removed, e.g.
                        ' "@MYTAB.Qty" gives "MYTAB". Items on a table that is being created are
                        ' not listed on their own.
                        If Not ColTablesToCreate.Contains(strTable.Substring(0, strTable.IndexOf(".")).Replace("@", "")) Then
                            frm.lvElts.Items.Add("Index").SubItems.Add(strTable)
                        End If
                    Next

                    For Each strTable As String In ColFieldsToCreate
                        If Not ColTablesToCreate.Contains(strTable.Substring(0, strTable.IndexOf(".")).Replace("@", "")) Then
                            frm.lvElts.Items.Add("Champs").SubItems.Add(strTable)
                        End If
                    Next

                    frm.ShowDialog()
                    ' Application.Exit only asks the application to close; execution then reaches
                    ' the Return below, which yields False.
                    If pExitAddOnIfNot AndAlso frm.Result <> MsgBoxResult.Ok Then
                        MsgBox("Impossible de continuer si la structure de la base n'est pas modifiée." & Chr(13) & Chr(10) & "L'add-on va se terminer.", MsgBoxStyle.Information)
                        Application.Exit()
                    End If

                    Return (frm.Result = MsgBoxResult.Ok)
                End Using

            End Function

        End Class

    End Class

End Class
