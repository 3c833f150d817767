' Copies SAP Business One DI API objects by exporting them to XML, removing elements that cannot
' be imported again, and loading the XML into a new object of the same type; CopyInfosOfCS instead
' copies service contract header fields one property at a time. UnLinkServiceContract and
' ReLinkServiceContract work as a pair through the shared colBackupLinkServiceContract, keyed by
' contract ID. Unlinking saves each contract line, switches the contract to item-group type and
' blanks its CTR1 rows. Relinking rebuilds the lines from that saved entry and removes the entry
' once the update succeeds. Errors go into the shared LastErrorNum, LastErrorString and
' LastErrorSource fields, and the caller gets Nothing or False.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data.Odbc
Imports System.Xml
Imports IXVINOR_ClassLib
Imports System.Reflection
Partial Public Class SBOTools
    '================================================================================
    ' Classe SBO d'aide et de fonctions incontournables
    '================================================================================

    Public Shared Function CopyBusinessPartner(pBusinessPartner As SAPbobsCOM.BusinessPartners,
                                           Optional ByRef pSBOCompSource As SAPbobsCOM.Company = Nothing,
                                           Optional ByRef pSBOCompDestination As SAPbobsCOM.Company = Nothing) As SAPbobsCOM.BusinessPartners
        '-- Fonction permettant d'effectuer la copie d'un partenaire
        Dim oXMLDoc = New Xml.XmlDocument()
        Try
            ' LastErrorNum is reset here so that the check further down only sees errors raised
            ' during this copy, for example by XMLRemoveReadOnly.
            LastErrorNum = 0
            ' Both company arguments are ByRef, so a caller who passes Nothing gets its variable
            ' set to the chosen company. With no arguments the copy stays within SBOcomp.
            If pSBOCompSource Is Nothing Then pSBOCompSource = SBOcomp
            If pSBOCompDestination Is Nothing Then pSBOCompDestination = pSBOCompSource
            Dim loBusinessPartners As SAPbobsCOM.BusinessPartners
            ' The empty target object is created in the destination company. It is what the caller
            ' gets back when the import step is skipped.
            loBusinessPartners = pSBOCompDestination.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
            '-- Export en xml de l'objet passé
            pSBOCompSource.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            ' The export settings go on the source company before GetAsXML, so that the XML comes
            ' back as a string in import/export mode.
            pSBOCompSource.XMLAsString = True
            oXMLDoc.InnerXml = StrCleanInnerXML(pBusinessPartner.GetAsXML, False)
            Call XMLRemoveReadOnly(oXMLDoc, "BusinessPartners", "/BOM/BO", Nothing)
            '--Suppression de la référence à l'élement series
            If pSBOCompDestination.Version > 882000 Then oXMLDoc.SelectSingleNode("//BOM/BO/BusinessPartners/row").RemoveChild(oXMLDoc.SelectSingleNode("//BOM/BO/BusinessPartners/row/Series"))
            ' LastErrorNum is reset at the start of this function. A nonzero value set since then
            ' skips the import, and the empty object is returned.
            If LastErrorNum = 0 Then
                ' The XML is written to a fixed temp file name, which is overwritten on every
                ' call. Only the older-version branch below reads it back.
                oXMLDoc.Save(My.Computer.FileSystem.SpecialDirectories.Temp & "\tmp_import.xml")
                '--Import de l'objet XML pour le créer dans l soc destination
                If pSBOCompDestination.Version > 881000 Then
                    'Passage par Browser
                    pSBOCompDestination.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
                    pSBOCompDestination.XMLAsString = True
                    ' ReadXml loads the cleaned XML into the object created above.
                    loBusinessPartners.Browser.ReadXml(StrCleanInnerXMLForDIAPI(oXMLDoc.OuterXml), 0)
                Else
                    ' On older destinations a new object is built from the saved file and replaces
                    ' the one created above.
                    loBusinessPartners = pSBOCompDestination.GetBusinessObjectFromXML(My.Computer.FileSystem.SpecialDirectories.Temp & "\tmp_import.xml", 0)
                End If
            End If
            ' The returned object has only been loaded from XML. The caller still has to call Add
            ' to create it in the destination database.
            Return loBusinessPartners
        Catch ex As Exception
            ' The document is saved only if it got as far as having a root element, so that the
            ' XML that failed can be inspected in the temp folder.
            If oXMLDoc.DocumentElement IsNot Nothing Then oXMLDoc.Save(My.Computer.FileSystem.SpecialDirectories.Temp & "\CopyFailed.xml")
            LastErrorNum = -1
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same export, strip and ReadXml pattern, but always works within SBOcomp. On failure
    ''' it sets only LastErrorString and LastErrorSource and returns Nothing.
    ''' </summary>
    Public Shared Function CopyCustomerEquipmentCards(pCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards) As SAPbobsCOM.CustomerEquipmentCards
        '-- Fonction permettant d'effectuer la copie d'une carte client
        Try
            Dim oXMLDoc = New Xml.XmlDocument()
            '-- Instanciation de la classe dont on se sert à chaque itérations
            Dim loCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
            ' A new, empty equipment card object is created to receive the imported XML.
            loCustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            '-- Export en xml de l'objet passé
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            oXMLDoc.InnerXml = StrCleanInnerXML(pCustomerEquipmentCards.GetAsXML, False)
            '--suppression des champs non ré-importable
            Dim oInterface As PropertyInfo
            ' Uses reflection over the interop interface to find the properties that cannot be
            ' written. If Type.GetType finds no such type, the GetInterface call throws, and the
            ' Catch returns Nothing.
            For Each oInterface In Type.GetType("SAPbobsCOM.CustomerEquipmentCards,Interop.SAPbobsCOM", False, True).GetInterface("ICustomerEquipmentCards").GetProperties
                ' Properties with a setter are kept. Each read-only property whose name matches an
                ' XML element has that element removed from the row, because ReadXml cannot set
                ' it.
                If oInterface.CanWrite = False Then
                    ' A path that starts with // searches from the document root, so this test
                    ' finds the first element with the property's name anywhere in the XML.
                    If oXMLDoc.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").SelectSingleNode("//" & oInterface.Name) IsNot Nothing Then

                        oXMLDoc.SelectSingleNode("/BOM/BO/CustomerEquipmentCards/row").RemoveChild(oXMLDoc.SelectSingleNode("//" & oInterface.Name))
                    End If

                End If
            Next

            ' After the strip loop, only elements named after writable properties, or with no
            ' matching property at all, remain for ReadXml.
            loCustomerEquipmentCards.Browser.ReadXml(StrCleanInnerXMLForDIAPI(oXMLDoc.OuterXml), 0)
            Return loCustomerEquipmentCards
        Catch ex As Exception
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same steps as the equipment card copy, applied to service contracts and the
    ''' IServiceContracts interface.
    ''' </summary>
    Public Shared Function CopyServiceContracts(pServiceContracts As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts
        '-- Fonction permettant d'effectuer la copie d'un contrat de services
        Try
            Dim oXMLDoc = New Xml.XmlDocument()
            '-- Instanciation de la classe dont on se sert à chaque itérations
            Dim loServiceContracts As SAPbobsCOM.ServiceContracts
            loServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            '-- Export en xml de l'objet passé
            SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
            SBOcomp.XMLAsString = True
            oXMLDoc.InnerXml = StrCleanInnerXML(pServiceContracts.GetAsXML, False)
            '--suppression des champs non ré-importable
            Dim oInterface As PropertyInfo
            ' The property names come from the interop interface itself, so the strip list follows
            ' whatever interop assembly gets loaded at run time.
            For Each oInterface In Type.GetType("SAPbobsCOM.ServiceContracts,Interop.SAPbobsCOM", False, True).GetInterface("IServiceContracts").GetProperties
                If oInterface.CanWrite = False Then
                    If oXMLDoc.SelectSingleNode("/BOM/BO/ServiceContracts/row").SelectSingleNode("//" & oInterface.Name) IsNot Nothing Then

                        oXMLDoc.SelectSingleNode("/BOM/BO/ServiceContracts/row").RemoveChild(oXMLDoc.SelectSingleNode("//" & oInterface.Name))
                    End If

                End If
            Next

            ' The returned contract is loaded but not yet added, in the same way as the other
            ' copies.
            loServiceContracts.Browser.ReadXml(StrCleanInnerXMLForDIAPI(oXMLDoc.OuterXml), 0)
            Return loServiceContracts
        Catch ex As Exception
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies only the header properties assigned below. Lines, user fields and any property not
    ''' listed keep their destination values.
    ''' </summary>
    Public Shared Sub CopyInfosOfCS(ByRef CSSource As SAPbobsCOM.ServiceContracts, ByRef CSDestination As SAPbobsCOM.ServiceContracts)
        CSDestination.Description = CSSource.Description
        'LA SERIE EST RECUPEREE PAR UPDATE MAIS INSERT SERAIT MIEUX, EN ATTENDANT ON SE LIMITE AUX DROITS INDISPENSABLES
        CSDestination.ContractType = CSSource.ContractType
        CSDestination.EndDate = CSSource.EndDate

        ' Each weekday is copied as three properties, Enabled, End and Start, so the coverage
        ' window for a day stays consistent.
        CSDestination.FridayEnabled = CSSource.FridayEnabled
        CSDestination.FridayEnd = CSSource.FridayEnd
        CSDestination.FridayStart = CSSource.FridayStart

        ' These flags state which costs the contract covers.
        CSDestination.IncludeHolidays = CSSource.IncludeHolidays
        CSDestination.IncludeLabor = CSSource.IncludeLabor
        CSDestination.IncludeParts = CSSource.IncludeParts
        CSDestination.IncludeTravel = CSSource.IncludeTravel

        CSDestination.MondayEnabled = CSSource.MondayEnabled
        CSDestination.MondayEnd = CSSource.MondayEnd
        CSDestination.MondayStart = CSSource.MondayStart

        ' The reminder time and its unit are copied together, so the number keeps its meaning.
        CSDestination.ReminderTime = CSSource.ReminderTime
        CSDestination.RemindUnit = CSSource.RemindUnit
        CSDestination.Renewal = CSSource.Renewal

        ' Resolution and response times are each copied with their unit, for the same reason as
        ' the reminder.
        CSDestination.ResolutionTime = CSSource.ResolutionTime
        CSDestination.ResolutionUnit = CSSource.ResolutionUnit
        CSDestination.ResponseTime = CSSource.ResponseTime
        CSDestination.ResponseUnit = CSSource.ResponseUnit

        CSDestination.SaturdayEnabled = CSSource.SaturdayEnabled
        CSDestination.SaturdayEnd = CSSource.SaturdayEnd
        CSDestination.SaturdayStart = CSSource.SaturdayStart

        CSDestination.ServiceType = CSSource.ServiceType
        CSDestination.Status = CSSource.Status
        CSDestination.StartDate = CSSource.StartDate
        CSDestination.SundayEnabled = CSSource.SundayEnabled
        CSDestination.SundayEnd = CSSource.SundayEnd
        CSDestination.SundayStart = CSSource.SundayStart
        CSDestination.TerminationDate = CSSource.TerminationDate
        CSDestination.ThursdayEnabled = CSSource.ThursdayEnabled
        CSDestination.ThursdayEnd = CSSource.ThursdayEnd
        CSDestination.ThursdayStart = CSSource.ThursdayStart

        CSDestination.TuesdayEnabled = CSSource.TuesdayEnabled
        CSDestination.TuesdayEnd = CSSource.TuesdayEnd
        CSDestination.TuesdayStart = CSSource.TuesdayStart
        CSDestination.WednesdayEnabled = CSSource.WednesdayEnabled
        CSDestination.WednesdayEnd = CSSource.WednesdayEnd
        CSDestination.WednesdayStart = CSSource.WednesdayStart
    End Sub


    Public Shared Function UnLinkServiceContract(pContractID As String) As Boolean
        'This function will unlink a service contract : it will change it as grouped item contract without linking equipement,
        'and it will erase all the line in the CTR1 table except the first one and unlink equipments.
        'The service contract lines are kept in colBackupLinkServiceContract so that the contract can be relinked later
        LastErrorSource = "UnLinkServiceContract"
        ' The recordset is used only for the direct SQL on CTR1 once the update has succeeded.
        Dim oRs As SAPbobsCOM.Recordset
        oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ")", 5)
        Dim oServiceContract As SAPbobsCOM.ServiceContracts
        oServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        ' There is no Try here, so a pContractID that CInt cannot convert throws to the caller.
        If oServiceContract.GetByKey(CInt(pContractID)) = False Then
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Contrat N°" + pContractID.ToString() + " introuvable ou inaccessible"
            ' Both COM objects are released on every return path of this function.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
            Return False
        Else
            'We check if already unlinked
            If oServiceContract.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup Or oServiceContract.ContractType = SAPbobsCOM.BoContractTypes.ct_Customer Then
                ' No backup is stored on this path, so a later ReLinkServiceContract for this
                ' contract finds no entry and returns True without doing anything.
                SBOTools.AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Contrat déjà de type groupe d'article ou client ; délinkage inutile", 5)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return True
            End If

            ' The backup keeps the original contract type, so relinking can restore it exactly.
            Dim oBackupLinkServiceContract As structBackupLinkServiceContract 'The variable to hold infos of the serviceContracts
            oBackupLinkServiceContract.ContractID = pContractID
            oBackupLinkServiceContract.ContractType = oServiceContract.ContractType
            ' Each unlink gets its own collection of lines.
            oBackupLinkServiceContract.ContractLines = New Collection
            'First we store all the line in our custom variable
            If 0 < oServiceContract.Lines.Count Then
                For iter = 0 To (oServiceContract.Lines.Count - 1)
                    'debug : Probleme d'enregistrement des infos, car on effectue les operations dans l'ordre, on remplace donc les informations de la ligne
                    Dim oBackupLinkServiceContractLine As structBackupLinkServiceContract_Line = Nothing
                    ' SetCurrentLine must come before the reads below, because the Lines
                    ' properties always refer to the current line.
                    oServiceContract.Lines.SetCurrentLine(iter)
                    oBackupLinkServiceContractLine.InternalSerialNum = oServiceContract.Lines.InternalSerialNum
                    oBackupLinkServiceContractLine.ManufacturerSerialNum = oServiceContract.Lines.ManufacturerSerialNum
                    oBackupLinkServiceContractLine.ItemCode = oServiceContract.Lines.ItemCode
                    oBackupLinkServiceContractLine.StartDate = oServiceContract.Lines.StartDate
                    oBackupLinkServiceContractLine.TerminationDate = oServiceContract.Lines.TerminationDate
                    oBackupLinkServiceContractLine.EndDate = oServiceContract.Lines.EndDate
                    ' The hashtable is created only when the line has at least one user field. A
                    ' line without user fields keeps Userfields as Nothing, and
                    ' ReLinkServiceContract tests for that.
                    For Each oField As SAPbobsCOM.Field In oServiceContract.Lines.UserFields.Fields
                        If oBackupLinkServiceContractLine.Userfields Is Nothing Then oBackupLinkServiceContractLine.Userfields = New Hashtable
                        oBackupLinkServiceContractLine.Userfields.Add(oField.Name, oField.Value)
                    Next
                    ' The structure is copied into the collection when it is added, so each stored
                    ' line holds its own values.
                    oBackupLinkServiceContract.ContractLines.Add(oBackupLinkServiceContractLine)
                Next
            Else
                SBOTools.AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") : Infos : Aucune FE à délinker, le contrat sera simplement passé en type ""groupe d'articles""", 5)
            End If
            'Then we change the contract to a simple one
            colBackupLinkServiceContract.Add(oBackupLinkServiceContract, pContractID.ToString)
            ' The backup was stored just before this line, so the failure path below can remove it
            ' again by the same key.
            oServiceContract.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
            ' Every line is moved to the oItemGroupsDeLink item group before Update.
            For iter2 = 0 To (oServiceContract.Lines.Count - 1)
                oServiceContract.Lines.SetCurrentLine(iter2)
                oServiceContract.Lines.ItemGroup = SBOTools.oItemGroupsDeLink
            Next
            ' The Update result is not read directly. Success is judged by GetLastErrorCode just
            ' below.
            oServiceContract.Update()
            'Continue to delete all datas linking the catalog item to the contract
            If SBOcomp.GetLastErrorCode() = 0 Then
                ' Converting through CInt makes sure only a number is placed in the SQL text. This
                ' step blanks the serials, item and equipment ID on every CTR1 row of the
                ' contract.
                oRs.DoQuery("Update ""CTR1"" set ""ManufSN""=null, ""InternalSN""=null, ""ItemCode""=Null,""ItemName""=null,""InsID""=null WHERE ""ContractID""=" + CInt(pContractID).ToString())
                oRs.DoQuery("DELETE FROM ""CTR1"" WHERE ""ContractID""=" + CInt(pContractID).ToString() + " and ""Line"">1")
                SBOTools.AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") Ok", 5)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return True
            Else
                ' GetLastError fills LastErrorNum and LastErrorString through its ByRef arguments.
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "UnLinkServiceContract"
                SBOTools.AddLog("SBOTools:UnLinkServiceContract(" & pContractID.ToString & ") FAILED : " & LastErrorString, 0)
                ' Removing the backup after a failed update frees the key, so a later unlink of
                ' the same contract can store it again.
                colBackupLinkServiceContract.Remove(pContractID.ToString)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Restores the lines saved by UnLinkServiceContract. Any exception is caught, logged and
    ''' turned into False.
    ''' </summary>
    Public Shared Function ReLinkServiceContract(pContractID As String) As Boolean
        LastErrorSource = "ReLinkServiceContract"
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim oServiceContract As SAPbobsCOM.ServiceContracts = Nothing
        Dim oBackupLinkServiceContract As structBackupLinkServiceContract
        Dim LastLine As structBackupLinkServiceContract_Line
        Try
            ' With no saved entry the function returns True and changes nothing. Callers cannot
            ' tell this case apart from a successful relink.
            If colBackupLinkServiceContract.Contains(pContractID.ToString) = False Then
                SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Ce contrat n'a pas été précédemment délinké, ou les information de délinkage ne sont plus disponibles", 5)
                Return True
            End If
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ")", 5)
            oServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' Here CInt runs inside the Try, so an ID that is not numeric ends in the Catch and
            ' returns False.
            If oServiceContract.GetByKey(CInt(pContractID)) = False Then
                SBOTools.LastErrorNum = -1
                SBOTools.LastErrorString = "Contrat N°" + pContractID.ToString() + " introuvable ou inaccessible"
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return False
            End If
            'First we check if the service contract is simple before relinking it
            If oServiceContract.ContractType <> SAPbobsCOM.BoContractTypes.ct_ItemGroup Then
                ' A contract that is no longer of item-group type is left as it is. True is
                ' returned and the backup entry is kept.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return True
            End If

            ' Item returns a copy of the stored structure.
            oBackupLinkServiceContract = colBackupLinkServiceContract.Item(pContractID.ToString)
            ' The original contract type is restored before the lines are rebuilt.
            oServiceContract.ContractType = oBackupLinkServiceContract.ContractType
            ' Saved lines are replayed in their original order.
            For Each LastLine In oBackupLinkServiceContract.ContractLines
                SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : ItemCode=" & LastLine.ItemCode & ", Serial=" & LastLine.InternalSerialNum, 5)
                'If last line is broken, no need to add a new line
                If oServiceContract.Lines.InternalSerialNum <> "" OrElse oServiceContract.Lines.ManufacturerSerialNum <> "" Then
                    ' A new line is added only when the current line already holds a serial. For
                    ' example, with three saved lines and one blank line left by the unlink, the
                    ' first saved line fills the blank line and the other two each add a line.
                    oServiceContract.Lines.Add()
                End If
                ' A saved line with no serial writes nothing, so the current blank line is reused
                ' by the next saved line.
                If LastLine.InternalSerialNum <> "" OrElse LastLine.ManufacturerSerialNum <> "" Then
                    oServiceContract.Lines.InternalSerialNum = LastLine.InternalSerialNum
                    oServiceContract.Lines.ManufacturerSerialNum = LastLine.ManufacturerSerialNum
                    oServiceContract.Lines.ItemCode = LastLine.ItemCode
                    oServiceContract.Lines.StartDate = LastLine.StartDate
                    ' A line date is never allowed past the header. If the saved TerminationDate
                    ' is later than the contract's, the contract's date is used instead.
                    If LastLine.TerminationDate <= oServiceContract.TerminationDate Then
                        oServiceContract.Lines.TerminationDate = LastLine.TerminationDate
                    Else
                        oServiceContract.Lines.TerminationDate = oServiceContract.TerminationDate

                    End If
                    ' The EndDate is capped against the header EndDate in the same way.
                    If LastLine.EndDate <= oServiceContract.EndDate Then
                        oServiceContract.Lines.EndDate = LastLine.EndDate
                    Else
                        oServiceContract.Lines.EndDate = oServiceContract.EndDate

                    End If
                    ' Setting ItemGroup to 0 clears the delink group assigned during unlinking.
                    oServiceContract.Lines.ItemGroup = 0
                    If LastLine.Userfields IsNot Nothing Then
                        ' Only user fields that exist on the current object, and that have a saved
                        ' value that is not Nothing, are written back.
                        For Each oField As SAPbobsCOM.Field In oServiceContract.Lines.UserFields.Fields
                            If LastLine.Userfields.ContainsKey(oField.Name) Then
                                If LastLine.Userfields.Item(oField.Name) IsNot Nothing Then
                                    oServiceContract.Lines.UserFields.Fields.Item(oField.Name).Value = LastLine.Userfields.Item(oField.Name)
                                End If
                            End If
                        Next
                    End If

                End If
            Next
            SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") : Updating", 5)
            ' As in unlinking, success is read from GetLastErrorCode after the update.
            oServiceContract.Update()
            If SBOcomp.GetLastErrorCode() = 0 Then
                ' The backup is removed only after a successful update, so a failed relink can be
                ' tried again with the same saved lines.
                colBackupLinkServiceContract.Remove(pContractID)
                SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") Ok", 4)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
                Return True
            Else
                SBOcomp.GetLastError(LastErrorNum, LastErrorString)
                LastErrorSource = "ReLinkServiceContract"
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)

                Return False
            End If
        Catch ex As Exception
            ' Err.Number is read here together with the exception details, and all three error
            ' fields are set before the COM objects that were created are released.
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            SBOTools.AddLog("SBOTools:ReLinkServiceContract(" & pContractID.ToString & ") FAILED : " & ex.Message, 0)
            If oRs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
            If oServiceContract IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oServiceContract)
            Return False
        End Try
    End Function


End Class
'--FIN DE LA CLASSE
