' Opens a search window over a grid of another SAP Business One form and, on each entry, selects
' the next grid row whose cell matches. NewSearch builds an instance bound to the parent grid,
' loads the window from an embedded SRF and keeps the instance in a shared collection. SBOTools
' passes item events to the shared ItemEvents, which hands them to the instance owning that window
' uid. Choosing a column only prepares the value field. Typing a value or choosing one starts the
' scan, which resumes after the previous hit while the column is unchanged.
Imports IXVINOR_ClassLib
Imports SAPbobsCOM
Imports SAPbouiCOM

Public Class frmSearch
    Private Shared FormCount As Integer = 0
    ''' <summary>
    ''' Holds every instance made by NewSearch so that ItemEvents can find the one whose FormUid
    ''' matches the event's form.
    ''' </summary>
    Private Shared Forms As New Collection


    Private Form As SAPbouiCOM.Form
    Private FormUid As String
    Private parentForm As SAPbouiCOM.Form
    Private parentGrid As SAPbouiCOM.Grid
    Private ParentMatrix As SAPbouiCOM.Matrix

    Public Enum en_TypeGrid
        Grid = 0
        Matrix = 1
    End Enum

    Private LastColUid As String = ""
    Private LastPosition As Integer = 0
    ''' <summary>
    ''' Maps each searchable column uid to its BoGridColumnType. It is filled in Load and read in
    ''' ItemEvent to choose between the text field and the value combo.
    ''' </summary>
    Private ColUids As New Hashtable

    Public Shared Sub NewSearch(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pType As en_TypeGrid)
        Forms.Add(New frmSearch(pFormUID, pItemUID, pType))
    End Sub

    Private Sub New(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pType As en_TypeGrid)
        ' When the parent form is absent, the instance is still stored but has no window and a
        ' Nothing FormUid, so no event is ever routed to it.
        If SBOTools.FormExists(pFormUID) Then
            parentForm = SBOTools.SBOforms.Item(pFormUID)
            If pType = en_TypeGrid.Grid Then
                parentGrid = parentForm.Items.Item(pItemUID).Specific
                Load()
            Else
                ' The throw happens inside the constructor, so NewSearch adds nothing to Forms for
                ' a matrix.
                Throw New Exception("La recherche dans les matrix n'est actuellement pas géré")
            End If
        End If
    End Sub

    Private Sub Load()
        Dim XMLDOC As Xml.XmlDocument
        XMLDOC = SBOTools.LoadAndCleanSRF(SBOTools.GetEmbeddedFile("frmSearch.srf"))

        ' The shared counter is never decremented, so each window gets a new uid:
        ' IXVINOR_Search0, then IXVINOR_Search1.
        FormUid = "IXVINOR_Search" & CStr(FormCount)
        ' As for frmSelect, the window type joins the add-on's event filters (once), unless a lone
        ' ALL_FORMS filter already sends every event.
        Dim Eventfilters As SAPbouiCOM.EventFilters = SBOTools.SBOapp.GetFilter
        If FormCount = 0 AndAlso (Eventfilters.Count <> 1 OrElse Eventfilters.Item(0).EventType <> SAPbouiCOM.BoEventTypes.et_ALL_EVENTS OrElse Eventfilters.Item(0).Item(0).StringValue <> "ALL_FORMS") Then
            Eventfilters.Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS).AddEx("IXVINOR_Search")
            SBOTools.SBOapp.SetFilter(Eventfilters)
        End If
        FormCount += 1
        XMLDOC.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUid
        SBOTools.SBOapp.LoadBatchActions(StrCleanInnerXML(XMLDOC.InnerXml, False))

        Form = SBOTools.SBOforms.Item(FormUid)



        ' Mise à jour de l'affichage de la description des Item.
        Form.Items.Item("cColUid").DisplayDesc = True
        Form.Items.Item("cVal").DisplayDesc = True

        Form.Items.Item("tVal").Visible = True

        Form.Items.Item("cMethode").DisplayDesc = True

        If SBOTools.SBOcomp.Version >= "882000" Then
            CType(Form.Items.Item("cMethode").Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
        End If




        With CType(Form.Items.Item("cMethode").Specific, SAPbouiCOM.ComboBox).ValidValues
            ' ItemEvent only tests for "Like" (substring match). Any other method, including
            ' "Egale", means exact equality.
            .Add("Egale", "Egale")
            .Add("Like", "Contient")
        End With

        ' Restores the method saved by the last search, defaulting to "Egale". The saved column is
        ' reselected inside the loop below as soon as it is added.
        CType(Form.Items.Item("cMethode").Specific, SAPbouiCOM.ComboBox).Select(LocalGetSetting(My.Application.Info.ProductName, "Search", "LastMet", "Egale"), BoSearchKey.psk_ByValue)
        Dim LastCol As String = CStr(LocalGetSetting(My.Application.Info.ProductName, "Search", "LastCol", ""))

        If SBOTools.SBOcomp.Version >= "882000" Then
            CType(Form.Items.Item("cColUid").Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
        End If

        For i As Integer = 0 To parentGrid.Columns.Count - 1
            Dim col As SAPbouiCOM.GridColumn = parentGrid.Columns.Item(i)

            If col.Visible Then
                ' Only visible text and combo columns are offered. Other column types never enter
                ' ColUids or the column list.
                If col.Type = BoGridColumnType.gct_EditText OrElse col.Type = BoGridColumnType.gct_ComboBox Then
                    ColUids.Add(col.UniqueID, col.Type)
                    CType(Form.Items.Item("cColUid").Specific, SAPbouiCOM.ComboBox).ValidValues.Add(col.UniqueID, col.TitleObject.Caption)
                    If LastCol = col.UniqueID Then
                        CType(Form.Items.Item("cColUid").Specific, SAPbouiCOM.ComboBox).Select(col.UniqueID, BoSearchKey.psk_ByValue)
                    End If

                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Called by SBOTools for every item event; only the after pass of the search windows opened
    ''' by NewSearch is handled.
    ''' </summary>
    Public Shared Sub ItemEvents(ByRef pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        If pevent.BeforeAction OrElse pevent.FormTypeEx <> "IXVINOR_Search" Then Exit Sub
        For Each oSearch As frmSearch In Forms
            ' Only the instance whose window uid matches receives the event.
            If oSearch.FormUid = pformUID Then oSearch.ItemEvent(pevent)
        Next
    End Sub

    Private Sub ItemEvent(ByVal pevent As SAPbouiCOM.ItemEvent)
        Try
            ' The chosen column is read first because both the column-change branch and the search
            ' below use it.
            Dim sCol As String = CType(Form.Items.Item("cColUid").Specific, SAPbouiCOM.ComboBox).Value
            Dim sVal As String
            If pevent.ItemUID = "cColUid" AndAlso pevent.EventType = BoEventTypes.et_COMBO_SELECT Then
                ' A combo column is searched through its values (cVal), a text column by typing (tVal).
                Dim bCombo As Boolean = ColUids(sCol) = BoGridColumnType.gct_ComboBox
                Form.Items.Item("tVal").Visible = Not bCombo
                Form.Items.Item("cVal").Visible = bCombo
                If bCombo Then
                    With CType(Form.Items.Item("cVal").Specific, SAPbouiCOM.ComboBox).ValidValues
                        ' The old values are removed first so that values of a previously chosen
                        ' column do not remain mixed in.
                        While .Count > 0
                            .Remove(0, BoSearchKey.psk_Index)
                        End While
                        For Each oVal As SAPbouiCOM.ValidValue In CType(parentGrid.Columns.Item(sCol), SAPbouiCOM.ComboBoxColumn).ValidValues
                            .Add(oVal.Value, oVal.Description)
                        Next
                    End With
                End If
                ' Choosing a column only sets up the value field. No search is run until a value
                ' is entered.
                Exit Sub
            ElseIf pevent.ItemUID = "tVal" AndAlso pevent.EventType = BoEventTypes.et_VALIDATE Then
                sVal = CType(Form.Items.Item("tVal").Specific, SAPbouiCOM.EditText).Value
            ElseIf pevent.ItemUID = "cVal" AndAlso pevent.EventType = BoEventTypes.et_COMBO_SELECT Then
                sVal = CType(Form.Items.Item("cVal").Specific, SAPbouiCOM.ComboBox).Value
            Else
                Exit Sub
            End If

            Dim sMet As String = CType(Form.Items.Item("cMethode").Specific, SAPbouiCOM.ComboBox).Value
            LocalSaveSetting(My.Application.Info.ProductName, "Search", "LastMet", sMet)
            LocalSaveSetting(My.Application.Info.ProductName, "Search", "LastCol", sCol)
            ' The search goes on after the last row found while the column stays the same.
            For i As Integer = If(sCol = LastColUid, LastPosition + 1, 0) To parentGrid.Rows.Count - 1
                ' Converts the displayed row to its data table row. Rows giving a negative index
                ' are skipped.
                Dim iRow As Integer = parentGrid.GetDataTableRowIndex(i)
                If iRow < 0 Then Continue For
                Dim sCell As String = GetStr(parentGrid.DataTable.GetValue(sCol, iRow))
                ' With "Like", sVal "dup" matches "Dupont" because InStr with CompareMethod.Text
                ' ignores case and returns 1. With exact matching, "dup" = "Dupont" is false.
                If If(sMet = "Like", InStr(sCell, sVal, CompareMethod.Text) > 0, sCell = sVal) Then
                    ' The selection is cleared so only the found row is selected. The displayed
                    ' index i, not the data table index, is selected and stored.
                    parentGrid.Rows.SelectedRows.Clear()
                    parentGrid.Rows.SelectedRows.Add(i)
                    LastColUid = sCol
                    LastPosition = i
                    Exit Sub
                End If
            Next
            ' When nothing matches, LastColUid and LastPosition keep their values, so the next
            ' search in the same column again starts after the old hit.
            SBOTools.SetStatusBarMessage(My.Application.Info.ProductName & " : " & Form.Title & " : Aucun enregistrement trouvé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
        Catch ex As Exception
            ' Any error in the handler is shown on the status bar instead of leaving the event
            ' handler.
            SBOTools.SBOapp.SetStatusBarMessage("Recherche : " & ex.Message)
        End Try
    End Sub

End Class
