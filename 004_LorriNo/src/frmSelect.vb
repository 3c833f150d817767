' Choose-from-list dialog: each instance loads an embedded form, runs a caller-supplied query into
' its grid and reports the KeyColumn values the user picks. Instances are registered by form UID
' in a shared table, and the host must route item events to the shared ItemEvents, which finds the
' instance, handles Select, Cancel and header-click sorting, and raises the shared events. Set
' KeyColumn and SelectColumnPosition before assigning SQL_Select. Multi-select mode is recognised
' by the grid's ms_None selection mode, and ticks live in a "Sélectionné" column holding Y or N.
Imports System.Xml
Public Class frmSelect
    ''' <summary>
    ''' Shared events, so every subscriber receives every selection; ParentFormUid tells the caller
    ''' which form opened the dialog, and the collection is keyed by the key values themselves.
    ''' </summary>
    Shared Event SelectCompleted(ParentFormUid As String, Colselected As Collection)
    Shared Event SelectComplete_Continue(ParentFormUid As String, Colselected As Collection)
    ''' <summary>
    ''' Suffix appended to the form type and to the layout settings key, so dialogs of different
    ''' types keep separate layouts.
    ''' </summary>
    Dim MyType As String
    Dim sboform As SAPbouiCOM.Form
    Dim ZeGrid As SAPbouiCOM.Grid
    Public formUID As String
    Dim parentformUID As String
    Public KeyColumn As String
    Public Enum ColumnPosition
        Debut
        Fin
    End Enum
    ''' <summary>
    ''' Decides whether the automatically added checkbox column goes first or last in multi-select
    ''' mode.
    ''' </summary>
    Public SelectColumnPosition As ColumnPosition = ColumnPosition.Fin

    Property title As String
        Get
            Return sboform.Title
        End Get
        Set(value As String)
            sboform.Title = value
        End Set
    End Property

    Private _SQL_Select As String = ""
    Private _Adocn As ADODB.Connection = Nothing
    Private _multiselect As Boolean = False
    ''' <summary>
    ''' "%" matches no column UID, so the first header click on any column sorts ascending.
    ''' </summary>
    Private lastorderby As String = "%"
    Private LastOrderByDesc As Boolean = False
    ''' <summary>
    ''' Runs the query through the SBOTools ADO wrapper when a connection is given, otherwise
    ''' through the grid's own DataTable, then configures the columns for single or multi selection.
    ''' </summary>
    WriteOnly Property SQL_Select(Optional ByVal multiSelect As Boolean = False, Optional ByVal pAdocn As ADODB.Connection = Nothing) As String
        Set(value As String)
            _SQL_Select = value
            _multiselect = multiSelect
            _Adocn = pAdocn
            sboform.Freeze(True)
            If Not pAdocn Is Nothing Then
                Dim sbo_dt As New SBOTools.UI.DataTable(ZeGrid.DataTable)
                sbo_dt.ExecuteQuery(value, pAdocn)
            Else
                ZeGrid.DataTable.ExecuteQuery(value)
            End If
            ' Multi-select uses checkbox ticks rather than row selection, which is why ItemEvents
            ' treats ms_None as multi-select mode.
            If multiSelect Then
                ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
            Else
                ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto
            End If
            Dim MyColum As Boolean = False
            For Each mycol As SAPbouiCOM.GridColumn In ZeGrid.Columns
                If mycol.UniqueID = "Sélectionné" Then
                    mycol.Editable = True
                    mycol.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                    MyColum = True
                    mycol.Visible = multiSelect
                Else

                    mycol.Editable = False
                End If
            Next
            sboform.Freeze(False)
            sboform.Items.Item("ZeGrid").Refresh()
            ' Without a "Sélectionné" column, the query is wrapped and the property re-assigned;
            ' e.g. "SELECT ItemCode FROM OITM" with Fin becomes Select *, 'N' as "Sélectionné"
            ' from(SELECT ItemCode FROM OITM)V. The second pass finds the column, so it recurses
            ' only once and leaves the wrapped query in _SQL_Select for later sorting.
            If Not MyColum Then
                If multiSelect Then
                    SQL_Select(True, pAdocn) = "Select " & IIf(SelectColumnPosition = ColumnPosition.Debut, "'N' as ""Sélectionné"", *", "*, 'N' as ""Sélectionné""") & " from(" & value & ")V"
                    Exit Property
                End If
            End If
            ' Reached only on the final pass, since the wrapping branch exits after the recursive
            ' call has already done this.
            Me.sboform.Settings.MatrixUID = "ZeGrid"
            Me.sboform.Settings.Enabled = True
        End Set
    End Property

    ''' <summary>
    ''' Walks visible grid rows and maps each to its DataTable row, because sorting can make them
    ''' differ; every matching row is ticked in multi-select mode, while in single mode each match
    ''' replaces the selection, so the last match wins.
    ''' </summary>
    Sub AddSelectedValue(pVal As Object)
        For i As Integer = 0 To ZeGrid.Rows.Count - 1
            Dim Index As Integer = ZeGrid.GetDataTableRowIndex(i)
            If ZeGrid.DataTable.GetValue(KeyColumn, Index) = pVal Then
                If _multiselect Then
                    ZeGrid.DataTable.SetValue("Sélectionné", Index, "Y")
                Else
                    ZeGrid.Rows.SelectedRows.Clear()
                    ZeGrid.Rows.SelectedRows.Add(i)
                End If
            End If
        Next

    End Sub

    ReadOnly Property visible As Boolean
        Get
            ' AndAlso avoids touching the form object once the form no longer exists.
            Return SBOTools.FormExists(formUID) AndAlso sboform.Visible
        End Get
    End Property

    ''' <summary>
    ''' Form UID to instance map, used by ItemEvents to find the dialog; entries are removed when
    ''' the form closes.
    ''' </summary>
    Private Shared colForms As New Hashtable

    ''' <summary>
    ''' Form types already added to the application event filter, so each type is registered at most
    ''' once.
    ''' </summary>
    Private Shared ColOfManagedType As New Hashtable

    ''' <summary>
    ''' Counter shared by all instances; it is not reset, so later dialogs start searching from the
    ''' last UID used.
    ''' </summary>
    Private Shared IXVINOR_Select As Int32 = 1

    Sub New(pformUID As String, Optional ConserveAffichageFenetreAvailable As Boolean = False, Optional ByVal pType As String = "")
        MyType = pType
        Dim myxml As New XmlDocument
        parentformUID = pformUID
        formUID = "IXVINOR_Sel" & IXVINOR_Select.ToString
        ' If IXVINOR_Sel1 is still open, the counter moves to 2, 3 and so on until a free UID is
        ' found.
        While SBOTools.FormExists(formUID)
            IXVINOR_Select += 1
            formUID = "IXVINOR_Sel" & IXVINOR_Select.ToString
        End While
        myxml = SBOTools.LoadAndCleanSRF(SBOTools.GetEmbeddedFile("frmSelect.srf"))
        myxml.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID
        ' Dialogs of the same product and pType share one form type, and hence one filter entry.
        Dim lMyType As String = "IXVINOR-SEL" & My.Application.Info.ProductName & pType
        If Not ColOfManagedType.ContainsKey(lMyType) Then
            ColOfManagedType.Add(lMyType, lMyType)

            Dim Eventfilters As SAPbouiCOM.EventFilters

            Eventfilters = SBOTools.SBOapp.GetFilter
            ' A single ALL_EVENTS filter for "ALL_FORMS" already lets every form through;
            ' otherwise the type is added to the first ALL_EVENTS filter, or to a new one, and the
            ' filter is re-applied.
            If Eventfilters.Count <> 1 OrElse Eventfilters.Item(0).EventType <> SAPbouiCOM.BoEventTypes.et_ALL_EVENTS OrElse Eventfilters.Item(0).Item(0).StringValue <> "ALL_FORMS" Then
                Dim FilterFound As Boolean = False
                For i As Integer = 0 To Eventfilters.Count - 1
                    If Eventfilters.Item(i).EventType = SAPbouiCOM.BoEventTypes.et_ALL_EVENTS Then
                        Eventfilters.Item(i).AddEx(lMyType)
                        FilterFound = True
                        Exit For
                    End If
                Next
                If Not FilterFound Then
                    With Eventfilters.Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS)
                        .AddEx(lMyType)
                    End With
                End If
                SBOTools.SBOapp.SetFilter(Eventfilters)
            End If
        End If
        myxml.SelectSingleNode("/Application/forms/action/form/@FormType").Value = lMyType
        SBOTools.SBOapp.LoadBatchActions(IXVINOR_ClassLib.Objets.StrCleanInnerXML(myxml.InnerXml))

        ' Restores the saved layout under the same key that ItemEvents saves to when the form
        ' closes.
        SBOTools.FormLoadSettings(My.Application.Info.ProductName & "-CFL" & pType, formUID)

        sboform = SBOTools.SBOforms.Item(formUID)
        sboform.AutoManaged = True
        sboform.Items.Item("chConsAff").Visible = ConserveAffichageFenetreAvailable
        ZeGrid = sboform.Items.Item("ZeGrid").Specific
        ' Set to ms_None until SQL_Select sets the real mode.
        ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None
        colForms.Add(formUID, Me)
    End Sub
    ''' <summary>
    ''' Ignores events from other form types and from UIDs not in colForms, so it is safe to call
    ''' for every item event.
    ''' </summary>
    Public Shared Sub ItemEvents(ByRef pformUID As String, ByRef pevent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)
        Try
            If Not ColOfManagedType.Contains(pevent.FormTypeEx) Then
                Exit Sub
            End If
            Dim newEv As frmSelect = colForms(pformUID)
            If newEv Is Nothing Then
                Exit Sub
            End If

            If pevent.BeforeAction Then
                If pevent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then
                    ' Before close, the layout is saved and the instance is dropped, so later
                    ' events for this UID exit early.
                    SBOTools.FormSaveSettings(My.Application.Info.ProductName & "-CFL" & newEv.MyType, pformUID)
                    colForms.Remove(pformUID)
                End If
            End If

            If pevent.BeforeAction Then

                If pevent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                    If pevent.ItemUID = "chConsAff" Then
                        newEv.sboform.Items.Item("chConsAff").Enabled = False
                    End If
                    If pevent.ItemUID = "bSelect" Then

                        Dim ColSelected As New Collection


                        ' In multi-select mode, ticked rows are read straight from the DataTable;
                        ' a key value ticked twice makes Collection.Add throw, and the catch below
                        ' only shows the message.
                        If newEv.ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_None Then
                            For i As Integer = 0 To newEv.ZeGrid.DataTable.Rows.Count - 1
                                If newEv.ZeGrid.DataTable.GetValue("Sélectionné", i).ToString = "Y" Then
                                    ColSelected.Add(newEv.ZeGrid.DataTable.GetValue(newEv.KeyColumn, i), newEv.ZeGrid.DataTable.GetValue(newEv.KeyColumn, i), , )
                                End If
                            Next
                        Else
                            ' Single mode needs exactly one selected row; otherwise the press is
                            ' cancelled with a status message.
                            If newEv.ZeGrid.Rows.SelectedRows.Count = 1 Then
                                Dim rowindex As Integer = newEv.ZeGrid.GetDataTableRowIndex(newEv.ZeGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                                ColSelected.Add(newEv.ZeGrid.DataTable.GetValue(newEv.KeyColumn, rowindex), newEv.ZeGrid.DataTable.GetValue(newEv.KeyColumn, rowindex), , )
                            Else
                                SBOTools.SBOapp.SetStatusBarMessage("Veuillez sélectionner un enregistrement")
                                pbubbleEvent = False
                                Exit Sub
                            End If
                        End If
                        ' With SeqSel set to Y, the dialog stays open so the user can select
                        ' repeatedly, and SelectComplete_Continue is raised instead.
                        If newEv.sboform.DataSources.UserDataSources.Item("SeqSel").ValueEx <> "Y" Then
                            newEv.sboform.Close()

                            RaiseEvent SelectCompleted(newEv.parentformUID, ColSelected)
                        Else
                            RaiseEvent SelectComplete_Continue(newEv.parentformUID, ColSelected)
                        End If
                    End If
                    ' Cancel closes the dialog and raises SelectCompleted with an empty
                    ' collection, which callers can read as no selection.
                    If pevent.ItemUID = "2" Then
                        Dim ColSelected As New Collection
                        newEv.sboform.Close()

                        RaiseEvent SelectCompleted(newEv.parentformUID, ColSelected)
                        pbubbleEvent = False
                    End If
                End If

            End If
            If pevent.ItemUID = "ZeGrid" Then
                If pevent.BeforeAction Then
                    If pevent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED OrElse pevent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK OrElse pevent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK Then
                        ' A negative row is the column header; a plain click on a column title,
                        ' not on the row header and without Ctrl, re-sorts the grid.
                        If pevent.Row < 0 Then
                            If pevent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK Then
                                If pevent.ColUID <> "RowsHeader" Then
                                    If pevent.Modifiers = SAPbouiCOM.BoModifiersType.mt_CTRL Then
                                        Exit Sub
                                    End If
                                    newEv.sboform.Freeze(True)
                                    Try
                                        ' Clicking "ItemCode" sorts ascending, clicking it again
                                        ' sorts descending, and clicking another column restarts
                                        ' at ascending.
                                        If newEv.lastorderby = pevent.ColUID Then
                                            newEv.LastOrderByDesc = Not newEv.LastOrderByDesc
                                        Else
                                            newEv.lastorderby = pevent.ColUID
                                            newEv.LastOrderByDesc = False
                                        End If


                                        ' Ticked rows are remembered by key so they can be ticked again after the query.
                                        Dim keptKeys As New Collection
                                        If newEv._multiselect Then
                                            For i As Integer = 0 To newEv.ZeGrid.DataTable.Rows.Count - 1
                                                If newEv.ZeGrid.DataTable.GetValue("Sélectionné", i).ToString = "Y" Then
                                                    keptKeys.Add(newEv.ZeGrid.DataTable.GetValue(newEv.KeyColumn, i))
                                                End If
                                            Next
                                        End If
                                        If Not newEv._Adocn Is Nothing Then
                                            Dim sbo_dt As New SBOTools.UI.DataTable(newEv.ZeGrid.DataTable)
                                            ' ORDER BY is appended to the stored query, so with a
                                            ' wrapped query it applies to the outer subselect; the
                                            ' column UID is double-quoted as an identifier.
                                            sbo_dt.ExecuteQuery(newEv._SQL_Select & vbCrLf & " ORDER BY """ & newEv.lastorderby & """" & IIf(newEv.LastOrderByDesc, " DESC", ""), newEv._Adocn)
                                        Else
                                            newEv.ZeGrid.DataTable.ExecuteQuery(newEv._SQL_Select & vbCrLf & " ORDER BY """ & newEv.lastorderby & """" & IIf(newEv.LastOrderByDesc, " DESC", ""))
                                        End If


                                        ' Re-running the query rebuilds the columns, so checkbox
                                        ' and read-only settings must be applied again.
                                        newEv.sboform.Settings.MatrixUID = "ZeGrid"
                                        newEv.sboform.Settings.Enabled = True
                                        For Each mycol As SAPbouiCOM.GridColumn In newEv.ZeGrid.Columns
                                            If mycol.UniqueID = "Sélectionné" Then
                                                mycol.Editable = True
                                                mycol.Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
                                                mycol.Visible = newEv._multiselect
                                            Else

                                                mycol.Editable = False
                                            End If
                                        Next
                                        ' The new result has every tick reset to 'N', so the
                                        ' remembered keys are ticked again by matching on
                                        ' KeyColumn.
                                        For Each keptKey As Object In keptKeys
                                            newEv.AddSelectedValue(keptKey)
                                        Next
                                    Catch
                                        ' Unfreezes before rethrowing, so a failed query does not
                                        ' leave the form frozen; the outer handler reports it.
                                        newEv.sboform.Freeze(False)
                                        Throw
                                    End Try
                                End If


                            End If
                            newEv.sboform.Freeze(False)
                            ' Every press, click or double-click on the header row is consumed
                            ' here, so the grid's own header handling never runs.
                            pbubbleEvent = False

                        Else
                            ' In single mode a click selects only that row, and a double-click
                            ' presses bSelect, which comes back through this handler as a Select.
                            If newEv.ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then
                                Dim ColSelected As New Collection

                                newEv.ZeGrid.Rows.SelectedRows.Clear()
                                newEv.ZeGrid.Rows.SelectedRows.Add(pevent.Row)
                                If pevent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK Then
                                    newEv.sboform.Items.Item("bSelect").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                                End If
                            End If

                        End If


                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure ends up as a status bar message, and pbubbleEvent keeps whatever value
            ' it had when the error occurred.
            SBOTools.SBOapp.SetStatusBarMessage("Selection : " & ex.Message)
        End Try
    End Sub
End Class
