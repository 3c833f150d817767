' Helpers on the shared SBOTools class that look up user-defined field metadata in CUFD, find open
' forms in the UI form collection, read and write form item and user data source values, and
' convert numbers to and from the company's separators. Table and field names are upper-cased
' before querying, with "@" added to IXVINOR tables and "U_" removed from field names. The value
' readers and writers catch exceptions, report them on the status bar and return an empty string
' instead of throwing. SBOVal and SBOStr read the OADM separators on their first call only and
' keep them in Static locals for the rest of the process.
Imports System.Globalization
Imports System.Xml
Imports System.Configuration
Imports System.Xml.Serialization
Imports IXVINOR_ClassLib
Imports SAPbobsCOM
Imports SAPbouiCOM


Partial Public Class SBOTools
#Region "Gestion des UDF"

    Public Shared Function GetUDFSize(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim TBUDF As SAPbobsCOM.Recordset
        Dim ObjSQL As String
        Dim NomTB As String

        NomTB = pTable.ToUpper
        ' User tables are keyed in CUFD with an "@" prefix; other names such as "OITM" are used
        ' unchanged.
        If NomTB.StartsWith("IXVINOR") Then NomTB = "@" & NomTB

        Dim NomUDF As String
        NomUDF = pNomUDF.ToUpper.Trim
        ' CUFD's AliasID stores the field name without its "U_" prefix, so callers may pass either
        ' form.
        If NomUDF.StartsWith("U_") Then NomUDF = NomUDF.Substring(2)

        TBUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ObjSQL = "SELECT ""SizeID"" " _
            & "FROM ""CUFD"" " _
            & "WHERE UPPER(""TableID"")=UPPER('" & Objets.StrClean(NomTB, False) & "') " _
            & "AND UPPER(""AliasID"")=UPPER('" & Objets.StrClean(NomUDF, False) & "')"

        TBUDF.DoQuery(ObjSQL)
        Dim Size As Integer
        ' EoF on a fresh query means no matching field, and -1 keeps that apart from any real
        ' size.
        If TBUDF.EoF Then
            Size = -1
        Else
            Size = TBUDF.Fields.Item(0).Value
        End If

        ' Releases the DI API recordset right away rather than leaving it to garbage collection.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(TBUDF)
        Return Size
    End Function

    ''' <summary>
    ''' Uses the same name normalization and lookup as GetUDFSize but returns the FieldID column, or
    ''' -1 when the field is not found.
    ''' </summary>
    Public Shared Function GetFieldID(ByVal pTable As String, ByVal pNomUDF As String) As Integer
        Dim TBUDF As SAPbobsCOM.Recordset
        Dim ObjSQL As String
        Dim NomTB As String

        NomTB = pTable.ToUpper
        If NomTB.StartsWith("IXVINOR") Then NomTB = "@" & NomTB

        Dim NomUDF As String
        NomUDF = pNomUDF.ToUpper.Trim
        If NomUDF.StartsWith("U_") Then NomUDF = NomUDF.Substring(2)

        TBUDF = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ObjSQL = "SELECT ""FieldID"" " _
            & "FROM ""CUFD"" " _
            & "WHERE UPPER(""TableID"")=UPPER('" & Objets.StrClean(NomTB, False) & "') " _
            & "AND UPPER(""AliasID"")=UPPER('" & Objets.StrClean(NomUDF, False) & "')"

        TBUDF.DoQuery(ObjSQL)
        Dim ID As Integer
        If TBUDF.EoF Then
            ID = -1
        Else
            ID = TBUDF.Fields.Item(0).Value
        End If

        System.Runtime.InteropServices.Marshal.ReleaseComObject(TBUDF)
        Return ID
    End Function
#End Region
#Region "OUTILS SAP WINDOWS/ITEMS"
    ''' <summary>
    ''' The scan stops at index Count - 1 so that Item(i) is still in range after the loop, and the
    ''' final comparison tells a match apart from simply reaching the end. Example: with three forms
    ''' and the target at index 1, the loop stops at 1 and returns True; if the target is absent, it
    ''' stops at 2, compares that form and returns False.
    ''' </summary>
    Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
        Dim i As Integer = 0
        Do While i < SBOforms.Count - 1 And SBOforms.Item(i).UniqueID <> pFormUID
            i += 1
        Loop

        Return SBOforms.Item(i).UniqueID = pFormUID
    End Function

    ''' <summary>
    ''' Same bounded scan as FormExists, matched on the TypeEx form type string instead of the
    ''' unique ID.
    ''' </summary>
    Public Shared Function FormTypeExists(ByVal pFormType As String) As Boolean
        Dim i As Integer = 0
        Do While i < SBOforms.Count - 1 And SBOforms.Item(i).TypeEx <> pFormType
            i += 1
        Loop

        Return SBOforms.Item(i).TypeEx = pFormType
    End Function

    'Récuperer la dernière fenetre ouverte d'un type
    Public Shared Function GetLastFormByType(ByVal pFormType As String) As SAPbouiCOM.Form
        ' Counts the open forms of the type, then requests the form with that count. Example: with
        ' two forms of type "139" open, it calls GetFormByTypeAndCount("139", 2).
        Dim i As Integer = 0
        Dim nbfiche As Integer = 0
        Do While i < SBOforms.Count
            If SBOforms.Item(i).TypeEx = pFormType Then nbfiche += 1
            i += 1
        Loop

        Return SBOforms.GetFormByTypeAndCount(pFormType, nbfiche)
    End Function

    ''' <summary>
    ''' Polls until a matching form appears or the timeout passes, and returns True as soon as one
    ''' is found. On timeout it logs an error and returns False. It is declared without As, so the
    ''' Boolean is returned as Object.
    ''' </summary>
    Public Shared Function WaitForm(ByVal pFormType As String, Optional ByVal pActive As Boolean = False, Optional ByVal pTimeOut As Integer = 5)
        Dim now, tps As DateTime
        Dim Test As Boolean

        now = DateTime.Now
        tps = now.AddSeconds(pTimeOut)

        ' The loop continues while the current time has not passed the deadline; with pTimeOut 5
        ' it gives up once more than five seconds have elapsed.
        Do Until DateTime.Compare(DateTime.Now, tps) > 0
            ' Pumps pending Windows messages so the UI events that open the awaited form can run
            ' while this loop waits.
            System.Windows.Forms.Application.DoEvents()

            If pActive Then
                ' With pActive, only the currently active form counts; AndAlso skips reading
                ' TypeEx when no form is active.
                Test = SboActiveForm IsNot Nothing AndAlso SboActiveForm.TypeEx = pFormType
            Else
                Test = SBOTools.FormTypeExists(pFormType)
            End If

            If Test Then
                Return True
            End If

        Loop

        Dim txt As String = "L'attente d'une fenêtre "
        If pActive Then txt &= "active "
        txt &= "de type " & pFormType & " a expiré. (TimeOut=" & pTimeOut.ToString & " secondes)"
        AddLog(txt, sboLogType.lt_SboError)
        Return False

    End Function

    Public Shared Function DBSourceExists(ByVal pFormUID As String, ByVal pDBDatasource As String) As Boolean
        ' The empty check must come first, because the scan below reads Item(0) unconditionally.
        If SBOforms.Item(pFormUID).DataSources.DBDataSources.Count = 0 Then Return False

        Dim i As Integer = 0
        ' Same bounded scan as FormExists over the form's DB data sources, comparing trimmed,
        ' upper-cased table names.
        Do While i < SBOforms.Item(pFormUID).DataSources.DBDataSources.Count - 1 And _
        SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(i).TableName.ToUpper.Trim <> pDBDatasource.ToUpper.Trim
            i += 1
        Loop

        Return SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(i).TableName.ToUpper.Trim = pDBDatasource.ToUpper.Trim
    End Function

    ''' <summary>
    ''' Finds a recordset column by "TABLE.FIELD" or by plain "FIELD" and returns its index, or -1.
    ''' Example: "OITM.ItemCode" requires LinkedTable "OITM" and name "ITEMCODE", while "ItemCode"
    ''' alone matches on the name only.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByVal pName As String, ByVal pTb As SAPbobsCOM.Recordset) As Integer
        Dim i As Integer
        Dim NomTB As String
        Dim NomChamp As String

        ' IndexOf > 0 means a name that starts with a dot is treated as having no table part.
        If pName.IndexOf(".") > 0 Then
            NomTB = pName.Substring(0, pName.IndexOf(".")).ToUpper
            NomChamp = pName.Substring(pName.IndexOf(".") + 1).ToUpper
        Else
            NomTB = ""
            NomChamp = pName.ToUpper
        End If

        i = 0
        Do While i < pTb.Fields.Count - 1 AndAlso Not ((pTb.Fields.Item(i).LinkedTable.ToUpper = NomTB Or NomTB = "") And pTb.Fields.Item(i).Name.ToUpper = NomChamp)
            If pTb.Fields.Item(i).LinkedTable.ToUpper = NomTB Then
                MsgBox("Aya", MsgBoxStyle.OkOnly)
            End If
            i += 1
        Loop

        ' The loop also stops on the last column without a match, so the test is repeated to
        ' decide between i and -1.
        If (pTb.Fields.Item(i).LinkedTable.ToUpper = NomTB Or NomTB = "") And pTb.Fields.Item(i).Name.ToUpper = NomChamp Then
            Return i
        Else
            Return -1
        End If
    End Function
#Region "Value Windows"
    'GetValItem ( Format en local)
    Public Shared Function GetValItem(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            ' Dispatches on the item type to the per-type reader. Any other item type yields an
            ' empty string, and a missing form or item is reported through the Catch.
            Select Case SBOforms.Item(pFormUID).Items.Item(pItemUID).Type
                Case BoFormItemTypes.it_STATIC
                    Return GetValStaticText(pFormUID, pItemUID)
                Case BoFormItemTypes.it_EDIT
                    Return GetValEditText(pFormUID, pItemUID)
                Case BoFormItemTypes.it_BUTTON
                    Return GetValButton(pFormUID, pItemUID)
                Case BoFormItemTypes.it_CHECK_BOX
                    Return GetValCheckBox(pFormUID, pItemUID)
                Case BoFormItemTypes.it_COMBO_BOX
                    Return GetValComboBox(pFormUID, pItemUID)
                Case BoFormItemTypes.it_OPTION_BUTTON
                    Return GetValOption(pFormUID, pItemUID)
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    Public Shared Function GetValComboBox(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            Dim cb As SAPbouiCOM.ComboBox = DirectCast(SBOForms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox)
            ' Selected is Nothing when no entry is chosen, and that case is returned as an empty
            ' string.
            if Nothing is cb.Selected Then Return ""
            Return (cb.Selected).Value
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    Public Shared Function GetValOption(ByVal pFormUID As String, ByVal pItemUID As String) As String
        Try
            Dim Opt As SAPbouiCOM.OptionBtn = DirectCast(SBOForms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.OptionBtn)
            ' An option button's value is read from the user data source bound to its alias, not
            ' from the button itself.
            Return SBOForms.Item(pFormUID).DataSources.UserDataSources.Item(Opt.DataBind.Alias).Value.toString
        Catch ex As Exception
            StatusBarSetText(ex.Message, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Get Value of param bindAlias in a form DataSource
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="pBindAlias"></param>
    ''' <return> Value (CultureInfo) whatever the type of the datasource</return>
    ''' <remarks></remarks>
    Public Shared Function GetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, Optional ByVal pShowError As Boolean = True) As String
        Try
            Return SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).Value.toString
        Catch ex As Exception
            ' The error details are stored before the optional status message, so callers passing
            ' pShowError False can still inspect them.
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = "SBOTools.GetValDataSource(" & pFormUID & "," & pBindAlias & ")"
            If pShowError Then
                StatusBarSetText(LastErrorSource & " : " & LastErrorString, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            End If
            Return ""
        End Try
    End Function

#End Region

#Region "Affectation Windows"
    ''' <summary>
    ''' Pour les Boutons Option : Affecte True si le LIBELLE de l'élément correspond à la valeur dans le pVal. false sinon
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="pItemUID"></param>
    ''' <param name="pVal"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As String)
        Try
            Dim Opt As SAPbouiCOM.OptionBtn = DirectCast(SBOForms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.OptionBtn)
            ' Selects the button only when pVal equals its ValOn; any other string deselects it.
            Opt.Selected = (pVal = Opt.ValOn)
        Catch ex As Exception
            StatusBarSetText((ex.Message), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' The Boolean overload sets the selection directly.
    ''' </summary>
    Public Shared Sub SetValOption(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pVal As Boolean)
        Try
            Dim Opt As SAPbouiCOM.OptionBtn = DirectCast(SBOForms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.OptionBtn)
            Opt.Selected = pVal
        Catch ex As Exception
            StatusBarSetText((ex.Message), BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Set a value in a userDataSource of a form. Value is set from it's native format (Double, Date, ...)
    ''' </summary>
    ''' <param name="pFormUID"></param>
    ''' <param name="pBindAlias"> Name of the dataSource</param>
    ''' <param name="pValue">Value of the dataSource ( in any native format)</param>
    ''' <remarks>
    ''' If error in setting value, LastErrorNum = -1. To reinit LastErrorNum = 0
    ''' </remarks>
    Public Shared Sub SetValDataSource(ByVal pFormUID As String, ByVal pBindAlias As String, ByVal pValue As Object, Optional ByVal pShowError As Boolean = True)
        Try
            ' The data source's type decides whether the value is written as given or formatted
            ' first.
            Dim DtType As SAPbouiCOM.BoDataType = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).DataType

            'Pas de traitement particuliers pour les Texts et les nombres (valeur portée par le user directement ou deduite de PMR)
            'Traitement particulier pour les Sums deduits de PMR (recuperation avec format SBO)
            Select Case DtType
                Case BoDataType.dt_LONG_NUMBER, BoDataType.dt_DATE, BoDataType.dt_LONG_TEXT, BoDataType.dt_SHORT_TEXT
                    ' Numbers, dates and texts are handed to ValueEx unchanged.
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = pValue
                Case Else
                    'Récupération de la valeur avec format sbo ( séparateur des milliers)
                    Dim oSBObob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
                    Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' Format_MoneyToString returns a one-row recordset whose first field holds the
                    ' value in the company's money format. CDbl throws for non-numeric input, and
                    ' that is caught below.
                    rs = oSBObob.Format_MoneyToString(CDbl(pValue), 1)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(pBindAlias).ValueEx = rs.Fields.Item(0).Value.ToString()

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oSBObob)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            End Select
        Catch ex As Exception
            ' Records the same error details as GetValDataSource, including the value that was
            ' being set.
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = "SBOTools.SetValDataSource(" & pFormUID & "," & pBindAlias & "," & pValue.ToString & ")"
            If pShowError Then
                StatusBarSetText(LastErrorSource & " : " & LastErrorString, BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Error)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Parses a string in the company's number format into a Double. Example: with ThousSep "." and
    ''' DecSep ",", "1.234,5" becomes "1234,5", then "1234.5", then 1234.5. The thousands separator
    ''' must be removed first: replacing the decimal separator first would give "1.234.5", which
    ''' would then lose both dots and parse as 12345.
    ''' </summary>
    Public Shared Function SBOVal(ByVal pStr As String) As Double
        Static Initialized As Boolean = False
        Static ThousSep As String = ""
        Static DecSep As String = ""
        Static ReplaceDec As Boolean = False
        Static ReplaceThous As Boolean = False

        ' Static locals persist across calls, so OADM is queried only once and later changes to
        ' the separators are not seen.
        If Not Initialized Then
            Dim TB As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            TB.DoQuery("SELECT ""ThousSep"", ""DecSep"" FROM ""OADM""")
            If Not TB.EoF Then
                ThousSep = TB.Fields.Item("ThousSep").Value
                DecSep = TB.Fields.Item("DecSep").Value
            End If
            ' An empty or space thousands separator is left in place, since Val already skips
            ' blanks.
            If ThousSep <> "" AndAlso ThousSep <> " " Then ReplaceThous = True
            ' Val only accepts "." as the decimal point, so any other company separator is swapped
            ' for it.
            If DecSep <> "." Then ReplaceDec = True
            Initialized = True
            System.Runtime.InteropServices.Marshal.ReleaseComObject(TB)
        End If

        If ReplaceThous Then
            If ReplaceDec Then
                Return Val(pStr.Replace(ThousSep, "").Replace(DecSep, "."))
            Else
                Return Val(pStr.Replace(ThousSep, ""))
            End If
        ElseIf ReplaceDec Then
            Return Val(pStr.Replace(DecSep, "."))
        Else
            Return Val(pStr)
        End If
    End Function

    ''' <summary>
    ''' Formats a Double as the company's decimal text. The 339 optional "#" digits allow every
    ''' significant digit without adding trailing zeros. Example: 1234.5 gives "1234.5", which
    ''' becomes "1234,5" when DecSep is ",". No thousands separator is inserted.
    ''' </summary>
    Public Shared Function SBOStr(ByVal pVal As Double) As String
        Static Initialized As Boolean = False
        Static DecSep As String = ""
        Static ReplaceDec As Boolean = False
        Static Culture As CultureInfo = Nothing

        If Not Initialized Then
            Dim TB As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            TB.DoQuery("SELECT ""DecSep"" FROM ""OADM""")
            If Not TB.EoF Then
                DecSep = TB.Fields.Item("DecSep").Value
            End If
            If DecSep <> "." Then ReplaceDec = True
            Initialized = True
            System.Runtime.InteropServices.Marshal.ReleaseComObject(TB)
            ' InvariantCulture is read-only, so a clone is needed before its decimal separator can
            ' be set.
            Culture = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
            Culture.NumberFormat.NumberDecimalSeparator = "."
        End If

        If ReplaceDec Then
            Return pVal.ToString("0." & New String("#"c, 339), Culture).Replace(".", DecSep).Trim
        Else
            Return pVal.ToString("0." & New String("#"c, 339), Culture)
        End If
    End Function

    Public Shared Sub ClearComboBox(ByVal pComboBox As SAPbouiCOM.ComboBox)
        ' The three public wrappers accept the typed combo controls and share one late-bound
        ' implementation.
        _ClearCombo(pComboBox)
    End Sub

    Public Shared Sub ClearComboBoxColumn(ByVal pComboBox As SAPbouiCOM.ComboBoxColumn)
        _ClearCombo(pComboBox)
    End Sub

    Public Shared Sub ClearButtonCombo(ByVal pButtonCombo As SAPbouiCOM.ButtonCombo)
        _ClearCombo(pButtonCombo)
    End Sub

    ''' <summary>
    ''' The Object parameter makes ValidValues resolve at run time, so any control exposing
    ''' ValidValues with Count and Remove works. Count is read once when the loop starts, and each
    ''' pass removes index 0, which empties the list; an empty list runs zero passes.
    ''' </summary>
    Private Shared Sub _ClearCombo(ByVal pCombo As Object)
        Dim i As Long
        Dim VV As Object = pCombo.ValidValues
        For i = VV.Count - 1 To 0 Step -1
            VV.Remove(0, BoSearchKey.psk_Index)
        Next
        VV = Nothing
    End Sub
#End Region
End Class
