' Routes SAP Business One UI events (form data, menu and right-click) to clsSBOForms wrappers
' registered in the shared Forms.htForms table by form UID, and keeps the application's event
' filters in step with the form types in use. A form must go through Forms.Add before any of its
' events are forwarded: Add loads and registers the wrapper, optionally sets up automatic record
' handling on a user table, and adds the form type to the filters. Forms also loads forms from XML
' files and widens a form's maximum size to fit its items. Menus wraps menu creation with
' existence checks and removal. ComboBox fills combo valid values from SQL, either as one XML
' batch or one value at a time.
Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools
    Partial Public Class UI

        ''' <summary>
        ''' Set the required event to received it
        ''' </summary>
        ''' <param name="pEventType">Event type like: <see cref="SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED"/></param>
        ''' <param name="pFormType">Form type like: <see cref="SAPbouiCOM.BoFormTypes.fts_PurchaseOrder"/></param>
        ''' <remarks>Use it With the advanced filter Or Not into SBOBase *.vb Class ; in SBOBase_FormDataEvent Function</remarks>
        Public Shared Sub CheckEventFilter(pEventType As SAPbouiCOM.BoEventTypes, Optional pFormType As String = Nothing)
            ' Without an application object no filter can be read or written, so the call does
            ' nothing.
            If SBOApp Is Nothing Then Exit Sub

            'Recherche si le type d'event est présent
            Dim oFilters As SAPbouiCOM.EventFilters = SBOApp.GetFilter()
            ' No filters, or only the single catch-all et_ALL_EVENTS entry limited to "ALL_FORMS",
            ' counts as "no specific filtering". It is replaced by a new empty collection, so the
            ' first call builds a specific list rather than extending the catch-all.
            If oFilters Is Nothing OrElse oFilters.Count = 0 OrElse (oFilters.Count = 1 AndAlso oFilters.Item(0).EventType = SAPbouiCOM.BoEventTypes.et_ALL_EVENTS AndAlso oFilters.Item(0).Count = 1 AndAlso oFilters.Item(0).Item(0).StringValue = "ALL_FORMS") Then
                'Créer un nouvel objet EventFilters
                oFilters = New SAPbouiCOM.EventFiltersClass()
            End If

            Dim oFilter As SAPbouiCOM.EventFilter = Nothing
            ' Reuses the first existing filter entry for this event type, so repeated calls never
            ' create duplicate entries for one event.
            For i As Integer = 0 To oFilters.Count - 1
                If oFilters.Item(i).EventType = pEventType Then
                    oFilter = oFilters.Item(i)
                    Exit For
                End If
            Next i
            ' An event type not yet filtered gets a new entry appended to the collection.
            If oFilter Is Nothing Then oFilter = oFilters.Add(pEventType)

            'Recherche si le formType est présent
            If pFormType IsNot Nothing Then
                ' A form type already listed returns at once, without calling SetFilter, because
                ' the collection is unchanged.
                For i As Integer = 0 To oFilter.Count - 1
                    If oFilter.Item(i).StringValue = pFormType Then Exit Sub
                Next
                ' With pFormType left as Nothing, no form type is added, and the event entry is
                ' written back as it stands.
                oFilter.AddEx(pFormType)
            End If
            ' Edits to oFilters take effect only when the whole collection is written back here.
            SBOApp.SetFilter(oFilters)

        End Sub

        ''' <summary>
        ''' Looks up the event's FormUID in htForms and forwards the event to that wrapper; forms
        ''' never registered through Forms.Add are ignored. Errors raised by the wrapper go to the
        ''' status bar, and any other failure shows a message box.
        ''' </summary>
        Private Shared Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.FormDataEvent
            Try
                Dim sFormUID As String = BusinessObjectInfo.FormUID
                Try
                    With Forms.htForms
                        If .ContainsKey(sFormUID) Then DirectCast(.Item(sFormUID), clsSBOForms).FormDataEvent(BusinessObjectInfo, BubbleEvent)
                    End With
                Catch ex As Exception
                    ' The message carries form type, UID, event type and stack trace, so a failure
                    ' can be traced to one form without a debugger.
                    SetStatusBarMessage(My.Application.Info.ProductName & " : SBOapp_FormDataEvent : " & ex.Message & " (Détails: FormType=" & BusinessObjectInfo.FormTypeEx.ToString & ",FormUID=" & sFormUID.ToString & ",Evt=" & BusinessObjectInfo.EventType.ToString & " " & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try
        End Sub
        ''' <summary>
        ''' Dispatches by the currently active form, not by any form named in pVal. The wrapper's
        ''' own MenuEvent runs first and can set BubbleEvent to False, which then skips the
        ''' automatic record handling below.
        ''' </summary>
        Private Shared Sub SBOApp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOApp.MenuEvent
            Try

                Try
                    'Récupération du FormUID
                    Try
                        ' If no form is active, or reading it throws, the handler returns and
                        ' leaves BubbleEvent as it came in.
                        If SboActiveForm Is Nothing Then Exit Sub
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    Dim sFormUID As String = SboActiveForm.UniqueID
                    With Forms.htForms
                        If .ContainsKey(sFormUID) Then

                            With DirectCast(.Item(sFormUID), clsSBOForms)
                                .MenuEvent(pVal, BubbleEvent)

                                ' Automatic handling applies only to forms given a user table in
                                ' Forms.Add, which sets AutoManaged and AutoManage.
                                If .AutoManaged Then

                                    ' Acts only in the before phase and only while the event is
                                    ' still allowed to proceed, so a wrapper that cancelled the
                                    ' menu also stops these actions.
                                    If pVal.BeforeAction Then
                                        If BubbleEvent Then
                                            Select Case pVal.MenuUID
                                                Case "1282", "1281" 'créer, rechercher
                                                    ' With AutoNew on, the managed record is cleared and
                                                    ' the key field item is enabled so the user can
                                                    ' enter a key.
                                                    If .AutoManage.AutoNew Then
                                                        .AutoManage.Clear()
                                                        .SBOForm.Items.Item(.AutoManage.KeyField_ItemName).Enabled = True
                                                    End If
                                                Case "1290" 'Move first record
                                                    ' Each navigation menu moves the managed record only
                                                    ' when AutoBrowse is on; otherwise the menu passes
                                                    ' through untouched.
                                                    If .AutoManage.AutoBrowse Then
                                                        .AutoManage.MoveFirst()
                                                    End If
                                                Case "1289"  'Move previous record
                                                    If .AutoManage.AutoBrowse Then
                                                        .AutoManage.MovePrevious()
                                                    End If
                                                Case "1288"  'Move next record
                                                    If .AutoManage.AutoBrowse Then
                                                        .AutoManage.MoveNext()
                                                    End If
                                                Case "1291"  'Move last record
                                                    If .AutoManage.AutoBrowse Then
                                                        .AutoManage.MoveLast()
                                                    End If
                                            End Select
                                        End If
                                    End If
                                End If

                            End With
                        End If
                    End With

                Catch ex As Exception
                    ' Errors inside the dispatch are reported on the status bar; only failures
                    ' outside it reach the message box in the outer Catch.
                    SetStatusBarMessage(My.Application.Info.ProductName & " : SBOApp_MenuEvent : " & ex.Message & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End Try

            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
            End Try
        End Sub
        ''' <summary>
        ''' Like the menu handler, this dispatches by the active form and exits quietly when there
        ''' is none.
        ''' </summary>
        Private Shared Sub SBOApp_RightClickEvent(ByRef eventInfo As SAPbouiCOM.ContextMenuInfo, ByRef BubbleEvent As Boolean) Handles SBOApp.RightClickEvent
            Try
                Dim sFormUID As String
                'Récupération du FormUID
                Try
                    If SboActiveForm Is Nothing Then Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
                sFormUID = SboActiveForm.UniqueID
                With Forms.htForms
                    ' The wrapper receives BubbleEvent by reference and can cancel the right-click
                    ' for its form.
                    If .ContainsKey(sFormUID) Then DirectCast(.Item(sFormUID), clsSBOForms).RightClickEvent(eventInfo, BubbleEvent)
                End With
            Catch ex As Exception
                MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")

            End Try
        End Sub

        ''' <summary>
        ''' Classe SBO outils et fonction relatifs au Form
        ''' </summary>
        Public Class Forms

            ''' <summary>
            ''' Maps the key returned by clsSBOForms.Load to its wrapper. All three event handlers
            ''' read it, and they only find forms registered through Add.
            ''' </summary>
            Public Shared htForms As New Hashtable

            ''' <summary>
            ''' Registers a form wrapper so the shared event handlers dispatch to it.
            ''' pAutoManageUserTable switches on automatic record handling for that table, and
            ''' pAutoAddEvents adds the form type to the event filters.
            ''' </summary>
            Public Shared Sub Add(ByVal pForm As clsSBOForms, Optional ByVal pAutoAddEvents As Boolean = True, Optional ByVal pCFLAutoManaged As Boolean = False, Optional ByVal pAutoManageUserTable As String = "", Optional ByVal pAutoManageUserTableKeyField As String = "Code")
                Dim sKey As Object
                sKey = pForm.Load("") 'chargement form XML par le constructeur ; si déjà loadé, c'est l'UID qui sera retourné ; sinon ca sera le nom du form/fichier XML
                ' The key returned by Load also serves to fetch the live SBO form, so it must
                ' match an open form's UID.
                pForm.SBOForm = SBOApp.Forms.Item(sKey)
                pForm.CFLAutoManaged = pCFLAutoManaged
                If pAutoManageUserTable <> "" Then
                    ' Brackets and "@" are stripped from the table name, so "[@MYTAB]" becomes
                    ' "MYTAB" before reaching clsAutoManage.
                    pForm.AutoManage = New clsSBOForms.clsAutoManage(pForm, pAutoManageUserTable.Replace("@", "").Replace("[", "").Replace("]", ""), pAutoManageUserTableKeyField)
                    pForm.AutoManaged = True
                End If

                ' Hashtable.Add throws on a duplicate key, so registering a second wrapper under
                ' the same UID fails after the wrapper's properties are already set.
                htForms.Add(sKey, pForm)

                If pAutoAddEvents Then
                    ' Static, so it persists across all calls and each form type is processed at
                    ' most once per run.
                    Static htSBOBase_FormType As New Hashtable
                    Dim sFormType As Object = pForm.SBOForm.TypeEx
                    If Not htSBOBase_FormType.ContainsKey(sFormType) Then
                        Dim oFilters As SAPbouiCOM.EventFilters = SBOApp.GetFilter

                        ' A form type is only added when filters are set other than the lone
                        ' catch-all et_ALL_EVENTS one. It is recorded below either way, so a type
                        ' seen while filters were absent is never added later.
                        If oFilters.Count > 1 OrElse (oFilters.Count = 1 AndAlso oFilters.Item(0).EventType <> SAPbouiCOM.BoEventTypes.et_ALL_EVENTS) Then
                            'By SubType => 
                            'Par formType sinon on est au niveau global de l'événement et le filtre est lancé pour tous les forms !
                            oFilters.Add(SAPbouiCOM.BoEventTypes.et_ALL_EVENTS).AddEx(sFormType)
                            ' The extended collection must be written back for the new form type
                            ' entry to take effect.
                            SBOApp.SetFilter(oFilters)
                        End If

                        ' Recorded whether or not the filter was changed, so later forms of this
                        ' type skip the filter step entirely.
                        htSBOBase_FormType.Add(sFormType, sFormType)
                    End If

                End If
            End Sub

            ''' <summary>
            ''' Chargement d'un form depuis un fichier et retourne l'UID du form crée ; si l'UID du form (pFormUID) est précisé, il doit être unique !
            ''' </summary>
            ''' <param name="pXMLFile">Nom du fichier XML</param>
            ''' <param name="pFormUID">L'ID du form à utiliser ; si existe déjà genere une exception</param>
            ''' <returns>UID du form créé</returns>
            Public Shared Function LoadFromXML(pXMLFile As String, Optional pFormUID As String = "") As String
                ' Static counter shared by all calls. It is incremented before use, so the first
                ' generated UID for FormType "X" is "X2", then "X3", and so on.
                Static idf As Integer = 1

                'Chargement d'une form à partir d'un fichier XML
                Dim oXmlDoc As New System.Xml.XmlDocument
                Dim _pFormUID As String = pFormUID
                Dim _pXMLFile As String = pXMLFile
                ' A bare file name (no backslash) is resolved against AppPath(True); any path with
                ' a backslash is used as given.
                If Not _pXMLFile.Contains("\") Then _pXMLFile = AppPath(True) & _pXMLFile
                oXmlDoc.Load(_pXMLFile)
                ' A fixed image folder path embedded in the XML is rewritten to the application
                ' path, so picture references resolve from where the application runs.
                oXmlDoc.InnerXml = StrCleanInnerXML(oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath(True)), False)
                ' The counter advances even when the caller supplies pFormUID, so generated UIDs
                ' can skip numbers.
                idf += 1
                If _pFormUID = "" Then _pFormUID = oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value & idf.ToString

                ' Overwrites the form's uid attribute, so the form opens under the returned UID
                ' whatever the file contained.
                oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = _pFormUID

                FormXMLLoadSettings(My.Application.Info.ProductName, oXmlDoc, True, False, "")
                ' The form is created only here, after the XML has been adjusted by
                ' FormXMLLoadSettings and cleaned again.
                SBOApp.LoadBatchActions(StrCleanInnerXML(oXmlDoc.InnerXml, False))

                Return _pFormUID
            End Function

            ''' <summary>
            ''' Test l'éxistence de l'item dans le Formulaire (Checked with ALL_ITEMS of the Form_DataLoad SBO Event)
            ''' </summary>
            ''' <param name="pForm">Form object</param>
            ''' <param name="pItemUID">Nom de l'item dans le form à controler</param>
            ''' <returns>TRUE si l'item existe ; sinon FALSE</returns>
            Public Shared Function ExistsItem(pForm As SAPbouiCOM.Form, pItemUID As String) As Boolean
                'Verifie que l'item pItemUID exsite bien dans l'object Form d'SBO
                Dim bFind As Boolean = False
                ' Scans items by index and stops at the first UniqueID match; a form with no items
                ' returns False.
                Dim i As Integer = 0
                Dim iCountItem As Integer = pForm.Items.Count

                While bFind = False AndAlso i < iCountItem
                    bFind = pForm.Items.Item(i).UniqueID = pItemUID
                    i += 1
                End While

                Return bFind
            End Function

            Public Shared Sub CorrigeFormSize(ByRef pForm As SAPbouiCOM.Form)
                Dim oXml As New System.Xml.XmlDocument
                Dim oNode As System.Xml.XmlNode
                pForm.Update()
                oXml.InnerXml = StrCleanInnerXML(pForm.GetAsXML, False)
                Dim iMaxBottom As Integer = 0
                Dim iMaxRight As Integer = 0
                ' Computes the furthest bottom and right edges over all non-picture items. For
                ' example, top 100 and height 15 give a bottom of 115.
                For Each oNode In oXml.SelectSingleNode("/Application/forms/action/form/items/action").ChildNodes
                    If CInt(oNode.Attributes("type").Value) <> SAPbouiCOM.BoFormItemTypes.it_PICTURE Then 'Ignore the PICTURE TYPE
                        Dim Bottom As Integer = CInt(oNode.Attributes("top").Value) + CInt(oNode.Attributes("height").Value)
                        Dim Right As Integer = CInt(oNode.Attributes("left").Value) + CInt(oNode.Attributes("width").Value)
                        If iMaxBottom < Bottom Then iMaxBottom = Bottom
                        If iMaxRight < Right Then iMaxRight = Right
                    End If
                Next

                ' The maximum height and width are raised to the item extent only when the client
                ' area is smaller; otherwise they are left as they are.
                If pForm.ClientHeight < iMaxBottom Then pForm.MaxHeight = iMaxBottom
                If pForm.ClientWidth < iMaxRight Then pForm.MaxWidth = iMaxRight
            End Sub
            Public Shared Sub Resize(pform As SAPbouiCOM.Form, pHeight As Integer, pWidth As Integer)
                ' Caps the maximum size at the current client size before resizing.
                ' CorrigeFormSize then raises it again only as far as the items reach.
                pform.MaxHeight = pform.ClientHeight
                pform.MaxWidth = pform.ClientWidth
                pform.Resize(pHeight, pWidth)
                CorrigeFormSize(pform)
            End Sub
        End Class

        Public Class Menus
            ''' <summary>
            ''' Builds creation parameters from the arguments and delegates to AddEx. A null parent
            ''' returns Nothing and no menu is created.
            ''' </summary>
            Public Shared Function Add(pParentMenu As SAPbouiCOM.Menus, pMenuUID As String, pMenuString As String, pType As SAPbouiCOM.BoMenuType, Optional pPosition As Integer = 0, Optional pRemoveIfExists As Boolean = True, Optional pNoCheckIfExists As Boolean = False, Optional pImageName As String = "") As SAPbouiCOM.MenuItem
                If pParentMenu Is Nothing Then Return Nothing
                Dim oCreate As SAPbouiCOM.MenuCreationParams = SBOApp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                oCreate.UniqueID = pMenuUID
                oCreate.String = pMenuString
                oCreate.Type = pType
                oCreate.Position = pPosition
                If pImageName <> String.Empty Then
                    oCreate.Image = pImageName
                End If
                Return AddEx(pParentMenu, oCreate, pRemoveIfExists, pNoCheckIfExists)
            End Function
            Public Shared Function AddEx(pParentMenu As SAPbouiCOM.Menus, pMenuItemParams As SAPbouiCOM.MenuCreationParams, Optional pRemoveIfExists As Boolean = True, Optional pNoCheckIfExists As Boolean = False) As SAPbouiCOM.MenuItem
                If pParentMenu Is Nothing Then Return Nothing
                Dim _bExists As Boolean = False
                ' When pNoCheckIfExists is set, no lookup is made, _bExists stays False and the
                ' add is attempted directly.
                If Not pNoCheckIfExists Then _bExists = Exists(pParentMenu, pMenuItemParams.UniqueID)
                ' By default an existing menu is removed and recreated. With pRemoveIfExists
                ' False, the existing item is returned unchanged instead.
                If _bExists Then
                    If pRemoveIfExists Then
                        RemoveEx(pParentMenu, pMenuItemParams.UniqueID)
                        _bExists = False
                    End If
                End If
                If Not _bExists Then
                    Try
                        AddEx = pParentMenu.AddEx(pMenuItemParams)
                    Catch ex As Exception
                        ' A failure whose message contains this exact text is retried once with
                        ' the same parameters. A second failure, or any other error, propagates to
                        ' the caller.
                        If ex.Message.Contains("Addition has failed  [66000-5]") Then
                            AddEx = pParentMenu.AddEx(pMenuItemParams)
                        Else
                            Throw
                        End If
                    End Try
                Else
                    ' Returns the already present menu item so callers get a MenuItem in every
                    ' branch.
                    AddEx = pParentMenu.Item(pMenuItemParams.UniqueID)
                End If
            End Function
            Public Shared Sub RemoveIfExists(pParentMenu As SAPbouiCOM.Menus, pMenuUID As String)
                If pParentMenu Is Nothing Then Exit Sub
                If Exists(pParentMenu, pMenuUID) Then
                    RemoveEx(pParentMenu, pMenuUID)
                End If
            End Sub
            Public Shared Sub RemoveEx(pParentMenu As SAPbouiCOM.Menus, pMenuUID As String)
                ' No null or existence check is made here; RemoveIfExists adds both before calling
                ' it.
                pParentMenu.RemoveEx(pMenuUID)
            End Sub
            Public Shared Sub Remove(pParentMenu As SAPbouiCOM.Menus, pMenu As SAPbouiCOM.MenuItem)
                RemoveEx(pParentMenu, pMenu.UID)
            End Sub
            Public Shared Function Exists(pParentMenu As SAPbouiCOM.Menus, pMenuUID As String) As Boolean
                If pParentMenu Is Nothing Then Return False
                Return pParentMenu.Exists(pMenuUID)
            End Function
            Public Shared Sub Enable(pParentMenu As SAPbouiCOM.Menus, pMenuUID As String, pEnabledFlag As Boolean, Optional pNoCheckIfExists As Boolean = False)
                If pParentMenu Is Nothing Then Exit Sub
                ' pNoCheckIfExists skips the lookup and accesses the item directly.
                If pNoCheckIfExists OrElse Exists(pParentMenu, pMenuUID) Then
                    pParentMenu.Item(pMenuUID).Enabled = pEnabledFlag
                End If
            End Sub
        End Class

        ''' <summary>
        ''' Classe SBO outils et fonction relatifs aux Comobox
        ''' </summary>
        Public Class ComboBox
            ''' <summary>
            ''' Opened on first use through GetADOcnx and kept for all later calls; only the
            ''' recordset is closed after each load.
            ''' </summary>
            Shared oDBcnx As ADODB.Connection
            Public Shared Sub LoadValidValuesByXML(pFormUID As String, pItemUID As String, pReqSql As String, Optional pAppend As Boolean = False)

                'Récupération des infos via XML
                Dim bMultipleFields As Boolean = False
                If oDBcnx Is Nothing Then
                    oDBcnx = GetADOcnx()
                End If
                Dim oRs As ADODB.Recordset = oDBcnx.Execute(pReqSql)
                Try
                    ' With a single column, its value serves as both value and description. With
                    ' two or more, the second column is the description and any further columns
                    ' are ignored.
                    bMultipleFields = oRs.Fields.Count > 1

                    Dim sValue As String
                    Dim sDesc As String
                    If Not pAppend Then
                        ' Without pAppend, the combo is emptied through the form's live item
                        ' before the batch adds new values; with pAppend, existing values stay and
                        ' the new ones are added after them.
                        Clear(SBOTools.SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific)
                    End If

                    ' Builds one update document that targets the item's ValidValues with an "add"
                    ' action, so every row is applied in a single LoadBatchActions call.
                    Dim sB As New System.Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-16"" ?><Application>")
                    sB.Append("<forms><action type=""update"">")
                    sB.Append("<form uid=""" & pFormUID & """>")
                    sB.Append("<items><action type=""update"">")
                    sB.Append("<item uid=""" & pItemUID & """>")
                    sB.Append("<specific><ValidValues><action type=""add"">")

                    While Not oRs.EOF
                        sValue = GetStr(oRs.Fields.Item(0).Value, False)
                        If bMultipleFields Then
                            sDesc = GetStr(oRs.Fields.Item(1).Value, False)
                        Else
                            sDesc = GetStr(oRs.Fields.Item(0).Value, False)
                        End If
                        ' Rows whose first column is DBNull are skipped. Value and description
                        ' both pass through StrCleanXML so they fit inside the attribute quotes.
                        If Not IsDBNull(oRs.Fields.Item(0).Value) Then sB.Append("<ValidValue value=""" & StrCleanXML(sValue) & """ description=""" & StrCleanXML(sDesc) & """ />")
                        oRs.MoveNext()
                    End While
                    sB.Append("</action></ValidValues></specific>")
                    sB.Append("</item>")
                    sB.Append("</action></items>")
                    sB.Append("</form>")
                    sB.Append("</action></forms>")
                    sB.Append("</Application>")

                    SBOApp.LoadBatchActions(sB.ToString)
                    Dim sRet As String = SBOApp.GetLastBatchResults
                    ' Success is an empty errors element once spaces are removed. Anything else
                    ' writes the generated XML to a temp file named after the item, then throws
                    ' with the batch results.
                    If Not sRet.Replace(" ", "").Contains("<result><errors/></result>") Then
                        FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\dbg_LoadValidValues_" & CleanNomChamp(pItemUID) & ".xml", sB.ToString, False, False, Nothing)
                        Throw New Exception("Une erreur s'est produite lors du chargement des valeurs de la combobox " & pItemUID & vbCrLf & vbCrLf & "Détails : " & vbCrLf & sRet)
                    End If
                Finally
                    ' Runs on success and on exception alike; the shared connection stays open.
                    oRs.Close()
                End Try

            End Sub

            ''' <summary>
            ''' Method that fills a combo box with the valid values of a user defined field.
            ''' It uses the XML update in order to do minimal updates.
            ''' </summary>
            ''' <remarks>Change the field name into the ZU name without "U_"</remarks>
            Public Shared Sub LoadUDFValidValuesByXML(pFormUID As String, pItemUID As String, pTableID As String, pZUName As String, Optional pAppend As Boolean = False)
                ' Joins the user field definitions (CUFD) to their listed values (UFD1) on table
                ' and field IDs. Because of the LEFT JOIN, a field with no listed values still
                ' returns one row with a null FldValue, which the DBNull check in
                ' LoadValidValuesByXML skips.
                LoadValidValuesByXML(pFormUID, pItemUID,
                                    "SELECT T2.""FldValue"" ,T2.""Descr"" " &
                                    "FROM CUFD T1 " &
                                    "LEFT JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" " &
                                    "WHERE T1.""TableID""='" & StrClean(pTableID, False) & "' AND T1.""AliasID""='" & StrClean(pZUName, False) & "'", pAppend)
            End Sub

            ''' <summary>
            ''' Ajoute des valeurs dans la combobox pCB en se servant du résultat de la requete pReqSql
            ''' fonction INTERACTIVE (utilise l'objet Combo de SBO form)
            ''' </summary>
            ''' <param name="pCB">Combobox à remplir</param>
            ''' <param name="pReqSql">Requete SQL fournissant le Code + le Libellé pour chaque valeurs</param>
            Public Shared Sub LoadValidValuesByInLine(pCB As SAPbouiCOM.ComboBox, pReqSql As String, Optional pAppend As Boolean = False)
                ' Uses a DI API recordset from SBOcomp rather than the ADO connection, and adds
                ' each row through the combo object one call at a time.
                Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim bMultipleFields As Boolean = False
                oRS.DoQuery(pReqSql)
                bMultipleFields = oRS.Fields.Count > 1
                If Not pAppend Then Clear(pCB)

                Dim sValue As String
                Dim sDesc As String

                While Not oRS.EoF

                    ' Values are taken as returned; this path has no DBNull filter and no XML
                    ' escaping.
                    sValue = oRS.Fields.Item(0).Value
                    If bMultipleFields Then
                        sDesc = oRS.Fields.Item(1).Value
                    Else
                        sDesc = oRS.Fields.Item(0).Value
                    End If

                    ' Each Add is a separate call on the live combo, unlike the single batch in
                    ' LoadValidValuesByXML.
                    pCB.ValidValues.Add(sValue, sDesc)

                    oRS.MoveNext()
                End While
            End Sub

            ''' <summary>
            ''' Ajout des valeurs d'un Champs Utilisateur dans une ComboBox sans XML (utilise l'objet Combo de SBO form)
            ''' Change the field name into the ZU name without "U_"
            ''' </summary>
            ''' <param name="pCB">Combobox à remplir</param>
            ''' <param name="pTableID">Nom de la table utilisateur ciblé exemple : @MABCSSS</param>
            ''' <param name="pZUName">Nom du champs utilisateur exemple : ZU_TEST si &lt;&gt; @MABCSSS."U_ZU_TEST"</param>
            Public Shared Sub LoadUDFValidValuesByInLine(pCB As SAPbouiCOM.ComboBox, pTableID As String, pZUName As String, Optional pAppend As Boolean = False)
                ' Same CUFD and UFD1 query as LoadUDFValidValuesByXML, with pTableID and pZUName
                ' passed through StrClean, but filled through LoadValidValuesByInLine.
                LoadValidValuesByInLine(pCB,
                                    "SELECT T2.""FldValue"" ,T2.""Descr"" " &
                                    "FROM CUFD T1 " &
                                    "LEFT JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" " &
                                    "WHERE T1.""TableID""='" & StrClean(pTableID, False) & "' AND T1.""AliasID""='" & StrClean(pZUName, False) & "'", pAppend)
            End Sub

            ''' <summary>
            ''' Efface les valeurs de la combobox
            ''' </summary>
            ''' <param name="pCB">combobox à effricher</param>
            Public Shared Sub Clear(pCB As SAPbouiCOM.ComboBox)
                ' Both loaders call this when pAppend is False; the actual removal happens in
                ' _ClearCombo.
                _ClearCombo(pCB)
            End Sub
        End Class

        Partial Public Class Grid


        End Class

    End Class

End Class
